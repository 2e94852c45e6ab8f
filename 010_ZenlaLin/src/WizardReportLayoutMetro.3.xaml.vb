' Code-behind for a WPF user control in which a report layout is built from drag-dock panels in
' three hosts, one each for text columns, columns and rows, with further tabs for row sets,
' calculations and layout options. On Loaded it fills captions, tooltips and a few resource
' strings from localized values and gives all three hosts the same scroll-viewer template.
' Left-clicking a panel shows its name or header in txtInfo. Right-clicking removes a spacer
' panel, or unchecks the toggle button linked to the panel in the list that the panel's Tag
' selects. Shared flags such as gBlnLoading, gBlnRemovingFilter and gBlnLoadingTabControl decide
' how much of the input and tab-change handling runs, and every save goes through DoSaveLayout.
Imports Blacklight.Wpf.Controls
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Animation
Imports System.Windows.Interop
Imports System.Runtime.InteropServices
Imports System.Xaml
Imports Evdavia.NET.ReportingTrees
Imports ZenlaLin.Evdavia.Engines
Imports System.Windows.Input

Imports System.Linq
Imports Evdavia.NET
Imports Evdavia.NET.IO
Imports Evdavia.NET.WPFUI.Metro


Partial Public Class WizardReportLayoutMetro
    Inherits UserControl
    Implements iMenuChild

#Region "EVENTS"

    ''' <summary>
    ''' Sets up the control each time it is loaded. If any step throws, the remaining captions keep
    ''' their designer text, and only the exception message is passed to AppErrorHandler.
    ''' </summary>
    Private Sub WizardReportLayout_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Try
            ' Size changes are reset before the tabs and texts are touched, so the first layout
            ' pass starts from the default panel sizes.
            ResetSizeChanges()

            ' Setting the first tab raises tcRowColumns_SelectionChanged only when the index
            ' actually changes; that handler then takes its index-0 path.
            tcRowColumns.SelectedIndex = 0

            ' Each caption is fetched from GetResValue with a resource key, and the English text
            ' is passed as the second argument.
            tbDescription.Text = GetResValue("ZENLALIN_ACCOUNTDESCRIPTIONS", "ACCOUNT DESCRIPTIONS")

            'Text menu headings

            btnMainMenu.Content = GetResValue("MAIN_MENU_WIZARDREPORTLAYOUT", "Main Menu")

            ' Some keys differ from the button's name, for example SELECT4 for btnSelectR1, so
            ' keys must be matched to controls by reading these calls rather than by their
            ' numbering.
            btnClose.Content = GetResValue("BACK_WIZARDREPORTLAYOUT", "Back")

            btnTestPageField.Content = GetResValue("REPORT_FILTER1_WIZARDREPORTLAYOUT", "Report Filter")

            tbReportFilter.Text = GetResValue("REPORT_FILTER2_WIZARDREPORTLAYOUT", "Report Filter")

            tbPageFieldDesc.Text = GetResValue("NONE1_WIZARDREPORTLAYOUT", "(none)")

            btnSelectPageField.Content = GetResValue("SELECT1_WIZARDREPORTLAYOUT", "Select")

            tbReportingTree.Text = GetResValue("REPORTING_TREE_WIZARDREPORTLAYOUT", "Reporting Tree")

            tbReportingTreeDesc.Text = GetResValue("NONE2_WIZARDREPORTLAYOUT", "(none)")

            btnSelectReportingTree.Content = GetResValue("SELECT2_WIZARDREPORTLAYOUT", "Select")

            tbGroupColumnsDesc.Text = GetResValue("NONE3_WIZARDREPORTLAYOUT", "(none)")

            btnSelectColumnGroup.Content = GetResValue("SELECT3_WIZARDREPORTLAYOUT", "Select")

            lblTextColumns.Text = GetResValue("TEXT_COLUMNS1_WIZARDREPORTLAYOUT", "text columns")

            lblColumns.Content = GetResValue("COLUMNS1_WIZARDREPORTLAYOUT", "columns")

            btnAddSpacer.Content = GetResValue("ADD_SPACER1_WIZARDREPORTLAYOUT", "Add Spacer")
            btnAddSpacer.ToolTip = GetResValue("ADD_SPACER1_WIZARDREPORTLAYOUT", "Add Spacer")

            ' This Content is replaced further down by the ZENLALIN_CLEARALLMEASURECOLUMNS text,
            ' because the later assignment is the one that remains; the tooltip set here stays.
            btnClearAllMeasureColumns.Content = GetResValue("CLEAR_ALL1_WIZARDREPORTLAYOUT", "Clear All")
            btnClearAllMeasureColumns.ToolTip = GetResValue("CLEAR_ALL1_WIZARDREPORTLAYOUT", "Clear All")

            tbGroupBy1.Text = GetResValue("ZENLALIN_SELECTROWSET", "Select Row Set")

            tbRowGroup1Desc.Text = GetResValue("NONE4_WIZARDREPORTLAYOUT", "(none)")

            btnSelectR1.Content = GetResValue("SELECT4_WIZARDREPORTLAYOUT", "Select")

            lblRows.Content = GetResValue("ROWS1_WIZARDREPORTLAYOUT", "rows")

            tbRowGrouping2.Text = GetResValue("THEN_GROUP_BY1_WIZARDREPORTLAYOUT", "And then group by...")

            tbRowGroup2Desc.Text = GetResValue("NONE5_WIZARDREPORTLAYOUT", "(none)")

            btnSelectR2.Content = GetResValue("SELECT5_WIZARDREPORTLAYOUT", "Select")

            tbThenGroupBy.Text = GetResValue("THEN_GROUP_BY2_WIZARDREPORTLAYOUT", "And then group by...")

            tbRowGroup3Desc.Text = GetResValue("NONE6_WIZARDREPORTLAYOUT", "(none)")

            btnSelectR3.Content = GetResValue("SELECT6_WIZARDREPORTLAYOUT", "Select")

            btnAddSpacerRows.Content = GetResValue("ADD_SPACER2_WIZARDREPORTLAYOUT", "Add Spacer")
            btnAddSpacerRows.ToolTip = GetResValue("ADD_SPACER2_WIZARDREPORTLAYOUT", "Add Spacer")

            ' As with the measure columns, Content is set again from ZENLALIN_CLEARALLROWSCOLUMNS
            ' below, while this tooltip remains.
            btnClearAllRowsColumns.Content = GetResValue("CLEAR_ALL2_WIZARDREPORTLAYOUT", "Clear All")
            btnClearAllRowsColumns.ToolTip = GetResValue("CLEAR_ALL2_WIZARDREPORTLAYOUT", "Clear All")

            tiTextColumns.Header = GetResValue("TEXT_COLUMNS2_WIZARDREPORTLAYOUT", "text columns")
            tiTextColumns.ToolTip = GetResValue("TEXT_COLUMNS2_WIZARDREPORTLAYOUT", "text columns")

            tiColumns.Header = GetResValue("COLUMNS2_WIZARDREPORTLAYOUT", "columns")
            tiColumns.ToolTip = GetResValue("COLUMNS2_WIZARDREPORTLAYOUT", "columns")

            tiRows.Header = GetResValue("ROWS2_WIZARDREPORTLAYOUT", "rows")
            tiRows.ToolTip = GetResValue("ROWS2_WIZARDREPORTLAYOUT", "rows")

            btnGrouping.Content = GetResValue("AUTO_WIZARDREPORTLAYOUT", "Auto")
            btnQuarters.Content = GetResValue("QUARTERS_WIZARDREPORTLAYOUT", "Quarters")

            btnCancelSearch.ToolTip = GetResValue("REMOVE_SEARCHFILTER_WIZARDREPORTLAYOUT", "Remove Search Filter")

            btnOkSearch.ToolTip = GetResValue("APPLY_SEARCHFILTER_WIZARDREPORTLAYOUT", "Apply Search Filter")

            btnSaveLayout.Content = GetResValue("SAVE_WIZARDREPORTLAYOUT", "Save Layout")
            btnSaveLayout.ToolTip = GetResValue("SAVE_WIZARDREPORTLAYOUT", "Save Layout")

            btnRunReport.Content = GetResValue("GENERATE_LAYOUT_WIZARDREPORTLAYOUT_METRO", "Generate")
            btnRunReport.ToolTip = GetResValue("GENERATE_LAYOUT_WIZARDREPORTLAYOUT_METRO", "Generate")

            btnToggleCollapsedAll.Content = GetResValue("COLLAPSE_ALL_WIZARDREPORTLAYOUT", "Collapse All")
            btnToggleCollapsedAll.ToolTip = GetResValue("COLLAPSE_ALL_WIZARDREPORTLAYOUT", "Collapse All")

            btnLoad.Content = GetResValue("LOAD_WIZARDREPORTLAYOUT", "Load")

            tbSetFirst.Text = GetResValue("ZENLALIN_SELECT_A_ROWSET", "Select a Row Set")

            txtSelectField1.Text = GetResValue("ZENLALIN_WIZARDREPORTLAYOUTMETRO_SELECT_GROUPBY_FIELD", "Select Group By field:")

            chkShowAccountDetail.Content = GetResValue("ZENLALIN_SHOWACCOUNTDETAIL", "Show Account Detail")
            chkShowAccountDetail.ToolTip = GetResValue("ZENLALIN_SHOWACCOUNTDETAIL_TOOLTIP", "Selecting this option may slow down the layout generation.")

            chkShowSubtotalsAtBottom.Content = GetResValue("SHOW_SUBTOTALS_BOTTOM_WIZARDREPORTLAYOUT", "Show Subtotals at Bottom")

            tiLayoutOptions.Header = GetResValue("ZENLALIN_LAYOUTOPTIONS", "layout options")
            tiLayoutOptions.ToolTip = GetResValue("ZENLALIN_LAYOUTOPTIONS", "layout options")

            ' btnTextColumnsHelp.Content is assigned again from ZENLALIN_TEXTCOLUMNSHELP further
            ' down, and that later value is the one shown.
            btnTextColumnsHelp.Content = GetResValue("ZENLALIN_HELP", "Help")

            optionsTextBlock.Text = GetResValue("ZENLALIN_OPTIONSTEXTBLOCK", "OPTIONS")

            layoutDesign.Header = GetResValue("ZENLALIN_LAYOUTDESIGN", "layout design")
            layoutDesign.ToolTip = GetResValue("ZENLALIN_LAYOUTDESIGN", "layout design")

            rowSets.Header = GetResValue("ZENLALIN_ROWSETS", "row sets")
            rowSets.ToolTip = GetResValue("ZENLALIN_ROWSETS", "row sets")

            tbGroupBy.Text = GetResValue("ZENLALIN_GROUPBY", "Group by")
            tbGroupBy.ToolTip = GetResValue("ZENLALIN_GROUPBY", "Group by")

            btnClearColumnGroup.Content = GetResValue("ZENLALIN_CLEARCOLUMNGROUP", "clear")
            btnClearColumnGroup.ToolTip = GetResValue("ZENLALIN_CLEARCOLUMNGROUP", "clear")

            btnLayoutOptionsHelp.Content = GetResValue("ZENLALIN_LAYOUTOPTIONSHELP", "Help")
            btnLayoutOptionsHelp.ToolTip = GetResValue("ZENLALIN_LAYOUTOPTIONSHELP", "Help")

            btnTextColumnsHelp.Content = GetResValue("ZENLALIN_TEXTCOLUMNSHELP", "Help")
            btnTextColumnsHelp.ToolTip = GetResValue("ZENLALIN_TEXTCOLUMNSHELP", "Help")

            btnColumnsHelp.Content = GetResValue("ZENLALIN_COLUMNSHELP", "Help")
            btnColumnsHelp.ToolTip = GetResValue("ZENLALIN_COLUMNSHELP", "Help")

            btnRowsHelp.Content = GetResValue("ZENLALIN_ROWSHELP", "Help")
            btnRowsHelp.ToolTip = GetResValue("ZENLALIN_ROWSHELP", "Help")

            btnClearAllTextColumns.Content = GetResValue("ZENLALIN_CLEARALLTEXTCOLUMNS", "Clear All")
            btnClearAllTextColumns.ToolTip = GetResValue("ZENLALIN_CLEARALLTEXTCOLUMNS", "Clear All")

            btnTextColumnsCommunity.Content = GetResValue("ZENLALIN_COMMUNITY", "Community")

            btnClearAllMeasureColumns.Content = GetResValue("ZENLALIN_CLEARALLMEASURECOLUMNS", "Clear All")

            btnClearAllRowsColumns.Content = GetResValue("ZENLALIN_CLEARALLROWSCOLUMNS", "Clear All")

            btnAddColumnCalculation.Content = GetResValue("ZENLALIN_COLUMNCALCULATION", "Add Calculation")
            btnAddColumnCalculation.ToolTip = GetResValue("ZENLALIN_COLUMNCALCULATION", "Add Calculation")

            btnAddRowCalculation.Content = GetResValue("ZENLALIN_ROWCALCULATION", "Add Calculation")
            ' The default passed for this tooltip is "Calculation", while the Content default is
            ' "Add Calculation".
            btnAddRowCalculation.ToolTip = GetResValue("ZENLALIN_ROWCALCULATION", "Calculation")

            tabCalculations.Header = GetResValue("ZENLALIN_CALCULATIONS", "CALCULATIONS")

            tabCalculationRows.Header = GetResValue("ZENLALIN_CALCULATIONROWS", "CALCULATION ROWS")

            tabFormulas.Header = GetResValue("ZENLALIN_FORMULAS", "FORMULAS")

            tabAccountRows.Header = GetResValue("ZENLALIN_ACCOUNTROWS", "ACCOUNT ROWS")

            btnAddMultiple.Content = GetResValue("ZENLALIN_ADDCOLUMNS", "Add Columns")

            tbSearch.Text = GetResValue("ZENLALIN_SEARCH", "search")

            btnCancelSearch.Content = GetResValue("ZENLALIN_CLEAR", "clear")

            lstDataItemsText.ToolTip = GetResValue("ZENLALIN_REPORTLAYOUT_DATAITEMS_TOOLTIP", "Text Items")

            'Resources

            Resources("EditFormulaResource") = GetResValue("EDIT_CALCULATION_WIZARDREPORTLAYOUT", "Edit Calculation")

            ' These strings are not placed on a control. They are stored in this control's
            ' resource dictionary under fixed keys, so anything that looks those keys up gets the
            ' localized text.
            Resources("DeleteFormulaResource") = GetResValue("DELETE_CALCULATION_WIZARDREPORTLAYOUT", "Delete Calculation")

            Resources("NewFormulaResource") = GetResValue("NEW_CALCULATION_WIZARDREPORTLAYOUT", "New Calculation")

            Resources("ToggleSwitchSignResource") = GetResValue("TOGGLE_SWITCH_SIGN_WIZARDREPORTLAYOUT", "Toggle Switch Sign")

            Resources("LayoutClearText") = GetResValue("ZENLALIN_CLEAR", "clear")

            Resources("ReportLayoutHeadingText") = GetResValue("SKIN_REPORT_LAYOUT_HEADING_TEXT", "Layout Generator")

            'set up custom control template for ddchost

            ddcHost.SetScrollViewerTemplate(Resources("ScrollViewerControlTemplateMetro"))

            ' The same template object from Resources is given to all three hosts, so the
            ' text-column, column and row areas scroll the same way.
            ddcHostLeft.SetScrollViewerTemplate(Resources("ScrollViewerControlTemplateMetro"))

            ddcvHostRows.SetScrollViewerTemplate(Resources("ScrollViewerControlTemplateMetro"))
        Catch ex As Exception
            ' An exception from any assignment above stops the remaining ones, including the
            ' template setup.
            AppErrorHandler(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' PreviewMouseDown tunnels from the root toward the clicked element. Marking it handled while
    ''' gBlnLoading is set stops the mouse-down from reaching the child controls, so nothing can be
    ''' clicked during a load.
    ''' </summary>
    Private Sub WizardReportLayout_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles Me.PreviewMouseDown

        If gBlnLoading Then e.Handled = True

    End Sub

    ''' <summary>
    ''' Shows the localized success text through ShowMessage, passing an empty string as the second
    ''' argument.
    ''' </summary>
    Private Sub DataSource_LayoutSaved()

        ShowMessage(GetResValue("LAYOUT_SAVED_SUCCESSFULLY_WIZARDREPORTLAYOUT_DATASOURCE_LAYOUTSAVED", "Layout Saved Successfully!"), "")

    End Sub

    ''' <summary>
    ''' Passes the error text on to ShowMessage unchanged, with an empty second argument as in the
    ''' success case.
    ''' </summary>
    Private Sub DataSource_LayoutSaveError(ErrorMessage As String)

        ShowMessage(ErrorMessage, "")

    End Sub

    ''' <summary>
    ''' Toggles are reset first, then a spacer is added to ddcHost with the tag from GetTag(False).
    ''' ResizePanel("") then sizes the panels again to make room for the new one.
    ''' </summary>
    Private Sub btnAddSpacer_Click(sender As Object, e As RoutedEventArgs) Handles btnAddSpacer.Click

        ResetToggles()

        AddSpacerPanelNew(ddcHost, GetTag(False), GetResValue("SPACER_WIZARDREPORTLAYOUT", "Spacer"))

        ResizePanel("")


    End Sub


    ''' <summary>
    ''' Same sequence as the column spacer, but it targets the row host ddcvHostRows with
    ''' GetTag(True).
    ''' </summary>
    Private Sub btnAddSpacerRows_Click(sender As Object, e As RoutedEventArgs) Handles btnAddSpacerRows.Click

        ResetToggles()

        AddSpacerPanelNew(ddcvHostRows, GetTag(True), GetResValue("SPACER_WIZARDREPORTLAYOUT", "Spacer"))

        ResizePanel("")


    End Sub

    ''' <summary>
    ''' Spacer panels are recognized by the text ddPanelSp___Spacer in their Name, and for them the
    ''' name is shown in txtInfo. Any other panel shows its Header.
    ''' </summary>
    Private Sub DragPanel_Click(sender As Object, e As MouseButtonEventArgs)

        Dim BorderDragPanel As DragDockPanel
        BorderDragPanel = sender
        Dim sName As String
        sName = BorderDragPanel.Name
        If sName.Contains("ddPanelSp___Spacer") Then
            txtInfo.Text = sName
        Else
            txtInfo.Text = BorderDragPanel.Header
        End If


    End Sub

    ''' <summary>
    ''' Any open grouping border is closed before a panel is removed. The Tag compare is a
    ''' late-bound string compare, so a Tag that is Nothing also counts as equal to "" and the close
    ''' is skipped.
    ''' </summary>
    Private Sub DragPanel_RightClick(sender As Object, e As MouseButtonEventArgs)

        If Not btnGrouping.Tag = "" Then
            CloseBorderGrouping()
        End If

        If Not btnQuarters.Tag = "" Then
            CloseBorderGroupingQ()
        End If

        Dim BorderDragPanel As DragDockPanel
        BorderDragPanel = sender

        Dim sName As String
        Dim sTag As String

        sName = BorderDragPanel.Name
        sTag = BorderDragPanel.Tag

        ' A spacer is removed by its name and tag. Any other panel is taken off by unchecking its
        ' toggle button, so that the toggle handling does the removal.
        If sName.Contains("ddPanelSp___Spacer") Then
            RemoveSpacer(sName, sTag)
        Else
            Dim tbTemp As ToggleButton
            ' The panel's Tag selects the list box. The loop looks for the toggle button whose Tag
            ' equals the panel's Name, and only the first match is processed.
            For Each fI As Object In GetListBox(sTag).Items
                tbTemp = GetToggleButton(fI, sTag)
                If Not (IsNothing(tbTemp)) Then
                    Dim sTagChk As String
                    sTagChk = tbTemp.Tag
                    If sTagChk = sName Then
                        tbTemp.IsChecked = False
                        ' The click handler is called directly because setting IsChecked in code
                        ' does not raise Click; the button is unchecked first, so the handler sees
                        ' the new state.
                        ClickToggleButton(tbTemp, sTag)
                        ' UpdateLayout forces a layout pass on the host, so the remaining panels
                        ' are measured again before txtInfo is cleared.
                        GetDDPHost(sTag).UpdateLayout()
                        Exit For
                    End If
                End If
            Next
        End If

        ' txtInfo is cleared on every right-click, even when no panel or toggle button matched.
        txtInfo.Text = ""
    End Sub

    ''' <summary>
    ''' The wait cursor is restored after End Try on every path, because each Exit Try jumps there
    ''' and the Catch falls through to it as well.
    ''' </summary>
    Private Sub tcRowColumns_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles tcRowColumns.SelectionChanged

        Me.Cursor = Cursors.Wait

        Try

            ' SelectionChanged bubbles up from list boxes and combo boxes inside the tabs. This
            ' check lets only changes made by the tab control itself through.
            If e.OriginalSource.Equals(tcRowColumns) Then

                If Not btnGrouping Is Nothing Then
                    If Not btnGrouping.Tag = "" Then CloseBorderGrouping()
                End If

                ' During a load the grouping border is still closed, but the filter and
                ' search-grid steps below are skipped.
                If gBlnLoading Then Exit Try

                If Not gBlnRemovingFilter Then
                    RemoveCurrentFilter(tcRowColumns.SelectedIndex)

                    If Not txtFilter Is Nothing Then
                        txtFilter.Tag = Nothing
                    End If
                End If

                If Not gridSearch Is Nothing Then gridSearch.Visibility = Visibility.Collapsed

                ' When gBlnLoadingTabControl is set, the search grid stays collapsed and no area
                ' is highlighted.
                If gBlnLoadingTabControl Then Exit Try

                ' Index 0 highlights nothing and leaves the search grid collapsed. Index 1 is text
                ' columns, index 2 is columns and index 3 is rows, and each of these shows the
                ' search grid. Any other index leaves the grid collapsed.
                Select Case tcRowColumns.SelectedIndex
                    Case 0
                        HighlightArea("NONE")
                        Exit Try
                    Case 2
                        HighlightArea("Columns")

                        If Not gridSearch Is Nothing Then gridSearch.Visibility = Visibility.Visible
                    Case 3
                        HighlightArea("Rows")

                        If Not gridSearch Is Nothing Then gridSearch.Visibility = Visibility.Visible
                    Case 1
                        HighlightArea("TextColumns")

                        If Not gridSearch Is Nothing Then gridSearch.Visibility = Visibility.Visible
                    Case Else
                        Exit Try
                End Select

            End If
        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try

        Me.Cursor = Cursors.Arrow

    End Sub

    ''' <summary>
    ''' Looks up a storyboard in this control's resources and starts it with this control as the
    ''' scope for target names. If the key is missing, sb is Nothing and Begin throws.
    ''' </summary>
    Private Sub RunAnimation(Name As String)

        Dim sb = CType(Resources(Name), Storyboard)
        sb.Begin(Me)

    End Sub

#End Region

    ''' <summary>
    ''' The save button passes False to DoSaveLayout and ignores the result, while the public
    ''' SaveLayout passes True and returns it.
    ''' </summary>
    Private Sub btnSaveLayout_Click(sender As Object, e As RoutedEventArgs) Handles btnSaveLayout.Click
        DoSaveLayout(False)
    End Sub

    ''' <summary>
    ''' If the first child of gridRowSets is a RowSetEditor, its row set is saved first when valid.
    ''' An error there is reported but does not stop the layout save.
    ''' </summary>
    Public Function SaveLayout() As Boolean

        Try
            If gridRowSets.Children.Count > 0 Then
                If TypeOf gridRowSets.Children(0) Is RowSetEditor Then
                    CType(gridRowSets.Children(0), RowSetEditor).SaveRowSetIfValid()
                End If
            End If
        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try


        ' The layout tab control is switched back to its first tab before the save runs.
        If tcLayout.SelectedIndex <> 0 Then
            tcLayout.SelectedIndex = 0
        End If

        Return DoSaveLayout(True)
    End Function

    ''' <summary>
    ''' Returns True only when SegmentField is set and the first layout option whose name matches
    ''' it, ignoring case, has a non-Nothing SelectedIDValues list that is empty. For example, with
    ''' SegmentField "Dept" and an option "DEPT" with no values the result is True, and with values
    ''' {5} it is False.
    ''' </summary>
    Private Function HasGroupByHorizontalAndUsedViaParameterAndNoValuesSelected() As Boolean

        If String.IsNullOrEmpty(SegmentField) Then Return False

        For Each Item As cReportOptionItemDataMetro In DataSource.LayoutOptions

            ' Options with an empty name are skipped, so ToUpper is never called on Nothing.
            If String.IsNullOrEmpty(Item.Name) Then Continue For

            If (Item.Name.ToUpper() = SegmentField.ToUpper()) Then

                If Not Item.SelectedIDValues Is Nothing Then

                    If Item.SelectedIDValues.Count = 0 Then

                        Return True

                    Else

                        Return False

                    End If
                Else
                    ' A matching option with SelectedIDValues of Nothing ends the search, and the
                    ' function returns False without checking any later options.
                    Exit For
                End If
            End If

        Next

        Return False

    End Function

End Class
