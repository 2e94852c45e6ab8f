' Loads a saved report layout into the designer and restyles the panels of a drag-dock host.
' InitMenuChild queues engine setup and then the loading steps on the dispatcher, all at
' ApplicationIdle priority. The measure-column, left-column and row steps each rebuild their
' drag-dock host from DataSource by matching names to list items and checking their toggle
' buttons. LoadExtraFields fills in the page, segment, filter, row grouping and reporting tree
' texts. Three completion callbacks share gIntLoadCompleteCount and clear gBlnLoadingLayout once
' it reaches 3, while rows are added one per dispatcher callback and their completion also
' restores the cursor and clears gBlnLoading.
Option Strict Off

Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Color
Imports System.Windows.Media.Animation
Imports Blacklight.Wpf.Controls
Imports ZenlaLin.Evdavia.Engines
Imports System.Threading
Imports System.Windows.Threading
Imports ZenlaLin.ADCategory


Partial Public Class WizardReportLayout
    Inherits System.Windows.Controls.UserControl
    Implements iMenuChild


#Region "private vars"

#End Region


#Region "Swap Panels"

    ''' <summary>
    ''' Marks Host.Tag with "X" when switch is on and "" when off, then restyles every non-spacer
    ''' child by its own Tag. With switch on, the Tag argument is appended to the style key: for
    ''' example, Tag "Small" on a "RowGroup" panel picks
    ''' "DragDockPanelStyleColumnsCollapsedRowsSmall". With switch off, the key without a suffix is
    ''' used. Each key is looked up in this control's Resources.
    ''' </summary>
    Private Sub SwitchSkins(ByRef Host As Blacklight.Wpf.Controls.DragDockPanelHostCustom, ByVal switch As Boolean, ByVal Tag As String, Optional ByVal Vertical As Boolean = False)
        Dim IsSpacer As Boolean
        Dim ddPanel As DragDockPanel

        'set collapse props
        Host.Tag = IIf(switch = True, "X", "")

        'set ddpanel styles
        For Each ddPanel In Host.Children
            ' Spacers are recognised by their panel name rather than their Tag, and their style is
            ' left unchanged in both modes.
            IsSpacer = ddPanel.Name.Contains("ddPanelSp___Spacer")

            If switch = True Then
                If Not IsSpacer Then
                    Select Case CStr(ddPanel.Tag)
                        Case "DataColumn", "LeftColumn"
                            ddPanel.Style = Resources("DragDockPanelStyleColumnsCollapsed" & Tag)
                        Case "RowGroup"
                            ddPanel.Style = Resources("DragDockPanelStyleColumnsCollapsedRows" & Tag)
                    End Select
                End If
            Else    'switch is off, show everything normal
                ' When switching back, only "DataColumn", "LeftColumn" and "RowGroup" panels get a style set;
                ' panels with other tags keep their current style.
                If Not IsSpacer Then
                    Select Case CStr(ddPanel.Tag)
                        Case "DataColumn", "LeftColumn"
                            ddPanel.Style = Resources("DragDockPanelStyleColumnsCollapsed")
                        Case "RowGroup"
                            ddPanel.Style = Resources("DragDockPanelStyleColumnsCollapsedRows")
                    End Select
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Scans Host's children in order and returns the first panel whose Name equals Name exactly,
    ''' or Nothing when no child matches.
    ''' </summary>
    Private Function GetPanel(ByRef Host As Blacklight.Wpf.Controls.DragDockPanelHostCustom, ByVal Name As String) As Blacklight.Wpf.Controls.DragDockPanel
        Dim ddPanel As Blacklight.Wpf.Controls.DragDockPanel
        GetPanel = Nothing

        For Each ddPanel In Host.Children
            If ddPanel.Name = Name Then
                GetPanel = ddPanel
                Exit Function
            End If
        Next
    End Function

#End Region

    '---------------------------------------------------------------------------
    '---------------------------------------------------------------------------
    '---------------------------------------------------------------------------
    'Nested Wizard Implementations
    '---------------------------------------------------------------------------
    '---------------------------------------------------------------------------
    '---------------------------------------------------------------------------

    Private Sub borderColumns_PreviewMouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles borderColumns.PreviewMouseMove
    End Sub

    Private Sub borderLeftColumns_PreviewMouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles borderLeftColumns.PreviewMouseMove
    End Sub

    Private Sub borderRows_PreviewMouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles borderRows.PreviewMouseMove
    End Sub

    ''' <summary>
    ''' Sets the loading flags, queues the engine init and the load steps on the dispatcher, hooks
    ''' the save events and asks the parent menu to come to the front. The queued work runs only
    ''' after this method returns.
    ''' </summary>
    Private Sub InitMenuChild() Implements iMenuChild.InitMenuChild
        Dim d As TheDelegate

        'start the loading process in the thread
        Me.Cursor = Cursors.Wait
        ' For an existing report, gBlnLoading stays True until LoadRowsComplete runs at the end of
        ' the row chain.
        gBlnLoading = True

        'init the ds
        d = New TheDelegate(AddressOf InitDataSourceDispatcher)
        ' Dispatcher items of equal priority run in the order queued, so the engine init runs
        ' before the four load steps below, which all read DataSource.
        Me.Dispatcher.BeginInvoke(d, DispatcherPriority.ApplicationIdle)

        'this will not block and only load the actual layout if the report is not new
        If gBlnNewReport = True Then
            ' For a new report, the cursor and flags are reset at once, even though
            ' InitDataSourceDispatcher is still waiting in the queue.
            Me.Cursor = Cursors.Arrow
            gBlnLoading = False
            gBlnLoadingLayout = False
        Else
            'update the loading image
            gBlnLoadingLayout = True
            ' LoadMeasureColumnsComplete, LoadLeftColumnsComplete and LoadRowsComplete each add
            ' one to this counter, and the third one clears gBlnLoadingLayout. LoadExtraFields is
            ' not counted.
            gIntLoadCompleteCount = 0

            'we have an existing layout, show it in the designer by adding panels
            'first, update the columns collection
            d = New TheDelegate(AddressOf LoadMeasureColumnsDispatcher)
            Me.Dispatcher.BeginInvoke(d, DispatcherPriority.ApplicationIdle)

            d = New TheDelegate(AddressOf LoadLeftColumnsDispatcher)
            Me.Dispatcher.BeginInvoke(d, DispatcherPriority.ApplicationIdle)

            d = New TheDelegate(AddressOf LoadRowsDispatcher)
            Me.Dispatcher.BeginInvoke(d, DispatcherPriority.ApplicationIdle)

            d = New TheDelegate(AddressOf LoadExtraFields)
            Me.Dispatcher.BeginInvoke(d, DispatcherPriority.ApplicationIdle)
        End If

        'add event handler when layout is saved
        AddHandler DataSource.LayoutSaved, AddressOf DataSource_LayoutSaved
        AddHandler DataSource.LayoutSaveError, AddressOf DataSource_LayoutSaveError

        'warn the top wizard menu (the parent) to bring itself to the front
        RaiseEvent BringFormToFront()

    End Sub

    'the following functions are called from the dispatcher timer
    '----------------------------------------------------------------
    Private Sub InitDataSourceDispatcher()

        ' InitEngine must finish before LoadGroupMarkers runs. An exception in either is reported
        ' only while the main wizard exists and is otherwise ignored.
        Try
            DataSource.InitEngine(gStrReportFilename, gBlnNewReport)
            LoadGroupMarkers()

        Catch ex As Exception
            If Globals.ThisAddIn.mainWizard IsNot Nothing Then
                Call AppErrorHandler(ex.Message, "InitDataSource")
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Fills ddcHost synchronously, then queues its completion at Background. Background outranks
    ''' ApplicationIdle, so the completion runs ahead of the left-column and row steps still queued
    ''' at idle priority.
    ''' </summary>
    Private Sub LoadMeasureColumnsDispatcher()
        Dim d As TheDelegate

        'do the busy work of adding items
        LoadMeasureColumns()

        d = New TheDelegate(AddressOf LoadMeasureColumnsComplete)
        ddcHost.Dispatcher.BeginInvoke(d, DispatcherPriority.Background)
    End Sub

    ''' <summary>
    ''' Counts one of the three tracked steps; the step that brings the count to 3 clears
    ''' gBlnLoadingLayout, whatever order the three arrive in.
    ''' </summary>
    Private Sub LoadMeasureColumnsComplete()
        gIntLoadCompleteCount += 1
        If gIntLoadCompleteCount >= 3 Then gBlnLoadingLayout = False
    End Sub

    Private Sub LoadLeftColumnsDispatcher()
        Dim d As TheDelegate

        'do the busy work of adding items
        LoadLeftColumns()

        d = New TheDelegate(AddressOf LoadLeftColumnsComplete)
        ' SystemIdle is the lowest dispatcher priority, so this completion waits until no work at
        ' ApplicationIdle or above is pending.
        ddcHostLeft.Dispatcher.BeginInvoke(d, DispatcherPriority.SystemIdle)
    End Sub

    Private Sub LoadLeftColumnsComplete()
        gIntLoadCompleteCount += 1
        If gIntLoadCompleteCount >= 3 Then gBlnLoadingLayout = False
    End Sub

    ''' <summary>
    ''' Only starts the row chain. Its share of the completion count is added later by
    ''' LoadRowsComplete, not here.
    ''' </summary>
    Private Sub LoadRowsDispatcher()
        'do the busy work of adding items
        LoadRows()
    End Sub

    ''' <summary>
    ''' Ends the row chain whether rows loaded, the list was empty or an item failed. For an
    ''' existing report, this is also where the wait cursor and gBlnLoading are reset.
    ''' </summary>
    Private Sub LoadRowsComplete()
        loadIconRows.Visibility = Visibility.Collapsed
        gridRowsGroup.Children.Remove(loadIconRows)
        Me.Cursor = Cursors.Arrow
        gBlnLoading = False
        gIntLoadCompleteCount += 1
        If gIntLoadCompleteCount >= 3 Then gBlnLoadingLayout = False
    End Sub

    ''' <summary>
    ''' Copies the page, segment, filter, row grouping and reporting tree values from DataSource
    ''' into this control's members and shows them. An empty value shows the "(none)" text and
    ''' tooltip. Otherwise the text is shortened by TrimLongGroupingName, the tooltip shows the full
    ''' value, and the matching select button becomes "Clear" with Tag "X". Empty branches leave the
    ''' button's content and Tag as they are.
    ''' </summary>
    Private Sub LoadExtraFields()
        Try
            Dim gStrNoneText As String = GetResValue("NONE1_WIZARDREPORTLAYOUT", "(none)")
            PageField = DataSource.PageField
            SegmentField = DataSource.SegmentField
            Filter = DataSource.FilterField
            RowGroupingField1 = DataSource.RowGroupingField1
            RowGroupingField2 = DataSource.RowGroupingField2
            RowGroupingField3 = DataSource.RowGroupingField3

            'display fields
            PageFieldDisplay = DataSource.PageFieldDisplay
            SegmentFieldDisplay = DataSource.SegmentFieldDisplay
            RowGroupingField1Display = DataSource.RowGroupingField1Display
            RowGroupingField2Display = DataSource.RowGroupingField2Display
            RowGroupingField3Display = DataSource.RowGroupingField3Display

            ReportingTreeField = DataSource.ReportingTreeField

            ' The missing-tree message is shown once, because the flag is reset right after
            ' showing it.
            If DataSource.InvalidReportingTree = True Then
                ShowMessage(DataSource.ReportingTreeMissingMsg, "")
                DataSource.InvalidReportingTree = False
            End If

            'update displayed texts
            If String.IsNullOrEmpty(PageField) Then
                tbPageFieldDesc.Text = gStrNoneText
                tbPageFieldDesc.ToolTip = gStrNoneText
            Else
                tbPageFieldDesc.Text = TrimLongGroupingName(PageFieldDisplay)
                tbPageFieldDesc.ToolTip = PageFieldDisplay
                btnSelectPageField.Content = GetResValue("CLEAR_PROPERTYSETTER", "Clear")
                btnSelectPageField.Tag = ("X")
            End If

            If String.IsNullOrEmpty(SegmentField) Then
                tbGroupColumnsDesc.Text = gStrNoneText
                tbGroupColumnsDesc.ToolTip = gStrNoneText
            Else
                tbGroupColumnsDesc.Text = TrimLongGroupingName(SegmentFieldDisplay)
                tbGroupColumnsDesc.ToolTip = SegmentFieldDisplay
                btnSelectColumnGroup.Content = GetResValue("CLEAR_PROPERTYSETTER", "Clear")
                btnSelectColumnGroup.Tag = "X"
            End If

            If String.IsNullOrEmpty(Filter) Then
                tbDataFilterDesc.Text = gStrNoneText
                tbDataFilterDesc.ToolTip = gStrNoneText
            Else
                ' The filter has no separate display value, so the filter text itself is trimmed
                ' and shown.
                tbDataFilterDesc.Text = TrimLongGroupingName(Filter)
                tbDataFilterDesc.ToolTip = Filter
                btnSelectDataFilter.Content = GetResValue("CLEAR_PROPERTYSETTER", "Clear")
                btnSelectDataFilter.Tag = "X"
            End If

            'row group fields
            If String.IsNullOrEmpty(RowGroupingField1) Then
                tbRowGroup1Desc.Text = gStrNoneText
                tbRowGroup1Desc.ToolTip = gStrNoneText
            Else
                tbRowGroup1Desc.Text = TrimLongGroupingName(RowGroupingField1Display)
                tbRowGroup1Desc.ToolTip = RowGroupingField1Display
            End If

            If String.IsNullOrEmpty(RowGroupingField2) Then
                tbRowGroup2Desc.Text = gStrNoneText
                tbRowGroup2Desc.ToolTip = gStrNoneText
            Else
                tbRowGroup2Desc.Text = TrimLongGroupingName(RowGroupingField2Display)
                tbRowGroup2Desc.ToolTip = RowGroupingField2Display
                btnSelectR2.Content = GetResValue("CLEAR_PROPERTYSETTER", "Clear")
                btnSelectR2.Tag = "X"
            End If

            If String.IsNullOrEmpty(RowGroupingField3) Then
                tbRowGroup3Desc.Text = gStrNoneText
                tbRowGroup3Desc.ToolTip = gStrNoneText
            Else
                tbRowGroup3Desc.Text = TrimLongGroupingName(RowGroupingField3Display)
                tbRowGroup3Desc.ToolTip = RowGroupingField3Display
                btnSelectR3.Content = GetResValue("CLEAR_PROPERTYSETTER", "Clear")
                btnSelectR3.Tag = "X"
            End If

            If String.IsNullOrEmpty(ReportingTreeField) Then
                tbReportingTreeDesc.Text = gStrNoneText
                tbReportingTreeDesc.ToolTip = gStrNoneText
            Else
                ' The reporting tree name is shown in full, without TrimLongGroupingName.
                tbReportingTreeDesc.Text = ReportingTreeField
                tbReportingTreeDesc.ToolTip = ReportingTreeField
                btnSelectReportingTree.Content = GetResValue("CLEAR_PROPERTYSETTER", "Clear")
                btnSelectReportingTree.Tag = ("X")
            End If

        Catch ex As Exception
            If Globals.ThisAddIn.mainWizard IsNot Nothing Then
                Call AppErrorHandler(ex.Message, "LoadExtraFields")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Shows an unset setter by dimming its title and border to 0.6 opacity and showing the
    ''' "(none)" text. It is the counterpart of LoadSetterValue.
    ''' </summary>
    Private Sub LoadBlankSetter(ByRef TextblockTitle As TextBlock, ByRef BorderField As Border, ByRef TextblockValue As TextBlock)
        'add blank
        Dim gStrNoneText As String = GetResValue("NONE1_WIZARDREPORTLAYOUT", "(none)")
        TextblockTitle.Opacity = 0.6
        BorderField.Opacity = 0.6
        TextblockValue.Text = gStrNoneText
        TextblockValue.ToolTip = gStrNoneText

    End Sub

    ''' <summary>
    ''' Shows a set value: full title opacity, border at 0.9, trimmed text with the full value as
    ''' tooltip, and the select button turned into "Clear" with Tag "X".
    ''' </summary>
    Private Sub LoadSetterValue(ByRef TextblockTitle As TextBlock, ByRef BorderField As Border, ByRef TextblockValue As TextBlock, ByRef ButtonSelect As Button, ByVal SetterValue As Object)
        TextblockTitle.Opacity = 1
        BorderField.Opacity = 0.9
        TextblockValue.Text = TrimLongGroupingName(SetterValue)
        TextblockValue.ToolTip = SetterValue
        ButtonSelect.Content = GetResValue("CLEAR_PROPERTYSETTER", "Clear")
        ButtonSelect.Tag = "X"

    End Sub

    Private Sub RowsCollapse()
    End Sub

    ''' <summary>
    ''' Rebuilds ddcHost from DataSource.MeasureColumns in their stored order. A match's index in
    ''' DataColumns or CustomColumns is used directly as its index in lstDataItems or
    ''' lstCustomItems, so each list must hold its items in the same order as its collection. For
    ''' example, MeasureColumns [A, Spacer, C], with A at DataColumns(2) and C at CustomColumns(0),
    ''' gives A from lstDataItems.Items(2), then a spacer, then C from lstCustomItems.Items(0). A
    ''' name found in neither collection is skipped.
    ''' </summary>
    Private Sub LoadMeasureColumns()
        Try
            Dim o As ReportColumnSimple
            Dim gIntIndex As Integer
            Dim gBlnAdded As Boolean
            Dim gTB As ToggleButton


            'turn off collapse for left side
            If tcRowColumns.SelectedIndex <> 1 Then
                tcRowColumns.SelectedIndex = 1
                tcRowColumns.UpdateLayout()
            End If


            'make sure we are drawing on the right tab
            lstDataItems.UpdateLayout()
            lstCustomItems.UpdateLayout()

            'clear out the host
            ddcHost.ClearChildren()

            gBlnAdded = False

            For Each o In DataSource.MeasureColumns
                gBlnAdded = False

                ' Spacers have no list item, so a spacer panel is added directly and the name
                ' lookup is skipped.
                If o.Type = ReportColumnSimple.eReportColumnSimpleType.Spacer Then
                    AddSpacerPanelNew(ddcHost, "DataColumn", GetResValue("SPACER_WIZARDREPORTLAYOUT", "Spacer"))
                    Continue For
                End If


                For gIntIndex = 0 To DataSource.DataColumns.Count - 1
                    If DataSource.DataColumns(gIntIndex).Name = o.Name Then
                        gTB = GetToggleButton(lstDataItems.Items(gIntIndex), lstDataItems)
                        gTB.IsChecked = True
                        ' ClickToggleButton adds the panel for the checked button, using
                        ' "DataColumn" here and "CalcColumn" for custom columns below.
                        ClickToggleButton(gTB, "DataColumn")
                        gBlnAdded = True
                        Exit For
                    End If
                Next

                ' Custom columns are searched only when no data column has the name, so a data
                ' column wins a name clash.
                If gBlnAdded = False Then
                    For gIntIndex = 0 To DataSource.CustomColumns.Count - 1
                        If DataSource.CustomColumns(gIntIndex).Name = o.Name Then
                            gTB = GetToggleButton(lstCustomItems.Items(gIntIndex), lstCustomItems)
                            gTB.IsChecked = True
                            ClickToggleButton(gTB, "CalcColumn")
                            gBlnAdded = True
                            Exit For
                        End If
                    Next
                End If

            Next

        Catch ex As Exception
            If Globals.ThisAddIn.mainWizard IsNot Nothing Then
                Call AppErrorHandler(ex.Message, "LoadMeasureColumns")
            End If
        End Try


    End Sub

    ''' <summary>
    ''' Rebuilds ddcHostLeft from DataSource.LeftColumns. Names are matched only against
    ''' DataColumns, and the matching index is reused for lstDataItemsText. Spacers get no special
    ''' case, and unmatched names are skipped.
    ''' </summary>
    Private Sub LoadLeftColumns()
        Try
            Dim o As ReportColumnSimple
            Dim gIntIndex As Integer
            Dim gTB As ToggleButton

            'turn off collapse for left side
            If tcRowColumns.SelectedIndex <> 0 Then
                tcRowColumns.SelectedIndex = 0
                tcRowColumns.UpdateLayout()
                tcRowColumns.SelectedIndex = 1  'default back to 1...
                tcRowColumns.UpdateLayout()
            End If

            'make sure we are drawing on the right tab
            lstDataItemsText.UpdateLayout()

            'clear out the host
            ddcHostLeft.ClearChildren()


            For Each o In DataSource.LeftColumns
                For gIntIndex = 0 To DataSource.DataColumns.Count - 1
                    If DataSource.DataColumns(gIntIndex).Name = o.Name Then
                        gTB = GetToggleButton(lstDataItemsText.Items(gIntIndex), lstDataItemsText)
                        gTB.IsChecked = True
                        ClickToggleButton(gTB, "LeftColumn")
                        Exit For
                    End If
                Next
            Next

        Catch ex As Exception
            If Globals.ThisAddIn.mainWizard IsNot Nothing Then
                Call AppErrorHandler(ex.Message, "LoadLeftColumns")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Clears the row host, shows the loading icon and starts the row chain; the method returns
    ''' before any row is added. It forces tab 2 to lay out and then returns to tab 1, as
    ''' LoadLeftColumns does for tab 0.
    ''' </summary>
    Private Sub LoadRows()
        Try
            'turn off collapse for left side
            If tcRowColumns.SelectedIndex <> 2 Then
                tcRowColumns.SelectedIndex = 2
                tcRowColumns.UpdateLayout()
                tcRowColumns.SelectedIndex = 1  'default back to 1...
                tcRowColumns.UpdateLayout()
            End If

            'make sure we are drawing on the right tab
            lstRowDataItems.UpdateLayout()
            lstRowCustomItems.UpdateLayout()

            'clear out the host
            ddcvHostRows.ClearChildren()

            'show the loading icon
            loadIconRows.Visibility = Visibility.Visible


            'draw the rows
            gIntRowItemDelegateCounter = 0
            ' gIntRowItemDelegateCounter is the position in DataSource.Rows that LoadRowItem reads
            ' next, so it is reset before the first callback.
            Dim d As TheDelegate = New TheDelegate(AddressOf LoadRowItem)
            ' Background outranks ApplicationIdle, so the row items are handled ahead of
            ' idle-priority steps already queued, such as LoadExtraFields.
            Me.Dispatcher.BeginInvoke(d, DispatcherPriority.Background)

        Catch ex As Exception
            If Globals.ThisAddIn.mainWizard IsNot Nothing Then
                Call AppErrorHandler(ex.Message, "LoadRows")
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Adds the row at gIntRowItemDelegateCounter, then queues either itself or LoadRowsComplete.
    ''' Handling one row per callback keeps the dispatcher free between rows.
    ''' </summary>
    Private Sub LoadRowItem()
        Try
            Dim gBlnAdded As Boolean
            Dim o As ReportColumnSimple
            Dim gStrName As String
            Dim gIntIndex As Integer
            Dim gTB As ToggleButton
            ' An empty Rows list goes straight to LoadRowsComplete, so the completion count still
            ' reaches 3.
            If DataSource.Rows.Count > 0 Then
                o = DataSource.Rows(gIntRowItemDelegateCounter)
                gBlnAdded = False
                gStrName = o.Name

                ' Row spacers are added with the "RowGroup" tag, like ordinary data rows.
                If o.Type = ReportColumnSimple.eReportColumnSimpleType.Spacer Then
                    AddSpacerPanelNew(ddcvHostRows, "RowGroup", GetResValue("SPACER_WIZARDREPORTLAYOUT", "Spacer"))
                Else
                    For gIntIndex = 0 To DataSource.DataRows.Count - 1
                        If DataSource.DataRows(gIntIndex).Name = gStrName Then
                            gTB = GetToggleButton(lstRowDataItems.Items(gIntIndex), lstRowDataItems)
                            gTB.IsChecked = True
                            ' Rows are added with AddPanelNew directly, not through
                            ' ClickToggleButton as the column loaders do.
                            AddPanelNew(ddcvHostRows, "RowGroup", gTB)
                            gBlnAdded = True
                            Exit For
                        End If
                    Next

                    ' Custom rows are searched only when no data row has the name, and they get
                    ' the "RowGroupCustom" tag.
                    If gBlnAdded = False Then
                        For gIntIndex = 0 To DataSource.CustomRows.Count - 1
                            If DataSource.CustomRows(gIntIndex).Name = gStrName Then
                                gTB = GetToggleButton(lstRowCustomItems.Items(gIntIndex), lstRowCustomItems)
                                gTB.IsChecked = True
                                AddPanelNew(ddcvHostRows, "RowGroupCustom", gTB)
                                Exit For
                            End If
                        Next
                    End If
                End If

                ' With 3 rows, calls run with the counter at 0, 1 and 2; after the third call it
                ' equals 3, the row count, and LoadRowsComplete is queued instead of another
                ' LoadRowItem.
                gIntRowItemDelegateCounter = gIntRowItemDelegateCounter + 1

                'recurse if there's more items in the loaded rows
                If gIntRowItemDelegateCounter = DataSource.Rows.Count Then
                    Dim d As TheDelegate = New TheDelegate(AddressOf LoadRowsComplete)
                    ddcvHostRows.Dispatcher.BeginInvoke(d, DispatcherPriority.ApplicationIdle)
                Else
                    Dim d As TheDelegate = New TheDelegate(AddressOf LoadRowItem)
                    ddcvHostRows.Dispatcher.BeginInvoke(d, DispatcherPriority.Background)
                End If
            Else
                'empty rows
                Dim d As TheDelegate = New TheDelegate(AddressOf LoadRowsComplete)
                ddcvHostRows.Dispatcher.BeginInvoke(d, DispatcherPriority.ApplicationIdle)
            End If
        Catch ex As Exception
            If Globals.ThisAddIn.mainWizard IsNot Nothing Then
                Call AppErrorHandler(ex.Message, "LoadRowItem")
            End If
            ' Completion is still queued after an error, so the loading flags and cursor are
            ' reset; rows after the failing one are not added.
            Dim d As TheDelegate = New TheDelegate(AddressOf LoadRowsComplete)
            ddcvHostRows.Dispatcher.BeginInvoke(d, DispatcherPriority.ApplicationIdle)
        End Try

    End Sub

End Class
