' A container node in a tree of structure elements, holding child components and positions in an
' ordered list and keeping each child's Parent pointed at itself. The Add, Insert, AddPosition and
' AddComponent overloads link the child, add it to the list and set the shared Changed flag.
' GetXML writes the text, comment, subclass values and then each child recursively. Load reads the
' same layout back, recursing into child components on the calling thread and loading positions in
' tasks that all finish before it returns.
Imports System.Globalization
Imports System.Threading
Imports System.Windows.Forms
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml

<Serializable>
Public Class StructureComponent
	Inherits StructureElement

#Region "Declarations"
	''' <summary>
	''' Element name for serialized components, prefixed with the application's product name; Load
	''' compares child node names against it.
	''' </summary>
	Public Shared ComponentTag As String = Application.ProductName & "_COMPONENT"
	Public Shared m_SpecificationForNewPosition As StructurePosition = Nothing
	Public Shared m_DefaulText As String = String.Empty
	Public Shared Property DefaulText As String
		Get
			' An empty stored value falls back to the resource text, so assigning an empty string
			' restores the default.
			If m_DefaulText.Length = 0 Then
				Return My.Resources.Messages.NewComponent
			Else
				Return m_DefaulText
			End If
		End Get
		Set(value As String)
			m_DefaulText = value
		End Set
	End Property


	Private m_StructureList As New StructureCollection
	Public ReadOnly Property List() As StructureCollection
		Get
			Return m_StructureList
		End Get
	End Property
	''' <summary>
	''' When set, AddPosition() adds clones of this template instead of new instances of
	''' PositionType.
	''' </summary>
	Public Shared Property SpecificationForNewPosition() As StructurePosition
		Get
			Return m_SpecificationForNewPosition
		End Get
		Set(value As StructurePosition)
			m_SpecificationForNewPosition = value
		End Set
	End Property

	''' <summary>
	''' When False, Load waits for each position task right after starting it, so positions load one
	''' at a time.
	''' </summary>
	Private Shared m_IsLoadAsync As Boolean = True
	Public Shared Property IsLoadAsync() As Boolean
		Get
			Return m_IsLoadAsync
		End Get
		Set(value As Boolean)
			m_IsLoadAsync = value
		End Set
	End Property

	Private m_Comment As String = String.Empty
	Public Property Comment() As String
		Get
			Return m_Comment
		End Get
		Set(Value As String)
			If m_Comment <> Value Then
				m_Comment = Value
				Changed = True
			End If
		End Set
	End Property

	Private m_PositionType As System.Type
	Public Property PositionType() As System.Type
		Get
			Return m_PositionType
		End Get
		Set(Value As System.Type)
			m_PositionType = Value
		End Set
	End Property

#End Region

#Region "Methods"

	Public Sub Add(ByVal newElement As StructureElement)
		newElement.Parent = Me
		m_StructureList.Add(newElement)
		Changed = True
	End Sub

	Public Function AddPosition() As StructurePosition
		If m_SpecificationForNewPosition Is Nothing Then
			' When PositionType is unset, IsAssignableFrom returns False and Nothing is returned.
			Return AddPosition(m_PositionType)
		Else
			' The shared template's Text is overwritten before cloning, so each new position
			' starts with the default text.
			m_SpecificationForNewPosition.Text = StructurePosition.DefaulText
			Return AddPosition(m_SpecificationForNewPosition)
		End If
	End Function

	Public Function AddPosition(ByVal t As System.Type) As StructurePosition
		If GetType(StructurePosition).IsAssignableFrom(t) Then
			' The type needs a public parameterless constructor for Activator.CreateInstance.
			Dim newPosition As StructurePosition = CType(Activator.CreateInstance(t), StructurePosition)
			newPosition.Parent = Me
			newPosition.Text = StructurePosition.DefaulText
			m_StructureList.Add(newPosition)
			Changed = True
			Return newPosition
		Else
			Return Nothing
		End If
	End Function

	Public Function AddPosition(ByVal newPosition As StructurePosition, Optional InsertAsAClone As Boolean = True) As StructurePosition
		If InsertAsAClone Then newPosition = CType(newPosition.Clone(), StructurePosition)
		newPosition.Parent = Me
		m_StructureList.Add(newPosition)
		Changed = True
		Return newPosition
	End Function
	Public Function AddComponent() As StructureComponent
		' The new child gets the same concrete type as this component.
		Return AddComponent(Me.GetType)
	End Function
	Public Function AddComponent(ByVal t As System.Type) As StructureComponent
		If GetType(StructureComponent).IsAssignableFrom(t) Then
			Dim NewComponent As StructureComponent = CType(Activator.CreateInstance(t), StructureComponent)
			NewComponent.Parent = Me
			NewComponent.PositionType = Me.PositionType
			NewComponent.Text = DefaulText
			m_StructureList.Add(NewComponent)
			Changed = True
			Return NewComponent
		Else
			Return Nothing
		End If
	End Function

	''' <summary>
	''' Walks the subtree depth first and points each child's Parent at the component whose list
	''' holds it, so an inserted subtree links to its own nodes.
	''' </summary>
	Private Sub SetParent(component As StructureComponent)
		For i = 0 To component.List.Count - 1
			component.List(i).Parent = component
			If TypeOf (component.List(i)) Is StructureComponent Then
				SetParent(CType(component.List(i), StructureComponent))
			End If
		Next
	End Sub


	Public Function AddComponent(ByVal newComponent As StructureComponent, Optional InsertAsAClone As Boolean = True) As StructureComponent
		If InsertAsAClone Then newComponent = CType(newComponent.Clone(), StructureComponent)
		newComponent.Parent = Me
		newComponent.PositionType = Me.PositionType
		SetParent(newComponent)
		m_StructureList.Add(newComponent)
		Changed = True
		Return newComponent
	End Function

	Public Sub Insert(ByVal index As Integer, ByVal obj As StructureElement)
		obj.Parent = Me
		m_StructureList.Insert(index, obj)
		Changed = True
	End Sub


	Public NotOverridable Overrides Function GetXML() As String
		Dim str As New StringBuilder("<" & ComponentTag & ">")
		str.Append(XML.ValueString("Text", Text))
		str.Append(XML.ValueString("Comment", m_Comment))
		str.Append(GetXMLValues)
		For i = 0 To m_StructureList.Count - 1
			str.Append(m_StructureList(i).GetXML)
		Next
		str.Append("</" & ComponentTag & ">")
		Return str.ToString
	End Function

	Public NotOverridable Overrides Sub Load(ByVal xmlNode As XmlNode)
		' Text goes through its setter, so loading sets Changed and raises the text event; the
		' comment is written straight to the field.
		Me.Text = GetAttributes(xmlNode.SelectSingleNode("Text"), "value", "")
		Me.m_Comment = GetAttributes(xmlNode.SelectSingleNode("Comment"), "value", "")
		SetXMLValues(xmlNode)
		' An empty name gives the invariant culture; each task sets it on its worker thread, so
		' values are read the same way whatever the user's culture.
		Dim loadCulture = New CultureInfo("")
		Dim taskList = New List(Of Task)
		For i = 0 To xmlNode.ChildNodes.Count - 1
			Select Case xmlNode.ChildNodes(i).Name
				Case ComponentTag
					' Child components load recursively on this thread, and each child's Load
					' waits for its own tasks before returning.
					AddComponent().Load(xmlNode.ChildNodes(i))

				Case StructurePosition.PositionTag
					' Positions are created and added to the list here, on this thread, so list
					' order follows document order even when their bodies load in parallel.
					Dim loadedPosition As StructurePosition = AddPosition()
					Dim positionNode As XmlNode = xmlNode.ChildNodes(i)
					Dim loadTask = New Task(Sub()
												Thread.CurrentThread.CurrentCulture = loadCulture
												loadedPosition.Load(positionNode)
											End Sub)
					taskList.Add(loadTask)
					loadTask.Start()

					If Not IsLoadAsync Then loadTask.Wait()

				Case Else
					' Node names that end in _CALCULATION but carry a different prefix are loaded
					' as positions too.
					If Regex.IsMatch(xmlNode.ChildNodes(i).Name, "_CALCULATION\z") Then
						Dim loadedCalculation As StructurePosition = AddPosition()
						Dim calculationNode As XmlNode = xmlNode.ChildNodes(i)
						Dim calculationTask = New Task(Sub()
														   Thread.CurrentThread.CurrentCulture = loadCulture
														   loadedCalculation.Load(calculationNode)
													   End Sub)
						taskList.Add(calculationTask)
						calculationTask.Start()

						If Not IsLoadAsync Then calculationTask.Wait()
					End If
			End Select
		Next

		' Blocks until every position has loaded; a failure in any task surfaces here as an
		' AggregateException.
		Task.WaitAll(taskList.ToArray)
	End Sub
#End Region

End Class
