' Shows the given account sets in a grid and lets the user pick one, returning its name through
' SelectedAccountSetName. The constructor stores the list and binds the grid straight away. OK
' copies the name from the current row and closes with an OK result, while Cancel leaves the name
' empty.
Imports System.Windows.Forms
Friend Class frmAccountSetPicker
    Private mlstAccountSets As List(Of GLAccountSet)
    Private mstrSelectedAccountSetName As String

    Public Sub New(ByVal accountSets As List(Of GLAccountSet))

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        mlstAccountSets = accountSets
        ' An empty string is what callers read after Cancel.
        mstrSelectedAccountSetName = ""

        LoadAccountSets()
    End Sub

    Private Sub LoadAccountSets()
        Dim oBindingSource As New Windows.Forms.BindingSource()
        ' Projects each set to name then description, so column 0 holds AccountSetName, the column
        ' cmdOK_Click reads.
        oBindingSource.DataSource = mlstAccountSets.Select(Function(s) New With {s.AccountSetName, s.AccountSetDescription}).ToList
        dgvwRows.DataSource = oBindingSource
    End Sub

    Friend ReadOnly Property SelectedAccountSetName() As String
        Get
            Return mstrSelectedAccountSetName
        End Get
    End Property

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        If dgvwRows.CurrentCell Is Nothing Then
            MsgBox("Please make a selection", MsgBoxStyle.Information)
            Exit Sub
        End If

        ' Reads the first cell of the current row. If the name were no longer first in the
        ' projection above, this would return the description.
        mstrSelectedAccountSetName = CStr(dgvwRows.Rows(dgvwRows.CurrentCell.RowIndex).Cells(0).Value)

        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub


    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

End Class
