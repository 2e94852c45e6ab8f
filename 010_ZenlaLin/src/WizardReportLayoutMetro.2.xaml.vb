' Restores a saved report layout into the wizard's drag-and-drop panel hosts. It covers measure
' columns, left text columns, row groups, and the page, segment, filter, row-grouping and
' reporting-tree setters. Initialization queues each stage on the WPF dispatcher at idle priority
' so the control can render between stages, and the data source engine is initialized first. Each
' stage checks list toggle buttons by matching saved names to positions in the data source
' collections, then builds panels from them. Rows are added one per dispatcher callback, and three
' completion callbacks share a global counter that clears the layout-loading flag once measure,
' left and row loading have all finished.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Shapes
Imports System.Windows.Threading
Imports Blacklight.Wpf.Controls
Imports System.Collections.ObjectModel
Imports System.Windows.Media
Imports ZenlaLin.Evdavia.Engines

Partial Public Class WizardReportLayoutMetro
    Inherits UserControl

    Implements iMenuChild


    ''' <summary>
    ''' Raised at the end of InitMenuChild, when the loading work has only been queued on the
    ''' dispatcher, not run.
    ''' </summary>
    Public Event BringFormToFront As BringFormToFrontEventHandler

    ''' <summary>
    ''' Linear search of the host's children for the first panel whose Name equals Name; returns
    ''' Nothing when the host is empty or no child matches.
    ''' </summary>
    Private Function GetPanel(ByRef Host As DragDockPanelHostCustom, Name As String) As DragDockPanel

        Dim W As DragDockPanel = Nothing
        For Each W In Host.Children
            If W.Name = Name Then Return W
        Next
        Return Nothing

    End Function
    ''' <summary>
    ''' This handler and the next two have no body, so preview mouse moves over these borders run no
    ''' code here and keep routing unchanged.
    ''' </summary>
    Private Sub borderColumns_PreviewMouseMove(sender As Object, e As MouseEventArgs) Handles borderColumns.PreviewMouseMove

    End Sub

    Private Sub borderLeftColumns_PreviewMouseMove(sender As Object, e As MouseEventArgs) Handles borderLeftColumns.PreviewMouseMove


    End Sub

    Private Sub borderRows_PreviewMouseMove(sender As Object, e As MouseEventArgs) Handles borderRows.PreviewMouseMove


    End Sub
    ''' <summary>
    ''' Everything queued here goes to the same dispatcher at ApplicationIdle, which WPF runs
    ''' first-in first-out among equal priorities. That puts InitDataSourceDispatcher, and so
    ''' InitEngine, ahead of every layout loader that reads DataSource.
    ''' </summary>
    Private Sub iMenuChild_InitMenuChild() Implements iMenuChild.InitMenuChild

        ' One time initialization code on start

        Me.Cursor = Cursors.Wait
        gBlnLoading = True

        Dim Dispatcher As TheDelegate
        Dispatcher = AddressOf InitDataSourceDispatcher
        Me.Dispatcher.BeginInvoke(Dispatcher, DispatcherPriority.ApplicationIdle)

        ' A new report has no saved layout, so the wait cursor and both loading flags are cleared
        ' at once and no loaders are queued; InitDataSourceDispatcher still runs later.
        If gBlnNewReport Then

            Me.Cursor = Cursors.Arrow
            gBlnLoading = False
            gBlnLoadingLayout = False

        Else

            ' gBlnLoadingLayout stays True until the three Complete callbacks have each
            ' incremented gIntLoadCompleteCount; resetting the count to 0 makes the ">= 3" tests
            ' count only this load.
            gBlnLoadingLayout = True
            gIntLoadCompleteCount = 0
            ' LoadMeasureColumnsComplete and LoadRowItem are posted at Background, which outranks
            ' ApplicationIdle, so the row chain normally finishes before LoadExtraFields.
            ' LoadExtraFields, already waiting at ApplicationIdle, then runs before
            ' LoadRowsComplete, so RowGroupingField1 is set when LoadRowsComplete checks it.
            Dispatcher = AddressOf LoadMeasureColumnsDispatcher
            Me.Dispatcher.BeginInvoke(Dispatcher, DispatcherPriority.ApplicationIdle)
            Dispatcher = AddressOf LoadLeftColumnsDispatcher
            Me.Dispatcher.BeginInvoke(Dispatcher, DispatcherPriority.ApplicationIdle)
            Dispatcher = AddressOf LoadRowsDispatcher
            Me.Dispatcher.BeginInvoke(Dispatcher, DispatcherPriority.ApplicationIdle)
            Dispatcher = AddressOf LoadExtraFields
            Me.Dispatcher.BeginInvoke(Dispatcher, DispatcherPriority.ApplicationIdle)

        End If

        ' These subscriptions happen synchronously, before InitEngine has run on the dispatcher.
        AddHandler DataSource.LayoutSaved, AddressOf DataSource_LayoutSaved
        AddHandler DataSource.LayoutSaveError, AddressOf DataSource_LayoutSaveError

        rectColorRight.Fill = Brushes.Black
        rectColorLeft.Fill = Brushes.Black

        RaiseEvent BringFormToFront()

    End Sub

    ''' <summary>
    ''' Performs the initialization of the data source logic
    ''' </summary>
    Private Sub InitDataSourceDispatcher()

        ' LoadGroupMarkers runs only if InitEngine returns without throwing. Exceptions are
        ' reported through AppErrorHandler only while the main wizard window exists; otherwise
        ' they are swallowed and the queued loaders still run.
        Try

            DataSource.InitEngine(gStrReportFilename, gBlnNewReport)
            LoadGroupMarkers()

        Catch ex As Exception
            If Not Globals.ThisAddIn.mainWizardMetro Is Nothing Then
                modCommon.AppErrorHandler(ex.Message, "InitDataSource")
            End If
        End Try

    End Sub
    Private Sub LoadMeasureColumnsDispatcher()

        Dim Dispatcher As TheDelegate

        ' LoadMeasureColumns runs synchronously inside this callback; its completion is posted at
        ' Background, so it runs ahead of the loaders still waiting at ApplicationIdle.
        LoadMeasureColumns()
        Dispatcher = AddressOf LoadMeasureColumnsComplete
        ddcHost.Dispatcher.BeginInvoke(Dispatcher, DispatcherPriority.Background)

    End Sub


    Private Sub LoadMeasureColumnsComplete()

        ' Whichever of the three Complete callbacks runs third clears gBlnLoadingLayout; for
        ' example measure gives 1, rows gives 2, left gives 3 and clears it. LoadExtraFields does
        ' not count.
        gIntLoadCompleteCount += 1
        If gIntLoadCompleteCount >= 3 Then gBlnLoadingLayout = False

    End Sub
    Private Sub LoadLeftColumnsDispatcher()

        ' Load data items left collection
        Dim Dispatcher As TheDelegate

        LoadLeftColumns()
        Dispatcher = AddressOf LoadLeftColumnsComplete
        ' SystemIdle is the lowest priority used here, so this completion runs after the
        ' ApplicationIdle row completion and normally makes the third increment.
        ddcHostLeft.Dispatcher.BeginInvoke(Dispatcher, DispatcherPriority.SystemIdle)

    End Sub

    Private Sub LoadLeftColumnsComplete()

        gIntLoadCompleteCount += 1
        If gIntLoadCompleteCount >= 3 Then gBlnLoadingLayout = False

    End Sub

    ''' <summary>
    ''' Only starts the row chain; the completion increment happens later in LoadRowsComplete,
    ''' queued by the last LoadRowItem.
    ''' </summary>
    Private Sub LoadRowsDispatcher()

        LoadRows()

    End Sub

    Private Sub LoadRowsComplete()

        ' Ends the busy state begun in InitMenuChild: the row loading icon is hidden and taken out
        ' of gridRowsGroup, the cursor returns to the arrow and gBlnLoading is cleared.
        loadIconRows.Visibility = Visibility.Collapsed
        gridRowsGroup.Children.Remove(loadIconRows)
        Me.Cursor = Cursors.Arrow
        gBlnLoading = False
        gIntLoadCompleteCount += 1
        If gIntLoadCompleteCount >= 3 Then gBlnLoadingLayout = False

        ' Ensure the current row set is valid, else change back to the default.
        If Not DoesRowSetExist(RowGroupingField1) Then
            ' Set the default
            tcRowColumns.SelectedIndex = 3
            ' Reached when RowGroupingField1, filled in by LoadExtraFields, names a row set
            ' DoesRowSetExist rejects; tab 3 of tcRowColumns is selected before the message
            ' appears.
            ShowMessage(GetResValue("ZENLALIN_ROWSETMISSING", "The currently selected Row Set not longer exists and will be removed."), "RowSetMissing")
        End If

    End Sub


    Private Sub LoadExtraFields()

        ' Copies the setter values from DataSource into this control's fields, then fills each
        ' description block. An empty or null value shows the localized "(none)" text as text and
        ' tooltip. Otherwise the text is shortened by TrimLongGroupingName, the tooltip keeps the
        ' full value, and the setter's button becomes Clear with Tag "X". The empty branch leaves
        ' the button's content and Tag untouched.
        Try

            Dim StrNoItem As String = GetResValue("NONE1_WIZARDREPORTLAYOUT", "(none)")

            PageField = DataSource.PageField
            SegmentField = DataSource.SegmentField
            Filter = DataSource.FilterField
            RowGroupingField1 = DataSource.RowGroupingField1
            RowGroupingField2 = DataSource.RowGroupingField2
            RowGroupingField3 = DataSource.RowGroupingField3

            PageFieldDisplay = DataSource.PageFieldDisplay
            SegmentFieldDisplay = DataSource.SegmentFieldDisplay
            RowGroupingField1Display = DataSource.RowGroupingField1Display
            RowGroupingField2Display = DataSource.RowGroupingField2Display
            RowGroupingField3Display = DataSource.RowGroupingField3Display

            ReportingTreeField = DataSource.ReportingTreeField


            ' Clearing the flag after the message means a later load repeats it only if the engine
            ' sets the flag again.
            If DataSource.InvalidReportingTree Then
                ShowMessage(DataSource.ReportingTreeMissingMsg, "")
                DataSource.InvalidReportingTree = False
            End If

            If String.IsNullOrEmpty(PageField) Then
                tbPageFieldDesc.Text = StrNoItem
                tbPageFieldDesc.ToolTip = StrNoItem
            Else
                tbPageFieldDesc.Text = TrimLongGroupingName(PageFieldDisplay)
                tbPageFieldDesc.ToolTip = PageFieldDisplay
                btnSelectPageField.Content = GetResValue("CLEAR_PROPERTYSETTER", "Clear")
                btnSelectPageField.Tag = "X"
            End If

            If String.IsNullOrEmpty(SegmentField) Then
                tbGroupColumnsDesc.Text = StrNoItem
                tbGroupColumnsDesc.ToolTip = StrNoItem
            Else
                tbGroupColumnsDesc.Text = TrimLongGroupingName(SegmentFieldDisplay)
                tbGroupColumnsDesc.ToolTip = SegmentFieldDisplay
                btnSelectColumnGroup.Content = GetResValue("CLEAR_PROPERTYSETTER", "Clear")
                btnSelectColumnGroup.Tag = "X"
            End If

            If String.IsNullOrEmpty(Filter) Then
                tbDataFilterDesc.Text = StrNoItem
                tbDataFilterDesc.ToolTip = StrNoItem
            Else
                ' The filter has no separate display value, so the raw filter text is both
                ' shortened for display and used whole as the tooltip.
                tbDataFilterDesc.Text = TrimLongGroupingName(Filter)
                tbDataFilterDesc.ToolTip = Filter
                btnSelectDataFilter.Content = GetResValue("CLEAR_PROPERTYSETTER", "Clear")
                btnSelectDataFilter.Tag = "X"
            End If

            ' Load the row captions
            If String.IsNullOrEmpty(RowGroupingField1) Then
                tbRowGroup1Desc.Text = StrNoItem
                tbRowGroup1Desc.ToolTip = StrNoItem
            Else
                ' Unlike row groups 2 and 3, row group 1's button is not switched to Clear here
                ' and keeps its existing content.
                tbRowGroup1Desc.Text = TrimLongGroupingName(RowGroupingField1Display)
                tbRowGroup1Desc.ToolTip = RowGroupingField1Display
            End If

            If String.IsNullOrEmpty(RowGroupingField2) Then
                tbRowGroup2Desc.Text = StrNoItem
                tbRowGroup2Desc.ToolTip = StrNoItem
            Else
                tbRowGroup2Desc.Text = TrimLongGroupingName(RowGroupingField2Display)
                tbRowGroup2Desc.ToolTip = RowGroupingField2Display
                btnSelectR2.Content = GetResValue("CLEAR_PROPERTYSETTER", "Clear")
                btnSelectR2.Tag = "X"
            End If

            If String.IsNullOrEmpty(RowGroupingField3) Then
                tbRowGroup3Desc.Text = StrNoItem
                tbRowGroup3Desc.ToolTip = StrNoItem
            Else
                tbRowGroup3Desc.Text = TrimLongGroupingName(RowGroupingField3Display)
                tbRowGroup3Desc.ToolTip = RowGroupingField3Display
                btnSelectR3.Content = GetResValue("CLEAR_PROPERTYSETTER", "Clear")
                btnSelectR3.Tag = "X"
            End If

            If String.IsNullOrEmpty(ReportingTreeField) Then
                tbReportingTreeDesc.Text = StrNoItem
                tbReportingTreeDesc.ToolTip = StrNoItem
            Else
                ' The reporting tree name is shown in full, without TrimLongGroupingName.
                tbReportingTreeDesc.Text = ReportingTreeField
                tbReportingTreeDesc.ToolTip = ReportingTreeField
                btnSelectReportingTree.Content = GetResValue("CLEAR_PROPERTYSETTER", "Clear")

                btnSelectReportingTree.Tag = "X"
            End If

        Catch ex As Exception
            If Not Globals.ThisAddIn.mainWizardMetro Is Nothing Then
                modCommon.AppErrorHandler(ex.Message, "LoadExtraFields")
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Dims the title and border to 0.6 opacity and shows "(none)" as value and tooltip; no button
    ''' is changed.
    ''' </summary>
    Private Sub LoadBlankSetter(ByRef TextblockTitle As TextBlock, ByRef BorderField As Border, ByRef TextblockValue As TextBlock)

        Dim StrNoItem As String = GetResValue("NONE1_WIZARDREPORTLAYOUT", "(none)")

        TextblockTitle.Opacity = 0.6
        BorderField.Opacity = 0.6
        TextblockValue.Text = StrNoItem
        TextblockValue.ToolTip = StrNoItem

    End Sub

    ''' <summary>
    ''' Same display as the non-empty branches of LoadExtraFields, but also restores the title to
    ''' full opacity and the border to 0.9.
    ''' </summary>
    Private Sub LoadSetterValue(ByRef TextblockTitle As TextBlock, ByRef BorderField As Border, ByRef TextblockValue As TextBlock, ByRef ButtonSelect As Button, SetterValue As Object)

        TextblockTitle.Opacity = 1
        BorderField.Opacity = 0.9
        TextblockValue.Text = TrimLongGroupingName(SetterValue)
        TextblockValue.ToolTip = SetterValue

        ButtonSelect.Content = GetResValue("CLEAR_PROPERTYSETTER", "Clear")
        ButtonSelect.Tag = "X"

    End Sub

    ''' <summary>
    ''' Empty body; calling it has no effect.
    ''' </summary>
    Private Sub RowsCollapse()

    End Sub

    Private Sub LoadMeasureColumns()

        Try

            Dim RColSimple As ReportColumnSimple
            Dim I As Integer
            Dim ItemFound As Boolean
            Dim TglBtn As ToggleButton

            ' gBlnLoadingTabControl is held True while tabs are switched in code. Selecting each
            ' tab and calling UpdateLayout makes WPF build and lay out that tab's content, so the
            ' item lists are realized before GetToggleButton looks up their items. tcRowColumns
            ' ends on tab 0.
            gBlnLoadingTabControl = True

            If Me.tcRowColumns.SelectedIndex <> 2 Then
                ' Set the tab control 
                If Me.tcRowColumns.SelectedIndex <> 2 Then Me.tcRowColumns.SelectedIndex = 2
                Me.tcRowColumns.UpdateLayout()
            End If

            Me.tcColumns.SelectedIndex = 1
            Me.tcColumns.UpdateLayout()
            Me.tcColumns.SelectedIndex = 0
            Me.tcColumns.UpdateLayout()
            Me.lstDataItems.UpdateLayout()
            Me.lstCustomItems.UpdateLayout()
            Me.tcRowColumns.SelectedIndex = 0

            gBlnLoadingTabControl = False

            ' Cleared first so the rebuilt panels follow DataSource.MeasureColumns in order.
            ddcHost.ClearChildren()

            For Each RColSimple In DataSource.MeasureColumns

                ItemFound = False
                If RColSimple.Type = ReportColumnSimple.eReportColumnSimpleType.Spacer Then
                    AddSpacerPanelNew(ddcHost, "DataColumn", GetResValue("SPACER_WIZARDREPORTLAYOUT", "Spacer"))
                Else

                    For I = 0 To DataSource.DataColumns.Count - 1
                        If DataSource.DataColumns.Item(I).Name = RColSimple.Name Then
                            TglBtn = GetToggleButton(Me.lstDataItems.Items(I), Me.lstDataItems)
                            TglBtn.IsChecked = True
                            ClickToggleButton(TglBtn, "DataColumn")
                            ItemFound = True
                            Exit For
                        End If
                    Next
                    If Not ItemFound Then
                        For I = 0 To DataSource.CustomColumns.Count - 1
                            If DataSource.CustomColumns.Item(I).Name = RColSimple.Name Then
                                TglBtn = GetToggleButton(Me.lstCustomItems.Items(I), Me.lstCustomItems)
                                TglBtn.IsChecked = True
                                ClickToggleButton(TglBtn, "CalcColumn")
                                ItemFound = True
                                Exit For
                            End If
                        Next
                    End If
                End If ' If RColSimple.Type = ReportColumnSimple.eReportColumnSimpleType.Spacer Then
            Next

            'Set category Radio buttons
            Me.spGroupItems.Children.Clear()
            ' The "all" button is built with groupType 1, so it starts checked with Tag "all";
            ' each category below gets groupType 0, unchecked with an empty Tag.
            Me.spGroupItems.Children.Add(getGroupRadioButton(GetResValue("ZENLALIN_GROUPITEMS_ALL", "all"), 1))

            For Each key As String In DataSource.Categories
                Me.spGroupItems.Children.Add(getGroupRadioButton(key, 0))
            Next

        Catch ex As Exception
            If Not Globals.ThisAddIn.mainWizardMetro Is Nothing Then
                modCommon.AppErrorHandler(ex.Message, "LoadMeasureColumns")
            End If
        End Try

    End Sub

    ''' <summary>
    ''' groupType 1 gives a checked button tagged "all", 2 gives Tag "other", and any other value
    ''' gives an empty Tag. IsChecked is set before the Checked handler is attached, so the initial
    ''' check of "all" does not call rbColumnGrouping_Click; later checks do.
    ''' </summary>
    Private Function getGroupRadioButton(value As String, groupType As Integer) As RadioButton

        Dim radioBtn As New RadioButton
        radioBtn.Content = value
        radioBtn.Margin = New Thickness(2, 0, 2, 0)
        radioBtn.FontSize = 13.333
        radioBtn.VerticalAlignment = Windows.VerticalAlignment.Center
        radioBtn.IsChecked = IIf(groupType = 1, True, False)
        If groupType = 1 Then
            radioBtn.Tag = "all"
        ElseIf groupType = 2 Then
            radioBtn.Tag = "other"
        Else
            radioBtn.Tag = ""
        End If
        radioBtn.Style = Me.Resources.Item("GroupingRadioButtonStyle")
        AddHandler radioBtn.Checked, AddressOf rbColumnGrouping_Click

        Return radioBtn

    End Function

    Private Sub LoadLeftColumns()

        Dim I As Integer
        Dim RColSimple As ReportColumnSimple
        Dim TglBtn As ToggleButton

        Try

            gBlnLoadingTabControl = True
            ' The tabs are cycled through 1, 2 and 0 so the text-column list is realized before
            ' its items are looked up; this is skipped when tab 1 is already selected.
            If Me.tcRowColumns.SelectedIndex <> 1 Then
                ' Set the tab control 
                Me.tcRowColumns.SelectedIndex = 1
                Me.tcRowColumns.UpdateLayout()
                Me.tcRowColumns.SelectedIndex = 2
                Me.tcRowColumns.UpdateLayout()
                Me.tcRowColumns.SelectedIndex = 0
            End If
            gBlnLoadingTabControl = True
            Me.lstDataItemsText.UpdateLayout()

            ddcHostLeft.ClearChildren()

            ' Uses the same index correspondence as LoadMeasureColumns, between TextColumns and
            ' lstDataItemsText. There is no spacer handling, and names with no text column are
            ' dropped.
            For Each RColSimple In DataSource.LeftColumns
                For I = 0 To DataSource.TextColumns.Count - 1
                    If DataSource.TextColumns.Item(I).Name = RColSimple.Name Then
                        TglBtn = GetToggleButton(Me.lstDataItemsText.Items(I), Me.lstDataItemsText)
                        TglBtn.IsChecked = True
                        ClickToggleButton(TglBtn, "LeftColumn")
                        Exit For
                    End If
                Next
            Next

        Catch ex As Exception
            If Not Globals.ThisAddIn.mainWizardMetro Is Nothing Then
                modCommon.AppErrorHandler(ex.Message, "LoadLeftColumns")
            End If
        End Try

    End Sub

    Private Sub LoadRows()

        Try

            gBlnLoadingTabControl = True
            ' Cycles tcRowColumns to tab 3 and the inner tcRows through 1 and 0, then tab 2,
            ' ending on 0, so the row data and custom row lists are realized before lookup.
            If Me.tcRowColumns.SelectedIndex <> 3 Then
                ' Set the tab control 
                Me.tcRowColumns.SelectedIndex = 3
                Me.tcRows.SelectedIndex = 1
                Me.tcRows.UpdateLayout()
                Me.tcRows.SelectedIndex = 0
                Me.tcRows.UpdateLayout()
                Me.tcRowColumns.UpdateLayout()
                Me.tcRowColumns.SelectedIndex = 2
                Me.tcRowColumns.UpdateLayout()
                Me.tcRowColumns.SelectedIndex = 0
            End If

            Me.lstRowDataItems.UpdateLayout()
            Me.lstRowCustomItems.UpdateLayout()

            gBlnLoadingTabControl = False

            ddcvHostRows.ClearChildren()

            ' Stays visible until LoadRowsComplete hides it.
            loadIconRows.Visibility = Visibility.Visible

            ' The counter is the index of the next row to load; resetting it starts the chain at
            ' the first row.
            gIntRowItemDelegateCounter = 0

            Dim Dispatcher As TheDelegate
            Dispatcher = AddressOf LoadRowItem
            ' One row is handled per Background callback, so the dispatcher can render and process
            ' input between rows while the icon shows.
            Me.Dispatcher.BeginInvoke(Dispatcher, DispatcherPriority.Background)

        Catch ex As Exception
            If Not Globals.ThisAddIn.mainWizardMetro Is Nothing Then
                modCommon.AppErrorHandler(ex.Message, "LoadRows")
            End If
        End Try

    End Sub

    Private Sub LoadRowItem()

        Try

            ' An empty Rows collection goes straight to LoadRowsComplete, so the shared load
            ' counter still reaches three.
            If DataSource.Rows.Count > 0 Then

                Dim RColSimple As ReportColumnSimple

                Dim I As Integer
                Dim TglBtn As ToggleButton
                Dim ItemFound As Boolean

                RColSimple = DataSource.Rows.Item(gIntRowItemDelegateCounter)
                ItemFound = False
                Dim StrRowName As String = RColSimple.Name

                If RColSimple.Type = ReportColumnSimple.eReportColumnSimpleType.Spacer Then
                    AddSpacerPanelNew(ddcvHostRows, "RowGroup", GetResValue("SPACER_WIZARDREPORTLAYOUT", "Spacer"))
                Else

                    ' Matched rows get their panel from AddPanelNew directly rather than through
                    ' ClickToggleButton, using "RowGroup" for data rows and "RowGroupCustom" for
                    ' custom rows. A row matching neither adds nothing but still advances the
                    ' counter.
                    For I = 0 To DataSource.DataRows.Count - 1
                        If DataSource.DataRows.Item(I).Name = StrRowName Then
                            TglBtn = GetToggleButton(Me.lstRowDataItems.Items(I), Me.lstRowDataItems)
                            TglBtn.IsChecked = True
                            AddPanelNew(ddcvHostRows, "RowGroup", TglBtn)
                            ItemFound = True
                            Exit For
                        End If
                    Next

                    If Not ItemFound Then
                        For I = 0 To DataSource.CustomRows.Count - 1
                            If DataSource.CustomRows.Item(I).Name = StrRowName Then
                                TglBtn = GetToggleButton(Me.lstRowCustomItems.Items(I), Me.lstRowCustomItems)
                                TglBtn.IsChecked = True
                                AddPanelNew(ddcvHostRows, "RowGroupCustom", TglBtn)
                                Exit For
                            End If
                        Next
                    End If
                End If ' If RColSimple.Type = ReportColumnSimple.eReportColumnSimpleType.Spacer Then

                ' Trace with 3 rows: the counter goes 0 to 1 and 1 to 2, each time queuing
                ' LoadRowItem again; 2 to 3 equals Count, so LoadRowsComplete is queued instead.
                gIntRowItemDelegateCounter = gIntRowItemDelegateCounter + 1

                If gIntRowItemDelegateCounter = DataSource.Rows.Count Then
                    ' This is the last item
                    Dim Dispatcher As TheDelegate
                    Dispatcher = AddressOf LoadRowsComplete
                    ddcvHostRows.Dispatcher.BeginInvoke(Dispatcher, DispatcherPriority.ApplicationIdle)
                Else
                    ' Next item
                    Dim Dispatcher As TheDelegate
                    Dispatcher = AddressOf LoadRowItem
                    ddcvHostRows.Dispatcher.BeginInvoke(Dispatcher, DispatcherPriority.Background)
                End If
            Else
                Dim Dispatcher As TheDelegate
                Dispatcher = AddressOf LoadRowsComplete
                ddcvHostRows.Dispatcher.BeginInvoke(Dispatcher, DispatcherPriority.ApplicationIdle)
            End If

        Catch ex As Exception
            If Not Globals.ThisAddIn.mainWizardMetro Is Nothing Then
                modCommon.AppErrorHandler(ex.Message, "LoadRowItem")
            End If
            ' Move past the row that failed and carry on with the next one, or complete.
            gIntRowItemDelegateCounter = gIntRowItemDelegateCounter + 1
            Dim NextDispatcher As TheDelegate
            ' If the failure happened after the counter had already been advanced above, it is
            ' advanced a second time here, so ">=" is what still ends the chain.
            If gIntRowItemDelegateCounter >= DataSource.Rows.Count Then
                NextDispatcher = AddressOf LoadRowsComplete
                ddcvHostRows.Dispatcher.BeginInvoke(NextDispatcher, DispatcherPriority.ApplicationIdle)
            Else
                NextDispatcher = AddressOf LoadRowItem
                ddcvHostRows.Dispatcher.BeginInvoke(NextDispatcher, DispatcherPriority.Background)
            End If
        End Try

    End Sub

End Class
