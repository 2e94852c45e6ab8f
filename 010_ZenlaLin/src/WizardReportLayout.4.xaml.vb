' Part of a WPF user control for designing a report layout. It has three tabs (text columns,
' columns and rows), and each tab has a drag-drop host whose panels stand for the chosen fields.
' The Loaded handler sets localized captions and scroll templates. Open grouping and quarters
' popups are tracked through the Tag of their buttons ("X" means open, "" means closed), and the
' open and close helpers keep one popup of each pair open at a time. DoSaveLayout checks the
' hosts, copies their panels in display order into DataSource, then needs an Excel application
' before calling DataSource.SaveLayout. While gBlnLoading is set, mouse input and tab side effects
' are suppressed.
Imports Blacklight.Wpf.Controls.DragDrop
Imports System.Linq
Imports Evdavia.XLBI
Imports Evdavia.XLBI.ReportColumn
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading
Imports ZenlaLin.modCommon
Imports System.Windows.Media.Animation
Imports Blacklight.Wpf.Controls
Imports Evdavia.NET.WpfUi.Publishing.Console
Imports Evdavia.NET.WpfUi.Publishing
Imports Evdavia.NET.Integration.Interfaces
Imports System.ComponentModel
Imports Microsoft.Office.Interop
Imports Evdavia.NET.Excel.Win32
Imports evdavia.editor.util.ui.wpf.resx
Imports ZenlaLin.Evdavia.NET.Integration.Excel.Base



Partial Public Class WizardReportLayout
    Inherits System.Windows.Controls.UserControl
    Implements iMenuChild

    ''' <summary>
    ''' Runs ResetSizeChanges before anything else. Any exception goes to AppErrorHandler with its
    ''' message only, so captions after the failing line keep their markup values.
    ''' </summary>
    Private Sub WizardReportLayout_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try

            ResetSizeChanges()

            ' Index 1 is the Columns tab in the Select Case of tcRowColumns_SelectionChanged (0 is
            ' Text Columns, 2 is Rows). Changing it here raises that handler, which highlights the
            ' Columns area unless gBlnLoading is set.
            tcRowColumns.SelectedIndex = 1


            ' Each call passes a resource key together with English text. Repeated captions such
            ' as "(none)" or "Select" use separate numbered keys, so each one can be localized on
            ' its own. The two tooltip keys are shared by the column and row list panes.
            btnMainMenu.Content = GetResValue("MAIN_MENU_WIZARDREPORTLAYOUT", "Main Menu")
            btnClose.Content = GetResValue("BACK_WIZARDREPORTLAYOUT", "Back")
            btnTestPageField.Content = GetResValue("REPORT_FILTER1_WIZARDREPORTLAYOUT", "Report Filter")
            tbReportFilter.Text = GetResValue("REPORT_FILTER2_WIZARDREPORTLAYOUT", "Report Filter")
            tbPageFieldDesc.Text = GetResValue("NONE1_WIZARDREPORTLAYOUT", "(none)")
            btnSelectPageField.Content = GetResValue("SELECT1_WIZARDREPORTLAYOUT", "Select")
            tbReportingTree.Text = GetResValue("REPORTING_TREE_WIZARDREPORTLAYOUT", "Reporting Tree")
            tbReportingTreeDesc.Text = GetResValue("NONE2_WIZARDREPORTLAYOUT", "(none)")
            btnSelectReportingTree.Content = GetResValue("SELECT2_WIZARDREPORTLAYOUT", "Select")
            tbGroupBy.Text = GetResValue("GROUP_BY1_WIZARDREPORTLAYOUT", "Group by...")
            tbGroupColumnsDesc.Text = GetResValue("NONE3_WIZARDREPORTLAYOUT", "(none)")
            btnSelectColumnGroup.Content = GetResValue("SELECT3_WIZARDREPORTLAYOUT", "Select")
            lblTextColumns.Text = GetResValue("TEXT_COLUMNS1_WIZARDREPORTLAYOUT", "Text Columns")
            lblColumns.Content = GetResValue("COLUMNS1_WIZARDREPORTLAYOUT", "Columns")
            btnAddSpacer.Content = GetResValue("ADD_SPACER1_WIZARDREPORTLAYOUT", "Add Spacer")
            btnTestSegments.Content = GetResValue("GROUP_BY2_WIZARDREPORTLAYOUT", "Group By")
            btnClearAllMeasureColumns.Content = GetResValue("CLEAR_ALL1_WIZARDREPORTLAYOUT", "Clear All")
            btnToggleTotals.Content = GetResValue("TOTALS_WIZARDREPORTLAYOUT", "Totals")
            tbGroupBy1.Text = GetResValue("GROUP_BY3_WIZARDREPORTLAYOUT", "Group by...")
            tbRowGroup1Desc.Text = GetResValue("NONE4_WIZARDREPORTLAYOUT", "(none)")
            btnSelectR1.Content = GetResValue("SELECT4_WIZARDREPORTLAYOUT", "Select")
            lblRows.Content = GetResValue("ROWS1_WIZARDREPORTLAYOUT", "Rows")
            tbRowGrouping2.Text = GetResValue("THEN_GROUP_BY1_WIZARDREPORTLAYOUT", "And then group by...")
            tbRowGroup2Desc.Text = GetResValue("NONE5_WIZARDREPORTLAYOUT", "(none)")
            btnSelectR2.Content = GetResValue("SELECT5_WIZARDREPORTLAYOUT", "Select")
            tbThenGroupBy.Text = GetResValue("THEN_GROUP_BY2_WIZARDREPORTLAYOUT", "And then group by...")
            tbRowGroup3Desc.Text = GetResValue("NONE6_WIZARDREPORTLAYOUT", "(none)")
            btnSelectR3.Content = GetResValue("SELECT6_WIZARDREPORTLAYOUT", "Select")
            btnAddSpacerRows.Content = GetResValue("ADD_SPACER2_WIZARDREPORTLAYOUT", "Add Spacer")
            btnClearAllRowsColumns.Content = GetResValue("CLEAR_ALL2_WIZARDREPORTLAYOUT", "Clear All")
            tiTextColumns.Header = GetResValue("TEXT_COLUMNS2_WIZARDREPORTLAYOUT", "Text Columns")
            tiColumns.Header = GetResValue("COLUMNS2_WIZARDREPORTLAYOUT", "Columns")
            tiRows.Header = GetResValue("ROWS2_WIZARDREPORTLAYOUT", "Rows")
            btnGrouping.Content = GetResValue("AUTO_WIZARDREPORTLAYOUT", "Auto")
            btnQuarters.Content = GetResValue("QUARTERS_WIZARDREPORTLAYOUT", "Quarters")
            cbSubtotalsBottom.Content = GetResValue("SHOW_SUBTOTALS_BOTTOM_WIZARDREPORTLAYOUT", "Show Subtotals at Bottom")
            tbSearch.Text = GetResValue("SEARCH_WIZARDREPORTLAYOUT", "Search")
            btnCancelSearch.ToolTip = GetResValue("REMOVE_SEARCHFILTER_WIZARDREPORTLAYOUT", "Remove Search Filter")
            btnOkSearch.ToolTip = GetResValue("APPLY_SEARCHFILTER_WIZARDREPORTLAYOUT", "Apply Search Filter")
            btnSaveLayout.Content = GetResValue("SAVE_WIZARDREPORTLAYOUT", "Save")
            btnRunReport.Content = GetResValue("GENERATE_LAYOUT_WIZARDREPORTLAYOUT", "Generate Layout")
            btnToggleCollapsedAll.Content = GetResValue("COLLAPSE_ALL_WIZARDREPORTLAYOUT", "Collapse All")
            btnLoad.Content = GetResValue("LOAD_WIZARDREPORTLAYOUT", "Load")
            tbSetFirst.Text = GetResValue("SET_PRIMARY_GROUPING_LEVEL_WIZARDREPORTLAYOUT", "Set Primary Grouping Level")
            txtSelectField1.Text = GetResValue("ZENLALIN_WIZARDREPORTLAYOUT_SELECT_A_FIELD", "Select a field:")
            lstDataItems.ToolTip = GetResValue("ZENLALIN_REPORTLAYOUT_FILTER1_ITEMSLIST_PANE_TOOLTIP", "Standard Items")
            lstCustomItems.ToolTip = GetResValue("ZENLALIN_REPORTLAYOUT_FILTER2_ITEMSLIST_PANE_TOOLTIP", "Calculated Items")
            lstRowDataItems.ToolTip = GetResValue("ZENLALIN_REPORTLAYOUT_FILTER1_ITEMSLIST_PANE_TOOLTIP", "Standard Items")
            lstRowCustomItems.ToolTip = GetResValue("ZENLALIN_REPORTLAYOUT_FILTER2_ITEMSLIST_PANE_TOOLTIP", "Calculated Items")

            ' These strings go into the control's resource dictionary instead of onto a named
            ' control, so any element that refers to these keys as resources shows the localized
            ' text.
            Me.Resources("EditFormulaResource") = GetResValue("EDIT_FORMULA_WIZARDREPORTLAYOUT", "Edit Formula")
            Me.Resources("DeleteFormulaResource") = GetResValue("DELETE_FORMULA_WIZARDREPORTLAYOUT", "Delete Formula")
            Me.Resources("NewFormulaResource") = GetResValue("NEW_FORMULA_WIZARDREPORTLAYOUT", "New Formula")
            Me.Resources("ToggleSwitchSignResource") = GetResValue("TOGGLE_SWITCH_SIGN_WIZARDREPORTLAYOUT", "Toggle Switch Sign")
            Me.Resources("ReportLayoutHeadingText") = GetResValue("SKIN_REPORT_LAYOUT_HEADING_TEXT", "Report Designer")

            ' The same ScrollViewer template is applied to all three drag-drop hosts, so columns,
            ' text columns and rows scroll the same way.
            ddcHost.SetScrollViewerTemplate(Resources("ScrollViewerControlTemplate1"))
            ddcHostLeft.SetScrollViewerTemplate(Resources("ScrollViewerControlTemplate1"))
            ddcvHostRows.SetScrollViewerTemplate(Resources("ScrollViewerControlTemplate1"))

        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Marks the mouse-down as handled in the tunnelling preview phase while gBlnLoading is True,
    ''' so clicks never reach child controls during a load.
    ''' </summary>
    Private Sub WizardReportLayout_PreviewMouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        If gBlnLoading = True Then
            e.Handled = True
        End If
    End Sub


    ''' <summary>
    ''' Reports a successful DataSource save. Unlike the validation messages in DoSaveLayout, it
    ''' passes an empty second argument to ShowMessage.
    ''' </summary>
    Private Sub DataSource_LayoutSaved()
        ShowMessage(GetResValue("LAYOUT_SAVED_SUCCESSFULLY_WIZARDREPORTLAYOUT_DATASOURCE_LAYOUTSAVED", "Layout Saved Successfully!"), "")
    End Sub

    ''' <summary>
    ''' Shows the error text from DataSource unchanged, with no localization.
    ''' </summary>
    Private Sub DataSource_LayoutSaveError(ByVal ErrorMessage As String)
        ShowMessage(ErrorMessage, "")
    End Sub

    ''' <summary>
    ''' One slider drives both the column and the row width resources, so panels in every host
    ''' resize together. For example, a value of 120 sets both ColumnTBWidth and RowTBWidth to 120.
    ''' </summary>
    Private Sub sliderItemSize_ValueChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of System.Double)) Handles sliderItemSize.ValueChanged
        'ColumnTBWidth
        Me.Resources("ColumnTBWidth") = sliderItemSize.Value
        Me.Resources("RowTBWidth") = sliderItemSize.Value
    End Sub

    ''' <summary>
    ''' Same as the width slider, applied to the column and row height resources.
    ''' </summary>
    Private Sub sliderItemSizeHeight_ValueChanged(sender As System.Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of System.Double)) Handles sliderItemSizeHeight.ValueChanged
        'ColumnTBHeight
        Me.Resources("ColumnTBHeight") = sliderItemSizeHeight.Value
        Me.Resources("RowTBHeight") = sliderItemSizeHeight.Value
    End Sub

    ''' <summary>
    ''' Calls ResetToggles before adding a spacer to the column host, with GetTag(False) as its tag,
    ''' then calls ResizePanel with an empty argument to refit the panels.
    ''' </summary>
    Private Sub btnAddSpacer_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAddSpacer.Click
        ResetToggles()
        AddSpacerPanelNew(ddcHost, GetTag(False), GetResValue("SPACER_WIZARDREPORTLAYOUT", "Spacer"))
        ResizePanel("")
    End Sub

    ''' <summary>
    ''' Rows counterpart of btnAddSpacer_Click: it targets ddcvHostRows and uses GetTag(True).
    ''' </summary>
    Private Sub btnAddSpacerRows_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAddSpacerRows.Click
        ResetToggles()
        AddSpacerPanelNew(ddcvHostRows, GetTag(True), GetResValue("SPACER_WIZARDREPORTLAYOUT", "Spacer"))
        ResizePanel("")
    End Sub


    ''' <summary>
    ''' Spacer panels are recognised by "ddPanelSp___Spacer" in their Name and show that name. Every
    ''' other panel shows its Header text in txtInfo.
    ''' </summary>
    Private Sub DragPanel_Click(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim mPanel As DragDockPanel = DirectCast(sender, DragDockPanel)
        Dim strName As String
        strName = mPanel.Name
        If strName.Contains("ddPanelSp___Spacer") Then
            txtInfo.Text = strName
        Else

            txtInfo.Text = CType(mPanel, System.Windows.Controls.HeaderedContentControl).Header
        End If
    End Sub


    ''' <summary>
    ''' Right-clicking a panel removes it. Open grouping or quarters popups are closed first.
    ''' Spacers are removed directly. For other panels, the panel's Tag names its source list box,
    ''' whose toggle buttons are searched for one whose Tag equals the panel's Name.
    ''' </summary>
    Private Sub DragPanel_RightClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If Not btnGrouping.Tag = "" Then
            CloseBorderGrouping()
        End If

        If Not btnQuarters.Tag = "" Then
            CloseBorderGroupingQ()
        End If

        Dim mPanel As Blacklight.Wpf.Controls.DragDockPanel = DirectCast(sender, Blacklight.Wpf.Controls.DragDockPanel)
        Dim strName As String
        strName = mPanel.Name
        Dim lboxtag As String
        lboxtag = mPanel.Tag

        If strName.Contains("ddPanelSp___Spacer") Then
            RemoveSpacer(strName, lboxtag)

            Exit Sub
        End If

        Dim tbHost As ToggleButton
        ' Left untyped so the loop accepts list items of any type.
        Dim objItem

        For Each objItem In GetListBox(lboxtag).Items
            tbHost = GetToggleButton(objItem, lboxtag)
            If Not IsNothing(tbHost) Then
                Dim tName As String
                tName = tbHost.Tag
                If tName = strName Then
                    ' Unchecks the toggle and then runs the same ClickToggleButton path a user
                    ' click would, so removal happens through the normal toggle logic. The host's
                    ' layout is then refreshed, and the loop stops at the first match.
                    tbHost.IsChecked = False
                    ClickToggleButton(tbHost, lboxtag)
                    GetDDPHost(lboxtag).UpdateLayout()
                    Exit For
                End If
            End If
        Next
        ' Cleared even when no toggle matched. Spacer removals leave earlier in the method and
        ' skip this line.
        txtInfo.Text = ""

    End Sub

    ''' <summary>
    ''' Shows a wait cursor while the tab switch runs and closes any open popups. The Nothing checks
    ''' guard against the handler running before those controls are set. While not loading, it
    ''' removes the current filter for the new tab index, hides the auto buttons, highlights the
    ''' chosen area, and shows the auto buttons again only on the Columns tab.
    ''' </summary>
    Private Sub tcRowColumns_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles tcRowColumns.SelectionChanged
        Me.Cursor = System.Windows.Input.Cursors.Wait

        If Not btnGrouping Is Nothing Then
            If Not btnGrouping.Tag = "" Then
                CloseBorderGrouping()
            End If
        End If

        If Not btnQuarters Is Nothing Then
            If Not btnQuarters.Tag = "" Then
                CloseBorderGroupingQ()
            End If
        End If
        If Not gBlnLoading Then
            RemoveCurrentFilter(tcRowColumns.SelectedIndex)

            ' The animations run only when both border elements exist.
            If Not borderGroupingButton Is Nothing AndAlso Not borderQuartersButton Is Nothing Then RunAnimation("HideAutoButtons")

            Select Case tcRowColumns.SelectedIndex
                Case 1
                    HighlightArea("Columns")
                    If Not borderGroupingButton Is Nothing AndAlso Not borderQuartersButton Is Nothing Then RunAnimation("ShowAutoButtons")
                Case 2
                    HighlightArea("Rows")
                Case 0
                    HighlightArea("TextColumns")
            End Select
        End If

        Me.Cursor = System.Windows.Input.Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Expects a Storyboard stored in this control's resources under Name. Begin(Me) resolves the
    ''' storyboard's targets within this control.
    ''' </summary>
    Private Sub RunAnimation(Name As String)
        Dim sb As Storyboard
        sb = CType(Resources(Name), Storyboard)
        sb.Begin(Me)
    End Sub


    ''' <summary>
    ''' A Save button click runs DoSaveLayout non-silently.
    ''' </summary>
    Private Sub btnSaveLayout_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSaveLayout.Click
        DoSaveLayout()
    End Sub
    ''' <summary>
    ''' Entry point for outside callers. It saves silently and returns whether validation and the
    ''' save both succeeded.
    ''' </summary>
    Public Function SaveLayout() As Boolean
        Return DoSaveLayout(True)
    End Function
    ''' <summary>
    ''' Works in two phases: validation and copying into DataSource, then saving through DataSource.
    ''' The validation checks do not stop at the first failure, so the user can see several messages
    ''' in a row. It returns False on any failed check, on an exception, when no Excel application
    ''' is found, or when DataSource.SaveLayout returns False.
    ''' </summary>
    Private Function DoSaveLayout(Optional ByVal Silent As Boolean = False) As Boolean
        Dim bRVal As Boolean = True
        Try
            Me.Cursor = System.Windows.Input.Cursors.Wait
            'Ensure the main grouping level is set - if not, force the user to do it
            If gBlnNewReport AndAlso String.IsNullOrEmpty(RowGroupingField1) Then
                ' Only new reports must have the primary row grouping field. The second argument
                ' tags the message for ShowMessage.
                ShowMessage(GetResValue("ROW_GROUPING_FIELD_NOT_SET_WIZARDREPORTLAYOUT_DOSAVELAYOUT", "The primary Row Grouping Field has not been Set."), "OpenRowGrouping1")
                Me.Cursor = System.Windows.Input.Cursors.Arrow
                bRVal = False
            End If

            ' Spacer panels count as children, so a host that holds only a spacer passes this
            ' check.
            If ddcHost.Children.Count = 0 Then
                ShowMessage(GetResValue("SELECT_COLUMN_FIELD_WIZARDREPORTLAYOUT_DOSAVELAYOUT", "You must select at least one Column field."), "ColumnsZero")
                Me.Cursor = System.Windows.Input.Cursors.Arrow
                bRVal = False
            End If

            ' An empty text-columns host blocks the save without showing any message.
            If ddcHostLeft.Children.Count = 0 Then
                Me.Cursor = System.Windows.Input.Cursors.Arrow
                bRVal = False
            End If

            If ddcvHostRows.Children.Count = 0 Then
                ShowMessage(GetResValue("SELECT_ROW_FIELD_WIZARDREPORTLAYOUT_DOSAVELAYOUT", "You must select at least one Row field."), "RowsZero")
                Me.Cursor = System.Windows.Input.Cursors.Arrow
                bRVal = False
            End If

            ' Each collection is cleared and rebuilt in host child order, so the panel order on
            ' screen becomes the column and row order of the layout. Spacers are stored under
            ' their display Text, and fields under RawData.
            If bRVal Then
                'Measure Columns
                DataSource.MeasureColumns.Clear()
                ' Every child of ddcHost must be a dragPanel. Any other type fails the For Each
                ' cast and ends up in the "DoSaveLayout1" handler.
                For Each dp As dragPanel In ddcHost.Children
                    If dp.Name.Contains("ddPanelSp___Spacer") Then
                        DataSource.MeasureColumns.Add(GetSimpleRC(dp.Text, ReportColumnType.Spacer))
                    Else
                        DataSource.MeasureColumns.Add(GetSimpleRC(dp.RawData, ReportColumnType.Normal))
                    End If
                Next

                'Left Columns
                DataSource.LeftColumns.Clear()
                For Each dp As dragPanel In ddcHostLeft.Children
                    If dp.Name.Contains("ddPanelSp___Spacer") Then
                        DataSource.LeftColumns.Add(GetSimpleRC(dp.Text, ReportColumnType.Spacer))
                    Else
                        DataSource.LeftColumns.Add(GetSimpleRC(dp.RawData, ReportColumnType.Normal))
                    End If
                Next

                'Rows
                DataSource.Rows.Clear()
                ' The rows host holds dragPanelHoriz panels instead of dragPanel.
                For Each dp As dragPanelHoriz In ddcvHostRows.Children
                    If dp.Name.Contains("ddPanelSp___Spacer") Then
                        DataSource.Rows.Add(GetSimpleRC(dp.Text, ReportColumnType.Spacer))
                    Else
                        DataSource.Rows.Add(GetSimpleRC(dp.RawData, ReportColumnType.Normal))
                    End If
                Next

                ' Grouping, filter, page and reporting-tree selections are copied from this
                ' control's own members into DataSource.
                DataSource.PageField = PageField

                DataSource.SegmentField = SegmentField

                'Filter Field
                DataSource.FilterField = Filter
                DataSource.RowGroupingField2 = RowGroupingField2
                DataSource.RowGroupingField3 = RowGroupingField3
                DataSource.PageFieldDisplay = PageFieldDisplay
                DataSource.SegmentFieldDisplay = SegmentFieldDisplay
                DataSource.RowGroupingField2Display = RowGroupingField2Display
                DataSource.RowGroupingField3Display = RowGroupingField3Display
                DataSource.ReportingTreeField = ReportingTreeField

                ' Sets the definition filename only when DataSource has none and a global filename
                ' is available, so an existing filename is never overwritten.
                If String.IsNullOrEmpty(DataSource.GetReportDefinitionFilename) AndAlso Not String.IsNullOrEmpty(gStrReportFilename) Then
                    DataSource.SetReportDefinitionFilename(gStrReportFilename)
                End If
            End If
        Catch ex As Exception
            ' Tagged "DoSaveLayout1" to tell copy-phase errors apart from save-phase errors
            ' ("DoSaveLayout2").
            AppErrorHandler(ex.Message, "DoSaveLayout1")
            bRVal = False
            Me.Cursor = System.Windows.Input.Cursors.Arrow
        End Try
        ' The save phase runs only if validation and copying both succeeded.
        If bRVal Then 'Everything fine so far... Let's try and save this stuff
            Dim objApplication As Object = Nothing
            Try

                Try
                    ' Has its own Try so that failing to get Excel shows a critical message box
                    ' instead of going through AppErrorHandler. objApplication then stays Nothing,
                    ' and the method returns False.
                    objApplication = GetExcelApplication(Globals.ThisAddIn.WorkbookName)
                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.Critical, GetResValue("ERROR_ACQUIRING_EXCEL1_MODCOMMON_EXECUTEREPORT", "Error Acquiring Excel"))
                End Try

                If objApplication IsNot Nothing Then
                    ' The Excel object is only checked for presence. Silent is passed through to
                    ' DataSource.SaveLayout unchanged.
                    If Not DataSource.SaveLayout(Silent) Then bRVal = False
                    objApplication = Nothing
                Else
                    bRVal = False
                End If

                Me.Cursor = System.Windows.Input.Cursors.Arrow

            Catch ex As Exception
                AppErrorHandler(ex.Message, "DoSaveLayout2")
                bRVal = False
                Me.Cursor = System.Windows.Input.Cursors.Arrow
            Finally
                ' Drops the reference and forces a garbage collection with a finalizer wait, so
                ' COM wrappers for the Excel object can be released promptly.
                objApplication = Nothing
                GC.Collect()
                GC.WaitForPendingFinalizers()
                GC.WaitForFullGCComplete()
            End Try
        End If
        Return bRVal
    End Function

    ''' <summary>
    ''' ReportColumnType.Normal maps to the Normal simple type, and any other value maps to Spacer.
    ''' IIf returns Object, so its result is converted implicitly to the constructor's parameter
    ''' type.
    ''' </summary>
    Private Function GetSimpleRC(Name As String, Type As ReportColumnType) As ReportColumnSimple
        Return New ReportColumnSimple(Name, IIf(Type = ReportColumnType.Normal, ReportColumnSimple.eReportColumnSimpleType.Normal, ReportColumnSimple.eReportColumnSimpleType.Spacer))
    End Function

    ''' <summary>
    ''' Reloads the three hosts in a fixed order: measure columns, then left columns, then rows.
    ''' </summary>
    Private Sub btnLoad_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        LoadMeasureColumns()
        LoadLeftColumns()
        LoadRows()
    End Sub

    ''' <summary>
    ''' Reaches the toggle button through the menu item's parent ContextMenu and its
    ''' PlacementTarget. The button's Content must be a String, and its underscores become spaces
    ''' before the lookup. For example, "Net_Sales" becomes "Net Sales".
    ''' </summary>
    Private Sub tbThis_ContextMenu_SwitchSign_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim mi As System.Windows.Controls.MenuItem = CType(sender, System.Windows.Controls.MenuItem)
        Dim cm As System.Windows.Controls.ContextMenu = CType(mi.Parent, System.Windows.Controls.ContextMenu)
        Dim tbHost As ToggleButton = CType(cm.PlacementTarget, ToggleButton)
        Dim strName As String = CType(tbHost.Content, String)
        strName = strName.Replace("_", " ")
        DataSource.ToggleGroupSetSign(strName)
    End Sub

    ''' <summary>
    ''' Adds the right-clicked field as a text column only if its toggle is not yet checked, so a
    ''' field is never added twice. The toggle is checked first, then AddPanelNew is called with the
    ''' "LeftColumn" kind.
    ''' </summary>
    Private Sub tbThis_ContextMenu_AddTextColumn_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim mi As System.Windows.Controls.MenuItem = CType(sender, System.Windows.Controls.MenuItem)
        Dim cm As System.Windows.Controls.ContextMenu = CType(mi.Parent, System.Windows.Controls.ContextMenu)
        Dim tbHost As ToggleButton = CType(cm.PlacementTarget, ToggleButton)

        If Not tbHost.IsChecked Then
            tbHost.IsChecked = True
            Dim dp As System.Windows.UIElement
            dp = ddcHostLeft
            AddPanelNew(dp, "LeftColumn", tbHost)
            ddcHostLeft = dp
        End If

    End Sub

    ''' <summary>
    ''' Marks right-button presses as handled in the preview phase, so the list boxes never process
    ''' them.
    ''' </summary>
    Private Sub lstDataItems_PreviewMouseRightButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lstDataItems.PreviewMouseRightButtonDown
        e.Handled = True
    End Sub

    Private Sub lstCustomItems_PreviewMouseRightButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        e.Handled = True
    End Sub

    Private Sub lstRowDataItems_PreviewMouseRightButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        e.Handled = True
    End Sub

    Private Sub lstRowCustomItems_PreviewMouseRightButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        e.Handled = True
    End Sub


    ''' <summary>
    ''' A click toggles the Auto popup. If it is closed, any other open grouping or quarters popup
    ''' is closed first, then this one is opened. If it is open, it is closed.
    ''' </summary>
    Private Sub btnGrouping_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnGrouping.Click
        If btnGrouping.Tag = "" Then
            If Not btnGroupingCustom.Tag = "" Then
                CloseBorderGrouping()
            End If
            If Not btnQuarters.Tag = "" Then
                CloseBorderGroupingQ()
            End If

            If Not btnQuartersCustom.Tag = "" Then
                CloseBorderGroupingQ()
            End If

            OpenBorderGrouping(False)
        Else
            CloseBorderGrouping()
        End If
    End Sub

    ''' <summary>
    ''' Same toggle logic as btnGrouping_Click for the custom grouping button. Both grouping buttons
    ''' share one border, opened in custom mode here.
    ''' </summary>
    Private Sub btnGroupingCustom_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnGroupingCustom.Click
        If btnGroupingCustom.Tag = "" Then
            If Not btnGrouping.Tag = "" Then
                CloseBorderGrouping()
            End If
            If Not btnQuarters.Tag = "" Then
                CloseBorderGroupingQ()
            End If
            If Not btnQuartersCustom.Tag = "" Then
                CloseBorderGroupingQ()
            End If
            OpenBorderGrouping(True)
        Else
            CloseBorderGrouping()
        End If

    End Sub

    ''' <summary>
    ''' Same toggle logic as btnGrouping_Click for the Quarters popup, which is opened in non-custom
    ''' mode.
    ''' </summary>
    Private Sub btnQuarters_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnQuarters.Click
        If btnQuarters.Tag = "" Then
            If Not btnGrouping.Tag = "" Then
                CloseBorderGrouping()
            End If
            If Not btnGroupingCustom.Tag = "" Then
                CloseBorderGrouping()
            End If
            If Not btnQuartersCustom.Tag = "" Then
                CloseBorderGroupingQ()
            End If
            OpenBorderGroupingQ(False)
        Else
            CloseBorderGroupingQ()
        End If
    End Sub

    ''' <summary>
    ''' Custom counterpart of btnQuarters_Click, which opens the quarters border in custom mode.
    ''' </summary>
    Private Sub btnQuartersCustom_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnQuartersCustom.Click
        If btnQuartersCustom.Tag = "" Then
            If Not btnGrouping.Tag = "" Then
                CloseBorderGrouping()
            End If
            If Not btnGroupingCustom.Tag = "" Then
                CloseBorderGrouping()
            End If
            If Not btnQuarters.Tag = "" Then
                CloseBorderGroupingQ()
            End If
            OpenBorderGroupingQ(True)
        Else
            CloseBorderGroupingQ()
        End If
    End Sub

    ''' <summary>
    ''' Marks only the chosen button as open, then animates the border in the matching mode.
    ''' </summary>
    Private Sub OpenBorderGrouping(ByVal Custom As Boolean)
        If Custom Then
            btnGroupingCustom.Tag = "X"
        Else
            btnGrouping.Tag = "X"
        End If
        AnimateBorderGrouping(True, Custom)
    End Sub

    ''' <summary>
    ''' Resets both grouping buttons whichever one opened the border, unchecking them and clearing
    ''' their Tag. This lets later "Tag = empty" checks treat both as closed.
    ''' </summary>
    Private Sub CloseBorderGrouping()
        AnimateBorderGrouping(False, False)
        btnGrouping.IsChecked = False
        btnGrouping.Tag = ""

        btnGroupingCustom.IsChecked = False
        btnGroupingCustom.Tag = ""
    End Sub

    ''' <summary>
    ''' Quarters counterpart of OpenBorderGrouping.
    ''' </summary>
    Private Sub OpenBorderGroupingQ(ByVal Custom As Boolean)
        If Custom Then
            btnQuartersCustom.Tag = "X"
        Else
            btnQuarters.Tag = "X"
        End If
        AnimateBorderGroupingQ(True, Custom)
    End Sub

    ''' <summary>
    ''' Resets both quarters buttons, just as CloseBorderGrouping does for the grouping pair.
    ''' </summary>
    Private Sub CloseBorderGroupingQ()
        AnimateBorderGroupingQ(False, False)
        btnQuarters.IsChecked = False
        btnQuarters.Tag = ""

        btnQuartersCustom.IsChecked = False
        btnQuartersCustom.Tag = ""
    End Sub


End Class
