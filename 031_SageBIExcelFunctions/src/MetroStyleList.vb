''' <summary>
''' Scrollable list of MetroStyleListItem rows stacked in pnlContainer, each new row overlapping the
''' previous one by 2 pixels, with a custom scroll track (pnlScrollBar) and thumb
''' (VerticalScrollBar1). The mouse wheel, clicks on the track and thumb dragging all just set the
''' thumb's Top. RepositionRowsToScroller then converts that Top into a proportional offset and lays
''' out every row again. Rows are tracked in mlstRows, which supplies the layout order and the hover
''' recolouring, and clicking a row raises ItemSelected with that row as sender.
''' </summary>
Friend Class MetroStyleList
#Region "Events"

    Public Event ItemSelected As EventHandler

#End Region 'Events

#Region "Fields"

    ''' <summary>
    ''' Applied to rows added after a change, and also used in the total height that drives the
    ''' scroll calculations.
    ''' </summary>
    Private mintRowHeight As Integer = 30
    ''' <summary>
    ''' Advances by row height minus 2, so with 30-pixel rows the tops are 0, 28, 56, and
    ''' neighbouring borders overlap.
    ''' </summary>
    Private mintNextTop As Integer = 0
    Private mblnDragScroller As Boolean = False
    Private mlstRows As New List(Of MetroStyleListItem)

#End Region 'Fields

#Region "Methods"
    Public Sub New()
        Me.InitializeComponent()
        ' The track stays hidden until AddRow2 finds rows extending past the control's bottom.
        pnlScrollBar.Visible = False
        Me.RowBackgroundColor = Color.White
        ' Hover colour equals the background by default, so hovering changes only the text, which
        ' turns white.
        Me.RowMouseHoverColor = Color.White
        Me.ScrollBarColor = Color.FromArgb(0, 192, 0)
        Me.RowBorderColor = Color.FromArgb(0, 192, 0)
        Me.RowTextColor = Color.FromArgb(0, 192, 0)
        AddHandler Me.MouseWheel, AddressOf ME_MouseWheel
    End Sub
    ''' <summary>
    ''' Only the sign of Delta is used: each wheel event moves the thumb one 5-pixel step, whatever
    ''' its size.
    ''' </summary>
    Public Sub ME_MouseWheel(sender As Object, e As MouseEventArgs)
        If e.Delta > 0 Then
            ScrollUp()
        ElseIf e.Delta < 0 Then
            ScrollDown()
        End If
    End Sub
    Private Sub ScrollUp()

        ' Clamped at 0; rows are repositioned even when the thumb was already at the top.
        If VerticalScrollBar1.Top > 0 Then
            VerticalScrollBar1.Top -= 5
            If VerticalScrollBar1.Top < 0 Then
                VerticalScrollBar1.Top = 0
            End If
        End If
        RepositionRowsToScroller()
    End Sub
    Private Sub ScrollDown()
        ' Clamped so the thumb's bottom never goes past the track's bottom.
        If VerticalScrollBar1.Top + VerticalScrollBar1.Height < Me.pnlScrollBar.Height Then
            VerticalScrollBar1.Top += 5
            If VerticalScrollBar1.Top + VerticalScrollBar1.Height > Me.pnlScrollBar.Height Then
                VerticalScrollBar1.Top = Me.pnlScrollBar.Height - VerticalScrollBar1.Height
            End If
        End If
        RepositionRowsToScroller()
    End Sub
    Public Sub ClearRows()
        For Each r As MetroStyleListItem In mlstRows
            r.Dispose()
        Next
        pnlContainer.Controls.Clear()
        mlstRows.Clear()
        ' Resetting the next top and the thumb makes the next AddRow start again at the top of an
        ' unscrolled list.
        mintNextTop = 0
        VerticalScrollBar1.Top = 0
        pnlScrollBar.Visible = False
    End Sub

    Public Sub AddRow(text As String, key As String, Optional dragData As String = "", Optional showArrow As Boolean = False)
        ' The display text doubles as the row's value.
        AddRow2(text, text, key, dragData, showArrow)
    End Sub

    Public Sub AddRow2(value As String, text As String, key As String, Optional dragData As String = "", Optional showArrow As Boolean = False)
        Dim row As New MetroStyleListItem(showArrow) With {.Text = text, .Value = value}
        With row
            ' Leaves room for the scroll track plus 4 pixels; the right anchor makes rows stretch
            ' when the list is resized.
            .Width = Me.Width - pnlScrollBar.Width - 4
            .Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
            .DragData = dragData
            .Cursor = mRowCursor
            pnlContainer.Controls.Add(row)
            ' Grid lines are read when each row is created, so changing GridLines affects only
            ' rows added later.
            If _GridLines Then
                .BorderColor = RowBorderColor
            Else
                .HideBorder()
            End If

            .TextColor = RowTextColor
            AddHandler .MouseHover, AddressOf Row_MouseHover
            AddHandler .MouseEnter, AddressOf Row_MouseEnter
            AddHandler .MouseLeave, AddressOf Row_MouseLeave
            AddHandler .Click, AddressOf Row_Click
            .Top = If(mintNextTop = 0, mintNextTop, mintNextTop)
            .Height = mintRowHeight
            Me.mlstRows.Add(row)
            .BringToFront()
            ' Track visibility and thumb size are recalculated after every added row.
            SetupScrollerIfRowsMoreThanHeight()
            mintNextTop += mintRowHeight - 2


        End With
    End Sub

    Public Function GetRow(rowNumber As Integer) As MetroStyleListItem
        ' Valid indexes run from 0 to Count - 1, so an empty list throws for any index.
        If rowNumber < 0 OrElse mlstRows.Count = 0 OrElse rowNumber > mlstRows.Count - 1 Then Throw New Exception("Invalid row number")
        Return mlstRows(rowNumber)
    End Function

    Public Sub DeleteRow(key As String)

    End Sub

    ''' <summary>
    ''' Only the last row is checked, because rows are stacked downward and the last one reaches
    ''' lowest.
    ''' </summary>
    Private Sub SetupScrollerIfRowsMoreThanHeight()
        Dim lastContrl As MetroStyleListItem = mlstRows(mlstRows.Count - 1)
        If lastContrl.Top + lastContrl.Height > Me.Height Then
            pnlScrollBar.Visible = True
        Else
            pnlScrollBar.Visible = False
        End If
        SetScrollerBarHeight()
    End Sub
    Private Function IsScrollBarVisible() As Boolean
        Return pnlScrollBar.Visible
    End Function

    ''' <summary>
    ''' Counts full row heights and ignores the 2-pixel overlaps: 10 rows of 30 give 300, while the
    ''' laid-out span is 30 + 9 × 28 = 282.
    ''' </summary>
    Friend Function GetTotalRowsHeight() As Integer
        Dim tHeight = mintRowHeight * mlstRows.Count
        Return tHeight
    End Function

    ''' <summary>
    ''' The thumb's size is proportional to the visible fraction. Example: a control 150 high with
    ''' rows totalling 300 gets a 75-pixel thumb, with a minimum of 5. When everything fits, the
    ''' thumb fills the full height.
    ''' </summary>
    Private Sub SetScrollerBarHeight()
        If mlstRows.Count = 0 Then Return
        Dim totalRowsHeight As Integer = GetTotalRowsHeight()
        If totalRowsHeight > Me.Height Then
            Dim newScrollerBarHeight = (Me.Height / totalRowsHeight) * Me.Height
            If newScrollerBarHeight < 5 Then newScrollerBarHeight = 5
            VerticalScrollBar1.Height = CInt(newScrollerBarHeight)
        Else
            VerticalScrollBar1.Height = Me.Height
        End If
    End Sub

    ''' <summary>
    ''' The offset is the thumb's Top divided by the control height, times the total rows height,
    ''' then negated. Example: Top 30, height 150 and total 300 put the first row at -60 and the
    ''' next rows at -32 and -4, each with the same 2-pixel overlap as AddRow2.
    ''' </summary>
    Private Sub RepositionRowsToScroller()
        Dim tHeight = GetTotalRowsHeight()
        Dim newTop As Double = (VerticalScrollBar1.Top / Me.Height) * tHeight
        newTop = -1 * newTop

        For Each r As MetroStyleListItem In mlstRows
            r.Top = CInt(newTop)
            newTop += r.Height - 2
        Next
    End Sub

    Private Sub pnlScrollBar_MouseDown(sender As Object, e As MouseEventArgs) Handles pnlScrollBar.MouseDown
        Dim clickLocation As Point = e.Location
        ' Puts the thumb's top at the click point, clamped so the whole thumb stays on the track.
        ' This MouseDown also reaches the handler below, so a click on the track starts a drag as
        ' well.
        If clickLocation.Y >= 0 And clickLocation.Y + VerticalScrollBar1.Height <= Me.pnlScrollBar.Height Then
            VerticalScrollBar1.Top = clickLocation.Y
        ElseIf clickLocation.Y < 0 Then
            VerticalScrollBar1.Top = 0
        ElseIf clickLocation.Y + VerticalScrollBar1.Height > Me.pnlScrollBar.Height Then
            VerticalScrollBar1.Top = Me.pnlScrollBar.Height - VerticalScrollBar1.Height
        End If
        RepositionRowsToScroller()
    End Sub

    Private Sub VerticalScrollBar1_MouseDown(sender As Object, e As MouseEventArgs) Handles pnlScrollBar.MouseDown, VerticalScrollBar1.MouseDown
        mblnDragScroller = True
    End Sub

    Private Sub VerticalScrollBar1_MouseMove(sender As Object, e As MouseEventArgs) Handles pnlScrollBar.MouseMove, VerticalScrollBar1.MouseMove
        If mblnDragScroller Then
            ' Events come from the track or the thumb, so the point is converted through screen
            ' coordinates into track coordinates before it becomes the thumb's Top.
            Dim scrollerBarTopPointInRelationToMe As Point = pnlScrollBar.PointToClient(DirectCast(sender, Control).PointToScreen(e.Location))
            If scrollerBarTopPointInRelationToMe.Y >= 0 And scrollerBarTopPointInRelationToMe.Y + VerticalScrollBar1.Height <= Me.pnlScrollBar.Height Then
                VerticalScrollBar1.Top = scrollerBarTopPointInRelationToMe.Y
            ElseIf scrollerBarTopPointInRelationToMe.Y < 0 Then
                VerticalScrollBar1.Top = 0
            ElseIf scrollerBarTopPointInRelationToMe.Y + VerticalScrollBar1.Height > Me.pnlScrollBar.Height Then
                VerticalScrollBar1.Top = Me.pnlScrollBar.Height - VerticalScrollBar1.Height
            End If
            RepositionRowsToScroller()
        End If
    End Sub

    Private Sub VerticalScrollBar1_MouseUp(sender As Object, e As MouseEventArgs) Handles pnlScrollBar.MouseUp, VerticalScrollBar1.MouseUp
        mblnDragScroller = False
    End Sub

#End Region 'Methods

#Region "Properties"
    Private mblnNoBorder As Boolean

    Public Property NoBorder() As Boolean
        Get
            Return mblnNoBorder
        End Get
        Set(value As Boolean)
            mblnNoBorder = value
            ' Forwarded to the container.
            pnlContainer.NoBorder = value
        End Set
    End Property

    Private mclrBorderColor As Color
    Public Property GridLines As Boolean

    Public Property BorderColor() As Color
        Get
            Return mclrBorderColor
        End Get
        Set(value As Color)
            mclrBorderColor = value
            ' Forwarded to the container; it does not affect row borders, which use
            ' RowBorderColor.
            pnlContainer.BorderColor = value
        End Set
    End Property

    '**********************************
    Private mclrRowMouseHoverColor As Color
    ''' <summary>
    ''' The row colours are read when a row is added or a hover event fires, so existing rows pick
    ''' up a change only on their next mouse event.
    ''' </summary>
    Public Property RowMouseHoverColor() As Color
        Get
            Return mclrRowMouseHoverColor
        End Get
        Set(value As Color)
            mclrRowMouseHoverColor = value
        End Set
    End Property

    '****************************************
    Private mclrRowBackgroundColor As Color
    Public Property RowBackgroundColor() As Color
        Get
            Return mclrRowBackgroundColor
        End Get
        Set(value As Color)
            mclrRowBackgroundColor = value
        End Set
    End Property

    '**********************************
    Private mclrRowBorderColor As Color
    Public Property RowBorderColor() As Color
        Get
            Return mclrRowBorderColor
        End Get
        Set(value As Color)
            mclrRowBorderColor = value
        End Set
    End Property

    '************************
    Private mclrRowTextColor As Color
    Public Property RowTextColor() As Color
        Get
            Return mclrRowTextColor
        End Get
        Set(value As Color)
            mclrRowTextColor = value
        End Set
    End Property

    '********************************
    Public Property RowHeight() As Integer
        Get
            Return mintRowHeight
        End Get
        Set(value As Integer)
            mintRowHeight = value
        End Set
    End Property

    Private mRowCursor As System.Windows.Forms.Cursor
    Public Property RowCursor As System.Windows.Forms.Cursor
        Get
            Return mRowCursor
        End Get
        Set(value As System.Windows.Forms.Cursor)
            mRowCursor = value
        End Set
    End Property

    ''' <summary>
    ''' Stored on the thumb control itself.
    ''' </summary>
    Public Property ScrollBarColor() As Color
        Get
            Return Me.VerticalScrollBar1.ScrollBarColor
        End Get
        Set(value As Color)
            Me.VerticalScrollBar1.ScrollBarColor = value
        End Set
    End Property

    Public Property RowCount As Integer
        Get
            ' Counts the tracked rows.
            Return mlstRows.Count
        End Get
        Set(value As Integer)

        End Set
    End Property

#End Region 'Properties

#Region "Event Handlers"
    Public Sub Row_MouseHover(sender As Object, e As EventArgs)
        Dim mpr As MetroStyleListItem = DirectCast(sender, MetroStyleListItem)
        ' The sender is highlighted and every other row is reset, so only one row looks
        ' highlighted even if a MouseLeave for another row was missed.
        mpr.BackColor = RowMouseHoverColor
        mpr.TextColor = Color.White
        For Each pr As MetroStyleListItem In mlstRows
            If pr Is mpr Then Continue For
            pr.BackColor = RowBackgroundColor
            pr.TextColor = RowTextColor
        Next
    End Sub

    Public Sub Row_MouseEnter(sender As Object, e As EventArgs)
        Dim mpr As MetroStyleListItem = DirectCast(sender, MetroStyleListItem)
        mpr.BackColor = RowMouseHoverColor
        mpr.TextColor = Color.White
        ' Same recolouring as hover, and it also switches the row's arrow.
        mpr.ChangeArrow(True)
        For Each pr As MetroStyleListItem In mlstRows
            If pr Is mpr Then Continue For
            pr.BackColor = RowBackgroundColor
            pr.TextColor = RowTextColor
        Next

    End Sub

    Public Sub Row_MouseLeave(sender As Object, e As EventArgs)
        Dim mpr As MetroStyleListItem = DirectCast(sender, MetroStyleListItem)
        mpr.BackColor = RowBackgroundColor
        mpr.TextColor = RowTextColor
        mpr.ChangeArrow(False)
        ' Raising the list's own MouseLeave lets subscribers to the list see a row being left as
        ' the list being left.
        Me.OnMouseLeave(e)
    End Sub

    Public Sub Row_Click(sender As Object, e As EventArgs)
        Dim mpr As MetroStyleListItem = DirectCast(sender, MetroStyleListItem)
        ' The row is passed as sender, so handlers read the chosen item's Text and Value from it.
        RaiseEvent ItemSelected(mpr, e)
    End Sub

#End Region 'Event Handlers


    Private Sub MetroStyleList_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub

    Private Sub pnlContainer_Click(sender As Object, e As EventArgs) Handles pnlContainer.Click
        ' A click on empty space in the container is forwarded as a click on the list.
        Me.OnClick(e)
    End Sub

    Private Sub pnlContainer_Paint(sender As Object, e As PaintEventArgs) Handles pnlContainer.Paint

    End Sub
End Class 'MetroStyleList
