' Holds project header fields: three BP strings, two Adr strings and a project number. It offers
' indexed access to these fields, writes them as XML under a Project element and reads them back
' from a node. Edits made through the properties raise ProjectChanged only when the value actually
' differs; Clear and SetXMLValues change the fields directly and raise nothing.
Imports System.Text

<Serializable()>
Public Class StructureProject : Inherits DataElement
	Implements IStructureProject
#Region "Event: ProjectChanged"
	Public Delegate Sub ProjectChangedHandler(ByVal sender As Object, ByVal e As EventArgs)
	Public Event ProjectChanged As ProjectChangedHandler
	Protected Sub OnProjectChanged()
		RaiseEvent ProjectChanged(Me, EventArgs.Empty)
	End Sub
#End Region

#Region "Properties"
	Private m_BP() As String
	Public Property BP(ByVal Index As Byte) As String
		Get
			' Index is a Byte, so only the upper bound needs checking; past it, a message string
			' is returned instead of a value.
			If Index > m_BP.GetUpperBound(0) Then Return "Error: Index > UpperBound"
			Return m_BP(Index)
		End Get
		Set(ByVal Value As String)
			If m_BP(Index) <> Value Then
				m_BP(Index) = Value
				OnProjectChanged()
			End If
		End Set
	End Property
	Private m_Adr() As String
	Public Property Adr(ByVal Index As Byte) As String
		Get
			If Index > m_Adr.GetUpperBound(0) Then Return "Error: Index > UpperBound"
			Return m_Adr(Index)
		End Get
		Set(ByVal Value As String)
			If m_Adr(Index) <> Value Then
				m_Adr(Index) = Value
				OnProjectChanged()
			End If
		End Set

	End Property

	Private m_PrNr As String
	Public Property PrNr() As String
		Get
			Return m_PrNr
		End Get
		Set(ByVal Value As String)
			If m_PrNr <> Value Then
				m_PrNr = Value
				OnProjectChanged()
			End If
		End Set
	End Property
#End Region

#Region "Methods"

	Public Sub New()
		' ReDim sets upper bounds of 2 and 1, so BP holds three entries and Adr holds two; Clear
		' then fills every slot with an empty string.
		ReDim m_BP(2)
		ReDim m_Adr(1)
		Clear()
	End Sub

	Public Sub Clear()
		For i = 0 To m_BP.GetUpperBound(0)
			m_BP(i) = String.Empty
		Next
		For i = 0 To m_Adr.GetUpperBound(0)
			m_Adr(i) = String.Empty
		Next
		m_PrNr = String.Empty
	End Sub

	Public Overrides Sub SetXMLValues(ByVal xmlNode As System.Xml.XmlNode)
		' Clearing first means a Nothing node leaves every field empty.
		Clear()
		If xmlNode IsNot Nothing Then
			' Expects child nodes BP_0 to BP_2, Adr_0, Adr_1 and PrNr, each carrying a value
			' attribute.
			For i = 0 To m_BP.GetUpperBound(0)
				m_BP(i) = xmlNode.SelectSingleNode("BP_" & i.ToString).Attributes("value").Value
			Next
			For i = 0 To m_Adr.GetUpperBound(0)
				m_Adr(i) = xmlNode.SelectSingleNode("Adr_" & i.ToString).Attributes("value").Value
			Next

			m_PrNr = xmlNode.SelectSingleNode("PrNr").Attributes("value").Value

		End If
	End Sub

	Public Overrides Function GetXMLValues() As String

		' Writes BP_0, BP_1, BP_2, Adr_0, Adr_1 and PrNr in that order inside Project, the same
		' names SetXMLValues looks up.
		Dim str As New StringBuilder("<Project>")
		For i = 0 To m_BP.GetUpperBound(0)
			str.Append(XML.ValueString("BP_" & i.ToString, m_BP(i)))
		Next
		For i = 0 To m_Adr.GetUpperBound(0)
			str.Append(XML.ValueString("Adr_" & i.ToString, m_Adr(i)))
		Next
		str.Append(XML.ValueString("PrNr", m_PrNr))
		str.Append("</Project>")

		Return str.ToString

	End Function

#End Region

End Class
