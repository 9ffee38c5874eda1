' Stand-in for the maker's SellaVia.Windows library, which cannot be had here: a panel with a
' header strip that opens to Max or closes to the header when the header is clicked.
Namespace SellaVia.Windows

    Public Class ExpandChangedEventArgs
        Inherits EventArgs

        Public ReadOnly Property Expand As Boolean

        Public Sub New(expand As Boolean)
            Me.Expand = expand
        End Sub
    End Class

    Public Class ExpandFrame
        Inherits Panel

        Private Const HeaderHeight As Integer = 20
        Private _Expand As Boolean = True
        Private _HeaderText As String = String.Empty
        Private _HeaderColor As Color = SystemColors.ActiveCaption

        Public Event ExpandChanged(sender As Object, e As ExpandChangedEventArgs)

        Public Property Max As Integer = 100

        Public Property HeaderColor As Color
            Get
                Return _HeaderColor
            End Get
            Set(value As Color)
                _HeaderColor = value
                Invalidate()
            End Set
        End Property

        Public Property HeaderText As String
            Get
                Return _HeaderText
            End Get
            Set(value As String)
                _HeaderText = value
                Invalidate()
            End Set
        End Property

        Public Property Expand As Boolean
            Get
                Return _Expand
            End Get
            Set(value As Boolean)
                If _Expand = value Then Return
                _Expand = value
                Height = If(value, Max, HeaderHeight)
                RaiseEvent ExpandChanged(Me, New ExpandChangedEventArgs(value))
            End Set
        End Property

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim header As New Rectangle(0, 0, ClientSize.Width, HeaderHeight)
            Using brush As New SolidBrush(_HeaderColor)
                e.Graphics.FillRectangle(brush, header)
            End Using
            TextRenderer.DrawText(e.Graphics, _HeaderText, Font, header, Color.White, TextFormatFlags.VerticalCenter)
        End Sub

        Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
            MyBase.OnMouseClick(e)
            If e.Y < HeaderHeight Then Expand = Not Expand
        End Sub
    End Class

End Namespace
