''' <summary>
''' The thumb of MetroStyleList's scroll bar: a flat bar in ScrollBarColor that the list moves up and down its panel.
''' </summary>
Friend Class MetroStyleVerticalScrollBar
    Inherits Control

    Private mScrollBarColor As Color

    Public Property ScrollBarColor() As Color
        Get
            Return mScrollBarColor
        End Get
        Set(ByVal value As Color)
            mScrollBarColor = value
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        Using brush As New SolidBrush(If(mScrollBarColor.IsEmpty, Color.DarkGray, mScrollBarColor))
            e.Graphics.FillRectangle(brush, ClientRectangle)
        End Using
    End Sub
End Class
