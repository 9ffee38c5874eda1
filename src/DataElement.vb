' Base for data objects that hold a text value, write themselves as XML strings, restore
' themselves from XML nodes and can be deep-copied. GetXML and Load hand off to the overridable
' GetXMLValues and SetXMLValues, so subclasses supply their own content. Text edits set a
' process-wide change flag and raise an event through the owned TextEvents object.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Windows.Forms
Imports System.Xml

<Serializable()>
Public MustInherit Class DataElement
	Implements IDataXMLValues
	Private m_Text As String
	Protected m_TextEvents As TextEvents
	''' <summary>
	''' Shared, so one flag covers every element in the process; edits set it, and only outside code
	''' clears it.
	''' </summary>
	Private Shared m_Changed As Boolean = False

	Public Shared Property Changed As Boolean
		Get
			Return m_Changed
		End Get
		Set(value As Boolean)
			m_Changed = value
		End Set
	End Property

	Public Property Text() As String
		Get
			Return m_Text
		End Get
		Set(Value As String)
			' Assigning an equal value sets no flag and raises no event.
			If m_Text <> Value Then
				m_Text = Value
				Changed = True
				OnTextChanged()
			End If
		End Set
	End Property

	''' <summary>
	''' Reads and writes the same field as Text but skips the change flag and the event.
	''' </summary>
	Public Property Position() As String
		Get
			Return m_Text
		End Get
		Set(value As String)
			m_Text = value
		End Set
	End Property

	Public ReadOnly Property TextEvent() As TextEvents
		Get
			Return m_TextEvents
		End Get
	End Property

	Protected Sub OnTextChanged()
		m_TextEvents.RaiseEventTextChanged()
	End Sub

	Protected Sub New()
		m_Text = String.Empty
		m_TextEvents = New TextEvents
	End Sub

	Public Overridable Function GetXML() As String
		Return GetXMLValues()
	End Function
	Public Overridable Function GetXMLValues() As String Implements IDataXMLValues.GetXMLValues
		Return "<DataElement/>"
	End Function

	Public Overridable Sub Load(ByVal xmlNode As System.Xml.XmlNode)
		SetXMLValues(xmlNode)
	End Sub

	Public Overridable Sub SetXMLValues(ByVal xmlNode As XmlNode) Implements IDataXMLValues.SetXMLValues
	End Sub

	''' <summary>
	''' Returns the attribute's string when both node and attribute exist, otherwise DefaultValue; a
	''' Text node with value="A" gives "A", and a missing Text node gives the default.
	''' </summary>
	Public Shared Function GetAttributes(ByVal Node As XmlNode, ByVal Attribute As String, ByVal DefaultValue As Object) As Object
		If Node Is Nothing Then Return DefaultValue
		If Not Node.Attributes(Attribute) Is Nothing Then
			Return Node.Attributes(Attribute).Value
		Else
			Return DefaultValue
		End If
	End Function
	Public Overridable Function Clone() As StructureElement
		' Deep copy by binary round trip: every object reachable from Me must be serializable, and
		' the stream is rewound to the start before it is read back.
		Dim ms As New MemoryStream
		Dim bf As New BinaryFormatter
		bf.Serialize(ms, Me)
		ms.Seek(0, SeekOrigin.Begin)
		Dim cloneElement As StructureElement = CType(bf.Deserialize(ms), StructureElement)
		ms.Close()
		Return cloneElement

	End Function
End Class
