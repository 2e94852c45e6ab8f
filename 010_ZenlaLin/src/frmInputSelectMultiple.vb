''' <summary>
''' Lets the user mark one or more entries from a list of result-set rows and returns the marked
''' entries. The constructor fills the hosted control's DataSource.Data with one item per row and
''' marks the requested starting indices. The form's Load event wires OK and Cancel. OK closes with
''' an OK result only when at least one item is marked. InputValues and InputIndices both read the
''' items' Selected flags live, so they list the same items in the same order.
''' </summary>
Public Class frmInputSelectMultiple
    ''' <summary>
    ''' Values of the marked items in list order. For example, with items A, B and C, where B and C
    ''' are marked, this gives the values of B and C, while InputIndices gives 1 and 2.
    ''' </summary>
    Public ReadOnly Property InputValues As List(Of String)
        Get
            Return GetSelectedValues()
        End Get
    End Property

    Private Function GetSelectedValues() As List(Of String)
        Dim selectedCodes As New List(Of String)

        For Each item As InputSelectMultipleDataItem In inputString.DataSource.Data
            If item.Selected Then
                selectedCodes.Add(item.Value)
            End If
        Next

        Return selectedCodes
    End Function

    Public ReadOnly Property InputIndices As List(Of Integer)
        Get
            Return GetSelectedIndices()
        End Get
    End Property

    Private Function GetSelectedIndices() As List(Of Integer)
        Dim selectedIndices As New List(Of Integer)

        For index As Integer = 0 To inputString.DataSource.Data.Count - 1
            If inputString.DataSource.Data.Item(index).Selected Then
                selectedIndices.Add(index)
            End If
        Next
        Return selectedIndices
    End Function

    Private Function IsValueSelected() As Boolean
        Dim isSelected As Boolean = False
        For Each value As InputSelectMultipleDataItem In inputString.DataSource.Data
            If value.Selected = True Then
                isSelected = True
                Exit For
            End If
        Next
        Return isSelected


    End Function

    ''' <summary>
    ''' Any exception from loading is reported through AppErrorHandler rather than thrown to the
    ''' caller.
    ''' </summary>
    Sub New(ByVal data As List(Of Sage.BI.Data.MemoryDB.IResultSetRow), ByVal selectedIndices As List(Of Integer), ByVal description As String)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Try
            inputString.lblDescription.Content = description
            LoadDataSource(data, selectedIndices)
            inputString.lstInput.SelectedIndex = 0
        Catch ex As Exception
            modCommon.AppErrorHandler(ex.Message)
        End Try
    End Sub

    Private Sub LoadDataSource(ByVal values As List(Of Sage.BI.Data.MemoryDB.IResultSetRow), ByVal selectedIndices As List(Of Integer))

        ' Clearing first means a second load replaces the items instead of appending to them.
        inputString.DataSource.Data.Clear()
        If values.Count > 0 Then
            For Each value As Sage.BI.Data.MemoryDB.IResultSetRow In values
                ' A row with two or more values gives its first two to the item and ignores the
                ' rest. A single-value row passes its one value twice. Every item starts unmarked.
                If CType(value.Values, Object()).Count > 1 Then
                    inputString.DataSource.Data.Add(New InputSelectMultipleDataItem(CType(value.Values, Object())(0), CType(value.Values, Object())(1), False))
                Else
                    inputString.DataSource.Data.Add(New InputSelectMultipleDataItem(CType(value.Values, Object())(0), CType(value.Values, Object())(0), False))
                End If
            Next
            ' Indices outside 0 to count-1 are skipped, and duplicates just mark the same item
            ' again, so {1, 1, 9} over three items marks only item 1.
            For Each selectedIndex As Integer In selectedIndices
                If selectedIndex >= 0 And selectedIndex < inputString.DataSource.Data.Count Then
                    inputString.DataSource.Data.Item(selectedIndex).Selected = True
                End If
            Next
        Else
            ' With no rows, the list stays empty and the user sees a message, but construction
            ' continues.
            MessageBox.Show(GetResValue("FRMINPUTSELECTMULTIPLE_NODATA", "No data"), GetResValue("FRMINPUTSELECTMULTIPLE_NODATA_HEADER", "Data"), MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

    End Sub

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
    ''' Handlers are attached on Load. The title is set outside the Try and is applied even if
    ''' wiring fails.
    ''' </summary>
    Private Sub frmInputString_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            AddHandler inputString.btnOK.Click, AddressOf btnOK_Click
            AddHandler inputString.btnCancel.Click, AddressOf btnCancel_Click
            inputString.lstInput.Focus()
        Catch ex As Exception
            modCommon.AppErrorHandler(ex.Message)
        End Try

        Me.Text = GetResValue("SELECT_A_VALUE_FRMINPUTSELECT", "Select a Value")
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        'Is there a selected Value
        Try


            If Not (IsValueSelected()) Then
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


    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.Close()

    End Sub


End Class
