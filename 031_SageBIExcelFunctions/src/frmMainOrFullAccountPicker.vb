' Lets the user pick either a main account code or a full account number from one grid, switched
' by two radio buttons. Each radio's CheckedChanged handler rebinds the grid to the matching list
' when that radio becomes checked, and the constructor checks the main-account radio so that list
' shows first. OK reads the second column of the current row into
' SelectedMainAccountOrFullAccountNumber, and Cancel leaves it empty.
Imports System.Windows.Forms
Friend Class frmMainOrFullAccountPicker
    Private mlstMainAccounts As List(Of MainAccount)
    Private mlstFullAccounts As List(Of Account)
    Private mstrSelectedMainAccountOrFullAccountNumber As String

    Public Sub New(ByVal mainAccounts As List(Of MainAccount), ByVal fullAccounts As List(Of Account))

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        mlstMainAccounts = mainAccounts
        mlstFullAccounts = fullAccounts
        mstrSelectedMainAccountOrFullAccountNumber = ""
        ' Both lists must already be stored, because changing Checked here raises CheckedChanged,
        ' which calls ListMainAccounts.
        Me.radMainAccount.Checked = True
    End Sub

    Private Sub ListMainAccounts()
        Dim oBindingSource As New Windows.Forms.BindingSource()
        ' Company comes first, so the code lands in column 1, where cmdOK_Click reads it.
        oBindingSource.DataSource = mlstMainAccounts.Select(Function(m) New With {m.Company, m.MainAccountCode, m.Description}).ToList
        dgvwRows.DataSource = oBindingSource
    End Sub

    Private Sub ListFullAccounts()
        Dim oBindingSource As New Windows.Forms.BindingSource()
        oBindingSource.DataSource = mlstFullAccounts.Select(Function(m) New With {m.Company, m.AccountNumber, m.AccountDescription}).ToList
        dgvwRows.DataSource = oBindingSource
    End Sub

    Private Sub radMainAccount_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles radMainAccount.CheckedChanged
        If Me.radMainAccount.Checked Then
            ListMainAccounts()
        End If
    End Sub

    ''' <summary>
    ''' Unchecking the other radio also raises its event, so the Checked test lets only the newly
    ''' selected mode rebind the grid.
    ''' </summary>
    Private Sub radFullAccount_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles radFullAccount.CheckedChanged
        If Me.radFullAccount.Checked Then
            ListFullAccounts()
        End If
    End Sub

    Friend ReadOnly Property SelectedMainAccountOrFullAccountNumber() As String
        Get
            Return mstrSelectedMainAccountOrFullAccountNumber
        End Get
    End Property

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        If dgvwRows.CurrentCell Is Nothing Then
            MsgBox("Please make a selection", MsgBoxStyle.Information)
            Exit Sub
        End If

        ' Column 1 is MainAccountCode or AccountNumber depending on the mode, and the returned
        ' string does not say which.
        mstrSelectedMainAccountOrFullAccountNumber = CStr(dgvwRows.Rows(dgvwRows.CurrentCell.RowIndex).Cells(1).Value)
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

End Class
