' Shows the rows of a result set in a WPF data grid hosted on a Windows Forms dialog and lets the
' user pick one row, optionally starting with a given row selected. The constructor turns the
' result set into a DataTable, binds its default view as the grid's data context, keeps the
' starting index and hooks the grid's Loaded event. The form's Load event then wires OK, Cancel
' and double-click. Both OK paths close with an OK result only when the grid has a selection, and
' the caller then reads InputIndices.
Imports Sage.BI.Data.MemoryDB

Public Class frmInputSelectMetro2
    Private _selectedindex As Integer

    ''' <summary>
    ''' Always a one-item list holding the grid's SelectedIndex, which is -1 when no row is selected
    ''' and 0 or more after a successful OK.
    ''' </summary>
    Public ReadOnly Property InputIndices As List(Of Integer)
        Get
            Return GetSelectedIndices()
        End Get
    End Property

    Private Function GetSelectedIndices() As List(Of Integer)
        Dim selectedIndices As New List(Of Integer)

        selectedIndices.Add(inputString.dataGrid1.SelectedIndex)

        Return selectedIndices
    End Function

    ''' <summary>
    ''' Errors are passed to AppErrorHandler instead of being thrown. Because the Loaded handler is
    ''' added last, a failure while building the table also means no row is preselected.
    ''' </summary>
    Sub New(ByVal Values As Sage.BI.Data.MemoryDB.IResultSet, ByVal selectedIndex As Integer, ByVal Description As String)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Try
            inputString.lblDescription.Content = Description
            inputString.DataContext = GetDataTable(Values).DefaultView
            _selectedindex = selectedIndex
            AddHandler inputString.dataGrid1.Loaded, AddressOf dataGrid1_Loaded
        Catch ex As Exception
            modCommon.AppErrorHandler(ex.Message)
        End Try
    End Sub

    Private Shared Function GetDataTable(ByVal values As Sage.BI.Data.MemoryDB.IResultSet) As DataTable
        Dim results As New DataTable("SelectionItems")

        For Each column As String In values.ColumnNames
            results.Columns.Add(New DataColumn(column, GetType(Tuple(Of String))))
        Next

        For rowIndex As Integer = 0 To values.Rows.Count - 1
            Dim rowValues As New List(Of Tuple(Of String))

            ' Each cell becomes a one-item Tuple of its text, and Nothing becomes an empty string,
            ' so values 7, Nothing and "North" give "7", "" and "North".
            For Each value As Object In values.Rows(rowIndex).Values
                If value Is Nothing Then
                    rowValues.Add(New Tuple(Of String)(""))
                Else
                    rowValues.Add(New Tuple(Of String)(value.ToString()))
                End If
            Next

            ' Rows.Add fills columns by position. A row with fewer values than columns gets
            ' defaults for the rest, and one with more values throws.
            results.Rows.Add(rowValues.ToArray())
        Next

        results.AcceptChanges()

        Return results
    End Function

    Private Sub frmInputString_Activated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Activated
        Try
            inputString.UpdateLayout()
        Catch ex As Exception
            modCommon.AppErrorHandler(ex.Message)
        End Try
    End Sub

    Private Sub frmInputSelect_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles Me.HelpRequested
        modCommon.ShowHelpFile()
    End Sub

    ''' <summary>
    ''' Handlers are attached here, so they exist only once the form has loaded. The title is set
    ''' outside the Try and is applied even if wiring fails.
    ''' </summary>
    Private Sub frmInputString_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            AddHandler inputString.btnOK.Click, AddressOf btnOK_Click
            AddHandler inputString.btnCancel.Click, AddressOf btnCancel_Click
            AddHandler inputString.dataGrid1.MouseDoubleClick, AddressOf dataGrid1_MouseDoubelClick
            inputString.dataGrid1.Focus()

        Catch ex As Exception
            modCommon.AppErrorHandler(ex.Message)
        End Try

        Me.Text = GetResValue("SELECT_A_VALUE_FRMINPUTSELECT", "Select a Value")
    End Sub

    ''' <summary>
    ''' Preselects the row at the constructor's index. With 40 items, index 25 is selected, while -1
    ''' or 40 leaves the selection untouched.
    ''' </summary>
    Private Sub dataGrid1_Loaded(sender As Object, e As System.Windows.RoutedEventArgs)
        If _selectedindex >= 0 AndAlso _selectedindex < inputString.dataGrid1.Items.Count Then
            ' ContainerFromIndex returns Nothing for a row that has no generated container yet,
            ' so the row is first scrolled into view to have its container generated.
            Dim row As System.Windows.Controls.DataGridRow = DirectCast(inputString.dataGrid1.ItemContainerGenerator.ContainerFromIndex(_selectedindex), System.Windows.Controls.DataGridRow)
            If row Is Nothing Then
                inputString.dataGrid1.ScrollIntoView(inputString.dataGrid1.Items(_selectedindex))
                inputString.dataGrid1.UpdateLayout()
                row = DirectCast(inputString.dataGrid1.ItemContainerGenerator.ContainerFromIndex(_selectedindex), System.Windows.Controls.DataGridRow)
            End If

            If row IsNot Nothing Then
                ' For any target past row 0, row 0 is cleared first so it does not stay selected
                ' beside the target, and the target is scrolled into view again.
                If _selectedindex > 0 Then
                    Dim firstRow As System.Windows.Controls.DataGridRow = DirectCast(inputString.dataGrid1.ItemContainerGenerator.ContainerFromIndex(0), System.Windows.Controls.DataGridRow)
                    If firstRow IsNot Nothing Then
                        firstRow.IsSelected = False
                        firstRow.UpdateLayout()
                    End If
                    inputString.dataGrid1.ScrollIntoView(inputString.dataGrid1.Items(_selectedindex))
                End If
                ' Setting False first makes the assignment of True a real change of value, even if
                ' the row already counts as selected.
                row.IsSelected = False
                row.IsSelected = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' A double-click goes through the same check as OK, so with no selection it shows the prompt
    ''' instead of closing.
    ''' </summary>
    Private Sub dataGrid1_MouseDoubelClick(sender As Object, e As System.EventArgs)
        btnOK_Click(sender, e)
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        'Is there a selected Value
        Try

            If (inputString.dataGrid1.SelectedIndex < 0) Then
                MessageBox.Show(GetResValue("PLEASE_SELECT_A_VALUE_FRMINPUTSELECT_BTNOK_CLICK", "Please select a value!"), GetResValue("ENTER_NAME_FRMINPUTSELECT_BTNOK_CLICK", "Enter Name"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            Else
                Me.DialogResult = Windows.Forms.DialogResult.OK
                Me.Close()
            End If
        Catch ex As Exception
            modCommon.AppErrorHandler(ex.Message)
        End Try


    End Sub


    ''' <summary>
    ''' Closes without setting DialogResult, so the caller gets no OK result.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.Close()

    End Sub

End Class
