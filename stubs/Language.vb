' Stand-in for the maker's SellaVia.Language library, which cannot be had here: the texts of one
' language, read from an XML file whose root holds one element a section and, inside it, one
' element a key with the text as its content.
Namespace SellaVia.Language

    Public Class Language

        Private _FileName As String = String.Empty
        Private ReadOnly _Texts As New Dictionary(Of String, String)

        Public Event Changed As EventHandler

        ''' <summary>The language file; setting it raises Changed.</summary>
        Public Property FileName As String
            Get
                Return _FileName
            End Get
            Set(value As String)
                _FileName = value
                RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property

        ''' <summary>Reads the texts of one section of the file.</summary>
        Public Sub Load(section As String)
            _Texts.Clear()
            Dim doc As New XmlDocument
            doc.Load(_FileName)
            Dim sectionNode As XmlNode = doc.DocumentElement.SelectSingleNode(section)
            If sectionNode Is Nothing Then Return
            For Each textNode As XmlNode In sectionNode.ChildNodes
                _Texts(textNode.Name) = textNode.InnerText
            Next
        End Sub

        ''' <summary>The text of a key, or an empty string when the section has none.</summary>
        Public Function GetString(key As String) As String
            Dim text As String = Nothing
            Return If(_Texts.TryGetValue(key, text), text, String.Empty)
        End Function

        Public Sub Clear()
            _Texts.Clear()
        End Sub
    End Class

End Namespace
