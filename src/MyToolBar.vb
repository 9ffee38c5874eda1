' Extends the WinForms ToolBar so that code can trigger a toolbar button's click without user
' input.
Imports System.Windows.Forms

Public Class MyToolBar
    Inherits ToolBar

    ''' <summary>
    ''' Goes through OnButtonClick, so ButtonClick handlers get the given button just as they would
    ''' on a real click.
    ''' </summary>
    Public Overloads Sub PerformClick(ByVal button As ToolBarButton)
        OnButtonClick(New ToolBarButtonClickEventArgs(button))
    End Sub
End Class
