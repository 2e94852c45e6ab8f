' Shows a horizontal strip of same-height dragPanel tiles on canvasDD, hosted in the scroll viewer
' svCanvas. Users reorder tiles by dragging and remove them by right-clicking, and callers add or
' remove tiles in code. Each tile's 1-based PositionIndex attached property mirrors its slot in
' canvasDD.Children, and every layout routine computes X from that index. Drag state lives in
' attached properties on canvasDD: SelectedChild is the tile being dragged, and
' SpecialSelectedChild is the clicked tile, which also marks where new tiles are inserted. After
' Children changes, numberChildren must run before any positioning call, because positions are
' read from the indices.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Partial Public Class dragPanelCanvas

     ''' <summary>
     ''' Gap before each tile and after the last, also used as the fixed top offset of every tile.
     ''' </summary>
     Private Const SPACE_WIDTH As Double = 5

     ''' <summary>
     ''' Raised only by the right-click removal path, after the panel has already left Children; the
     ''' RemovePanel overloads do not raise it.
     ''' </summary>
     Public Event PanelRemoved(ByRef Panel As dragPanel)
     Public Event RemoveAllPanels()
     ''' <summary>
     ''' Read only when AddDragPanel creates a tile, so changing it does not resize tiles that
     ''' already exist.
     ''' </summary>
     Public Property MetroMode As Boolean
     Public Sub New()

          InitializeComponent()
          MetroMode = False
     End Sub

     ''' <summary>
     ''' Handlers are removed before being added so that a repeated Loaded event does not attach
     ''' them twice.
     ''' </summary>
     Private Sub dragPanelCanvas_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
          RemoveHandler svCanvas.MouseMove, AddressOf svCanvas_MouseMove
          RemoveHandler canvasDD.MouseMove, AddressOf canvasDD_MouseMove
          RemoveHandler canvasDD.MouseLeftButtonUp, AddressOf canvasDD_MouseLeftButtonUp
          RemoveHandler canvasDD.MouseLeave, AddressOf canvasDD_MouseLeave
          AddHandler svCanvas.MouseMove, AddressOf svCanvas_MouseMove
          AddHandler canvasDD.MouseMove, AddressOf canvasDD_MouseMove
          AddHandler canvasDD.MouseLeftButtonUp, AddressOf canvasDD_MouseLeftButtonUp
          AddHandler canvasDD.MouseLeave, AddressOf canvasDD_MouseLeave
     End Sub


#Region "Arrange Children"
     ''' <summary>
     ''' Indices are 1-based (child 0 gets 1); a non-dragPanel child is skipped but still uses up
     ''' its number.
     ''' </summary>
     Private Sub numberChildren()
          For i = 0 To canvasDD.Children.Count - 1
               If TypeOf canvasDD.Children(i) Is dragPanel Then _
                    AttachedProperties.SetPositionIndex(canvasDD.Children(i), i + 1)
          Next
     End Sub

     ''' <summary>
     ''' Lays out every tile except the one being dragged, from its PositionIndex. With width 24:
     ''' index 1 gives X = 0*24 + 5 = 5, and index 3 gives 2*24 + 15 = 63. When PositionChild is
     ''' given, the view scrolls to put that tile's left edge at the middle of the viewport.
     ''' </summary>
     Private Sub positionChildren(Optional ByRef PositionChild As dragPanel = Nothing, Optional ByVal NoAnimation As Boolean = False)

          Dim span As TimeSpan = System.TimeSpan.FromSeconds(0.3)
          Dim dblLeft, dblTop As System.Windows.Media.Animation.DoubleAnimation

          If (canvasDD.Children.Count > 0) Then
               ' The layout assumes all tiles share the first tile's width. With four tiles of 24
               ' the canvas is 96 + 25 = 121 wide, which is raised to the 150 minimum.
               Dim dblPanelWidth = CType(canvasDD.Children(0), dragPanel).Width
               Dim dblCanvasWidth = (dblPanelWidth * canvasDD.Children.Count) + (SPACE_WIDTH * (canvasDD.Children.Count + 1))
               If dblCanvasWidth < 150 Then
                    dblCanvasWidth = 150
               End If
               canvasDD.Width = dblCanvasWidth

               Dim dblH As Double = 0
               Dim PositionIndex As Integer = -1   'update position
               For Each dpChild As dragPanel In canvasDD.Children
                    ' The dragged tile is left alone so that no animation competes with the
                    ' mouse-driven position.
                    If dpChild IsNot AttachedProperties.GetSelectedChild(canvasDD) Then
                         PositionIndex = AttachedProperties.GetPositionIndex(dpChild)
                         dblH = (dblPanelWidth * (PositionIndex - 1)) + (SPACE_WIDTH * (PositionIndex))   'multiply by zero for first child

                         If dpChild Is PositionChild Then _
                              svCanvas.ScrollToHorizontalOffset(dblH - (svCanvas.ActualWidth / 2))

                         ' DesiredPosition records the resting slot so a mouse-down can snap a
                         ' tile there even while it is still animating.
                         AttachedProperties.SetDesiredPosition(dpChild, New Point(dblH, SPACE_WIDTH))
                         If NoAnimation = True Then
                              Canvas.SetLeft(dpChild, dblH)     'don't animate (instantly put it in place)
                              Canvas.SetTop(dpChild, SPACE_WIDTH)     'don't animate (instantly put it in place)
                         Else
                              'animate and put in place
                              dblLeft = New System.Windows.Media.Animation.DoubleAnimation(dblH, span)
                              dblTop = New System.Windows.Media.Animation.DoubleAnimation(SPACE_WIDTH, span)
                              dpChild.BeginAnimation(Canvas.LeftProperty, dblLeft)
                              dpChild.BeginAnimation(Canvas.TopProperty, dblTop)
                         End If
                    End If
               Next
          Else
               ' An empty strip keeps the same 150 minimum width.
               canvasDD.Width = 150
          End If
     End Sub

     ''' <summary>
     ''' Places a newly added tile. If it is last (PositionIndex equals Count), only that tile
     ''' moves. Otherwise it was inserted in front of others, so it and every tile after it are
     ''' animated one slot along. Example: a tile inserted at index 3 of 5 repositions indices 3, 4
     ''' and 5. Callers must renumber first.
     ''' </summary>
     Private Sub positionChild(ByRef PositionChild As dragPanel, Optional ByVal NoAnimation As Boolean = False, Optional ByVal ScrollIntoView As Boolean = False)

          Dim span As TimeSpan = System.TimeSpan.FromSeconds(0.3)
          Dim dblLeft, dblTop As System.Windows.Media.Animation.DoubleAnimation

          ' Safe to index 0 here because the callers invoke this right after adding a tile.
          Dim dblPanelWidth = CType(canvasDD.Children(0), dragPanel).Width
          Dim dblCanvasWidth = (dblPanelWidth * canvasDD.Children.Count) + (SPACE_WIDTH * (canvasDD.Children.Count + 1))
          If dblCanvasWidth < 150 Then
               dblCanvasWidth = 150
          End If
          canvasDD.Width = dblCanvasWidth

          Dim dblH As Double = 0
          Dim PositionIndex As Integer = -1   'update position
          PositionIndex = AttachedProperties.GetPositionIndex(PositionChild)  'the child that the cursor is hovering over
          If PositionIndex = canvasDD.Children.Count Then
               'only update the positions of the child that is being moved
               'this prevents race condition when the position is being animated
               dblH = (dblPanelWidth * (PositionIndex - 1)) + (SPACE_WIDTH * (PositionIndex))   'multiply by zero for first child

               If ScrollIntoView = True Then _
                   svCanvas.ScrollToHorizontalOffset(dblH - (svCanvas.ActualWidth / 2))

               AttachedProperties.SetDesiredPosition(PositionChild, New Point(dblH, SPACE_WIDTH))
               If NoAnimation = True Then
                    Canvas.SetLeft(PositionChild, dblH)     'don't animate (instantly put it in place)
                    Canvas.SetTop(PositionChild, SPACE_WIDTH)     'don't animate (instantly put it in place)
               Else
                    'animate and put in place
                    dblLeft = New System.Windows.Media.Animation.DoubleAnimation(dblH, span)
                    dblTop = New System.Windows.Media.Animation.DoubleAnimation(SPACE_WIDTH, span)
                    PositionChild.BeginAnimation(Canvas.LeftProperty, dblLeft)
                    PositionChild.BeginAnimation(Canvas.TopProperty, dblTop)
               End If
          Else
               ' The bound is inclusive and indices are 1-based, so Children(i - 1) reaches the
               ' last tile.
               For i = PositionIndex To canvasDD.Children.Count

                    dblH = (dblPanelWidth * (i - 1)) + (SPACE_WIDTH * (i))   'multiply by zero for first child
                    Dim dpChild As dragPanel = canvasDD.Children(i - 1)

                    If ScrollIntoView = True Then
                         If dpChild Is PositionChild Then _
                              svCanvas.ScrollToHorizontalOffset(dblH - (svCanvas.ActualWidth / 2))
                    End If

                    AttachedProperties.SetDesiredPosition(dpChild, New Point(dblH, SPACE_WIDTH))
                    If NoAnimation = True Then
                         Canvas.SetLeft(dpChild, dblH)     'don't animate (instantly put it in place)
                         Canvas.SetTop(dpChild, SPACE_WIDTH)     'don't animate (instantly put it in place)
                    Else
                         'animate and put in place
                         dblLeft = New System.Windows.Media.Animation.DoubleAnimation(dblH, span)
                         dblTop = New System.Windows.Media.Animation.DoubleAnimation(SPACE_WIDTH, span)
                         dpChild.BeginAnimation(Canvas.LeftProperty, dblLeft)
                         dpChild.BeginAnimation(Canvas.TopProperty, dblTop)
                    End If
               Next
          End If
     End Sub

     ''' <summary>
     ''' Re-animates only the slots between the two indices after a swap. Stepper lets the loop run
     ''' downward when a tile moves left, e.g. from 5 to 2 it visits 5, 4, 3 and 2. The dragged tile
     ''' is skipped because the mouse owns its position.
     ''' </summary>
     Private Sub positionChildren(ByVal StartIndex As Integer, ByVal EndIndex As Integer)

          Dim span As TimeSpan = System.TimeSpan.FromSeconds(0.3)
          Dim dblLeft, dblTop As System.Windows.Media.Animation.DoubleAnimation
          Dim dblPanelWidth = CType(canvasDD.Children(0), dragPanel).Width
          Dim dblH As Double = 0
          Dim PositionIndex As Integer = -1   'update position
          Dim Stepper As Integer = 1

          If EndIndex < StartIndex Then Stepper = -1

          For i = StartIndex To EndIndex Step Stepper

               dblH = (dblPanelWidth * (i - 1)) + (SPACE_WIDTH * (i))   'multiply by zero for first child
               Dim dpChild As dragPanel = canvasDD.Children(i - 1)

               If dpChild IsNot AttachedProperties.GetSelectedChild(canvasDD) Then
                    AttachedProperties.SetDesiredPosition(dpChild, New Point(dblH, SPACE_WIDTH))
                    'animate and put in place
                    dblLeft = New System.Windows.Media.Animation.DoubleAnimation(dblH, span)
                    dblTop = New System.Windows.Media.Animation.DoubleAnimation(SPACE_WIDTH, span)
                    dpChild.BeginAnimation(Canvas.LeftProperty, dblLeft)
                    dpChild.BeginAnimation(Canvas.TopProperty, dblTop)
               End If
          Next
     End Sub
#End Region

#Region "Interactions (Drag And Drop)"
     ''' <summary>
     ''' Does two jobs. It toggles the special selection: select when none is selected, clear when
     ''' the same tile is clicked again, and move the selection otherwise. It then starts a drag by
     ''' recording the grab offset, snapping the tile to its slot, lifting it above the others and
     ''' capturing the mouse.
     ''' </summary>
     Private Sub dpChild_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
          Dim dpChild As dragPanel = sender

          If AttachedProperties.GetSpecialSelectedChild(canvasDD) Is Nothing Then
               'no panel selected
               dpChild.PanelSelected = True
               AttachedProperties.SetSpecialSelectedChild(canvasDD, dpChild)
          ElseIf AttachedProperties.GetSpecialSelectedChild(canvasDD) Is dpChild Then
               '"close" special selection on itself
               ClearSpecialSelection()
          Else
               ClearSpecialSelection()

               'a panel is already selected
               dpChild.PanelSelected = True
               AttachedProperties.SetSpecialSelectedChild(canvasDD, dpChild)
          End If

          Dim DesiredPosition As Point = AttachedProperties.GetDesiredPosition(dpChild)
          ' The offset is in the tile's own coordinates, so while dragging the grab point can be
          ' kept under the cursor.
          AttachedProperties.SetMouseOffset(dpChild, e.MouseDevice.GetPosition(dpChild))   'offset of the mouse cursor (from where it got the item)
          Canvas.SetLeft(dpChild, DesiredPosition.X)   'so that it stays in place when we change the parent from svCanvas to canvasDD
          Canvas.SetTop(dpChild, DesiredPosition.Y)   'so that it stays in place when we change the parent from svCanvas to canvasDD
          ' ZIndex 1 draws the dragged tile over its neighbours; mouse-up sets it back to 0.
          Panel.SetZIndex(dpChild, 1)
          ' With hit testing off, the tile under the cursor gets MouseEnter instead of the dragged
          ' tile, and that event drives reordering.
          dpChild.IsHitTestVisible = False
          AttachedProperties.SetSelectedChild(canvasDD, sender)
          ' SubTree capture keeps move and up events going to canvasDD while still letting its
          ' child tiles receive MouseEnter.
          Mouse.Capture(canvasDD, CaptureMode.SubTree)
          ' A running animation overrides local values, so clearing both animations is what makes
          ' the SetLeft/SetTop calls above take effect.
          dpChild.BeginAnimation(Canvas.LeftProperty, Nothing)    'stop the animation
          dpChild.BeginAnimation(Canvas.TopProperty, Nothing)    'stop the animation
     End Sub

     ''' <summary>
     ''' While a tile is dragged over another, the dragged tile is moved by adjacent swaps until it
     ''' takes the target's slot. Example: from 2 to 4 it swaps (2,3) and then (3,4); the old tiles
     ''' 3 and 4 end at 2 and 3. positionChildren(2, 4) then animates those neighbours.
     ''' </summary>
     Private Sub dpChild_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
          If AttachedProperties.GetSelectedChild(canvasDD) IsNot Nothing Then
               Dim dpSelectedChild As dragPanel = AttachedProperties.GetSelectedChild(canvasDD)
               Dim dpTarget As dragPanel = sender
               If dpTarget IsNot dpSelectedChild Then
                    Dim oldIndex As Integer = AttachedProperties.GetPositionIndex(dpSelectedChild)
                    Dim newIndex As Integer = AttachedProperties.GetPositionIndex(dpTarget)

                    Dim control1, Control2 As UIElement
                    If oldIndex < newIndex Then
                         For i = oldIndex To newIndex - 1 Step 1
                              ' After each swap the dragged tile sits at slot i + 1, so Children(i
                              ' - 1) is always the dragged tile at the start of each step.
                              control1 = canvasDD.Children(i - 1)
                              Control2 = canvasDD.Children(i)
                              SwapChildren(control1, Control2, i, i + 1)
                         Next
                    Else
                         ' Mirrors the upward loop: the dragged tile swaps with the tile just
                         ' before it until it reaches newIndex.
                         For i = oldIndex To newIndex + 1 Step -1
                              control1 = canvasDD.Children(i - 1)
                              Control2 = canvasDD.Children(i - 2)
                              SwapChildren(control1, Control2, i, i - 1)
                         Next
                    End If
                    positionChildren(oldIndex, newIndex)
               End If
          End If
          Exit Sub
     End Sub

     ''' <summary>
     ''' Swaps two adjacent children, given their 1-based slots. Trace [A,B,C,D] swapping B(2) and
     ''' C(3): removing B and inserting it at 2 gives [A,C,B,D]; removing C and inserting it at 1
     ''' leaves [A,C,B,D]. The indices are then exchanged to match.
     ''' </summary>
     Private Sub SwapChildren(ByRef child1 As UIElement, ByRef child2 As UIElement, ByVal child1Index As Integer, ByVal child2Index As Integer)

          canvasDD.Children.Remove(child1)
          canvasDD.Children.Insert(child2Index - 1, child1)
          canvasDD.Children.Remove(child2)
          canvasDD.Children.Insert(child1Index - 1, child2)

          AttachedProperties.SetPositionIndex(child1, child2Index)
          AttachedProperties.SetPositionIndex(child2, child1Index)
     End Sub

     ''' <summary>
     ''' Right-click removes the tile at once. The special selection is cleared first so it does not
     ''' keep pointing at a removed tile. The remaining tiles are then renumbered and slide into the
     ''' gap.
     ''' </summary>
     Private Sub dpChild_MouseRightButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
          Dim dpChild As dragPanel = sender

          If AttachedProperties.GetSpecialSelectedChild(canvasDD) Is dpChild Then
               ClearSpecialSelection()
          End If
          canvasDD.Children.Remove(dpChild)

          RaiseEvent PanelRemoved(dpChild)

          dpChild = Nothing

          numberChildren()
          positionChildren()
     End Sub

     ''' <summary>
     ''' Ends a drag. It restores the z-order and hit testing, clears SelectedChild, releases
     ''' capture, then animates only the dropped tile from where the mouse left it into its slot.
     ''' </summary>
     Private Sub canvasDD_MouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
          If AttachedProperties.GetSelectedChild(canvasDD) IsNot Nothing Then
               Dim selectedChild As dragPanel = AttachedProperties.GetSelectedChild(canvasDD)
               Panel.SetZIndex(selectedChild, 0)
               selectedChild.IsHitTestVisible = True
               AttachedProperties.SetSelectedChild(canvasDD, Nothing)
               canvasDD.ReleaseMouseCapture()
               ' Passing the same index twice makes a one-slot range, so only the dropped tile
               ' moves.
               positionChildren(AttachedProperties.GetPositionIndex(selectedChild), AttachedProperties.GetPositionIndex(selectedChild))
          End If
     End Sub

     ''' <summary>
     ''' Finds the tile under dpChild by hit testing canvasDD at 1-pixel steps along dpChild's top
     ''' edge, stopping at the first hit that is not the bare canvas. The visual that was hit is
     ''' then mapped up to its owning dragPanel.
     ''' </summary>
     Private Function GetPanelUnderChild(ByRef dpChild As dragPanel) As dragPanel

          Dim panelresult As dragPanel = Nothing
          Dim hitResult As System.Windows.Media.HitTestResult = Nothing
          ' The bound is inclusive, so a tile 24 wide is sampled at 25 points.
          For i = 0 To dpChild.Width
               hitResult = System.Windows.Media.VisualTreeHelper.HitTest(canvasDD, New Point(Canvas.GetLeft(dpChild) + i, Canvas.GetTop(dpChild)))
               If hitResult IsNot Nothing Then
                    If hitResult.VisualHit IsNot canvasDD Then Exit For
               End If
          Next
          ' If no step hit anything but the canvas, hitResult holds the last sample, and
          ' IsDragPanelChild decides whether it counts.
          If hitResult IsNot Nothing AndAlso hitResult.VisualHit IsNot Nothing Then
               If IsDragPanelChild(hitResult.VisualHit) Then
                    panelresult = GetDragPanel(hitResult.VisualHit)
               End If
          End If
          Return panelresult
     End Function

     ''' <summary>
     ''' Walks up to 10 Parent levels looking for a type name containing "dragPanel". Because
     ''' "dragPanelCanvas" also contains that text, reaching the host itself is reset to mean "not
     ''' inside a tile".
     ''' </summary>
     Private Function IsDragPanelChild(ByRef Control As UIElement) As Boolean
          Dim ControlAbove As UIElement = Control
          For i = 1 To 10
               ControlAbove = CType(ControlAbove, FrameworkElement).Parent
               If ControlAbove.GetType.ToString.Contains("dragPanel") Then
                    If ControlAbove.GetType.ToString().Contains("dragPanelCanvas") Then
                         ControlAbove = Control
                    End If
                    Exit For
               End If
          Next
          If ControlAbove Is Control Then
               Return False
          Else
               Return True
          End If
     End Function

     ''' <summary>
     ''' Same upward walk, returning the first ancestor whose type name contains "dragPanel". It is
     ''' called only after IsDragPanelChild returned True.
     ''' </summary>
     Private Function GetDragPanel(ByRef ChildControl As UIElement) As dragPanel
          Dim ControlAbove As UIElement = ChildControl
          For i = 1 To 10
               ControlAbove = CType(ControlAbove, FrameworkElement).Parent
               If ControlAbove.GetType.ToString.Contains("dragPanel") Then
                    Exit For
               End If
          Next
          Return ControlAbove
     End Function

     ''' <summary>
     ''' Moves the dragged tile so the grab point stays under the cursor. Example: offset (10,40)
     ''' and cursor at (200,50) on the canvas give Left 190 and Top 10. Left is unbounded; Top
     ''' changes only while the tile still fits vertically inside canvasDD.
     ''' </summary>
     Private Sub canvasDD_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
          Try

               If AttachedProperties.GetSelectedChild(canvasDD) IsNot Nothing Then
                    Dim selectedChild As dragPanel = AttachedProperties.GetSelectedChild(canvasDD)
                    Dim offset As Point = AttachedProperties.GetMouseOffset(selectedChild)
                    Dim posCanvasDD As Point = e.MouseDevice.GetPosition(canvasDD)
                    Dim posChild As Point = e.MouseDevice.GetPosition(selectedChild)
                    ' Measured in the tile's own coordinates, so this is the distance the pointer
                    ' has moved since the tile was last placed under it.
                    Dim dX As Double = Math.Abs(offset.X - posChild.X)
                    Dim dY As Double = Math.Abs(offset.Y - posChild.Y)
                    ' The 2-pixel threshold keeps a plain click from counting as a drag, so a
                    ' click leaves the special selection in place.
                    If dX >= 2 Or dY >= 2 Then
                         ClearSpecialSelection()

                         Dim newTop As Double = posCanvasDD.Y - offset.Y
                         Dim newLeft As Double = posCanvasDD.X - offset.X
                         If newTop >= 0 And newTop <= canvasDD.ActualHeight - selectedChild.ActualHeight Then Canvas.SetTop(selectedChild, newTop)
                         Canvas.SetLeft(selectedChild, newLeft)
                    End If
               End If
          Catch ex As Exception
               ' Errors are passed to the shared error handler and not rethrown, so one bad move
               ' event does not end the drag.
               modCommon.AppErrorHandler(ex.Message)
          End Try
     End Sub

     ''' <summary>
     ''' Leaving the canvas drops the tile in its current slot; Nothing is passed because the up
     ''' handler never reads its event args.
     ''' </summary>
     Private Sub canvasDD_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
          canvasDD_MouseLeftButtonUp(sender, Nothing)
     End Sub

     ''' <summary>
     ''' Auto-scrolls while dragging near an edge: by 2 within 20 pixels of the edge and by 6 within
     ''' 10. Example: in a 400-wide viewport, X = 395 is past 390, so each move scrolls right by 6
     ''' until ScrollableWidth is reached.
     ''' </summary>
     Private Sub svCanvas_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
          If AttachedProperties.GetSelectedChild(canvasDD) IsNot Nothing Then
               Dim posCanvasDD As Point = e.MouseDevice.GetPosition(svCanvas)
               If posCanvasDD.X < 20 AndAlso svCanvas.HorizontalOffset > 0 Then
                    svCanvas.ScrollToHorizontalOffset(svCanvas.HorizontalOffset - IIf(posCanvasDD.X < 10, 6, 2))
               End If

               If posCanvasDD.X > (svCanvas.ActualWidth - 20) AndAlso ((svCanvas.HorizontalOffset < svCanvas.ScrollableWidth)) Then
                    svCanvas.ScrollToHorizontalOffset(svCanvas.HorizontalOffset + IIf(posCanvasDD.X > (svCanvas.ActualWidth - 10), 6, 2))
               End If
          End If
     End Sub

     ''' <summary>
     ''' Does nothing when no tile is specially selected, so callers can call it unconditionally.
     ''' </summary>
     Private Sub ClearSpecialSelection()
          Dim dpChild As dragPanel = AttachedProperties.GetSpecialSelectedChild(canvasDD)
          If dpChild IsNot Nothing Then
               dpChild.PanelSelected = False
               AttachedProperties.SetSpecialSelectedChild(canvasDD, Nothing)
          End If
     End Sub
#End Region

#Region "Append/Remove Children"
     ''' <summary>
     ''' Builds and inserts a new tile. MetroMode sizes it 28 wide and keeps the given border brush,
     ''' or falls back to gray; otherwise it is 24 wide with a gray border. Height is 95 in both
     ''' modes. The tile is wired to the drag handlers, renumbered, and slid into place with the
     ''' view scrolled to it.
     ''' </summary>
     Public Sub AddDragPanel(ByVal Name As String, ByVal Text As String, ByVal Tooltip As String, ByVal Tag As String, ByRef BackgroundBrush As System.Windows.Media.Brush, ByRef TextBrush As System.Windows.Media.Brush, ByVal RawData As String, Optional ByVal NoAnimation As Boolean = False, Optional ByVal BorderBrush As System.Windows.Media.Brush = Nothing)

          Dim dpChild As New dragPanel
          dpChild.Name = Name
          dpChild.Text = Text
          dpChild.RawData = RawData

          If MetroMode = True Then
               dpChild.MetroMode = True
               dpChild.Width = 28
               dpChild.Height = 95

               If BorderBrush Is Nothing Then
                    dpChild.BorderBrush = New SolidColorBrush(Colors.Gray)
               Else
                    dpChild.BorderBrush = BorderBrush
               End If
          Else
               dpChild.MetroMode = False
               dpChild.Width = 24
               dpChild.Height = 95
               dpChild.BorderBrush = New SolidColorBrush(Colors.Gray)

          End If

          dpChild.ToolTip = Tooltip
          dpChild.Tag = Tag
          dpChild.BackgroundColor = BackgroundBrush
          dpChild.TextColor = TextBrush

          ' The tile starts 120 to the left of the visible area and 100 down, so the animation
          ' slides it in from off to the side; NoAnimation snaps it into place instead.
          Canvas.SetLeft(dpChild, svCanvas.HorizontalOffset - 120)
          Canvas.SetTop(dpChild, 100)
          Panel.SetZIndex(dpChild, 0)

          AddHandler dpChild.MouseLeftButtonDown, AddressOf dpChild_MouseLeftButtonDown
          AddHandler dpChild.MouseEnter, AddressOf dpChild_MouseEnter
          AddHandler dpChild.MouseRightButtonDown, AddressOf dpChild_MouseRightButtonDown

          Dim dpSpecial As dragPanel = AttachedProperties.GetSpecialSelectedChild(canvasDD)
          If dpSpecial IsNot Nothing Then
               ' Inserting at the special tile's zero-based slot puts the new tile in front of it.
               ' Example: special at 3 means insert at 2; after renumbering the new tile is 3 and
               ' the special tile is 4.
               canvasDD.Children.Insert(AttachedProperties.GetPositionIndex(dpSpecial) - 1, dpChild)
          Else
               canvasDD.Children.Add(dpChild)
          End If

          ' Must come before positionChild, which reads the new tile's PositionIndex.
          numberChildren()
          positionChild(dpChild, NoAnimation, True)
     End Sub


     ''' <summary>
     ''' Removes the first tile whose RawData equals the button's ContentTwo value. Unlike
     ''' right-click removal, it does not raise PanelRemoved. Renumbering and layout run even when
     ''' nothing matched.
     ''' </summary>
     Public Sub RemovePanel(ByRef button As System.Windows.Controls.Primitives.ToggleButton)
          Dim ContentTwo As String = ToggleButtonExtra.GetContentTwo(button)
          For Each dpChild As dragPanel In canvasDD.Children
               If dpChild.RawData = ContentTwo Then
                    If AttachedProperties.GetSpecialSelectedChild(canvasDD) Is dpChild Then
                         ClearSpecialSelection()
                    End If
                    canvasDD.Children.Remove(dpChild)
                    Exit For
               End If
          Next

          numberChildren()
          positionChildren()
     End Sub

     ''' <summary>
     ''' Same as the other overload, but matches on the tile's Name.
     ''' </summary>
     Public Sub RemovePanel(ByVal Name As String)
          For Each dpChild As dragPanel In canvasDD.Children
               If dpChild.Name = Name Then
                    If AttachedProperties.GetSpecialSelectedChild(canvasDD) Is dpChild Then
                         ClearSpecialSelection()
                    End If
                    canvasDD.Children.Remove(dpChild)
                    Exit For
               End If
          Next

          numberChildren()
          positionChildren()
     End Sub


     ''' <summary>
     ''' RemoveAllPanels is raised before Clear, so handlers can still see the tiles in Children.
     ''' Layout then runs on an empty set and resets the width to 150.
     ''' </summary>
     Public Sub ClearChildren()
          ClearSpecialSelection()
          RaiseEvent RemoveAllPanels()
          canvasDD.Children.Clear()
          positionChildren()
     End Sub

     ''' <summary>
     ''' The live collection: tiles added through it get no mouse handlers and no PositionIndex
     ''' unless numbered later.
     ''' </summary>
     Public ReadOnly Property Children As UIElementCollection
          Get
               Return canvasDD.Children
          End Get
     End Property

     ''' <summary>
     ''' Replaces the whole scroll viewer template.
     ''' </summary>
     Public Sub SetScrollViewerTemplate(ByRef ScrollTemplate As ControlTemplate)
          svCanvas.Template = ScrollTemplate
     End Sub
#End Region

End Class
