''' <summary>
''' A host program's part: its own document and position types, the document file as the first
''' argument and the language file as the optional second one.
''' </summary>
Module Program

    Public Class ExampleData
        Inherits StructureData

        Public Sub New()
            MyBase.New(GetType(ExampleData).Assembly, GetType(ExampleData).Namespace)
        End Sub
    End Class

    <Serializable()>
    Public Class ExamplePosition
        Inherits StructurePosition
    End Class

    <STAThread()>
    Sub Main(args As String())
        Dim data As New ExampleData
        If args.Length > 0 AndAlso IO.File.Exists(args(0)) Then data.Load(args(0))

        Dim explorer As New frmProjectExplorer With {.DoClose = True}
        Dim language As New SellaVia.Language.Language
        explorer.Language = language
        If args.Length > 1 Then language.FileName = args(1)

        explorer.Display(data)
        Application.Run(explorer)

        If data.Changed AndAlso args.Length > 0 Then data.Save(args(0))
    End Sub

End Module
