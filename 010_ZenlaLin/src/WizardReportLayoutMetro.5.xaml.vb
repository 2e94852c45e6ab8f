' Drives the report-layout wizard's grouping and panel behaviour: it checks or unchecks the toggle
' buttons inside the data list box's item templates, collapses or expands the drag-dock panels in
' a host, colours panels by group marker, and opens the animated selection overlay. Each toggle
' button is reached by walking its ListBoxItem's visual tree to the ContentPresenter and looking
' up the template part named "tbThis", and state changes go through ClickToggleButton. The
' group-select methods use IsGroupItem to match fields to a group, clear ddcHost when it holds
' only spacer panels, and refresh an open GroupingCenterMetro. LoadGroupMarkers fills
' gLstGroupMarkers and gLstGroupMarkersIndex, which ApplyGroupingColour reads, so it must run
' first. OpenSelectionPanel stores the selection type in gridSelect.Tag, and daOpacity_Completed
' reads and clears it when the fade-in finishes.
Imports ZenlaLin.Evdavia.Engines
Imports System.Windows
Imports System.Windows.Controls
Imports Evdavia.Toolkit.WPF.Metro.Controls
Imports System.Windows.Input
Imports Evdavia.Toolkit.WPF.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports Evdavia.Toolkit.WPF.Common
Imports WpfUi.Common
Imports ZenlaLin.Evdavia.Integration
Imports Evdavia.Toolkit.WPF.Extensions

Partial Public Class WizardReportLayoutMetro
    Inherits System.Windows.Controls.UserControl


#Region "Grouping Center Functions"
    ''' <summary>
    ''' Checks every item's toggle button that is not yet checked and passes each one to
    ''' ClickToggleButton so the change is processed like a user click. Items with no generated
    ''' container, such as virtualized items off screen, are skipped.
    ''' </summary>
    Private Sub GroupingSelectAll()
        'loads Grouping Center and selects all
        Windows.Input.Mouse.SetCursor(Windows.Input.Cursors.Wait)

        For Each LBitem As Object In Me.GetListBox("").Items

            ' ContainerFromItem gives Nothing when no container exists for the item, which the
            ' check below guards.
            Dim li = CType(Me.GetListBox("").ItemContainerGenerator.ContainerFromItem(LBitem), ListBoxItem)

            'Support listbox Items template when ItemsTemplate is used
            If Not IsNothing(li) Then
                Dim dataTemplate As DataTemplate = li.ContentTemplate
                ' The item's first visual child is taken to be a Border whose Child is the
                ' ContentPresenter hosting the data template; FindName needs that presenter to
                ' resolve "tbThis" inside the template.
                Dim cntpBorder = DirectCast(VisualTreeHelper.GetChild(li, 0), Border)
                Dim cntpMain As ContentPresenter = cntpBorder.Child
                Dim tbThis = CType(dataTemplate.FindName("tbThis", cntpMain), Primitives.ToggleButton)
                ' IsChecked is nullable, and "<> True" also matches the indeterminate (Nothing)
                ' state, so those buttons are checked too.
                If tbThis.IsChecked <> True Then
                    tbThis.IsChecked = True
                    ' The state is set before ClickToggleButton is called, so that method sees the
                    ' new checked value.
                    ClickToggleButton(tbThis, "")
                End If
            End If
        Next
        Windows.Input.Mouse.SetCursor(Windows.Input.Cursors.Arrow)


    End Sub

    ''' <summary>
    ''' Unchecks only the buttons that are currently True and applies each change through
    ''' ClickToggleButton; unchecked and indeterminate buttons are left as they are.
    ''' </summary>
    Private Sub GroupingDeselectAll()
        Windows.Input.Mouse.SetCursor(Windows.Input.Cursors.Wait)
        For Each LBitem As Object In Me.GetListBox("").Items

            Dim li = CType(Me.GetListBox("").ItemContainerGenerator.ContainerFromItem(LBitem), ListBoxItem)

            'Support listbox Items template when ItemsTemplate is used
            If Not IsNothing(li) Then
                Dim dataTemplate As DataTemplate = li.ContentTemplate
                Dim cntpBorder = DirectCast(VisualTreeHelper.GetChild(li, 0), Border)
                Dim cntpMain As ContentPresenter = cntpBorder.Child
                Dim tbThis = CType(dataTemplate.FindName("tbThis", cntpMain), Primitives.ToggleButton)
                ' "= True" is False for Nothing, so an indeterminate button is not touched.
                If tbThis.IsChecked = True Then
                    tbThis.IsChecked = False
                    ClickToggleButton(tbThis, "")
                End If
            End If
        Next
        Windows.Input.Mouse.SetCursor(Windows.Input.Cursors.Arrow)
    End Sub


    ''' <summary>
    ''' Checks or unchecks every toggle button, as Checked says, whose field IsGroupItem places in
    ''' the group named by Content. It then tidies the measure-column host and refreshes the
    ''' grouping centre.
    ''' </summary>
    Private Sub GroupingGroupSelect(ByVal Content As String, ByVal Checked As Boolean)
        'groups into Grouping Center
        Windows.Input.Mouse.SetCursor(Windows.Input.Cursors.Wait)
        For Each LBitem As Object In Me.GetListBox("").Items

            Dim li = CType(Me.GetListBox("").ItemContainerGenerator.ContainerFromItem(LBitem), ListBoxItem)

            'Support listbox Items template when ItemsTemplate is used
            If Not IsNothing(li) Then
                Dim dataTemplate As DataTemplate = li.ContentTemplate
                Dim cntpBorder = DirectCast(VisualTreeHelper.GetChild(li, 0), Border)
                Dim cntpMain As ContentPresenter = cntpBorder.Child
                Dim tbThis = CType(dataTemplate.FindName("tbThis", cntpMain), Primitives.ToggleButton)

                ' The button's Content is the field name and its ContentTwo value holds the group
                ' id; both go to IsGroupItem with the requested group.
                Dim Field As String = tbThis.Content

                '----- assign the Group Id
                Dim Group As String = ToggleButtonExtra.GetContentTwo(tbThis)

                ' This method does not read strGroupLevel after the call; GroupingMultiGroupSelect
                ' is the one that uses the level.
                Dim strGroupLevel As String = ""
                If IsGroupItem(Content, Field, Group, strGroupLevel) Then
                    'only click it if not already clicked
                    If Checked = True Then
                        If tbThis.IsChecked <> True Then
                            tbThis.IsChecked = True
                            ClickToggleButton(tbThis, "")
                        End If
                    Else
                        If tbThis.IsChecked = True Then
                            tbThis.IsChecked = False
                            ClickToggleButton(tbThis, "")
                        End If
                    End If
                End If
            End If
        Next

        ' boolAddSpacer becomes True as soon as any ddcHost child is not a spacer panel. It stays
        ' False when the host is empty or holds only spacers.
        Dim boolAddSpacer As Boolean = False


        ' The loop variable is typed dragPanel, so each child of ddcHost is cast to that type.
        For Each objChild As dragPanel In Me.ddcHost.Children
            'first look for an existing spacer
            Dim boolIsSpacer As Boolean = objChild.Name.Contains("ddPanelSp___Spacer")
            If Not boolIsSpacer Then
                boolAddSpacer = True
                Exit For
            End If
        Next

        ' When only spacers or nothing remain, the whole host is cleared through the clear-all
        ' button handler. For example, a host holding only spacer panels is emptied, while a host
        ' holding one data column and some spacers is left unchanged.
        If Not boolAddSpacer Then
            btnClearAllMeasureColumns_Click(Me, New RoutedEventArgs)
        End If


        'if the group by center is loaded then refresh the selection
        If Not borderGrouping.Child Is Nothing AndAlso TypeOf borderGrouping.Child Is GroupingCenterMetro Then
            ' RefreshSelections receives lstDataItems so the grouping centre can match the toggle
            ' states just changed.
            CType(borderGrouping.Child, GroupingCenterMetro).RefreshSelections(lstDataItems)
        End If
        Windows.Input.Mouse.SetCursor(Windows.Input.Cursors.Arrow)
    End Sub


    ''' <summary>
    ''' Handles several groups at once, in order of group level. For each level from 1 to 12 it
    ''' walks the requested group names and toggles at most one matching item per name, the item
    ''' whose level converts to that number. When checking, it appends a spacer to ddcHost after
    ''' each level. For example, with Content = {"A","B"}, level 1 toggles A's level-1 item and then
    ''' B's level-1 item and adds a spacer, and level 2 does the same.
    ''' </summary>
    Private Sub GroupingMultiGroupSelect(ByVal Content As List(Of String), ByVal Checked As Boolean)

        'groups into Grouping Center
        Windows.Input.Mouse.SetCursor(Windows.Input.Cursors.Wait)

        ' Only levels 1 through 12 are tried, so an item whose level falls outside that range is
        ' never toggled here.
        For idx As Int32 = 1 To 12

            For Each strItem As String In Content

                For Each LBitem As Object In Me.GetListBox("").Items

                    ' GetToggleButton returns Nothing when the item has no generated container or
                    ' its template has no visual children yet, so those items are skipped.
                    Dim tbThis As Primitives.ToggleButton = GetToggleButton(LBitem, "")

                    If Not IsNothing(tbThis) Then

                        Dim Field As String = tbThis.Content
                        '----- assign the Group Id
                        Dim Group As String = ToggleButtonExtra.GetContentTwo(tbThis)

                        Dim strGroupLevel As String = ""
                        ' AndAlso runs the CInt level comparison only for items that IsGroupItem
                        ' accepts, using the strGroupLevel value left after that call. After a
                        ' match the inner loop exits, so each name toggles at most one item per
                        ' level.
                        If IsGroupItem(strItem, Field, Group, strGroupLevel) AndAlso (CInt(strGroupLevel) = idx) Then

                            'only click it if not already clicked
                            If Checked = True Then
                                If tbThis.IsChecked <> True Then
                                    tbThis.IsChecked = True
                                    ClickToggleButton(tbThis, "")
                                End If
                            Else
                                If tbThis.IsChecked = True Then
                                    tbThis.IsChecked = False
                                    ClickToggleButton(tbThis, "")
                                End If
                            End If

                            'move to the next thing
                            Exit For
                        End If
                    End If
                Next
            Next

            'add spacer here
            If Checked Then
                ' This runs once per level whether or not any item matched, so a checking call
                ' appends twelve spacers. If nothing matched, only spacers remain, and the check
                ' below then clears the host.
                AddSpacerPanelNew(ddcHost, "DataColumn", GetResValue("SPACER_WIZARDREPORTLAYOUT", "Spacer"))
            End If

        Next

        ' This is the same spacer-only check as in GroupingGroupSelect.
        Dim boolAddSpacer As Boolean = False
        For Each objChild As dragPanel In Me.ddcHost.Children
            'first look for an existing spacer
            Dim boolIsSpacer As Boolean = objChild.Name.Contains("ddPanelSp___Spacer")
            If Not boolIsSpacer Then
                boolAddSpacer = True
                Exit For
            End If
        Next

        If Not boolAddSpacer Then
            btnClearAllMeasureColumns_Click(Me, New RoutedEventArgs)
        End If

        'if the group by center is loaded then refresh the selection
        If Not borderGrouping.Child Is Nothing AndAlso TypeOf borderGrouping.Child Is GroupingCenterMetro Then
            CType(borderGrouping.Child, GroupingCenterMetro).RefreshSelections(lstDataItems)
        End If
        Windows.Input.Mouse.SetCursor(Windows.Input.Cursors.Arrow)
    End Sub
#End Region

#Region "Helper Methods"

    ''' <summary>
    ''' Finds the "tbThis" toggle button inside the generated container for source, in the list box
    ''' that GetListBox picks by Tag. It returns Nothing when no container exists or the container
    ''' has no visual children yet, and callers must handle that.
    ''' </summary>
    Private Function GetToggleButton(ByVal source As Object, Optional ByVal Tag As String = "") As Primitives.ToggleButton

        Dim li = CType(Me.GetListBox(Tag).ItemContainerGenerator.ContainerFromItem(source), ListBoxItem)

        Dim tbThis As Primitives.ToggleButton = Nothing

        'Support listbox Items template when ItemsTemplate is used
        If Not IsNothing(li) Then
            Dim dataTemplate As DataTemplate = li.ContentTemplate
            ' Checking the child count first keeps GetChild from being asked for index 0 on a
            ' container whose template has not been applied.
            Dim cntpBorderChildren As Int32 = VisualTreeHelper.GetChildrenCount(li)
            If cntpBorderChildren > 0 Then
                Dim cntpBorder As Border = DirectCast(VisualTreeHelper.GetChild(li, 0), Border)
                Dim cntpMain As ContentPresenter = cntpBorder.Child
                tbThis = CType(dataTemplate.FindName("tbThis", cntpMain), Primitives.ToggleButton)
            End If
        End If
        Return tbThis
    End Function


    ''' <summary>
    ''' Does the same lookup as the Tag overload, but in a list box the caller passes directly; the
    ''' ByRef parameter is only read.
    ''' </summary>
    Private Function GetToggleButton(ByVal source As Object, ByRef ListBox As ListBox) As Primitives.ToggleButton

        Dim li = CType(ListBox.ItemContainerGenerator.ContainerFromItem(source), ListBoxItem)

        Dim tbThis As Primitives.ToggleButton = Nothing

        'Support listbox Items template when ItemsTemplate is used
        If Not IsNothing(li) Then
            Dim dataTemplate As DataTemplate = li.ContentTemplate
            If VisualTreeHelper.GetChildrenCount(li) > 0 Then
                Dim cntpBorder As Border = DirectCast(VisualTreeHelper.GetChild(li, 0), Border)
                Dim cntpMain As ContentPresenter = cntpBorder.Child
                tbThis = CType(dataTemplate.FindName("tbThis", cntpMain), Primitives.ToggleButton)
            End If
        End If
        Return tbThis
    End Function

#End Region

    Private Sub btnToggleCollapsed_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnToggleCollapsed.Click

    End Sub

    Private Sub btnToggleCollapsedText_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnToggleCollapsedText.Click

    End Sub


    Private Sub btnToggleCollapsedRows_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnToggleCollapsedRows.Click

    End Sub



    Private Sub ResetToggles()

    End Sub

    ''' <summary>
    ''' Switches every panel in Host between a collapsed layout and a normal layout, then resizes
    ''' Host to match. With switch = True, panels get small fixed sizes, collapsed styles and the
    ''' collapsed margin. With False, heights, widths, styles and margins are restored by each
    ''' panel's Tag. Vertical selects the row layout (90×22 panels, host height scaled) instead of
    ''' the column layout (20-wide panels, host width scaled).
    ''' </summary>
    Private Sub ToggleCollapsed(ByRef Host As Blacklight.Wpf.Controls.DragDockPanelHostCustom,
                                ByVal [switch] As Boolean,
                                Optional Vertical As Boolean = False)

        ' Host.Tag records the state: "X" when collapsed and empty when expanded.
        Host.Tag = IIf([switch], "X", "")

        For Each ddp As Blacklight.Wpf.Controls.DragDockPanel In Host.Children

            ' Spacers are recognised by name rather than by Tag, and they get their own styles.
            Dim boolIsSpacer As Boolean = ddp.Name.Contains("ddPanelSp___Spacer")

            If [switch] Then
                'collapse
                If Vertical Then
                    ddp.Width = 90
                    ddp.Height = 22
                Else
                    ddp.Width = 20
                    ddp.Height = dblCollapsedColumnPanelHeight
                End If

                If boolIsSpacer Then
                    'spacer styles
                    If Vertical Then
                        ddp.Style = Resources("DragDockPanelStyleColumnsCollapsedRowsSpacer")
                    Else
                        ddp.Style = Resources("DragDockPanelStyleColumnsCollapsedSpacer")
                    End If

                Else
                    'non spacer styles
                    Select Case CStr(ddp.Tag)
                        ' A panel whose Tag matches none of these cases keeps its current style.
                        Case "DataColumn", "LeftColumn"
                            'reg column
                            ddp.Style = Resources("DragDockPanelStyleColumnsCollapsed")
                        Case "CalcColumn"
                            'custom column
                            ddp.Style = Resources("DragDockPanelStyleColumnsCollapsedCustom")
                        Case "RowGroup"
                            ddp.Style = Resources("DragDockPanelStyleColumnsCollapsedRows")
                        Case "RowGroupCustom"
                            ddp.Style = Resources("DragDockPanelStyleColumnsCollapsedCustomRows")
                    End Select
                End If

                ' The collapsed margin is applied to every panel, spacers included.
                ddp.Margin = thkCollapsedPanelMargin
            Else
                'unpanel
                ddp.Height = dblColumnPanelHeight

                ' When expanding, the width depends only on Tag: column kinds become 20 wide, and
                ' row kinds become 90×22, which overrides the height set just above. Other tags
                ' keep their width.
                Select Case CStr(ddp.Tag)
                    Case "DataColumn", "CalcColumn"
                        'Width
                        ddp.Width = 20
                    Case "LeftColumn"
                        'Width
                        ddp.Width = 20
                    Case "RowGroup", "RowGroupCustom"
                        'Width
                        ddp.Width = 90
                        ddp.Height = 22
                End Select

                If boolIsSpacer Then
                    'spacer styles
                    ddp.Style = Resources("DragDockPanelStyleSpacerTile")
                Else
                    'non spacer styles
                    Select Case CStr(ddp.Tag)
                        Case "DataColumn", "RowGroup", "LeftColumn"
                            'reg column
                            ddp.Style = Resources("DragDockPanelStyleColumns")
                        Case "CalcColumn", "RowGroupCustom"
                            'custom column
                            ddp.Style = Resources("DragDockPanelStyleCalcColumns")
                    End Select
                End If

                ' A panel whose Tag matches neither case keeps the margin it already had.
                Select Case CStr(ddp.Tag)
                    Case "RowGroup", "RowGroupCustom"
                        ddp.Margin = thkRowPanelMargin
                    Case "DataColumn", "CalcColumn", "LeftColumn"
                        ddp.Margin = thkColumnPanelMargin
                End Select
            End If
        Next

        'Resize the panel parent if collapsed
        If Vertical Then
            ' The host size is scaled rather than set, so collapsing and expanding undo each other
            ' only when they are called alternately. For example, a height of 240 becomes 100 and
            ' then 240 again, and a width of 560 becomes 200 and then 560 again.
            If [switch] Then
                'Vertical short and narrow
                Host.Height = Host.Height / 2.4
            Else
                'back again
                Host.Height = Host.Height * 2.4
            End If
        Else
            If [switch] Then
                'narrow, not so short
                Host.Width = Host.Width / 2.8
            Else
                'back again
                Host.Width = Host.Width * 2.8
            End If
        End If
        ' UpdateLayout forces an immediate measure and arrange, so the new sizes are in effect
        ' when the method returns.
        Host.UpdateLayout()
    End Sub

    Private Sub btnToggleCollapsedAll_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnToggleCollapsedAll.Click


    End Sub

#Region "Helper Methods"

    ''' <summary>
    ''' Rebuilds the group-marker lists from DataSource.DataColumns. gLstGroupMarkersIndex ends up
    ''' holding 0 to Count-1, one position for each marker, in the same order as gLstGroupMarkers.
    ''' </summary>
    Private Sub LoadGroupMarkers()
        gLstGroupMarkers = New List(Of String)
        gLstGroupMarkersIndex = New List(Of Int32)
        For Each ddColName In DataSource.DataColumns
            'there is no point doing a replace
            'because we need to know which position the marker was in.
            Dim strMarker As String = ddColName.Name
            ' This is true only when the name ends in "12". The marker is the name without those
            ' two characters, so "Region12" gives "Region". Names shorter than two characters do
            ' not match.
            If strMarker.EndsWith("12") Then
                Dim StrMarkerShort As String = strMarker.Substring(0, strMarker.Length - 2)
                gLstGroupMarkers.Add(StrMarkerShort)
            ElseIf strMarker.Contains("_12_") Then
                ' A name containing "_12_" has every occurrence removed, so "Area_12_Code" gives
                ' the marker "AreaCode".
                Dim StrMarkerShort As String = strMarker.Replace("_12_", "")
                gLstGroupMarkers.Add(StrMarkerShort)
            End If
        Next

        For idx As Int32 = 0 To gLstGroupMarkers.Count - 1
            gLstGroupMarkersIndex.Add(idx)
        Next
    End Sub

    ''' <summary>
    ''' Picks a panel style from TBContent. The first marker that leaves a numeric string, after the
    ''' marker and all underscores are removed, sets the colour by its position. The style name is
    ''' "DragDockPanelStyleColumnsCollapsed" plus that colour. For example, "Region_3" with the
    ''' marker "Region" at position 2 leaves "3" and gives "DragDockPanelStyleColumnsCollapsedRed".
    ''' With no match, or a position of 6 or more, the colour stays empty and the plain collapsed
    ''' style is used.
    ''' </summary>
    Private Sub ApplyGroupingColour(ByVal TBContent As String, ByRef DDPanel As Blacklight.Wpf.Controls.DragDockPanel)
        Dim strStyle As String = "DragDockPanelStyleColumnsCollapsed"
        Dim strColour As String = ""

        'now check if it is a group Item
        Dim boolIsGroupItem As Boolean = False
        For idx As Int32 = 0 To gLstGroupMarkers.Count - 1
            Dim strMarker As String = gLstGroupMarkers(idx)
            Dim strGrpMarker As String = TBContent.Replace(strMarker, "")
            strGrpMarker = strGrpMarker.Replace("_", "")
            If IsNumeric(strGrpMarker) Then
                'we need to find the marker in the list of Grouping markers
                Select Case gLstGroupMarkersIndex(idx)
                    Case 0
                        strColour = "Green"
                    Case 1
                        strColour = "Yellow"
                    Case 2
                        strColour = "Red"
                    Case 3
                        strColour = "Purple"
                    Case 4
                        strColour = "Turq"
                    Case 5
                        strColour = "Orange"
                    Case 6
                        strColour = ""
                End Select

                If strColour = "" Then
                    boolIsGroupItem = False
                Else
                    boolIsGroupItem = True
                End If

                Exit For
            End If
        Next

        DDPanel.Style = Resources(strStyle & strColour)

    End Sub

#End Region

    ''' <summary>
    ''' ClearChildren empties the measure-column host. GroupingGroupSelect and
    ''' GroupingMultiGroupSelect also call this handler directly to drop spacer-only content.
    ''' </summary>
    Private Sub btnClearAllMeasureColumns_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnClearAllMeasureColumns.Click
        Me.Cursor = Cursors.Wait
        Me.ddcHost.ClearChildren()
        Me.Cursor = Cursors.Arrow
    End Sub

    Private Sub btnClearAllRowsColumns_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnClearAllRowsColumns.Click
        Me.Cursor = Cursors.Wait
        Me.ddcvHostRows.ClearChildren()
        Me.Cursor = Cursors.Arrow
    End Sub

#Region "Accordion / TreeView clicks"


    ''' <summary>
    ''' Shows the selection overlay for selectionType. Row sets are first refreshed from the active
    ''' workbook, and if row sets are requested but none exist, a message is shown and nothing
    ''' opens. PSetter and SetButton are kept in rectBlocker.Tag and canvasTopButtons.Tag so the
    ''' code that handles the pick can find them.
    ''' </summary>
    Private Sub OpenSelectionPanel(ByVal selectionType As WizardReportLayoutMetro.gridSelect_SelectionTypes,
                                   ByRef PSetter As Object,
                                   Optional ByRef SetButton As Button = Nothing)

        'single select grid
        DataSource.RefreshRowSets(Globals.ThisAddIn.Application.ActiveWorkbook)

        'data issue?
        Dim sIntCount As Int16 = CInt(DataSource.RowSets.Count)
        ' The empty check applies only to the RowSets type; other selection types open even when
        ' there are no row sets.
        If selectionType = gridSelect_SelectionTypes.RowSets And sIntCount = 0 Then
            ShowMessage(GetResValue("ZENLALIN_REPORTLAYOUT_NOROWSETS",
                                    "No RowSets listed. Please go to RowSets and add new row sets."), "")
            Exit Sub
        End If

        'Prepare the blocker
        Me.gridSelect.IsHitTestVisible = True
        Me.rectBlocker.Tag = PSetter
        Me.rectBlocker.Visibility = Visibility.Visible

        'always choose field if spacer
        Me.borderHeading.Tag = "X"

        'hide buttons
        btnClearAllRowsColumns.IsHitTestVisible = False
        ' These buttons stop taking clicks while the overlay is open.
        btnAddSpacerRows.IsHitTestVisible = False

        'hide side canvas and set the tag
        Me.canvasTopButtons.Tag = SetButton
        Me.canvasTopButtons.IsEnabled = False

        'Start opening it up
        Dim dbl As New DoubleAnimation(1, TimeSpan.FromMilliseconds(300))
        ' A new animation is built on each call, with the completion handler attached, so each
        ' opening runs daOpacity_Completed once after the 300 ms fade to full opacity.
        AddHandler dbl.Completed, AddressOf Me.daOpacity_Completed

        'pass-in selection type in the tag
        Me.gridSelect.Tag = selectionType

        ' gridSelect.Tag is set before the animation starts because the completion handler reads
        ' it to choose the list to show.
        Me.gridSelect.BeginAnimation(UIElement.OpacityProperty, dbl)

    End Sub

    ''' <summary>
    ''' When the fade-in completes, it sets the heading text, then shows the list that matches the
    ''' selection type in gridSelect.Tag and scrolls it to the top. If the tag does not hold a
    ''' usable selection type, it shows the data-items list instead. The tag is cleared afterwards,
    ''' so a later completion with no new type also uses that fallback.
    ''' </summary>
    Private Sub daOpacity_Completed(ByVal sender As Object, e As EventArgs)
        ' CBool runs before the TypeOf test; a Nothing tag converts to False and leads to the
        ' data-items fallback.
        If CBool(Me.gridSelect.Tag) AndAlso TypeOf Me.gridSelect.Tag Is gridSelect_SelectionTypes Then
            'Prepare the SelectFrom for next time
            Select Case CType(gridSelect.Tag, gridSelect_SelectionTypes)
                Case gridSelect_SelectionTypes.RowSets
                    txtSelectField1.Text = GetResValue("ZENLALIN_SELECT_A_ROWSET", "Select a Row Set")

                    Me.lstRowSetsSelect.Visibility = Visibility.Visible
                    ' FindVisualChild locates the list's ScrollViewer so the list opens at its
                    ' first item.
                    FindVisualChild(Of ScrollViewer)(lstRowSetsSelect).ScrollToTop()
                Case gridSelect_SelectionTypes.GroupByFields
                    txtSelectField1.Text = GetResValue("ZENLALIN_WIZARDREPORTLAYOUTMETRO_SELECT_GROUPBY_FIELD",
                                                       "Select a Group By Field")
                    Me.lstHorizontalGroupByItemsSelect.Visibility = Visibility.Visible
                    FindVisualChild(Of ScrollViewer)(lstHorizontalGroupByItemsSelect).ScrollToTop()
                Case gridSelect_SelectionTypes.OthersMaybeTheseAreColumns
                    txtSelectField1.Text = GetResValue("ZENLALIN_WIZARDREPORTLAYOUT_SELECT_A_FIELD",
                                                       "Select a field")
                    Me.lstDataItemsSelect.Visibility = Visibility.Visible
                    FindVisualChild(Of ScrollViewer)(lstDataItemsSelect).ScrollToTop()
            End Select
        Else
            Me.lstDataItemsSelect.Visibility = Visibility.Visible
            FindVisualChild(Of ScrollViewer)(lstDataItemsSelect).ScrollToTop()
        End If

        Me.gridSelect.Tag = Nothing

    End Sub

#End Region
End Class
