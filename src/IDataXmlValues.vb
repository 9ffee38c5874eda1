''' <summary>
''' Contract for writing an object's values out as an XML string and reading them back from an
''' XmlNode.
''' </summary>
Public Interface IDataXMLValues
    Function GetXMLValues() As String
    Sub SetXMLValues(xmlNode As Xml.XmlNode)
End Interface
