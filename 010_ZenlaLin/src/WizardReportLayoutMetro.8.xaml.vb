Imports Evdavia.Toolkit.WPF

Imports ALEX = Evdavia.Toolkit.WPF.CustomWindows
Imports Evdavia.NET.Publishing.Contracts
Imports System.Windows.Controls.Primitives
Imports ALXLBIRNDR = Evdavia.XLBI.R.Direct
Imports MSXL = Microsoft.Office.Interop.Excel
Imports Evdavia.XLBI
Imports Evdavia.Xlbi.ParameterLookup
Imports System.Windows.Forms
Imports System.Windows.Threading
Imports Evdavia.NET.ReportingTrees
Imports Evdavia.NET.ReportTreeInterfaces
Imports System.Windows.Markup
Imports System.IO
Imports ZenlaLin.Evdavia.Engines
Imports Evdavia.NET.IO
Imports ALXLBISDK

Partial Public Class WizardReportLayoutMetro
    Inherits System.Windows.Controls.UserControl
    Implements iMenuChild


#Region "Row & Column Lookups"
    ''' <summary>
    ''' Handles every lookup button in the layout options. The button's DataContext picks the option
    ''' item, and its LookupType picks a reporting tree path, a single-value table or a multi-value
    ''' table.
    ''' </summary>
    Private Sub btnLayoutLookup_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Try
            'Get the clicked button
            Dim btn As System.Windows.Controls.Button = e.OriginalSource
            'Get the data context object
            Dim obj As cReportOptionItemDataMetro = btn.DataContext
            'Check the lookup type
            If obj.LookupType = LookupTypes.ReportingTreeUnitSelect Then
                'Show the available reporting trees list
                Using frm As New frmInputSelect(GetTreeNamesList, GetResValue("SELECT_A_REPORTING_TREE_WIZARDREPORTLAYOUT_BTNSELECTREPORTINGTREE_CLICK", "Select a Reporting Tree"))
                    frm.ShowDialog()
                    If frm.DialogResult = System.Windows.Forms.DialogResult.OK Then
                        'Get the selected tree name
                        Dim strTree = frm.InputValue
                        'Get the entity stored in the list against that name
                        Dim rptTreeEntity As ReportTreeEntity = modReportingTrees.GetUserSelectedReportTreeUnit(strTree)
                        ' Cancelling or failing to resolve the tree unit leaves the saved value
                        ' unchanged.
                        If rptTreeEntity Is Nothing Then Exit Sub
                        'Build the report tree unit path text from the reporting tree unit
                        Dim unitText As String = modReportingTrees.GetReportingTreeUnitPathText(rptTreeEntity)
                        'Update the saved value and update the UI
                        obj.Save(unitText)
                    End If
                End Using
            Else
                ' Without lookup data no selector is shown, so the option cannot be set from here.
                If obj.LookupData Is Nothing Then
                    MessageBox.Show(GetResValue("ZENLALIN_NOLOOKUPDATA", "No lookup data"), GetResValue("ZENLALIN_DATA", "Data"), MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                    Exit Sub
                End If
                'Get the resultset object
                Dim rs = obj.LookupData.ResultSet
                Dim blnLookupChanged As Boolean = False
                'Check the lookup type
                If obj.LookupType = LookupTypes.SingleValueSelect Then
                    'Get the selected index for single select
                    Dim selectedIndex As Integer = -1
                    ' With nothing selected, -1 is passed as the only preselected index.
                    If obj.SelectedIndices.Count > 0 Then
                        selectedIndex = obj.SelectedIndices(0)
                    End If
                    'Initialize an instance of the select from table popup and launch the window [TFS 32331 - Change title]
                    Dim dsfrm As New frmDataTableListSelector(False, GetDataTableFromResultSet(rs), (Enumerable.Repeat(selectedIndex, 1).ToList), String.Format(GetResValue("ZENLALIN_SELECTAVALUE", "Select a {0} Value"), obj.DisplayName))
                    dsfrm.ShowDialog()
                    ' Only OK saves. Closing any other way keeps the current selection.
                    If dsfrm.DialogResult = System.Windows.Forms.DialogResult.OK Then
                        'Save and update the data
                        obj.Save(dsfrm.InputIndices)
                        blnLookupChanged = True
                    End If

                ElseIf obj.LookupType = LookupTypes.MultiValueSelect Then
                    'Initialize an instance of the select from table popup and launch the window [TFS 32331 - Change title]
                    Dim dsfrm As New frmDataTableListSelector(True, GetDataTableFromResultSet(rs), obj.SelectedIndices, String.Format(GetResValue("ZENLALIN_SELECTVALUES", "Select {0} Value(s)"), obj.DisplayName))
                    dsfrm.ShowDialog()
                    If dsfrm.DialogResult = System.Windows.Forms.DialogResult.OK Then
                        'Save and update the data
                        obj.Save(dsfrm.InputIndices)
                        blnLookupChanged = True
                    End If
                End If
            End If

        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Every column is typed String. A Nothing result set gives a table with no columns and no
    ''' rows.
    ''' </summary>
    Private Function GetDataTableFromResultSet(ByVal rs As Sage.BI.Data.MemoryDB.IResultSet) As DataTable
        Dim dt As New DataTable
        If rs Is Nothing Then Return dt

        For Each col In rs.ColumnNames
            dt.Columns.Add(col, GetType(String))
        Next

        For Each row In rs.Rows
            Dim dr As DataRow = dt.NewRow
            ' Values are assigned by position, so each row must have the same order and count as
            ' ColumnNames. Extra values make ItemArray throw.
            dr.ItemArray = row.Values
            dt.Rows.Add(dr)
        Next
        Return dt
    End Function

    'Handles calls to clear each lookup value
    Private Sub btnLayoutClear_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Try
            'Get the clicked button
            Dim btn As System.Windows.Controls.Button = e.OriginalSource
            'Get the data context object
            Dim obj As cReportOptionItemDataMetro = btn.DataContext
            'Handle the reporting tree lookup
            If obj.LookupType = LookupTypes.ReportingTreeUnitSelect Then
                ' Clearing stores an empty path for tree lookups and an empty index list for value
                ' lookups, matching the type each Save overload takes.
                obj.Save("")
            Else
                'Handle the single & multi value lookup
                obj.Save(New List(Of Integer))
            End If
        Catch ex As Exception
            ' Errors are reported, not rethrown, so a failed clear leaves the old value in place.
            AppErrorHandler(ex.Message)
        End Try
    End Sub

#End Region

    Private Sub rbColumnGrouping_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        'Check if filter change event is suspended
        If spGroupItems.Tag = "NOEVENT" Then
            'Clear the tag
            spGroupItems.Tag = Nothing
            Exit Sub
        End If
        'Reset the text filter
        txtFilter.Text = ""
        ExecuteFilter()

        'Get the clicked radio button
        Dim rb As System.Windows.Controls.RadioButton = e.OriginalSource
        Dim tag As String = rb.Tag
        Dim cat As String = rb.Content
        'Record the last selection
        spGroupItems.Tag = cat
        If tag = "all" Then
            RemoveCategoryFilter()
        Else
            FilterColumnsByCategory()
        End If
    End Sub

#Region "Column Groups"


    ''' <summary>Filters columns by measures</summary>
    Private Sub FilterColumnsByCategory()
        'Set the mouse cursor
        Me.Cursor = System.Windows.Input.Cursors.Wait
        'Apply the category filter callback to the list control
        lstDataItems.Items.Filter = AddressOf CategoryFilterColumnItems
        'Revert the mouse cursor
        Me.Cursor = System.Windows.Input.Cursors.Arrow
        'Call the load measure selections
        Dim dDel As New TheDelegate(AddressOf LoadMeasureColumnsFilterDispatcher)
        ' Background priority queues the measure reload behind pending layout and render work. It
        ' therefore runs after the cursor has already gone back to Arrow.
        ddcHost.Dispatcher.BeginInvoke(dDel, DispatcherPriority.Background)
    End Sub

    ''' <summary>Clears the filter on the columns and displays everything available</summary>
    Private Sub RemoveCategoryFilter()
        'Set the mouse cursor
        Me.Cursor = System.Windows.Input.Cursors.Wait
        'Remove the filter from the list
        If lstDataItems.Items.Filter IsNot Nothing Then lstDataItems.Items.Filter = Nothing
        'Revert the mouse cursor
        Me.Cursor = System.Windows.Input.Cursors.Arrow
        'Call the load measure selections
        Dim dDel As New TheDelegate(AddressOf LoadMeasureColumnsFilterDispatcher)
        ddcHost.Dispatcher.BeginInvoke(dDel, DispatcherPriority.Background)
    End Sub

    ''' <summary>
    ''' An empty or missing category lets every item through. If anything throws, the error is
    ''' reported and the function ends without a Return, so it yields False and the item is hidden.
    ''' </summary>
    Private Function CategoryFilterColumnItems(param As Object) As Boolean
        Try
            If String.IsNullOrEmpty(spGroupItems.Tag) Then Return True

            Dim objItem = TryCast(param, cReportLayoutItemDataMetro)
            ' Only items whose Category equals the selected radio button's content stay visible.
            If objItem.Category = spGroupItems.Tag Then Return True

            Return False
        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Function

    Private Sub btnAddMultiple_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAddMultiple.Click
        OpenBorderGrouping(False)
    End Sub

    Private Function DoesRowSetExist(ByVal rowsetName As String) As Boolean

        ' This needs an active workbook to read its rowsets.
        Dim rowsetManager As New RowSetManager(Globals.ThisAddIn.Application.ActiveWorkbook)
        Dim rowset As RowSet
        rowset = rowsetManager.GetExistingRowset(rowsetName)

        ' And does not short-circuit, so both Name and Rows are read. A rowset counts as missing
        ' only when it has no name and no rows.
        If rowset.Name Is Nothing And rowset.Rows.Count = 0 Then
            Return False
        End If

        Return True
    End Function


#End Region


    ''' <summary>
    ''' The row calculation button reuses the row context-menu New Formula handler, so both entry
    ''' points behave the same.
    ''' </summary>
    Private Sub btnAddRowCalculation_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAddRowCalculation.Click
        tbThisRow_ContextMenu_NewFormula_Click(sender, New EventArgs)
    End Sub

    ''' <summary>
    ''' The column calculation button reuses the column context-menu New Formula handler.
    ''' </summary>
    Private Sub btnAddColumnCalculation_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAddColumnCalculation.Click
        tbThis_ContextMenu_NewFormula_Click(sender, New EventArgs)
    End Sub

#Region "TextColumns"
    Private Sub btnClearAllTextColumns_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnClearAllTextColumns.Click

        Me.Cursor = System.Windows.Input.Cursors.Wait
        ' Every text column panel is removed in one call. The wait cursor covers only this
        ' synchronous work.
        ddcHostLeft.ClearChildren()

        Me.Cursor = System.Windows.Input.Cursors.Arrow

    End Sub

    Private Sub ddcHostLeft_RemoveAllPanels() Handles ddcHostLeft.RemoveAllPanels
        For Each item In lstDataItemsText.Items
            Dim button As ToggleButton
            button = GetToggleButton(item, "LeftColumn")
            If Not IsNothing(button) Then
                ' IsChecked is nullable. Comparing with True skips both unchecked and
                ' indeterminate buttons.
                If button.IsChecked = True Then
                    ' Setting IsChecked in code does not raise Click, so ClickToggleButton is
                    ' called next to run the same unselect logic a user click would.
                    button.IsChecked = False
                    ClickToggleButton(button, "LeftColumn")
                End If
            End If
        Next
    End Sub

#End Region

    ''' <summary>
    ''' All four help buttons open the same help, whichever section was clicked.
    ''' </summary>
    Private Sub btnColumnsHelp_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnColumnsHelp.Click
        ShowHelpMetro()
    End Sub

    Private Sub btnRowsHelp_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnRowsHelp.Click
        ShowHelpMetro()
    End Sub

    Private Sub btnTextColumnsHelp_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnTextColumnsHelp.Click
        ShowHelpMetro()
    End Sub

    Private Sub btnLayoutOptionsHelp_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnLayoutOptionsHelp.Click
        ShowHelpMetro()
    End Sub
End Class
