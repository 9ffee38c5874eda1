''' <summary>
''' Contract that exposes read-only XML text and a Load method that takes a file name and reports a
''' Boolean result.
''' </summary>
Public Interface IFileXMLConverter
    ReadOnly Property OuterXml As String
    Function Load(ByVal fileName As String) As Boolean
End Interface
