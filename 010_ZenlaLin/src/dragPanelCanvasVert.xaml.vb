' Shows dragPanelHoriz panels stacked vertically on the canvasDD canvas inside the svCanvas scroll
' viewer. Users reorder them by dragging, highlight one by clicking and remove one by
' right-clicking. Each panel's place is its 1-based PositionIndex attached property, which
' numberChildren rewrites from the child order after every insert or removal; the layout routines
' turn it into a target Top. The canvas attached properties SelectedChild (the panel being
' dragged) and SpecialSelectedChild (the highlighted panel) are the state the mouse handlers
' share. A drag starts at a left press on a panel, moves through canvas MouseMove and panel
' MouseEnter swaps, and ends at release or mouse leave.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation

Partial Public Class dragPanelCanvasVert
    ''' <summary>
    ''' Gap in pixels above the first panel and between neighbouring panels; every target Top and
    ''' the canvas height include it once per slot.
    ''' </summary>
    Private Const SPACE_HEIGHT As Double = 4
    ''' <summary>
    ''' Raised only by the right-click removal path, after the panel has left the canvas; the
    ''' RemovePanel overloads do not raise it.
    ''' </summary>
    Public Event PanelRemoved(ByRef Panel As dragPanelHoriz)
    ''' <summary>
    ''' Raised by ClearChildren before the children are cleared, so handlers can still read the
    ''' collection.
    ''' </summary>
    Public Event RemoveAllPanels()
    Private _MetroMode As Boolean

    ''' <summary>
    ''' Read only when AddDragPanel creates a panel, so a change affects panels added afterwards,
    ''' not existing ones.
    ''' </summary>
    Public Property MetroMode As Boolean
        Get
            Return _MetroMode
        End Get
        Set(value As Boolean)
            _MetroMode = value
        End Set
    End Property

#Region "CTOR"
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        MetroMode = False
    End Sub
    ''' <summary>
    ''' Each handler is removed before it is added, so a repeated Loaded event does not attach the
    ''' same handler twice and run it twice per mouse event.
    ''' </summary>
    Private Sub dragPanelCanvasVert_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        RemoveHandler svCanvas.MouseMove, AddressOf svCanvas_MouseMove
        RemoveHandler canvasDD.MouseMove, AddressOf canvasDD_MouseMove
        RemoveHandler canvasDD.MouseLeftButtonUp, AddressOf canvasDD_MouseLeftButtonUp
        RemoveHandler canvasDD.MouseLeave, AddressOf canvasDD_MouseLeave
        AddHandler svCanvas.MouseMove, AddressOf svCanvas_MouseMove
        AddHandler canvasDD.MouseMove, AddressOf canvasDD_MouseMove
        AddHandler canvasDD.MouseLeftButtonUp, AddressOf canvasDD_MouseLeftButtonUp
        AddHandler canvasDD.MouseLeave, AddressOf canvasDD_MouseLeave

    End Sub

#End Region

#Region "HELPERS"

#Region "ANIMATION"
    ''' <summary>
    ''' Writes 1-based PositionIndex values matching the current child order, e.g. children [A, B,
    ''' C] get 1, 2, 3. Layout and drag swaps read this index, so it must run after any insert or
    ''' removal and before positioning.
    ''' </summary>
    Private Sub numberChildren()
        Dim i As Integer
        For i = 0 To canvasDD.Children.Count - 1
            If TypeOf canvasDD.Children(i) Is dragPanelHoriz Then AttachedProperties.SetPositionIndex(canvasDD.Children(i), i + 1)
        Next
    End Sub
    ''' <summary>
    ''' Lays out every panel except the one being dragged, by its PositionIndex, and sizes the
    ''' canvas to fit them with a 150 pixel minimum, which is also the height of an empty canvas.
    ''' </summary>
    Private Sub positionChildren(Optional ByRef PositionChild As dragPanelHoriz = Nothing, Optional ByVal NoAnimation As Boolean = False)
        Dim animDuration As TimeSpan = TimeSpan.FromSeconds(0.3)
        Dim animationH As DoubleAnimation, animationV As DoubleAnimation
        Dim desiredTOP As Double, childWidth As Double, onscreenHeight As Double
        Dim posIndex As Integer
        If canvasDD.Children.Count > 0 Then
            ' The row height is read from the first child and applied to every slot; childWidth
            ' holds that Height.
            childWidth = (CType(canvasDD.Children(0), dragPanelHoriz)).Height
            ' n panels need n rows plus n+1 gaps; e.g. 5 panels of height 24 give 120 + 24 = 144,
            ' raised to 150 below.
            onscreenHeight = childWidth * canvasDD.Children.Count + SPACE_HEIGHT * (canvasDD.Children.Count + 1)
            If onscreenHeight < 150 Then onscreenHeight = 150
            canvasDD.Height = onscreenHeight
            desiredTOP = 0
            posIndex = -1
            For Each child As dragPanelHoriz In canvasDD.Children
                If child IsNot AttachedProperties.GetSelectedChild(canvasDD) Then
                    posIndex = AttachedProperties.GetPositionIndex(child)
                    ' Slot formula Top = height*(index-1) + gap*index, so with height 24 the third
                    ' panel sits at 48 + 12 = 60.
                    desiredTOP = childWidth * (posIndex - 1) + SPACE_HEIGHT * posIndex

                    If child Is PositionChild Then
                        ' Scrolls so the panel's top edge lands at the middle of the viewport;
                        ' e.g. Top 300 in a 200 pixel tall viewer scrolls to offset 200.
                        svCanvas.ScrollToVerticalOffset(desiredTOP - svCanvas.ActualHeight / 2)
                    End If
                    ' The target is stored so a later left press can pin the panel at its slot
                    ' before its animation is cleared.
                    AttachedProperties.SetDesiredPosition(child, New Point(5, desiredTOP))
                    If NoAnimation Then
                        Canvas.SetLeft(child, 5)
                        Canvas.SetTop(child, desiredTOP)


                    Else
                        ' Both axes animate over 0.3 seconds from the current value to the slot;
                        ' Left is always 5.
                        animationH = New DoubleAnimation(5, animDuration)
                        animationV = New DoubleAnimation(desiredTOP, animDuration)
                        child.BeginAnimation(Canvas.LeftProperty, animationH)
                        child.BeginAnimation(Canvas.TopProperty, animationV)

                    End If
                End If
            Next

        Else
            canvasDD.Height = 150
        End If

    End Sub
    ''' <summary>
    ''' Places a newly inserted panel: if it is last, only it moves; otherwise it and every panel
    ''' below it move to their slots. Needs at least one child, since the row height comes from
    ''' Children(0), and PositionIndex values already renumbered.
    ''' </summary>
    Private Sub positionChild(ByRef PositionChild As dragPanelHoriz, Optional ByVal NoAnimation As Boolean = False, Optional ByVal ScrollIntoView As Boolean = False)
        Dim animDuration As TimeSpan = TimeSpan.FromSeconds(0.3)
        Dim animationH As DoubleAnimation, animationV As DoubleAnimation
        Dim desiredTOP As Double, childWidth As Double, onscreenHeight As Double
        Dim posIndex As Integer
        Dim i As Integer
        childWidth = (CType(canvasDD.Children(0), dragPanelHoriz)).Height
        onscreenHeight = childWidth * canvasDD.Children.Count + SPACE_HEIGHT * (canvasDD.Children.Count + 1)
        If onscreenHeight < 150 Then onscreenHeight = 150
        canvasDD.Height = onscreenHeight
        desiredTOP = 0
        posIndex = -1
        posIndex = AttachedProperties.GetPositionIndex(PositionChild)
        ' An appended panel changes no other panel's slot.
        If posIndex = canvasDD.Children.Count Then
            desiredTOP = childWidth * (posIndex - 1) + SPACE_HEIGHT * posIndex
            If ScrollIntoView Then
                svCanvas.ScrollToVerticalOffset(desiredTOP - svCanvas.ActualHeight / 2)
            End If
            AttachedProperties.SetDesiredPosition(PositionChild, New Point(5, desiredTOP))
            If NoAnimation Then
                Canvas.SetLeft(PositionChild, 5)
                Canvas.SetTop(PositionChild, desiredTOP)

            Else
                animationH = New DoubleAnimation(5, animDuration)
                animationV = New DoubleAnimation(desiredTOP, animDuration)
                PositionChild.BeginAnimation(Canvas.LeftProperty, animationH)
                PositionChild.BeginAnimation(Canvas.TopProperty, animationV)
            End If
        Else
            ' Inserting at position k shifts positions k to n down by one, so the loop walks those
            ' positions and reads each panel at child index i - 1.
            For i = posIndex To canvasDD.Children.Count
                desiredTOP = childWidth * (i - 1) + SPACE_HEIGHT * i
                Dim child As dragPanelHoriz
                child = canvasDD.Children(i - 1)
                If ScrollIntoView AndAlso child Is PositionChild Then
                    svCanvas.ScrollToVerticalOffset(desiredTOP - svCanvas.ActualHeight / 2)
                End If
                AttachedProperties.SetDesiredPosition(child, New Point(5, desiredTOP))
                If NoAnimation Then
                    Canvas.SetLeft(child, 5)
                    Canvas.SetTop(child, desiredTOP)
                Else
                    animationH = New DoubleAnimation(5, animDuration)
                    animationV = New DoubleAnimation(desiredTOP, animDuration)
                    child.BeginAnimation(Canvas.LeftProperty, animationH)
                    child.BeginAnimation(Canvas.TopProperty, animationV)
                End If
            Next

        End If

    End Sub
    ''' <summary>
    ''' Animates only positions StartIndex to EndIndex inclusive, walking upward when EndIndex is
    ''' smaller, and leaves the dragged panel alone so it keeps following the pointer. The canvas is
    ''' not resized, since swaps keep the panel count.
    ''' </summary>
    Private Sub positionChildren(ByVal StartIndex As Integer, ByVal EndIndex As Integer)

        Dim animDuration As TimeSpan = TimeSpan.FromSeconds(0.3)
        Dim animationH As DoubleAnimation, animationV As DoubleAnimation
        Dim desiredTOP As Double, childWidth As Double
        Dim posIndex As Integer
        Dim i As Integer
        childWidth = CType(canvasDD.Children(0), dragPanelHoriz).Height
        desiredTOP = 0
        posIndex = -1
        Dim addition As Integer = 1
        ' E.g. StartIndex 5 and EndIndex 2 give Step -1, visiting 5, 4, 3, 2; with Step 1 that
        ' loop would not run at all.
        If EndIndex < StartIndex Then addition = -1
        For i = StartIndex To EndIndex Step addition
            desiredTOP = childWidth * (i - 1) + SPACE_HEIGHT * i
            Dim child As dragPanelHoriz
            child = canvasDD.Children(i - 1)
            If child IsNot AttachedProperties.GetSelectedChild(canvasDD) Then
                AttachedProperties.SetDesiredPosition(child, New Point(5, desiredTOP))


                animationH = New DoubleAnimation(5, animDuration)
                animationV = New DoubleAnimation(desiredTOP, animDuration)
                child.BeginAnimation(Canvas.LeftProperty, animationH)
                child.BeginAnimation(Canvas.TopProperty, animationV)
            End If
        Next

    End Sub

#End Region

#End Region

#Region "MOUSE EVENTS"
    ''' <summary>
    ''' A left press both toggles the highlight and arms a drag; canvasDD_MouseMove drops the
    ''' highlight again once a real drag starts.
    ''' </summary>
    Private Sub dpChild_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim currentChild As dragPanelHoriz = CType(sender, dragPanelHoriz)
        ' Nothing highlighted selects this panel, pressing the highlighted panel unhighlights it,
        ' and pressing another panel moves the highlight here.
        If AttachedProperties.GetSpecialSelectedChild(canvasDD) Is Nothing Then
            currentChild.PanelSelected = True
            AttachedProperties.SetSpecialSelectedChild(canvasDD, currentChild)
        ElseIf AttachedProperties.GetSpecialSelectedChild(canvasDD) Is currentChild Then
            ClearSpecialSelection()
        Else
            ClearSpecialSelection()
            currentChild.PanelSelected = True
            AttachedProperties.SetSpecialSelectedChild(canvasDD, currentChild)
        End If

        '' get the old desired position
        Dim oldPosition As Point = AttachedProperties.GetDesiredPosition(currentChild)
        '' set the mouse offset
        AttachedProperties.SetMouseOffset(currentChild, e.MouseDevice.GetPosition(currentChild))
        '' set the canvas left/top
        Canvas.SetLeft(currentChild, oldPosition.X)
        ' Left and Top are set to the stored slot before the animations are removed below;
        ' removing an animation falls back to these base values, so the panel stays put instead of
        ' jumping to an older base value.
        Canvas.SetTop(currentChild, oldPosition.Y)
        '' set the z-index
        Panel.SetZIndex(currentChild, 1)
        '' disable hit testing on the child
        currentChild.IsHitTestVisible = False
        '' set the currently selected child in the canvas to the child that was clicked
        AttachedProperties.SetSelectedChild(canvasDD, CType(sender, UIElement))
        '' capture the mouse and keep events going to the canvas
        Mouse.Capture(canvasDD, CaptureMode.SubTree)
        '' kill animation on the canvas children
        currentChild.BeginAnimation(Canvas.LeftProperty, Nothing)
        currentChild.BeginAnimation(Canvas.TopProperty, Nothing)

    End Sub
    ''' <summary>
    ''' With hit testing off on the dragged panel, MouseEnter fires on the panel beneath the
    ''' pointer; that tells the drag which slot it is over, and the dragged panel is moved into that
    ''' slot.
    ''' </summary>
    Private Sub dpChild_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        If AttachedProperties.GetSelectedChild(canvasDD) IsNot Nothing Then

            Dim selectedChild As dragPanelHoriz = CType(AttachedProperties.GetSelectedChild(canvasDD), dragPanelHoriz)

            Dim currentChild As dragPanelHoriz = CType(sender, dragPanelHoriz)
            '' make sure we've got the correct child
            If currentChild IsNot selectedChild Then
                ' points to the index of the selected child
                Dim selectedChildPositionIndex As Integer = AttachedProperties.GetPositionIndex(selectedChild)
                ' points to the index of the current child
                Dim newPositionIndex As Integer = AttachedProperties.GetPositionIndex(currentChild)

                Dim child1 As UIElement

                Dim child2 As UIElement
                Dim i As Integer
                ' The dragged panel moves one adjacent swap at a time; e.g. from position 2 to 5
                ' it swaps with 3, 4 and 5, leaving the panels formerly at 3 to 5 one slot higher.
                ' Each swap leaves it at child index i, which the next pass reads as Children(i -
                ' 1).
                If selectedChildPositionIndex < newPositionIndex Then
                    For i = selectedChildPositionIndex To newPositionIndex - 1
                        child1 = canvasDD.Children(i - 1)
                        child2 = canvasDD.Children(i)
                        SwapChildren(child1, child2, i, i + 1)
                    Next
                Else

                    ' Moving up, e.g. from 5 to 2, it swaps with the panel just above at 4, 3 and
                    ' 2; Children(i - 2) is that panel.
                    For i = selectedChildPositionIndex To newPositionIndex + 1 Step -1
                        child1 = canvasDD.Children(i - 1)
                        child2 = canvasDD.Children(i - 2)
                        SwapChildren(child1, child2, i, i - 1)
                    Next
                End If
                ' Only slots between the old and new position changed, so only those are
                ' re-animated.
                positionChildren(selectedChildPositionIndex, newPositionIndex)
            End If
        End If


    End Sub
    ''' <summary>
    ''' Exchanges two panels in the child collection and in PositionIndex. With the adjacent
    ''' positions the callers pass, e.g. [A, B], A at 1: removing A and inserting it at index 1
    ''' gives [B, A]; removing B and inserting it at index 0 keeps [B, A], so A ends at 2 and B at
    ''' 1.
    ''' </summary>
    Private Sub SwapChildren(ByRef child1 As UIElement, ByRef child2 As UIElement, ByVal child1Index As Integer, ByVal child2Index As Integer)
        '' remove child1
        canvasDD.Children.Remove(child1)

        '' insert child1 at child2's position
        canvasDD.Children.Insert(child2Index - 1, child1)

        '' remove child2
        canvasDD.Children.Remove(child2)

        '' insert child2 at child1's position
        canvasDD.Children.Insert(child1Index - 1, child2)

        '' set child1's index
        AttachedProperties.SetPositionIndex(child1, child2Index)

        '' set child2's index
        AttachedProperties.SetPositionIndex(child2, child1Index)
    End Sub
    ''' <summary>
    ''' Clears the highlight first if it is on this panel, so SpecialSelectedChild does not refer to
    ''' a panel off the canvas, then renumbers and closes the gap.
    ''' </summary>
    Private Sub dpChild_MouseRightButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        Dim currentChild As dragPanelHoriz = CType(sender, dragPanelHoriz)
        If AttachedProperties.GetSpecialSelectedChild(canvasDD) Is currentChild Then ClearSpecialSelection()
        canvasDD.Children.Remove(currentChild)
        RaiseEvent PanelRemoved(currentChild)
        currentChild = Nothing
        numberChildren()
        positionChildren()
    End Sub

    ''' <summary>
    ''' Ends a drag and snaps the dropped panel to its slot. SelectedChild is cleared before
    ''' positioning because positionChildren skips whatever panel is stored there. The event
    ''' argument is never read, which lets canvasDD_MouseLeave pass Nothing.
    ''' </summary>
    Private Sub canvasDD_MouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        '' make sure we've got a selected child in our canvas
        If AttachedProperties.GetSelectedChild(canvasDD) Is Nothing Then
            '' do nothing
            Return
        End If

        '' grab the selected child
        Dim selectedChild As dragPanelHoriz = CType(AttachedProperties.GetSelectedChild(canvasDD), dragPanelHoriz)
        '' set z-index back to 0
        Panel.SetZIndex(selectedChild, 0)
        '' enable hit testing on the child
        selectedChild.IsHitTestVisible = True
        '' free the selected child
        AttachedProperties.SetSelectedChild(canvasDD, Nothing)
        '' release the mouse capture
        canvasDD.ReleaseMouseCapture()

        '' position the child
        positionChildren(AttachedProperties.GetPositionIndex(selectedChild), AttachedProperties.GetPositionIndex(selectedChild))
    End Sub

    ''' <summary>
    ''' Moves the dragged panel so the grip point recorded at the press stays under the pointer.
    ''' </summary>
    Private Sub canvasDD_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)

        Try


            '' make sure we've got a child selected
            If (AttachedProperties.GetSelectedChild(canvasDD) Is Nothing) Then
                Return
            End If

            Dim selectedChild As dragPanelHoriz = CType(AttachedProperties.GetSelectedChild(canvasDD), dragPanelHoriz)
            '' get the current mouse position
            Dim currentPosition As Point = e.MouseDevice.GetPosition(canvasDD)
            Dim mouseOffset As Point = AttachedProperties.GetMouseOffset(selectedChild)
            Dim deltaX As Point = e.MouseDevice.GetPosition(selectedChild)
            Dim XOffset As Double
            Dim YOffset As Double
            ' Distance between where the pointer now is inside the panel and where it gripped it.
            XOffset = Math.Abs(mouseOffset.X - deltaX.X)
            YOffset = Math.Abs(mouseOffset.Y - deltaX.Y)

            '' didn't move far enough, don't start dragging
            If XOffset < 2 And YOffset < 2 Then
                Return
            End If

            '' we've selected a child and we've moved the mouse far enough...
            ClearSpecialSelection()

            '' animate the drag
            Dim desiredPositionTop As Double = currentPosition.Y - mouseOffset.Y

            Dim desiredPositionLeft As Double = currentPosition.X - mouseOffset.X

            ' Left changes only while the whole panel stays within the canvas width; Top is not
            ' bounded. E.g. pointer at (200, 150) in the canvas with grip (10, 8) gives Left 190
            ' and Top 142.
            If desiredPositionLeft >= 0 And desiredPositionLeft <= canvasDD.ActualWidth - selectedChild.ActualWidth Then

                Canvas.SetLeft(selectedChild, desiredPositionLeft)

            End If
            Canvas.SetTop(selectedChild, desiredPositionTop)
        Catch ex As Exception
            ' Any exception during a move goes to AppErrorHandler with its message, and that move
            ' is dropped.
            AppErrorHandler(ex.Message)

        End Try
    End Sub
    ''' <summary>
    ''' Leaving the canvas is handled as a release, ending any drag in progress.
    ''' </summary>
    Private Sub canvasDD_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs)
        canvasDD_MouseLeftButtonUp(sender, Nothing)
    End Sub
    ''' <summary>
    ''' During a drag, scrolls when the pointer is within 20 pixels of the viewer's top or bottom
    ''' edge: 2 pixels per mouse move, or 6 within 10 pixels. E.g. pointer at Y 5 with offset 40
    ''' scrolls to 34. Scrolling only continues while the pointer keeps moving.
    ''' </summary>
    Private Sub svCanvas_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
        If Not AttachedProperties.GetSelectedChild(canvasDD) Is Nothing Then
            Dim mousePosition As Point = e.MouseDevice.GetPosition(svCanvas)
            '' determine if we should be scrolling the canvas
            If mousePosition.Y < 20 AndAlso svCanvas.VerticalOffset > 0 Then
                '' slow scroll up
                svCanvas.ScrollToVerticalOffset(svCanvas.VerticalOffset - IIf(mousePosition.Y < 10, 6, 2))

            End If

            ' The ScrollableHeight check stops scrolling down at the end, as the VerticalOffset >
            ' 0 check does at the top.
            If mousePosition.Y > svCanvas.ActualHeight - 20 AndAlso svCanvas.VerticalOffset < svCanvas.ScrollableHeight Then
                '' slow scroll down
                svCanvas.ScrollToVerticalOffset(svCanvas.VerticalOffset + IIf(mousePosition.Y > svCanvas.ActualHeight - 10, 6, 2))

            End If
        End If


    End Sub

#End Region

#Region "METHODS"
    ''' <summary>
    ''' Unhighlights the highlighted panel and clears SpecialSelectedChild; does nothing when none
    ''' is set.
    ''' </summary>
    Private Sub ClearSpecialSelection()
        Dim currentChild As dragPanelHoriz = CType(AttachedProperties.GetSpecialSelectedChild(canvasDD), dragPanelHoriz)
        If currentChild IsNot Nothing Then
            currentChild.PanelSelected = False
            AttachedProperties.SetSpecialSelectedChild(canvasDD, Nothing)

        End If
    End Sub
    ''' <summary>
    ''' Builds a panel, wires its mouse handlers, inserts it above the highlighted panel or appends
    ''' it, then renumbers and slides it into place, scrolling it into view. The BorderBrush
    ''' argument is used only in MetroMode; otherwise the border is gray.
    ''' </summary>
    Public Sub AddDragPanel(ByVal Name As String, ByVal Text As String, ByVal Tooltip As String, ByVal Tag As String, ByRef BackgroundBrush As Brush, ByRef TextBrush As Brush, ByVal RawData As String, Optional ByVal NoAnimation As Boolean = False, Optional ByVal BorderBrush As Brush = Nothing)
        Dim newPanel As New dragPanelHoriz
        newPanel.Name = Name
        newPanel.Text = Text
        newPanel.RawData = RawData
        If MetroMode Then
            newPanel.MetroMode = True
            newPanel.Width = 115
            newPanel.Height = 30
            If BorderBrush Is Nothing Then
                newPanel.BorderBrush = New SolidColorBrush(Colors.Gray)
            Else
                newPanel.BorderBrush = BorderBrush

            End If

        Else
            newPanel.MetroMode = False
            newPanel.Width = 115
            newPanel.Height = 24


            newPanel.BorderBrush = New SolidColorBrush(Colors.Gray)
        End If

        newPanel.ToolTip = Tooltip
        newPanel.Tag = Tag
        newPanel.BackgroundColor = BackgroundBrush
        newPanel.TextColor = TextBrush
        '' set the canvas left/top
        Canvas.SetLeft(newPanel, 100)
        ' Starts 120 pixels above the visible top, so the animation in positionChild brings the
        ' panel in from above.
        Canvas.SetTop(newPanel, svCanvas.VerticalOffset - 120)
        '' set the z-index
        Panel.SetZIndex(newPanel, 0)
        '' add handlers
        AddHandler newPanel.MouseLeftButtonDown, AddressOf dpChild_MouseLeftButtonDown
        AddHandler newPanel.MouseEnter, AddressOf dpChild_MouseEnter
        AddHandler newPanel.MouseRightButtonDown, AddressOf dpChild_MouseRightButtonDown
        Dim SpecialSelectedChild As dragPanelHoriz = CType(AttachedProperties.GetSpecialSelectedChild(canvasDD), dragPanelHoriz)
        '' add to the children
        If Not SpecialSelectedChild Is Nothing Then
            ' The highlighted panel's child index is its PositionIndex - 1, so the new panel takes
            ' that slot and pushes the highlighted panel and those below down by one.
            canvasDD.Children.Insert(AttachedProperties.GetPositionIndex(SpecialSelectedChild) - 1, newPanel)
        Else
            canvasDD.Children.Add(newPanel)
        End If
        numberChildren()
        ' positionChild relies on the PositionIndex values numberChildren has just written.
        positionChild(newPanel, NoAnimation, True)
    End Sub
    ''' <summary>
    ''' Removes the first panel whose RawData equals the button's ToggleButtonExtra content-two
    ''' value, then closes the gap, raising no PanelRemoved event. If nothing matches, only
    ''' renumbering and layout run.
    ''' </summary>
    Public Sub RemovePanel(ByRef button As ToggleButton)
        Dim ButtonTag As String = ToggleButtonExtra.GetContentTwo(button)
        For Each item As dragPanelHoriz In canvasDD.Children
            If item.RawData = ButtonTag Then
                If AttachedProperties.GetSpecialSelectedChild(canvasDD) Is item Then ClearSpecialSelection()
                ' Exit For stops the enumeration right after the collection has changed.
                canvasDD.Children.Remove(item)
                Exit For
            End If
        Next
        numberChildren()
        positionChildren()
    End Sub
    ''' <summary>
    ''' Same as the button overload, matching on the panel Name instead.
    ''' </summary>
    Public Sub RemovePanel(ByVal Name As String)
        For Each item As dragPanelHoriz In canvasDD.Children
            If item.Name = Name Then
                If AttachedProperties.GetSpecialSelectedChild(canvasDD) Is item Then ClearSpecialSelection()
                canvasDD.Children.Remove(item)
                Exit For
            End If
        Next
        numberChildren()
        positionChildren()
    End Sub
    ' removes all children
    Public Sub ClearChildren()
        ' Clearing the highlight first keeps SpecialSelectedChild from referring to a removed
        ' panel; with no children, positionChildren only resets the canvas height to 150.
        ClearSpecialSelection()
        RaiseEvent RemoveAllPanels()
        canvasDD.Children.Clear()
        positionChildren()
    End Sub
    ''' <summary>
    ''' Returns the canvas's own collection, so changes made through it bypass numberChildren and
    ''' the layout routines.
    ''' </summary>
    Public ReadOnly Property Children As UIElementCollection
        Get
            Return canvasDD.Children
        End Get
    End Property
    Public Sub SetScrollViewerTemplate(ByRef ScrollTemplate As ControlTemplate)

        svCanvas.Template = ScrollTemplate


    End Sub

#End Region

End Class
