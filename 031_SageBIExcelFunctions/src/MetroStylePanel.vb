''' <summary>
''' A panel draws a one-pixel border from four child panels along its edges instead of painting it.
''' The constructor creates and adds the strips, and the Resize handler moves them to the new edges
''' whenever the size changes. NoBorder shows or hides all four together, and BorderColor sets their
''' back colour.
''' </summary>
Friend Class MetroStylePanel


    Inherits Panel

    Private mclrBorderColor As Color
    Private mpnlTopBorder As Panel
    Private mpnlBottomBorder As Panel
    Private mpnlLeftBorder As Panel
    Private mpnlRightBorder As Panel
    Private mblnNoBorder As Boolean

    Public Sub New()

        MyBase.New()

        mpnlTopBorder = New Panel
        mpnlTopBorder.Top = 0
        mpnlTopBorder.Height = 1
        mpnlTopBorder.Left = 0
        mpnlTopBorder.Width = Me.Width

        mpnlBottomBorder = New Panel
        ' The strips are placed from the panel's size at construction; the Resize handler
        ' repositions all of them afterwards.
        mpnlBottomBorder.Top = Me.Height - 1
        mpnlBottomBorder.Height = 1
        mpnlBottomBorder.Left = 0
        mpnlBottomBorder.Width = Me.Width

        mpnlLeftBorder = New Panel
        mpnlLeftBorder.Top = 0
        mpnlLeftBorder.Height = Me.Height
        mpnlLeftBorder.Left = 0
        mpnlLeftBorder.Width = 1

        mpnlRightBorder = New Panel
        mpnlRightBorder.Top = 0
        mpnlRightBorder.Height = Me.Height
        mpnlRightBorder.Left = Me.Width - 1
        mpnlRightBorder.Width = 1


        MyBase.Controls.Add(mpnlTopBorder)
        MyBase.Controls.Add(mpnlBottomBorder)
        MyBase.Controls.Add(mpnlLeftBorder)
        MyBase.Controls.Add(mpnlRightBorder)

        ' NoBorder and BorderColor are set only after the strips exist and are added, since both
        ' setters touch all four.
        Me.NoBorder = False
        Me.BorderColor = Color.FromArgb(0, 192, 0)

    End Sub

    Public Property NoBorder As Boolean
        Get
            Return mblnNoBorder
        End Get
        Set(value As Boolean)
            mblnNoBorder = value
            mpnlTopBorder.Visible = Not value
            mpnlBottomBorder.Visible = Not value
            mpnlLeftBorder.Visible = Not value
            mpnlRightBorder.Visible = Not value
            ' Refresh redraws the panel right away after the strips' visibility changes.
            Refresh()
        End Set
    End Property

    Public Property BorderColor As Color
        Get
            Return mclrBorderColor
        End Get
        Set(value As Color)
            mclrBorderColor = value
            mpnlTopBorder.BackColor = value
            mpnlBottomBorder.BackColor = value
            mpnlLeftBorder.BackColor = value
            mpnlRightBorder.BackColor = value
        End Set
    End Property

    Private Sub MetroStylePanel_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        mpnlTopBorder.Top = 0
        mpnlTopBorder.Height = 1
        mpnlTopBorder.Left = 0
        mpnlTopBorder.Width = Me.Width

        ' Example: at 200 by 100 the bottom strip sits at top 99 and the right strip at left 199,
        ' each one pixel thick.
        mpnlBottomBorder.Top = Me.Height - 1
        mpnlBottomBorder.Height = 1
        mpnlBottomBorder.Left = 0
        mpnlBottomBorder.Width = Me.Width

        mpnlLeftBorder.Top = 0
        mpnlLeftBorder.Height = Me.Height
        mpnlLeftBorder.Left = 0
        mpnlLeftBorder.Width = 1

        mpnlRightBorder.Top = 0
        mpnlRightBorder.Height = Me.Height
        mpnlRightBorder.Left = Me.Width - 1
        mpnlRightBorder.Width = 1

    End Sub

End Class
