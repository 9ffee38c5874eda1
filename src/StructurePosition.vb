' A leaf item of the structure tree, written under its own tag with its text, any user data and
' the subclass values. GetXML and Load are sealed, so subclasses change the serialized content
' only through GetXMLValues and SetXMLValues.
Imports System.Windows.Forms
Imports System.Text

<Serializable()>
Public MustInherit Class StructurePosition
	Inherits StructureElement
#Region "Declarations"

	Public Shared PositionTag As String = Application.ProductName & "_CALCULATION"
	Public Shared m_DefaulText As String = String.Empty
	Public Shared Property DefaulText As String
		Get
			If m_DefaulText.Length = 0 Then
				Return My.Resources.Messages.NewPosition
			Else
				Return m_DefaulText
			End If
		End Get
		Set(value As String)
			m_DefaulText = value
		End Set
	End Property


	''' <summary>
	''' Reports OK unless a subclass overrides it.
	''' </summary>
	Public Overridable ReadOnly Property Status() As PositionStatus
		Get
			Return PositionStatus.OK
		End Get
	End Property

	Private _User As IUser
	Public Property User() As IUser
		Get
			Return _User
		End Get
		Set(value As IUser)
			_User = value
		End Set
	End Property


	Public NotOverridable Overrides Function GetXML() As String
		Dim str As New StringBuilder("<" & PositionTag & ">")
		str.Append(XML.ValueString("Text", Text))
		' User data is written only when a user is assigned.
		If User IsNot Nothing Then str.Append(User.GetXMLValues)
		str.Append(GetXMLValues)
		str.Append("</" & PositionTag & ">")
		Return str.ToString
	End Function

	Public NotOverridable Overrides Sub Load(ByVal xmlNode As System.Xml.XmlNode)
		Text = GetAttributes(xmlNode.SelectSingleNode("Text"), "value", "")
		SetXMLValues(xmlNode)
	End Sub

#End Region

End Class
