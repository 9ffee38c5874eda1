Imports System.Security

Namespace Global.System.Xml
    ''' <summary>
    ''' The files write XML.ValueString, which resolves to this namespace, so the helper lives here.
    ''' </summary>
    Public Module XmlValueString
        ''' <summary>
        ''' Writes an element whose value attribute holds the value, escaped for an attribute.
        ''' </summary>
        Public Function ValueString(name As String, value As String) As String
            Return String.Format("<{0} value='{1}'/>", name, SecurityElement.Escape(value))
        End Function
    End Module
End Namespace
