' Keeps the report-layout wizard's list selections in step with its drag-and-drop hosts, and hosts
' the row set manager and editor for the active workbook. When a panel is removed from the left
' host or the row host, the matching list toggle is unchecked and passed through
' ClickToggleButton, so removal follows the same path as deselecting the item. Tab changes choose
' the highlighted area, slide a coloured rectangle, build the row set manager on first use and
' re-sync the layout's data rows with the chosen row set. gridRowSets holds one control at a time,
' either the manager or the editor. The manager's handlers cast Children(0) to the manager, and
' Save or Back in the editor puts the manager back.
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports Evdavia.XLBI
Imports System.Windows.Media
Imports System.Windows
Imports Evdavia.NET.WpfUi.Publishing
Imports Evdavia.NET.WPFUI.Metro

Partial Public Class WizardReportLayoutMetro
    Inherits System.Windows.Controls.UserControl

    Implements iMenuChild


    ''' <summary>
    ''' Finds the list item whose toggle's second content equals the panel's RawData and unchecks it
    ''' through ClickToggleButton; Panel.Tag names the list box that GetListBox and GetToggleButton
    ''' search.
    ''' </summary>
    Private Sub ddcHostLeft_PanelRemoved(ByRef Panel As dragPanel) Handles ddcHostLeft.PanelRemoved

        ' A non-empty Tag on btnGrouping or btnQuarters leads to the matching grouping border
        ' being closed before any list state changes.
        If Me.btnGrouping.Tag <> "" Then
            CloseBorderGrouping()
        End If
        If Me.btnQuarters.Tag <> "" Then
            CloseBorderGroupingQ()
        End If

        Dim strName As String = Panel.Name
        Dim strRawData As String = Panel.RawData
        Dim strListBox As String = Panel.Tag  'identifies the type and listbox associated with the tag, this tag also links with an identical tag for appearance on the menu.

        ' Spacer panels have no list item behind them, so they are only removed from the host and
        ' the toggle search is skipped.
        If strName.Contains("ddPanelSp___Spacer") Then
            Me.ddcHostLeft.RemovePanel(strName)
            Exit Sub
        End If

        'match rawdata.
        For Each rowdata As Object In GetListBox(strListBox).Items

            Dim btnToggle As System.Windows.Controls.Primitives.ToggleButton = GetToggleButton(rowdata, strListBox)
            Dim strContentTwo As String = btnToggle.GetContentTwo
            If IsNothing(btnToggle) = False Then
                Dim strTag As String = btnToggle.Tag 'identifies the type and listbox associated with the tag, this tag also links with an identical tag for appearance on the menu.

                ' Only the first match is handled; Exit For stops the loop, so later items with
                ' the same RawData are left as they are.
                If strRawData = strContentTwo Then
                    'toggle and then do normal deletion.
                    btnToggle.IsChecked = False
                    ' The toggle is unchecked before ClickToggleButton runs, so the call sees the
                    ' state a user click would leave.
                    Call ClickToggleButton(btnToggle, strListBox)

                    Exit For
                End If
            End If
        Next
        ' txtInfo is cleared after every non-spacer removal, whether or not a matching item was
        ' found.
        Me.txtInfo.Text = ""
    End Sub
    ''' <summary>
    ''' Same matching as the left host, but for horizontal panels in the row host; the list searched
    ''' is still the one Panel.Tag names.
    ''' </summary>
    Private Sub ddcvHostRows_PanelRemoved(ByRef Panel As dragPanelHoriz) Handles ddcvHostRows.PanelRemoved

        If Me.btnGrouping.Tag <> "" Then
            CloseBorderGrouping()
        End If
        If Me.btnQuarters.Tag <> "" Then
            CloseBorderGroupingQ()
        End If

        Dim strName As String = Panel.Name
        Dim strRawData As String = Panel.RawData
        Dim strListBox As String = Panel.Tag  'identifies the type and listbox associated with the tag, this tag also links with an identical tag for appearance on the menu.

        If strName.Contains("ddPanelSp___Spacer") Then
            Me.ddcvHostRows.RemovePanel(strName)
            Exit Sub
        End If

        'match rawdata.

        For Each rowdata As Object In GetListBox(strListBox).Items

            Dim btnToggle As System.Windows.Controls.Primitives.ToggleButton = GetToggleButton(rowdata, strListBox)
            Dim strContentTwo As String = btnToggle.GetContentTwo
            If IsNothing(btnToggle) = False Then
                Dim strTag As String = btnToggle.Tag 'identifies the type and listbox associated with the tag, this tag also links with an identical tag for appearance on the menu.
                If strRawData = strContentTwo Then
                    'toggle and then do normal deletion.
                    btnToggle.IsChecked = False
                    Call ClickToggleButton(btnToggle, strListBox)

                    Exit For
                End If
            End If
        Next
        Me.txtInfo.Text = ""
    End Sub

    ''' <summary>
    ''' Clearing all row panels unchecks every checked toggle in the data-row list ("RowGroup") and
    ''' then in the custom-row list ("RowGroupCustom"), each through ClickToggleButton; toggles that
    ''' are already unchecked are skipped.
    ''' </summary>
    Private Sub ddcvHostRows_RemoveAllPanels() Handles ddcvHostRows.RemoveAllPanels

        If Me.btnGrouping.Tag <> "" Then
            CloseBorderGrouping()
        End If
        If Me.btnQuarters.Tag <> "" Then
            CloseBorderGroupingQ()
        End If

        For Each Rowdata As Object In Me.lstRowDataItems.Items
            Dim btnToggle As System.Windows.Controls.Primitives.ToggleButton = GetToggleButton(Rowdata, "RowGroup")

            If IsNothing(btnToggle) = False Then
                If btnToggle.IsChecked Then
                    btnToggle.IsChecked = False
                    Call ClickToggleButton(btnToggle, "RowGroup")
                End If
            End If
        Next

        For Each Rowdata As Object In Me.lstRowCustomItems.Items
            Dim btnToggle As System.Windows.Controls.Primitives.ToggleButton = GetToggleButton(Rowdata, "RowGroupCustom")

            If IsNothing(btnToggle) = False Then
                If btnToggle.IsChecked Then
                    btnToggle.IsChecked = False
                    Call ClickToggleButton(btnToggle, "RowGroupCustom")
                End If
            End If
        Next

        Me.txtInfo.Text = ""
    End Sub

    ''' <summary>
    ''' Shows the warning grid while the box is checked and collapses it otherwise; any exception
    ''' goes to AppErrorHandler as message text only.
    ''' </summary>
    Private Sub chkShowAccountDetail_Checked(sender As Object, e As RoutedEventArgs)

        Try
            If Me.chkShowAccountDetail.IsChecked Then
                Me.gridShowAccountDetailWarning.Visibility = Windows.Visibility.Visible
            Else
                Me.gridShowAccountDetailWarning.Visibility = Windows.Visibility.Collapsed
            End If
        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    Private Sub chkShowAccountDetail_MouseEnter(sender As Object, e As MouseEventArgs)

        Try
            ' IsChecked is nullable, so "= True" treats an unset value as unchecked; the hover
            ' preview only applies when the box is not checked, and a checked box keeps the
            ' warning showing on leave.
            If Not Me.chkShowAccountDetail.IsChecked = True Then
                Me.gridShowAccountDetailWarning.Visibility = Windows.Visibility.Visible
            End If
        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    Private Sub chkShowAccountDetail_MouseLeave(sender As Object, e As MouseEventArgs)

        Try
            If Not Me.chkShowAccountDetail.IsChecked = True Then
                Me.gridShowAccountDetailWarning.Visibility = Windows.Visibility.Collapsed
            End If
        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    Private Sub tcLayout_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles tcLayout.SelectionChanged
        Try

            ' SelectionChanged bubbles up from nested selectors such as tcRowColumns, so only
            ' events raised by tcLayout itself are handled.
            If e.OriginalSource.Equals(Me.tcLayout) = False Then
                Exit Sub
            End If

            ' While gBlnLoadingTabControl is set, highlighting and animation are skipped. On tab 0
            ' the tcRowColumns index picks the area: 0 none, 1 TextColumns, 2 Columns, 3 Rows. Tab
            ' 1 always highlights Rows and moves the rectangle out.
            If gBlnLoadingTabControl = False Then
                If Me.tcLayout.SelectedIndex = 0 Then


                    Select Case Me.tcRowColumns.SelectedIndex
                        Case 0
                            HighlightArea("NONE")
                        Case 2
                            HighlightArea("Columns")
                        Case 3
                            HighlightArea("Rows")
                        Case 1
                            HighlightArea("TextColumns")
                    End Select
                    ' The rectangle is moved back only when gBlnLoading is False.
                    If gBlnLoading = False Then
                        ToggleRectColorRightExtension(False)
                    End If


                ElseIf Me.tcLayout.SelectedIndex = 1 Then
                    HighlightArea("Rows")
                    ToggleRectColorRightExtension(True)

                End If
            End If

            ' Auto populates the rowset list in case it wasn't populated earlier (when parameters tab wasn't visited)
            If Me.gridRowSets IsNot Nothing AndAlso Me.tcLayout.SelectedIndex = 1 AndAlso Me.gridRowSets.Children.Count = 0 Then
                ShowRowSetManager()
            End If

            ' Returning to tab 0 with a row grouping field set checks that row set. If it is gone,
            ' tcRowColumns moves to index 3 and a message is shown. If it still exists, the
            ' layout's data rows are re-synced with it.
            If Me.tcLayout.SelectedIndex = 0 AndAlso Not String.IsNullOrEmpty(Me.RowGroupingField1) Then
                If Not DoesRowSetExist(Me.RowGroupingField1) Then
                    Me.tcRowColumns.SelectedIndex = 3
                    ShowMessage(GetResValue("ZENLALIN_ROWSETMISSING", "The currently selected Row Set not longer exists and will be removed."), "RowSetMissing")
                Else
                    UpdateRowSetChanges(Me.RowGroupingField1)
                End If
            End If

        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Brings DataSource.DataRows in line with the named row set in two passes. The first matches
    ''' each RowSetDataRow's ID to a data row's Name, renames changed ones and appends unmatched
    ''' ones. The second drops data rows that match no row ID. Example: row set {A,B} with data rows
    ''' {A,C} becomes {A,C,B}, then {A,B}.
    ''' </summary>
    Private Sub UpdateRowSetChanges(ByVal rowsetName As String)
        Dim rowsetMan As New RowSetManager(Globals.ThisAddIn.Application.ActiveWorkbook)
        Dim currRowSet = rowsetMan.GetExistingRowset(rowsetName)

        ' An empty row set returns before either pass, so existing data rows are kept even though
        ' none match.
        If currRowSet.Rows.Count <= 0 Then
            Exit Sub
        End If

        Dim dataRowFound As Boolean
        For Each row In currRowSet.Rows
            dataRowFound = False
            ' Only data rows are matched or added here. The removal pass below compares against
            ' every row, calc rows included, so a data row whose Name equals a calc row's ID is
            ' kept.
            If TypeOf row Is RowSetDataRow Then
                For Each dataRow In Me.DataSource.DataRows
                    If row.ID = dataRow.Name Then ' Same rowid -> exists
                        If Not GetRowName(row) = dataRow.DisplayName Then ' Different names -> update, otherwise leave it be
                            dataRow.DisplayName = GetRowName(row)
                            ' ContainerFromItem returns Nothing for an item with no generated
                            ' container; then only DisplayName changes and no panel text is
                            ' updated.
                            Dim item = DirectCast(lstRowDataItems.ItemContainerGenerator.ContainerFromItem(dataRow), ListBoxItem)
                            If item IsNot Nothing Then
                                Dim rowToggle = FindVisualChild(Of ToggleButton)(item)
                                If rowToggle IsNot Nothing AndAlso rowToggle.IsChecked = True Then
                                    Dim tabName = CStr(rowToggle.Tag)
                                    ' The row panel is found by RawData equal to the data row's
                                    ' Name; only the first such panel is renamed.
                                    For Each box As dragPanelHoriz In Me.ddcvHostRows.Children
                                        If box.RawData = dataRow.Name Then ' same rowID -> update
                                            box.Text = GetRowName(row)
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If
                        End If

                        dataRowFound = True
                        Exit For
                    End If
                Next
                If Not dataRowFound Then
                    ' New entries take the row's ID, trimmed text, SwitchSign and RowCode, with
                    ' the "DataItem" type and fixed values for the other arguments.
                    Me.DataSource.DataRows.Add(New Evdavia.Engines.cReportLayoutItemDataMetro(row.ID,
                                                                                               Trim(DirectCast(row, RowSetDataRow).Text),
                                                                                               "DataItem", "", DirectCast(row, RowSetDataRow).SwitchSign, False, False, "",
                                                                                               DirectCast(row, RowSetDataRow).RowCode))
                End If
            End If
        Next

        ' Removals are collected first because removing from DataRows inside its own For Each
        ' would break the enumeration.
        Dim rowsToRemove As New List(Of Evdavia.Engines.cReportLayoutItemDataMetro)
        For Each dataRow In Me.DataSource.DataRows
            dataRowFound = False
            For Each row In currRowSet.Rows
                If row.ID = dataRow.Name Then
                    dataRowFound = True
                    Exit For
                End If
            Next
            If Not dataRowFound Then ' Check if data row exists in savedReportLayout, but doesn't exist on rowset.
                Dim item = DirectCast(lstRowDataItems.ItemContainerGenerator.ContainerFromItem(dataRow), ListBoxItem)
                If item IsNot Nothing Then
                    Dim rowToggle = FindVisualChild(Of ToggleButton)(item)
                    If rowToggle IsNot Nothing AndAlso rowToggle.IsChecked = True Then
                        ' Unchecking and running RowToggleButton_Click takes the row out of the
                        ' layout before its data row is removed.
                        rowToggle.IsChecked = False ' Make sure to uncheck the row toggle
                        Me.RowToggleButton_Click(rowToggle, New RoutedEventArgs)
                    End If
                End If
                rowsToRemove.Add(dataRow) ' Then add it to the list of data rows to be removed
            End If
        Next
        If rowsToRemove.Count > 0 Then
            For Each dataRow In rowsToRemove
                Me.DataSource.DataRows.Remove(dataRow) ' Remove data rows which are no longer present in the rowset.
            Next
        End If

    End Sub

    ''' <summary>
    ''' Gives the trimmed Text for data and calc rows, and an empty string for any other row type.
    ''' </summary>
    Private Function GetRowName(ByRef row As RowSetRowBase) As String
        If TypeOf row Is RowSetDataRow Then
            Return Trim(DirectCast(row, RowSetDataRow).Text)
        ElseIf TypeOf row Is RowSetCalcRow Then
            Return Trim(DirectCast(row, RowSetCalcRow).Text)
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Searches depth-first, testing each child and then its descendants before moving to the next
    ''' sibling, and returns the first T found. depObj itself is never tested. It returns Nothing
    ''' for Nothing input or no match. Example: for item→Border→ContentPresenter→ToggleButton, the
    ''' toggle under Border is returned before Border's siblings are visited.
    ''' </summary>
    Public Shared Function FindVisualChild(Of T As DependencyObject)(ByVal depObj As DependencyObject) As T
        If depObj IsNot Nothing Then
            For i As Integer = 0 To System.Windows.Media.VisualTreeHelper.GetChildrenCount(depObj) - 1
                Dim child As DependencyObject = System.Windows.Media.VisualTreeHelper.GetChild(depObj, i)
                If child IsNot Nothing AndAlso TypeOf child Is T Then
                    Return DirectCast(child, T)
                End If
                Dim childItem = FindVisualChild(Of T)(child)
                If childItem IsNot Nothing Then
                    Return childItem
                End If
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Animates rectColorRightExtension's Canvas.Top over 200 ms: True goes from 220 to
    ''' dblValueItemWidth, False goes back. Because From is set, the rectangle jumps to the start
    ''' value before it moves.
    ''' </summary>
    Private Sub ToggleRectColorRightExtension(ByVal switch As Boolean)
        Dim doubAnimation As New System.Windows.Media.Animation.DoubleAnimation
        If switch Then
            doubAnimation.From = 220
            doubAnimation.To = dblValueItemWidth
        Else
            doubAnimation.From = dblValueItemWidth
            doubAnimation.To = 220
        End If
        doubAnimation.Duration = TimeSpan.FromMilliseconds(200)

        rectColorRightExtension.BeginAnimation(Canvas.TopProperty, doubAnimation)
    End Sub

    ''' <summary>
    ''' Replaces whatever gridRowSets holds, editor or older manager, with a fresh manager for the
    ''' active workbook and wires its six button events to the handlers below.
    ''' </summary>
    Private Sub ShowRowSetManager()

        Me.gridRowSets.Children.Clear()

        Dim curr As New Global.Evdavia.NET.WpfUi.Publishing.ucManageRowSets(Globals.ThisAddIn.Application.ActiveWorkbook)
        curr.HorizontalAlignment = HorizontalAlignment.Stretch
        curr.VerticalAlignment = VerticalAlignment.Stretch

        Me.gridRowSets.Children.Add(curr)

        AddHandler curr.AddClick, AddressOf manageRSAdd_Click
        AddHandler curr.EditClick, AddressOf manageRSEdit_Click
        AddHandler curr.DeleteClick, AddressOf manageRSDelete_Click
        AddHandler curr.RenameClick, AddressOf manageRSRename_Click
        AddHandler curr.DuplicateClick, AddressOf manageRSDuplicate_Click
        AddHandler curr.HelpClick, AddressOf manageRSHelp_Click
    End Sub

    ''' <summary>
    ''' A name that already exists shows a message and reopens the prompt through a recursive call,
    ''' repeating until a new name is entered or the dialog is cancelled.
    ''' </summary>
    Private Sub manageRSAdd_Click(sender As Object, e As EventArgs)
        ' Add Rowset
        Try

            Dim inputStringForm As New frmInputStringMetro(GetResValue("ZENLALIN_ENTER_ROWSETNAME", "Enter Row Set Name"), "")
            inputStringForm.ShowDialog()

            If inputStringForm.DialogResult = Forms.DialogResult.OK Then
                Dim newRowsetName As String = inputStringForm.InputValue
                Dim rowsetMan As New RowSetManager(Globals.ThisAddIn.Application.ActiveWorkbook)

                If rowsetMan.DoesRowSetExist(newRowsetName) Then
                    AppInfoMessage(GetResValue("ZENLALIN_THEROWSET", "The RowSet """) & newRowsetName & GetResValue("EVDAVIA_ROWSET_DIFFERENTNAME", """ already exists. Please use a different name."), GetResValue("EVDAVIA_ROWSET_ALREADYEXISTS", "Rowset already exists"))
                    Me.manageRSAdd_Click(sender, e)
                    Exit Sub
                End If


                ' An invalid name throws UserError, which the Catch below reports; only a valid,
                ' unused name is opened in the editor as a new row set.
                AssertNoInvalidFileNameChars(newRowsetName)
                ShowRowSetEditor(rowsetMan.GetNewRowSet(newRowsetName))
            End If

        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try

    End Sub

    Private Sub manageRSEdit_Click(sender As Object, e As EventArgs)
        ' Edit rowset
        Try
            ' The cast relies on gridRowSets holding the manager as its only child; both
            ' ShowRowSetManager and ShowRowSetEditor clear the grid before adding.
            Dim ManageRSUI = DirectCast(Me.gridRowSets.Children(0), Global.Evdavia.NET.WpfUi.Publishing.ucManageRowSets)
            Dim SelectedRowSet = ManageRSUI.SelectedRowSet
            If SelectedRowSet Is Nothing Then
                Exit Sub
            End If

            Dim rowsetMan As New RowSetManager(Globals.ThisAddIn.Application.ActiveWorkbook)
            ' The selection is opened only if it still exists in the workbook; otherwise nothing
            ' happens.
            If rowsetMan.DoesRowSetExist(SelectedRowSet.Name) Then
                ' it already exists, let's open it
                ShowRowSetEditor(rowsetMan.GetExistingRowset(SelectedRowSet.Name))
            End If
        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The editor takes the manager's place in gridRowSets; its Save and Back events both rebuild
    ''' the manager, and Help opens the help view.
    ''' </summary>
    Private Sub ShowRowSetEditor(rowset As RowSet)
        Dim rowSetEdit As New RowSetEditor(Globals.ThisAddIn.Application.ActiveWorkbook, rowset, GetRDAConfiguration())
        rowSetEdit.Header = rowset.Name
        rowSetEdit.Margin = New Thickness(10, 0, 0, 0)
        rowSetEdit.HorizontalAlignment = HorizontalAlignment.Stretch
        rowSetEdit.VerticalAlignment = VerticalAlignment.Stretch

        AddHandler rowSetEdit.OnRowSetSave, AddressOf rowSetSaved
        AddHandler rowSetEdit.OnBackClick, AddressOf backClicked
        AddHandler rowSetEdit.ShowHelpFile, AddressOf doShowHelpFile

        Me.gridRowSets.Children.Clear()
        Me.gridRowSets.Children.Add(rowSetEdit)
    End Sub

    Private Sub doShowHelpFile(sender As Object, e As EventArgs)
        ShowHelpMetro()
    End Sub

    Private Sub backClicked(sender As Object, e As EventArgs)
        ShowRowSetManager()
    End Sub

    ''' <summary>
    ''' The manager is rebuilt from the workbook before the confirmation message is shown.
    ''' </summary>
    Private Sub rowSetSaved(sender As Object, e As RowSetEventArgs)
        ShowRowSetManager()
        AppInfoMessage(GetResValue("ZENLALIN_REPORTLAYOUT_ROWSETSAVED", "Rowset Saved Successfully!"), GetResValue("ZENLALIN_REPORTLAYOUT_ROWSETSAVED_TITLE", "Rowset Saved"))
    End Sub

    Private Sub manageRSDelete_Click(sender As Object, e As EventArgs)
        ' Delete Rowset
        Try
            Dim ManageRSUI = DirectCast(Me.gridRowSets.Children(0), Global.Evdavia.NET.WpfUi.Publishing.ucManageRowSets)
            Dim SelectedRowSet = ManageRSUI.SelectedRowSet


            If Not SelectedRowSet Is Nothing Then

                ' Deletes only on Yes, then rebuilds the manager so the list no longer shows the
                ' row set.
                If MsgBox(String.Format(GetResValue("ZENLALIN_DELETEROWSET_MESSAGE", "Deleting a Row Set will affect existing layouts that use the Row Sets. Are you sure you want to delete {0} Row Set?"), SelectedRowSet.Name), MsgBoxStyle.YesNo Or MsgBoxStyle.Question, GetResValue("ZENLALIN_DELETEROWSET", "Delete Row Set")) = MsgBoxResult.Yes Then
                    Dim rowsetMan As New RowSetManager(Globals.ThisAddIn.Application.ActiveWorkbook)
                    rowsetMan.DeleteRowSet(SelectedRowSet.Name, True)
                    ShowRowSetManager()
                End If
            End If
        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Renaming copies the row set under the new name, saves the copy to the workbook, then deletes
    ''' the old one. If the copy or save throws, the original is still there. An empty name or
    ''' Cancel changes nothing, and an existing name, including the unchanged current one, shows a
    ''' message instead.
    ''' </summary>
    Private Sub manageRSRename_Click(sender As Object, e As EventArgs)
        Try
            Dim ManageRSUI = DirectCast(Me.gridRowSets.Children(0), Global.Evdavia.NET.WpfUi.Publishing.ucManageRowSets)
            If ManageRSUI.SelectedRowSet Is Nothing Then
                Exit Sub
            End If
            Dim inputStringForm As New frmInputStringMetro(GetResValue("ZENLALIN_ENTER_NEWROWSETNAME", "Enter New Row Set Name"), ManageRSUI.SelectedRowSet.Name)
            inputStringForm.ShowDialog()
            If inputStringForm.DialogResult = Forms.DialogResult.OK Then
                Dim newRowsetName As String = inputStringForm.InputValue

                AssertNoInvalidFileNameChars(newRowsetName)
                If Not String.IsNullOrEmpty(newRowsetName) Then
                    Dim rowsetMan As New RowSetManager(Globals.ThisAddIn.Application.ActiveWorkbook)
                    If rowsetMan.DoesRowSetExist(newRowsetName) Then
                        AppInfoMessage(GetResValue("ZENLALIN_ROWSETEXISTS", "Row Set name already exists!"), GetResValue("ZENLALIN_NAMEINUSE", "Name in use"))
                    Else
                        Dim copied = rowsetMan.CopyRowSet(ManageRSUI.SelectedRowSet.Name, newRowsetName)
                        copied.SaveToWorkbook(Globals.ThisAddIn.Application.ActiveWorkbook)
                        rowsetMan.DeleteRowSet(ManageRSUI.SelectedRowSet.Name, True)
                        ShowRowSetManager()
                    End If
                End If
            End If
        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Works like rename but keeps the source; the proposed name is the "Copy of " resource text
    ''' followed by the selected name.
    ''' </summary>
    Private Sub manageRSDuplicate_Click(sender As Object, e As EventArgs)

        Try
            Dim ManageRSUI = DirectCast(Me.gridRowSets.Children(0), Global.Evdavia.NET.WpfUi.Publishing.ucManageRowSets)
            Dim SelectedRowSet = ManageRSUI.SelectedRowSet

            If SelectedRowSet Is Nothing Then
                Exit Sub
            End If

            ' The prompt is pre-filled, so accepting it unchanged gives the prefixed name, which
            ' is then checked for clashes like any other.
            Dim inputStringForm As New frmInputStringMetro(GetResValue("ZENLALIN_ENTER_NEWROWSETNAME", "Enter New Row Set Name"), GetResValue("ZENLALIN_COPYOF", "Copy of ") & SelectedRowSet.Name)
            inputStringForm.ShowDialog()
            If inputStringForm.DialogResult = Forms.DialogResult.OK Then
                Dim newRowsetName As String = inputStringForm.InputValue

                AssertNoInvalidFileNameChars(newRowsetName)
                If Not String.IsNullOrEmpty(newRowsetName) Then
                    Dim rowsetMan As New RowSetManager(Globals.ThisAddIn.Application.ActiveWorkbook)
                    If rowsetMan.DoesRowSetExist(newRowsetName) Then
                        AppInfoMessage(GetResValue("ZENLALIN_ROWSETEXISTS", "Row Set name already exists!"), GetResValue("ZENLALIN_NAMEINUSE", "Name in use"))
                    Else
                        Dim copied = rowsetMan.CopyRowSet(ManageRSUI.SelectedRowSet.Name, newRowsetName)
                        copied.SaveToWorkbook(Globals.ThisAddIn.Application.ActiveWorkbook)
                        ShowRowSetManager()
                    End If
                End If
            End If
        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    Private Sub manageRSHelp_Click(sender As Object, e As EventArgs)
        ShowHelpMetro()
    End Sub

    ''' <summary>
    ''' Both tests are evaluated because Or does not short-circuit; either
    ''' ContainsIllegalFileNameChars rejecting the name or a "@" in it throws UserError, which each
    ''' caller's Try reports through AppErrorHandler.
    ''' </summary>
    Private Sub AssertNoInvalidFileNameChars(FileName As String)
        If ContainsIllegalFileNameChars(FileName) Or FileName.Contains("@") Then
            Throw New UserError(String.Format(GetResValue("FILE_ILLGL_CHR_FRMMANAGEREPORTINGTREES_ASSERTNOINVALIDFILENAMECHARS", "The filename specified {0} contains illegal characters."), FileName))
        End If
    End Sub

End Class
