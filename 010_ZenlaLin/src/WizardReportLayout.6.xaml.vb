' Lays out report panels in drag-dock hosts and lets the user pick data items for the page field,
' filter, segments and row groupings. ToggleCollapsed restyles and resizes the panels of a host.
' LoadGroupMarkers builds marker lists from the data column names, and ApplyGroupingColour reads
' them to colour a panel. OpenSelectionPanel fades in a picker and keeps its target in
' rectBlocker.Tag, its calling button in canvasTopButtons.Tag and an open flag in
' borderHeading.Tag. ToggleButtonSelect_Click then calls CloseSelectionPanel to read the checked
' item and store it by the target's Tag. gridSelect.Tag passes the rows flag to whichever
' fade-completion handler runs next.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports Blacklight.Wpf.Controls
Imports ZenlaLin.modCommon
Imports System.Windows.Media.Animation
Imports System.Windows.Media

Partial Public Class WizardReportLayout
    Inherits UserControl
    Implements iMenuChild

    ''' <summary>
    ''' Collapses (switch True) or expands a host's panels, picking size, style and margin from each
    ''' panel's Tag or from whether it is a spacer. Panels whose Tag matches no case keep their
    ''' current style and margin. Vertical selects the row layout, scaled by 2.4, instead of the
    ''' column layout, scaled by 2.8.
    ''' </summary>
    Private Sub ToggleCollapsed(ByRef Host As DragDockPanelHostCustom, ByVal switch As Boolean, Optional ByVal Vertical As Boolean = False)
        'Need to set the direction and resize the panels in the DP host:

        'Tag the host, to let pnlmain_drop know it is collapsed when a new item is dropped in:
        Host.Tag = IIf(switch, "X", "")
        For Each o As Object In Host.Children
            ' Every child is cast to DragDockPanel, so the host must contain only such panels.
            Dim ddp As DragDockPanel = CType(o, DragDockPanel)
            Dim Spacer As Boolean = ddp.Name.Contains("ddPanelSp___Spacer")

            If switch Then
                If Vertical Then
                    ddp.Width = 90
                    ddp.Height = 22
                Else
                    ddp.Width = 20
                    ' Collapsed column panels are 20 wide in both states; only their height, style
                    ' and margin change.
                    ddp.Height = dblCollapsedColumnPanelHeight
                End If
                If Spacer Then
                    If Vertical Then
                        ddp.Style = CType(Resources("DragDockPanelStyleColumnsCollapsedRowsSpacer"), Style)
                    Else
                        ddp.Style = CType(Resources("DragDockPanelStyleColumnsCollapsedSpacer"), Style)
                    End If
                Else

                    'tag = "" - none
                    'but "DataColumn" etc if not
                    Select Case CStr(ddp.Tag)
                        Case "DataColumn", "LeftColumn"
                            ddp.Style = CType(Resources("DragDockPanelStyleColumnsCollapsed"), Style)
                        Case "CalcColumn"
                            ddp.Style = CType(Resources("DragDockPanelStyleColumnsCollapsedCustom"), Style)
                        Case "RowGroup"
                            ddp.Style = CType(Resources("DragDockPanelStyleColumnsCollapsedRows"), Style)
                        Case "RowGroupCustom"
                            ddp.Style = CType(Resources("DragDockPanelStyleColumnsCollapsedCustomRows"), Style)
                    End Select

                End If
                ddp.Margin = thkCollapsedPanelMargin

            Else
                ' The expanded height is set first, and row groups then override it with 22 below.
                ddp.Height = dblColumnPanelHeight
                Select Case CStr(ddp.Tag)
                    Case "DataColumn", "CalcColumn"
                        ddp.Width = 20
                    Case "LeftColumn"
                        ddp.Width = 20
                    Case "RowGroup", "RowGroupCustom"
                        ddp.Width = 90
                        ddp.Height = 22
                End Select

                If Spacer Then
                    ddp.Style = CType(Resources("DragDockPanelStyleSpacerTile"), Style)
                Else
                    Select Case CStr(ddp.Tag)
                        Case "DataColumn", "RowGroup", "LeftColumn"
                            ddp.Style = CType(Resources("DragDockPanelStyleColumns"), Style)
                        Case "CalcColumn", "RowGroupCustom"
                            ddp.Style = CType(Resources("DragDockPanelStyleCalcColumns"), Style)
                    End Select
                End If

                Select Case CStr(ddp.Tag)
                    Case "RowGroup", "RowGroupCustom"
                        ddp.Margin = thkRowPanelMargin
                    Case "DataColumn", "CalcColumn", "LeftColumn"
                        ddp.Margin = thkColumnPanelMargin
                End Select

            End If
        Next

        ' The host is scaled relative to its current size, so one collapse and then one expand
        ' restores it. For example, width 560 becomes 560 / 2.8 = 200, and 200 * 2.8 = 560 again.
        If Vertical Then
            If switch Then
                Host.Height = Host.Height / 2.4
            Else
                Host.Height = Host.Height * 2.4
            End If
        Else
            If switch Then
                Host.Width = Host.Width / 2.8
            Else
                Host.Width = Host.Width * 2.8
            End If
        End If

        ' Forces a layout pass so the new sizes and styles take effect before the caller
        ' continues.
        Host.UpdateLayout()

    End Sub

    Private Sub btnToggleCollapsedAll_Click(sender As Object, e As RoutedEventArgs) Handles btnToggleCollapsedAll.Click

    End Sub

    ''' <summary>
    ''' Rebuilds both marker lists from scratch on each call. ApplyGroupingColour reads them, so
    ''' this must run first. The index list runs in step with the marker list, holding 0 to Count -
    ''' 1.
    ''' </summary>
    Private Sub LoadGroupMarkers()
        gLstGroupMarkers = New List(Of String)
        gLstGroupMarkersIndex = New List(Of Integer)

        For Each r As Evdavia.Engines.cReportLayoutItemDataMetro In DataSource.DataColumns
            'something like THIS_12_1 or MAXIMUM_PRICE12
            Dim name As String = r.Name
            ' Names shorter than two characters do not match. A name ending in "12", such
            ' as "MAXIMUM_PRICE12", gives the marker "MAXIMUM_PRICE". This test runs first, so
            ' "THIS_12_12" takes this branch.
            If name.EndsWith("12") Then
                Dim MarkerName As String = name.Substring(0, name.Length - 2)
                gLstGroupMarkers.Add(MarkerName)
            ElseIf name.Contains("_12_") Then
                ' Every "_12_" is removed, so "THIS_12_1" gives the marker "THIS1".
                Dim MarkerName As String = name.Replace("_12_", "")
                gLstGroupMarkers.Add(MarkerName)
            End If
        Next
        ' Position i is the colour slot of marker i, so the order of DataColumns decides the
        ' colours.
        For i As Integer = 0 To gLstGroupMarkers.Count - 1
            gLstGroupMarkersIndex.Add(i)

        Next

    End Sub

    ''' <summary>
    ''' Removes each marker in turn from TBContent, together with all underscores. The first marker
    ''' that leaves a numeric remainder picks a colour by its index. For example, with marker
    ''' "MAXIMUM_PRICE" at index 1, "MAXIMUM_PRICE12" leaves "12", which gives "Yellow" and the
    ''' style "DragDockPanelStyleColumnsCollapsedYellow".
    ''' </summary>
    Private Sub ApplyGroupingColour(ByVal TBContent As String, ByRef DDPanel As DragDockPanel)
        'Uses the alternate suffixes eg: "12" for groups, so:
        'so the title must end in eg THIS_12_1, if suffix is "12"

        'This functions compares the end of the string of the Text field  (which is the number - with values 1 and up)
        'And gets its corresponding color of "groups" (the array)
        Dim BaseStyle As String = "DragDockPanelStyleColumnsCollapsed"
        Dim groupColour As String = ""

        Dim blnStyleApplied As Boolean = False
        'Loop through all the group markers
        For Idx As Integer = 0 To gLstGroupMarkers.Count - 1
            Dim GMarker As String = gLstGroupMarkers(Idx)
            ' Replace removes the marker wherever it appears, not just at the start of the text.
            Dim TextEnd As String = TBContent.Replace(GMarker, "")
            TextEnd = TextEnd.Replace("_", "")
            If IsNumeric(TextEnd) Then
                ' Indexes 0 to 5 map to colours. Index 6 or higher leaves groupColour empty, which
                ' falls back to the plain collapsed style.
                Select Case gLstGroupMarkersIndex(Idx)
                    Case 0
                        groupColour = "Green"
                    Case 1
                        groupColour = "Yellow"
                    Case 2
                        groupColour = "Red"
                    Case 3
                        groupColour = "Purple"
                    Case 4
                        groupColour = "Turq"
                    Case 5
                        groupColour = "Orange"
                    Case 6
                        groupColour = ""
                End Select

                If groupColour = "" Then
                    blnStyleApplied = False
                Else
                    blnStyleApplied = True
                End If

                Exit For
            End If
        Next
        ' When no marker matches, groupColour is still empty and the base style is applied.
        DDPanel.Style = CType(Resources(BaseStyle & groupColour), Style)

    End Sub

    Private Sub btnClearAllMeasureColumns_Click(sender As Object, e As RoutedEventArgs) Handles btnClearAllMeasureColumns.Click
        'Clear all panels

        Cursor = Input.Cursors.Wait
        ' The wait cursor is shown only while this synchronous clear of the measure-column host
        ' runs.
        ddcHost.ClearChildren()
        Cursor = Input.Cursors.Arrow

    End Sub

    Private Sub btnClearAllRowsColumns_Click(sender As Object, e As RoutedEventArgs) Handles btnClearAllRowsColumns.Click

        Cursor = Input.Cursors.Wait
        ' Same as the measure clear, but empties the row host.
        ddcvHostRows.ClearChildren()
        Cursor = Input.Cursors.Arrow

    End Sub

    ''' <summary>
    ''' PSetter is the control that receives the choice, either a PropertySetter or a TextBlock.
    ''' SetButton is the button reset to "Select" if the panel is cancelled. Each of these is kept
    ''' in a Tag until CloseSelectionPanel or ToggleButtonSelect_Click reads it back.
    ''' </summary>
    Private Sub OpenSelectionPanel(ByVal Rows As Boolean, ByRef PSetter As Object, Optional ByRef SetButton As Button = Nothing)

        gridSelect.IsHitTestVisible = True
        rectBlocker.Tag = PSetter
        ' CloseBorderPageField and CloseBorderSegments treat a non-empty heading Tag as "selection
        ' panel open" and close it first.
        borderHeading.Tag = "X"

        'Disable the rest of the entire panel non-animated controls here
        btnClearAllRowsColumns.IsHitTestVisible = False
        btnAddSpacerRows.IsHitTestVisible = False
        canvasTopButtons.Tag = SetButton
        canvasTopButtons.IsEnabled = False

        If Rows Then
            ' Tab 2 holds the row data items and tab 1 the column data items.
            tcRowColumns.SelectedIndex = 2
        Else
            tcRowColumns.SelectedIndex = 1
        End If

        'Animate:
        Dim da As New DoubleAnimation(1, TimeSpan.FromMilliseconds(300))
        ' Each open adds its handler to a new animation, so the handler runs once per open.
        AddHandler da.Completed, AddressOf daOpacity_Completed
        ' The completion handler reads this flag to choose which list to show.
        gridSelect.Tag = Rows
        gridSelect.BeginAnimation(OpacityProperty, da)

    End Sub

    ''' <summary>
    ''' Shows the list that was faded in and scrolls it to the top, then clears the flag so a later
    ''' close can set its own.
    ''' </summary>
    Private Sub daOpacity_Completed(sender As Object, e As EventArgs)

        'Make the panel visible again, so we can operate next time it is opened
        If gridSelect.Tag Then
            lstRowDataItemsSelect.Visibility = System.Windows.Visibility.Visible
            GetScrollViewer(lstRowDataItemsSelect).ScrollToTop()
        Else
            lstDataItemsSelect.Visibility = System.Windows.Visibility.Visible
            GetScrollViewer(lstDataItemsSelect).ScrollToTop()
        End If
        gridSelect.Tag = Nothing
    End Sub

    ''' <summary>
    ''' Returns {data item, display text}. Both are empty when cancelled or when no toggle button is
    ''' checked. If several are checked, the last one in item order wins.
    ''' </summary>
    Private Function CloseSelectionPanel(ByVal Rows As Boolean, Optional ByVal Cancel As Boolean = False) As String()

        gridSelect.IsHitTestVisible = False
        borderHeading.Tag = ""

        'Enable the rest of the entire panel non-animated controls here
        btnClearAllRowsColumns.IsHitTestVisible = True
        btnAddSpacerRows.IsHitTestVisible = True
        canvasTopButtons.IsEnabled = True

        Dim ReturnDataItem As String() = New String() {"", ""}
        ' On cancel the calling button goes back to its "Select" state with a Nothing Tag, so its
        ' next click opens the panel again instead of clearing.
        If Cancel Then
            If Not canvasTopButtons.Tag Is Nothing Then
                DirectCast(canvasTopButtons.Tag, Button).Content = GetResValue("SELECT_PROPERTYSETTER", "Select")
                DirectCast(canvasTopButtons.Tag, Button).Tag = Nothing
            End If
        Else
            If Rows Then
                ' The list is collapsed at once and set to Hidden when the fade ends. It becomes
                ' visible again only when the next open completes.
                lstRowDataItemsSelect.Visibility = System.Windows.Visibility.Collapsed

                'Get the selected toggle button:
                For Each o As Object In lstRowDataItemsSelect.Items
                    ' Items whose toggle button cannot be found are skipped and stay as they are.
                    Dim tbSelected As ToggleButton = GetToggleButton(o, lstRowDataItemsSelect)
                    If Not IsNothing(tbSelected) Then
                        If tbSelected.IsChecked Then
                            ' Appending "" turns a missing value into an empty string.
                            ReturnDataItem(0) = tbSelected.GetValue(ToggleButtonExtra.ContentTwoProperty) + ""
                            ReturnDataItem(1) = tbSelected.Content + ""
                        End If
                        'Uncheck all toggle buttons before unloading:
                        tbSelected.IsChecked = False
                    End If
                Next
            Else
                lstDataItemsSelect.Visibility = System.Windows.Visibility.Collapsed
                'Get the selected toggle button:
                For Each o As Object In lstDataItemsSelect.Items
                    Dim tbSelected As ToggleButton = GetToggleButton(o, lstDataItemsSelect)
                    If Not IsNothing(tbSelected) Then
                        If tbSelected.IsChecked Then
                            ReturnDataItem(0) = tbSelected.GetValue(ToggleButtonExtra.ContentTwoProperty) + ""
                            ReturnDataItem(1) = tbSelected.Content + ""
                        End If
                        'Uncheck all toggle buttons before unloading:
                        tbSelected.IsChecked = False
                    End If
                Next
            End If
        End If

        Dim da As New DoubleAnimation(0, TimeSpan.FromMilliseconds(200))
        AddHandler da.Completed, AddressOf daOpacityClose_Completed
        ' The close handler reads this flag to choose which list to hide.
        gridSelect.Tag = Rows
        gridSelect.BeginAnimation(OpacityProperty, da)

        Return ReturnDataItem
    End Function


    Private Sub daOpacityClose_Completed(sender As Object, e As EventArgs)

        'Hide the toggle buttons once the panel has faded out
        If gridSelect.Tag Then
            lstRowDataItemsSelect.Visibility = System.Windows.Visibility.Hidden
        Else
            lstDataItemsSelect.Visibility = System.Windows.Visibility.Hidden
        End If
        gridSelect.Tag = Nothing
    End Sub

    ''' <summary>
    ''' Names longer than 20 characters keep their first 18 and gain "...". For example, a
    ''' 25-character name becomes 21 characters. A name of exactly 20 is returned unchanged.
    ''' </summary>
    Private Function TrimLongGroupingName(ByVal Name As String) As String

        Dim mblnNAME_TRIMMED_13_WIZARDREPORTLAYOUT As Integer = 20
        Dim strTrimmedName As String = ""

        If Len(Name) > mblnNAME_TRIMMED_13_WIZARDREPORTLAYOUT Then
            strTrimmedName = Left(Name, mblnNAME_TRIMMED_13_WIZARDREPORTLAYOUT - 2) + "..."
        Else
            strTrimmedName = Name
        End If
        Return strTrimmedName
    End Function


    ''' <summary>
    ''' Reads the choice from the column data-item list, then writes it to the target stored by
    ''' OpenSelectionPanel. A PropertySetter gets the full display text. A TextBlock gets the
    ''' trimmed text, with the full text as its tooltip. The member calls on objTarget are
    ''' late-bound because it is declared as Object.
    ''' </summary>
    Private Sub ToggleButtonSelect_Click(sender As Object, e As RoutedEventArgs)
        'ToggleButtonSelect_Click = Set button clicked on the item which entered this panel
        'from the select button on a 1-to-Many field (page field, column grouping, grouping field 1 etc)
        'Close the 1 toggle buttons, put the UNtrimmed string into the tb as- tooltip, the trimmed as text
        Dim blnSetResult As Boolean
        Dim objTarget As Object
        Dim strDesc() As String = CloseSelectionPanel(False, False)
        Dim strDataItem As String = strDesc(0)
        Dim strDataItemDisplay As String = strDesc(1)

        'Copy DataItem and Display name to display of calling tb/prop setter
        If TypeOf rectBlocker.Tag Is PropertySetter Then
            objTarget = DirectCast(rectBlocker.Tag, PropertySetter)
            objTarget.SetTextboxValue(strDataItemDisplay)
        Else
            objTarget = DirectCast(rectBlocker.Tag, TextBlock)
            objTarget.Text = TrimLongGroupingName(strDataItemDisplay)
            objTarget.Tooltip = strDataItemDisplay
        End If

        blnSetResult = True 'for now all clicks = true - clicking the tick "SET" button

        'Store the result
        Select Case CStr(objTarget.Tag)
            Case "PageField"
                PageField = strDataItem
                PageFieldDisplay = strDataItemDisplay
            Case "Filter"
                Filter = strDataItem
            Case "Segments"
                SegmentField = strDataItem
                SegmentFieldDisplay = strDataItemDisplay
            Case "RowGrouping1"
                RowGroupingField1 = strDataItem
                RowGroupingField1Display = strDataItemDisplay
                'Loads group set using variable RowGroupingField1
                DataSource.ReloadGroupSet(RowGroupingField1, RowGroupingField1Display)
                tcRowColumns.SelectedIndex = 2
                tbSetFirst.Visibility = System.Windows.Visibility.Collapsed

                ToggleButtonsEnabled(btnRowGrouping1, True)

            Case "RowGrouping2"

                RowGroupingField2 = strDataItem
                RowGroupingField2Display = strDataItemDisplay

            Case "RowGrouping3"
                RowGroupingField3 = strDataItem
                RowGroupingField3Display = strDataItemDisplay
        End Select

        ' Only PropertySetter targets are closed here; TextBlock targets stay in place.
        If blnSetResult And TypeOf (rectBlocker.Tag) Is PropertySetter Then
            objTarget.CloseMe()
        End If
    End Sub

    Private Sub RowToggleButtonSelect_Click(sender As Object, e As RoutedEventArgs)
    End Sub

    Private Sub btnSelectPageField_Click(sender As Object, e As RoutedEventArgs) Handles btnSelectPageField.Click
        'does the set button have the "x" for clear button yet (ie, is the button no of the button need to clear or select?) in its TAG
        If btnSelectPageField.Tag = Nothing Then
            tbPageFieldDesc.Tag = "PageField"
            OpenSelectionPanel(False, tbPageFieldDesc, btnSelectPageField)
            btnSelectPageField.Content = GetResValue("CLEAR_PROPERTYSETTER", "Clear")
            btnSelectPageField.Tag = "X"
        Else
            'if not, make it the select button and unset the tb
            tbPageFieldDesc.Text = GetResValue("NONE1_WIZARDREPORTLAYOUT", "(none)")
            ' Clearing resets both the stored field and its display text.
            PageField = ""
            PageFieldDisplay = ""
            btnSelectPageField.Content = GetResValue("SELECT_PROPERTYSETTER", "Select")
            btnSelectPageField.Tag = Nothing
        End If
    End Sub

    Private Sub btnTemp_Click(sender As Object, e As RoutedEventArgs)
        OpenBorderPageField()
    End Sub

    Private Sub OpenBorderPageField()
        ' The "X" Tag marks the border open; btnTestPageField_Click reads it to decide between
        ' open and close.
        btnTestPageField.Tag = "X"
        ToggleButtonsEnabled(btnTestPageField, False)
        AnimateBorderPageField(True)
    End Sub

    Private Sub CloseBorderPageField()
        ' Closes a still-open selection panel before the border that launched it collapses.
        If borderHeading.Tag <> "" Then
            CloseSelectionPanel(False, False)
        End If
        AnimateBorderPageField(False)
        ToggleButtonsEnabled(btnTestPageField, True)
        btnTestPageField.Tag = ""
    End Sub

    ''' <summary>
    ''' Opening builds a new PropertySetter each time and animates the border to that control's
    ''' Height. Closing animates to 0.
    ''' </summary>
    Private Sub AnimateBorderPageField(ByVal Open As Boolean)
        Dim speed As Double = 0.3
        Dim da As DoubleAnimation
        If Open Then
            'Get the height of this border/toggle panel
            Dim PSet As PropertySetter = CreatePageFieldControl()

            da = New DoubleAnimation(PSet.Height, TimeSpan.FromSeconds(speed))
            ' The completion handler reads this Tag when the animation ends. A reopen during a
            ' close therefore keeps the child.
            borderPageField.Tag = "X"
        Else
            da = New DoubleAnimation(0, TimeSpan.FromSeconds(speed))
            borderPageField.Tag = Nothing
        End If
        AddHandler da.Completed, AddressOf BorderPageFieldAnimated
        borderPageField.BeginAnimation(HeightProperty, da)
    End Sub

    Private Sub BorderPageFieldAnimated(sender As Object, e As EventArgs)
        ' The child is removed only after a close has finished, so it stays visible while
        ' shrinking.
        If IsNothing(borderPageField.Tag) Then
            borderPageField.Child = Nothing
        End If
    End Sub


    Private Function CreatePageFieldControl() As PropertySetter
        Dim PSet As New PropertySetter
        ' The setter starts from the current PageField value.
        PSet.InitPropertySetter(GetResValue("ZENLALIN_REPORTLAYOUT_PAGEFIELD", "Report Filter"), PageField, False, Nothing)

        ' The "PageField" Tag makes ToggleButtonSelect_Click store the choice in PageField.
        PSet.Tag = "PageField"
        AddHandler PSet.CloseClick, AddressOf PageFieldCloseClick
        AddHandler PSet.SetClick, AddressOf PageFieldSetClick
        AddHandler PSet.ClearClick, AddressOf PageFieldClearClick

        borderPageField.Child = PSet
        ' Starts the border at an identity scale each time the control is created.
        borderPageField.RenderTransform = New ScaleTransform(1, 1)

        Return PSet

    End Function


    Private Sub PageFieldCloseClick()
        CloseBorderPageField()
    End Sub

    Private Sub PageFieldSetClick(ByVal sender As Object)
        ' No calling button is passed, so a cancel has no button to reset. After a successful
        ' pick, ToggleButtonSelect_Click calls CloseMe on the setter.
        OpenSelectionPanel(False, sender)
    End Sub

    Private Sub PageFieldClearClick(ByVal sender As PropertySetter)
        'Clears TBDataField.Text and property:
        sender.SetTextboxValue("")
        ' Only PageField is reset here; PageFieldDisplay keeps its value.
        PageField = ""
    End Sub

    Private Sub btnTestPageField_Click(sender As Object, e As RoutedEventArgs)

        ' A Tag of Nothing compares equal to "" in VB, so the first click opens the border.
        If btnTestPageField.Tag = "" Then
            OpenBorderPageField()
        Else

            CloseBorderPageField()


        End If
    End Sub

    Private Sub btnSelectColumnGroup_Click(sender As Object, e As RoutedEventArgs) Handles btnSelectColumnGroup.Click
        'does the set button have the "x" for clear button yet (ie, is the button no of the button need to clear or select?) in its TAG
        If btnSelectColumnGroup.Tag = Nothing Then
            tbGroupColumnsDesc.Tag = "Segments"
            OpenSelectionPanel(False, tbGroupColumnsDesc, btnSelectColumnGroup)
            btnSelectColumnGroup.Content = GetResValue("CLEAR_PROPERTYSETTER", "Clear")
            btnSelectColumnGroup.Tag = "X"
        Else
            'if not, make it the select button and unset the tb
            tbGroupColumnsDesc.Text = GetResValue("NONE1_WIZARDREPORTLAYOUT", "(none)")
            SegmentField = ""
            SegmentFieldDisplay = ""
            btnSelectColumnGroup.Content = GetResValue("SELECT_PROPERTYSETTER", "Select")
            btnSelectColumnGroup.Tag = Nothing

        End If
    End Sub

    Private Sub OpenBorderSegments()

        ' Mirrors OpenBorderPageField for the segments border and its button.
        btnTestSegments.Tag = "X"
        ToggleButtonsEnabled(btnTestSegments, False)
        AnimateBorderSegments(True)
    End Sub

    Private Sub CloseBorderSegments()
        If borderHeading.Tag <> "" Then
            CloseSelectionPanel(False, False)
        End If
        AnimateBorderSegments(False)
        ToggleButtonsEnabled(btnTestSegments, True)
        btnTestSegments.Tag = ""
    End Sub


    ''' <summary>
    ''' Same animation pattern as AnimateBorderPageField, applied to borderSegments.
    ''' </summary>
    Private Sub AnimateBorderSegments(ByVal Open As Boolean)
        Dim speed As Double = 0.3
        Dim da As DoubleAnimation
        If Open Then
            'Get the height of this border/toggle panel
            Dim PSet As PropertySetter = CreateSegmentsControl()

            da = New DoubleAnimation(PSet.Height, TimeSpan.FromSeconds(speed))
            borderSegments.Tag = "X"
        Else
            da = New DoubleAnimation(0, TimeSpan.FromSeconds(speed))
            borderSegments.Tag = Nothing
        End If
        AddHandler da.Completed, AddressOf BorderSegmentsAnimated
        borderSegments.BeginAnimation(HeightProperty, da)
    End Sub


    Private Sub BorderSegmentsAnimated(sender As Object, e As EventArgs)
        If IsNothing(borderSegments.Tag) Then
            borderSegments.Child = Nothing
        End If

    End Sub

    Private Function CreateSegmentsControl() As PropertySetter
        Dim PSet As New PropertySetter
        PSet.InitPropertySetter(GetResValue("ZENLALIN_REPORTLAYOUT_GROUPBY", "Group By"), SegmentField, False, Nothing)

        ' The "Segments" Tag makes ToggleButtonSelect_Click store the choice in SegmentField and
        ' SegmentFieldDisplay.
        PSet.Tag = "Segments"
        AddHandler PSet.CloseClick, AddressOf SegmentsCloseClick
        AddHandler PSet.SetClick, AddressOf SegmentsSetClick
        AddHandler PSet.ClearClick, AddressOf SegmentsClearClick

        borderSegments.Child = PSet
        borderSegments.RenderTransform = New ScaleTransform(1, 1)

        Return PSet
    End Function

    Private Sub SegmentsCloseClick()
        CloseBorderSegments()
    End Sub

    Private Sub SegmentsSetClick(ByVal sender As Object)
        OpenSelectionPanel(False, sender)
    End Sub

    Private Sub SegmentsClearClick(ByVal sender As PropertySetter)
        'Clears TBDataField.Text and property:
        sender.SetTextboxValue("")
        ' Only SegmentField is reset; SegmentFieldDisplay keeps its value.
        SegmentField = ""
    End Sub

    Private Sub btnTestSegments_Click(sender As Object, e As RoutedEventArgs)

        If btnTestSegments.Tag = "" Then
            OpenBorderSegments()

        Else
            CloseBorderSegments()
        End If
    End Sub

    Private Sub btnSelectR1_Click(sender As Object, e As RoutedEventArgs) Handles btnSelectR1.Click

        tbRowGroup1Desc.Tag = "RowGrouping1"
        ' The picker opens directly when no first grouping is set yet or no rows are hosted.
        ' Otherwise the user is asked first, because a new first grouping clears the selected row
        ' items. The question passes the key "RowGrouping1Set" and the target text block.
        If String.IsNullOrEmpty(RowGroupingField1) Or ddcvHostRows.Children.Count = 0 Then
            OpenSelectionPanel(False, tbRowGroup1Desc, btnSelectR1)
        Else
            AskQuestion(GetResValue("SURE_CLEAR_SELECTED_ROWS_WIZARDREPORTLAYOUT_BTNTESTPAGEFIELD_CLICK", "Are you sure?" + vbCrLf + "This will clear all selected Row items."), "RowGrouping1Set", tbRowGroup1Desc)
        End If

    End Sub


End Class
