Option Explicit On

Imports System.Drawing


''' <summary>
''' Selector that shows one chosen string from Items and, when clicked, grows itself to show a list
''' of Items beneath it. SelectionChanged is raised only when the user picks a row.
''' </summary>
Friend Class MetroStyleDropDownPicker

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        AddHandler Me.MouseLeave, AddressOf Me_MouseLeave
        AddHandler lblSelectedText.MouseLeave, AddressOf Me_MouseLeave
        AddHandler pnlSelected.MouseLeave, AddressOf Me_MouseLeave

        ' This assignment to the `UseMnemonic` property
        '   solves the problem associated with selected item display text incorrectly having an underscore
        '   if it happens to contain an underscore in the item text. It does this by turning off any special
        '   handling of the underline character when displayed in a label control.
        lblSelectedText.UseMnemonic = False

    End Sub

    Public Event SelectionChanged As EventHandler
    Private mlstItems As New List(Of String)

    Private mpnlDropDownContainer As MetroStylePanel
    Private mlblListHeaderText As Label
    Private mpnlListHeaderSeparator As Panel
    Private mlbxItems As MetroStyleList

    Private mstrListHeaderText As String
    Private mbDisableListHeader As Boolean = False
    Private mbUseCustomWidth As Boolean = False

    Private mintUndroppedHeight As Integer
    Private mintUndroppedWidth As Integer
    Private mblnIsDropped As Boolean = False    ' True when picker is dropped down
    Private mintMinSelectorWidth As Integer = 70
    Private mintMaxSelectorWidth As Integer = 120


    Private mpanelanchor As AnchorStyles

    Private mclrOrigBackColor As Color
    Private mclrOrigTextColor As Color
    Private mclrHoverColor As Color

    Const DROPDOWNPART_HEIGHT = 150
    Const DROPDOWNLIST_ROWHEIGHT = 30

    Private mintDROPDOWNPART_ADDITIONAL_WIDTH As Integer = 50
    Private mintDroppedAddedWidth As Integer


    Private mstrSelectedText As String


    Private Sub Me_MouseLeave(sender As Object, e As EventArgs)
        If mblnIsDropped Then
            Dim location = PointToScreen(New Point(0, 0))   ' Get upper left corner screen coords of us
            Dim Mousepos = MousePosition
            ' We want to behave as if we had loss of focus when mouse leaves our "normal inclusive" area,
            '   which includes the thin selector border, but EXCLUDES the bottom-most thin border.
            If Mousepos.X > location.X AndAlso Mousepos.X < location.X + Me.Width - 3 AndAlso
                    Mousepos.Y > location.Y AndAlso Mousepos.Y >= location.Y + Me.Height - 3 Then
            End If
        End If
    End Sub

    ''' <summary>
    ''' This is the live list. Changes show at the next DropDown, and RefreshForItems must be called
    ''' for the selector width to follow.
    ''' </summary>
    Public ReadOnly Property Items As List(Of String)
        Get
            Return mlstItems
        End Get
    End Property

    Public Property HoverColor() As Color
        Set(value As Color)
            mclrHoverColor = value
        End Set
        Get
            Return mclrHoverColor
        End Get
    End Property

    Public Property BorderColor() As Color
        Set(value As Color)
            pnlSelected.BorderColor = value
        End Set
        Get
            Return pnlSelected.BorderColor
        End Get
    End Property

    Public Property TextColor() As Color
        Set(value As Color)
            lblSelectedText.ForeColor = value
        End Set
        Get
            Return lblSelectedText.ForeColor
        End Get
    End Property

    Public Property SelectedText() As String
        Set(value As String)
            ' Setting the text in code closes an open list but never raises SelectionChanged.
            UnDropDown()
            mstrSelectedText = value
            RefreshDisplaySelectedText()
        End Set
        Get
            Return mstrSelectedText
        End Get
    End Property


    Public Property ListHeaderText() As String
        Set(value As String)
            mstrListHeaderText = value
        End Set
        Get
            Return mstrListHeaderText
        End Get
    End Property

    Public Property DisableListHeader() As Boolean
        Get
            Return mbDisableListHeader
        End Get
        Set(value As Boolean)
            mbDisableListHeader = value
        End Set
    End Property

    Public Property UseCustomWidth() As Boolean
        Get
            Return mbUseCustomWidth
        End Get
        Set(value As Boolean)
            mbUseCustomWidth = value
        End Set
    End Property

    Private Function GetContainerHeight() As Double
        ' Each pass overwrites the height, so this returns the outermost ancestor's height. With
        ' no parent it returns this control's own height.
        Dim p As Control = Me.Parent, height As Double = Me.Height
        While p IsNot Nothing
            height = p.Height
            p = p.Parent
        End While
        Return height
    End Function

    Private Function GetContainerWidth() As Double
        Dim p As Control = Me.Parent, width As Double = Me.Width
        While p IsNot Nothing
            width = p.Width
            p = p.Parent
        End While
        Return width
    End Function

    Private Function GetTopRelativeToContainer() As Double
        Dim p As Control = Me.Parent, top As Double = Me.Top
        While p IsNot Nothing AndAlso p.Parent IsNot Nothing
            ' Tops are summed up the parent chain, leaving out the outermost ancestor's own Top
            ' (for a form, its place on the screen).
            top += p.Top
            p = p.Parent
        End While
        Return top
    End Function

    Private Function GetDropDownPartHeight() As Integer
        Dim dblDropDownPartHeight As Double = 0, dblMaxPermissibleHeight As Double
        Dim intNeededHeight As Integer

        If Not DisableListHeader Then
            ' Each row is 30 px, and the header takes one row. For example, 5 items with the
            ' header need 30*6-2 = 178 px, and 148 px without it.
            intNeededHeight = DROPDOWNLIST_ROWHEIGHT * (mlstItems.Count + 1) - 2
        Else
            intNeededHeight = DROPDOWNLIST_ROWHEIGHT * mlstItems.Count - 2
        End If

        ' The list is clamped to the space between this control's top and the bottom of its
        ' outermost ancestor.
        dblMaxPermissibleHeight = GetContainerHeight() - GetTopRelativeToContainer()
        If intNeededHeight > dblMaxPermissibleHeight Then
            dblDropDownPartHeight = dblMaxPermissibleHeight
        Else
            dblDropDownPartHeight = intNeededHeight
        End If

        Return dblDropDownPartHeight
    End Function

    Private Sub DropDown()

        ' Prevents growing the size and shifting Left twice.
        If mblnIsDropped Then
            Return
        End If

        ' Calculate DROPDOWNPART_ADDITIONAL_WIDTH
        If UseCustomWidth Then
            mintDROPDOWNPART_ADDITIONAL_WIDTH = 60
        Else
            ' Use all available horizontal space from rate tree control up to the right margin (vertical scrollbar poking into the margin was a problem).
            mintDROPDOWNPART_ADDITIONAL_WIDTH = GetContainerWidth() - Me.Width - 20  ' - 70 gave me too much slop, leaving the vertical scrollbar still poking into the margin a bit
        End If
        ' The amount actually applied is kept separately so that UnDropDown moves Left back by
        ' exactly this much, even if RefreshForResize changes the other field while the list is
        ' open.
        mintDroppedAddedWidth = mintDROPDOWNPART_ADDITIONAL_WIDTH

        ' Save undropped width, height, anchor
        mintUndroppedHeight = Me.Height
        mintUndroppedWidth = Me.Width
        ' Saved before the anchor changes to Top|Right, so that pnlSelected keeps its size at the
        ' right edge while the control widens, and is restored by UnDropDown.
        mpanelanchor = pnlSelected.Anchor

        ' Change anchor from top-left-etc. to top-right
        pnlSelected.Anchor = AnchorStyles.Top Or AnchorStyles.Right

        ' Increase height and width of dropdown "picker".
        ' Move our left side left the amount of `mintDROPDOWNPART_ADDITIONAL_WIDTH` so panel's right edge remains in same place
        Me.Height += GetDropDownPartHeight()
        Me.Width += mintDROPDOWNPART_ADDITIONAL_WIDTH
        ' Left moves by the same amount Width grows, so the right edge stays put. For example,
        ' Left 300 and added width 260 give Left 40, and UnDropDown adds the 260 back.
        Me.Left -= mintDROPDOWNPART_ADDITIONAL_WIDTH
        Me.Refresh()

        ' Create and style second panel (content container)
        mpnlDropDownContainer = New MetroStylePanel
        mlbxItems = New MetroStyleList
        mlblListHeaderText = New Label
        mpnlListHeaderSeparator = New Panel


        AddHandler mpnlDropDownContainer.MouseLeave, AddressOf Me_MouseLeave
        AddHandler mlbxItems.MouseLeave, AddressOf Me_MouseLeave
        AddHandler mlblListHeaderText.MouseLeave, AddressOf Me_MouseLeave
        AddHandler mpnlListHeaderSeparator.MouseLeave, AddressOf Me_MouseLeave

        mpnlDropDownContainer.Width = Me.Width
        ' Starts 1 px above the selector's bottom, so the two borders overlap into one line.
        mpnlDropDownContainer.Top = mintUndroppedHeight - 1
        ' With a parent, this depends only on ancestor sizes and Top, so it equals the amount
        ' Height grew by above.
        mpnlDropDownContainer.Height = GetDropDownPartHeight()
        mpnlDropDownContainer.BorderColor = pnlSelected.BorderColor
        ' Create and style list header
        If Not DisableListHeader Then
            mlblListHeaderText.Font = New Font("Segoe UI", 9.0, FontStyle.Regular)
            mlblListHeaderText.ForeColor = Color.Gray
            If String.IsNullOrEmpty(ListHeaderText) Then
                mlblListHeaderText.Text = "Select an item"
            Else
                mlblListHeaderText.Text = ListHeaderText
            End If
            mlblListHeaderText.Top = 6
            mlblListHeaderText.Left = 2
            mlblListHeaderText.AutoSize = True
            mpnlDropDownContainer.Controls.Add(mlblListHeaderText)

            mpnlListHeaderSeparator.BackColor = pnlSelected.BorderColor
            mpnlListHeaderSeparator.Height = 1
            mpnlListHeaderSeparator.Left = 0
            mpnlListHeaderSeparator.Width = mpnlDropDownContainer.Width
            mpnlListHeaderSeparator.Top = DROPDOWNLIST_ROWHEIGHT

            ' The list starts below the 30 px header row and its 1 px separator.
            mlbxItems.Top = 31
        Else
            mlbxItems.Top = 1
        End If

        ' Create and style list inside second panel
        mlbxItems.Height = mpnlDropDownContainer.Height - mlbxItems.Top
        mlbxItems.Width = Me.Width + 22
        mlbxItems.Left = 0
        mlbxItems.RowMouseHoverColor = mclrHoverColor
        mlbxItems.BorderColor = pnlSelected.BorderColor
        mlbxItems.NoBorder = True
        mlbxItems.RowBorderColor = pnlSelected.BorderColor
        mlbxItems.ScrollBarColor = pnlSelected.BorderColor
        mlbxItems.RowTextColor = mclrOrigTextColor
        mlbxItems.GridLines = False
        mlbxItems.RowHeight = DROPDOWNLIST_ROWHEIGHT

        ' Include item text inside a tooltip if truncated to size of selector
        Dim strItem As String, intTextWidth As Integer, intMinWidthSoFar As Integer, m As Integer
        For Each strItem In Items
            If (GetDisplayTextWidth(strItem) > Me.Width) Then
                intTextWidth = GetDisplayTextWidth("...")
                intMinWidthSoFar = 0
                For m = 0 To strItem.Length - 1
                    ' intMinWidthSoFar ends as the index of the last prefix that fits, and
                    ' Substring takes that many characters. If the first 10 characters fit, 9 are
                    ' shown before "...". If even one character does not fit, only "..." is shown.
                    If GetDisplayTextWidth(strItem.Substring(0, m + 1)) > Me.Width Then
                        Exit For
                    End If
                    intMinWidthSoFar = m
                Next
                ' Every row gets a fresh GUID string, so rows with repeated item text still differ
                ' in that argument.
                mlbxItems.AddRow2(strItem, strItem.Substring(0, intMinWidthSoFar) + "...", System.Guid.NewGuid.ToString, "", False)
            Else
                mlbxItems.AddRow(strItem, System.Guid.NewGuid.ToString, "", False)
            End If
        Next

        ' Add list to second panel, and add second panel to dropdown "picker".
        '   This creates the visual effect of the list "sliding out" from under the selector.
        mpnlDropDownContainer.Controls.Add(mlbxItems)
        Me.Controls.Add(mpnlDropDownContainer)

        AddHandler mlbxItems.ItemSelected, AddressOf mlbxItems_ItemSelected
        mlbxItems.Focus()
        ' Set last, since every close path and HandleMaybeClickAway check this flag.
        mblnIsDropped = True
    End Sub

    Private Sub mlbxItems_ItemSelected(s As Object, eargs As EventArgs)
        ' The sender of ItemSelected must be a MetroStyleListItem, or this cast throws.
        SelectItem(CType(s, MetroStyleListItem).Value)
    End Sub

    Private Function GetDisplayTextWidth(ByVal displayText As String) As Integer
        Dim sizeTextLabel As New SizeF()

        ' Null or empty text measures 0 without creating a Graphics object.
        If Not String.IsNullOrEmpty(displayText) Then
            ' All widths, including those of list rows, are measured in the selector label's font.
            Using g As Graphics = lblSelectedText.CreateGraphics
                sizeTextLabel = g.MeasureString(displayText, lblSelectedText.Font)
                Return CInt(sizeTextLabel.Width)
            End Using
        End If
        Return 0
    End Function

    Private Sub RefreshDisplaySelectedText()
        Dim intTextWidth As Integer, intMinWidthSoFar As Integer, m As Integer

        If Not String.IsNullOrEmpty(SelectedText) Then
            ' determine value to display on main selector
            If (GetDisplayTextWidth(SelectedText) < mintMaxSelectorWidth) Then
                ' No ellipsis needed
                Me.lblSelectedText.Text = SelectedText
            Else
                intTextWidth = GetDisplayTextWidth("...")
                ' The prefix budget is the maximum selector width less the width of "...". For
                ' example, with 120 and 15, prefixes up to 105 px are kept.
                intMinWidthSoFar = mintMaxSelectorWidth - intTextWidth
                intTextWidth = 0
                For m = 0 To SelectedText.Length - 1
                    If GetDisplayTextWidth(SelectedText.Substring(0, m + 1)) > intMinWidthSoFar Then
                        Exit For
                    End If
                    intTextWidth = m
                Next
                Me.lblSelectedText.Text = SelectedText.Substring(0, intTextWidth) + "..."
            End If
        Else
            Me.lblSelectedText.Text = ""
        End If
    End Sub

    Private Function SelectItem(text As String)
        ' When an item is selected from the dropdown list, set the selector value and close the drop-down.
        '   This is also raising the SelectionChanged event for parent.
        '   Thus, when using the setter for this property, DO NOT cause the SelectionChanged event in caller,
        '   since the event would cause an event storm (and stack overflow).
        '   This xItems_ItemSelected event procedure is for user selection only.
        SelectedText = text
        ' The list is already closed by the SelectedText setter, and this call returns early.
        ' SelectedText is updated before the event, so handlers read the new value.
        UnDropDown()
        ' Raised with Nothing as the EventArgs, so handlers must not use e.
        RaiseEvent SelectionChanged(Me, Nothing)
        RefreshDisplaySelectedText()
    End Function

    Friend Sub HandleMaybeClickAway()
        If mblnIsDropped Then
            Dim location = PointToScreen(New Point(0, 0))   ' Get upper left corner screen coords of us
            Dim Mousepos = MousePosition
            ' Either coordinate outside the current, possibly dropped, bounds closes the list,
            ' with a 3 px inset on the right and bottom. Both checks may call UnDropDown, which is
            ' harmless because it returns early once closed.
            If Mousepos.X > location.X AndAlso Mousepos.X < location.X + Me.Width - 3 Then
                ' x is fine, do nothing
            Else
                UnDropDown()
            End If
            If Mousepos.Y > location.Y AndAlso Mousepos.Y < location.Y + Me.Height - 3 Then
                ' y is fine, do nothing
            Else
                UnDropDown()
            End If
        End If
    End Sub

    Private Sub UnDropDown()
        ' The guard makes repeated calls do nothing, so the size and Left are restored only once.
        If Not mblnIsDropped Then
            Return
        End If
        ' Remove large panel containing the list from this control so it is out of the way and inaccessible
        Me.Controls.Remove(mpnlDropDownContainer)
        ' Restore control's undropped height and width
        Me.Height = mintUndroppedHeight
        Me.Width = mintUndroppedWidth
        Me.Left += mintDroppedAddedWidth

        ' Restore control's undropped anchor
        pnlSelected.Anchor = mpanelanchor
        mblnIsDropped = False
    End Sub

    Private Sub pnlSelected_Click(sender As Object, e As EventArgs) Handles pnlSelected.Click
        If Not mblnIsDropped Then
            DropDown()
        Else
            UnDropDown()
        End If
    End Sub

    Private Sub lblSelectedText_Click(sender As Object, e As EventArgs) Handles lblSelectedText.Click
        If Not mblnIsDropped Then
            DropDown()
        Else
            UnDropDown()
        End If
    End Sub

    Private Sub lblSelectedText_MouseEnter(sender As Object, e As EventArgs) Handles lblSelectedText.MouseEnter
        ' The colours are captured on every enter and restored on leave.
        mclrOrigBackColor = lblSelectedText.BackColor
        mclrOrigTextColor = lblSelectedText.ForeColor
        pnlSelected.BackColor = mclrHoverColor
        lblSelectedText.BackColor = mclrHoverColor
        lblSelectedText.ForeColor = Color.White
    End Sub

    Private Sub lblSelectedText_MouseLeave(sender As Object, e As EventArgs) Handles lblSelectedText.MouseLeave
        pnlSelected.BackColor = mclrOrigBackColor
        lblSelectedText.BackColor = mclrOrigBackColor
        lblSelectedText.ForeColor = mclrOrigTextColor
    End Sub

    ''' <summary>
    ''' A click on this control's own surface, outside the selector and the list, closes the list.
    ''' </summary>
    Private Sub MetroStyleDropDownPicker_Click(sender As Object, e As EventArgs) Handles Me.Click
        UnDropDown()
    End Sub


    Public Sub RefreshForItems()
        Dim longSwitch As Boolean = False
        Dim newWidth As Integer
        Dim origWidth As Integer = Me.Width

        ' Determine if a short or wide Width is called for
        For Each item As String In Items
            ' If any item is wider than 70 px, the selector uses 120 px, otherwise 70 px.
            If Me.GetDisplayTextWidth(item) > mintMinSelectorWidth Then
                longSwitch = True
                Exit For
            End If
        Next

        ' Switch between short or wide Width, depending on current displayed text items
        If longSwitch Then
            newWidth = mintMaxSelectorWidth
        Else
            newWidth = mintMinSelectorWidth
        End If

        Me.Width = newWidth
        ' Notice that changing width also changes left x coordinate also, since the only supported
        '   constraint in RD Controls is left and top, and this control is anchored at the right,
        '   so that it does NOT move when the rate tree is resized.
        Me.Left += origWidth - newWidth

    End Sub

    Public Sub RefreshForResize()
        mintDROPDOWNPART_ADDITIONAL_WIDTH = GetContainerWidth() - Me.Width - 20  ' - 70 gave me too much slop, leaving the vertical scrollbar still poking into the margin a bit
    End Sub


End Class
