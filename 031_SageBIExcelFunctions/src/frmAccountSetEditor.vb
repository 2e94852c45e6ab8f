' Edits one account set as a grid of 100 rows, each holding a sign, an account-set Yes/No flag, a
' From value and a To value. The constructors store the lookup lists and call LoadAccountSet,
' which rebuilds the blank grid and, when editing, parses the stored expression into rows. Clicks
' on the sign and Yes/No columns toggle values, browse cells open a picker, and each change
' rebuilds the expression text from the grid. OK checks the name and the rebuilt expression, then
' writes them into the held GLAccountSet, creating one when the form was opened for a new set.
Imports Evdavia.NET.PowerPack.FinancialReporting

Friend Class frmAccountSetEditor

    Private mobjAccSet As GLAccountSet
    ''' <summary>
    ''' Column indexes must match the order in which SetUpGrid adds cells to each row.
    ''' </summary>
    Private Const PLUSMINUS_COLUMN As Integer = 0
    Private Const ACCOUNTSET_YN_COLUMN As Integer = 1
    Private Const FROMACC_COLUMN As Integer = 2
    Private Const TOACC_COLUMN As Integer = 3
    ''' <summary>
    ''' Cell values are compared with these strings; SetUpGrid seeds the literals "+" and "No",
    ''' which must stay equal to PLUSMINUS_PLUS and ACCSET_NO.
    ''' </summary>
    Private Const ACCSET_YES As String = "Yes"
    Private Const ACCSET_NO As String = "No"
    Private Const PLUSMINUS_PLUS As String = "+"
    Private Const PLUSMINUS_MINUS As String = "-"

    ''' <summary>
    ''' True only for the constructor that starts without an account set.
    ''' </summary>
    Private mblnIsNew As Boolean = False

    Private mlstAccountSets As List(Of GLAccountSet)
    Private mlstMainAccounts As List(Of MainAccount)
    Private mlstAccounts As List(Of Account)

    ''' <summary>The pickers' icon, made once: a handle that GetHicon makes is never freed.</summary>
    Private Shared ReadOnly mobjPickerIcon As System.Drawing.Icon = System.Drawing.Icon.FromHandle(My.Resources.ICON_SELECT_ITEM.GetHicon)

    ''' <summary>
    ''' For a new set mobjAccSet stays Nothing, so LoadAccountSet only builds blank rows, and the
    ''' object is created later by cmdOK_Click or the AccountSet property.
    ''' </summary>
    Friend Sub New(ByVal existingAccountSets As List(Of GLAccountSet), ByVal mainAccounts As List(Of MainAccount), ByVal accounts As List(Of Account))

        InitializeComponent()

        mlstAccountSets = existingAccountSets
        mlstMainAccounts = mainAccounts
        mlstAccounts = accounts

        mobjAccSet = Nothing

        LoadAccountSet()

        mblnIsNew = True
    End Sub

    ''' <summary>
    ''' Rejects Nothing, loads the set into the fields and the grid, and then locks the name so the
    ''' edited set keeps it.
    ''' </summary>
    Friend Sub New(ByVal accountSetToEdit As GLAccountSet, ByVal existingAccountSets As List(Of GLAccountSet), ByVal mainAccounts As List(Of MainAccount), ByVal accounts As List(Of Account))
        InitializeComponent()

        If accountSetToEdit Is Nothing Then
            Throw New Exception("Editor can't use empty account set")
        End If
        mlstAccountSets = existingAccountSets
        mlstMainAccounts = mainAccounts
        mlstAccounts = accounts

        mobjAccSet = accountSetToEdit

        LoadAccountSet()

        txtName.ReadOnly = True
        txtName.BackColor = Color.LightGray

    End Sub


    ''' <summary>
    ''' Returns the held object; if none exists yet (a new set closed without OK), builds one from
    ''' the current name, description and grid expression, with the usage string taken from the
    ''' name.
    ''' </summary>
    Public ReadOnly Property AccountSet() As GLAccountSet
        Get
            If mobjAccSet Is Nothing Then
                mobjAccSet = New GLAccountSet(GLAccountSet.GetUsageString(txtName.Text), txtName.Text, txtDescription.Text, GetGLLinkExpressionFromGrid())
            End If

            Return mobjAccSet
        End Get
    End Property

    Private Sub LoadAccountSet()

        'Clear GRID
        SetUpGrid()

        'Load Object into GRID
        If mobjAccSet IsNot Nothing Then

            txtName.Text = mobjAccSet.AccountSetName
            txtDescription.Text = mobjAccSet.AccountSetDescription
            txtAccSetExpression.Text = mobjAccSet.AccountSetExpressionText

            ' The expression box is filled before parsing so that a nested-expression error can
            ' prefix its message to the original text.
            LoadGLLinkExpressionIntoGrid(mobjAccSet.AccountSetExpressionText)
        End If
    End Sub

    ''' <summary>
    ''' Walks the top-level nodes twice: the first pass stops at any non-leaf node, leaving the
    ''' blank rows and the error text; the second fills one row per node in order. For example,
    ''' three leaf nodes fill rows 0 to 2, while a 101st node throws because only 100 rows exist.
    ''' </summary>
    Private Sub LoadGLLinkExpressionIntoGrid(ByVal gllinkExpressionText As String)


        Dim objParser As New Parser
        Dim objGLLinkTree As GLLinkExpressionTree = Nothing
        Dim currow As Integer = 0

        Dim parseResult As Parser.ParseResult = objParser.Parse(gllinkExpressionText, objGLLinkTree)
        For Each node As GLLinkExpressionTreeNode In objGLLinkTree.Nodes
            If node.IsLeaf = False Then
                txtAccSetExpression.Text = "ERROR: Nested GL Link expression not supported in editor=>" + txtAccSetExpression.Text
                Return
            End If
        Next

        For Each node As GLLinkExpressionTreeNode In objGLLinkTree.Nodes
            If currow >= dgvwLinks.Rows.Count Then
                Throw New Exception("Not enough rows in the grid to display gllink items")
            End If

            ' An operator that is neither PLUS nor MINUS leaves the "+" that SetUpGrid seeded.
            If node.OperatorType = GLLinkExpressionTreeNode.OperatorTypes.PLUS Then
                dgvwLinks.Rows(currow).Cells(PLUSMINUS_COLUMN).Value = "+"
            End If
            If node.OperatorType = GLLinkExpressionTreeNode.OperatorTypes.MINUS Then
                dgvwLinks.Rows(currow).Cells(PLUSMINUS_COLUMN).Value = "-"
            End If

            ' An account set has no range, so only its name goes in From, and To is cleared and
            ' locked.
            If TypeOf (node.LinkOperand) Is GLAccountSet Then

                Dim linkedAccountSet As GLAccountSet = CType(node.LinkOperand, GLAccountSet)
                dgvwLinks.Rows(currow).Cells(ACCOUNTSET_YN_COLUMN).Value = ACCSET_YES
                dgvwLinks.Rows(currow).Cells(FROMACC_COLUMN).Value = linkedAccountSet.AccountSetName
                dgvwLinks.Rows(currow).Cells(TOACC_COLUMN).Value = ""
                dgvwLinks.Rows(currow).Cells(TOACC_COLUMN).ReadOnly = True

            ElseIf TypeOf (node.LinkOperand) Is GLAccountRange Then
                ' A range fills both From and To and keeps To editable.
                Dim linkedAccountrange As GLAccountRange = CType(node.LinkOperand, GLAccountRange)
                dgvwLinks.Rows(currow).Cells(ACCOUNTSET_YN_COLUMN).Value = ACCSET_NO
                dgvwLinks.Rows(currow).Cells(FROMACC_COLUMN).Value = linkedAccountrange.FromFullOrPartAccountNumber
                dgvwLinks.Rows(currow).Cells(TOACC_COLUMN).Value = linkedAccountrange.ToFullOrPartAccountNumber
                dgvwLinks.Rows(currow).Cells(TOACC_COLUMN).ReadOnly = False


            ElseIf TypeOf (node.LinkOperand) Is GLFullOrPartAccountNumber Then
                ' A single full or part account fills only From; To stays editable so the row can
                ' later become a range.
                Dim singleAcc As GLFullOrPartAccountNumber = CType(node.LinkOperand, GLFullOrPartAccountNumber)
                dgvwLinks.Rows(currow).Cells(ACCOUNTSET_YN_COLUMN).Value = ACCSET_NO
                dgvwLinks.Rows(currow).Cells(FROMACC_COLUMN).Value = singleAcc.FullOrPartAccountNumber
                dgvwLinks.Rows(currow).Cells(TOACC_COLUMN).Value = ""
                dgvwLinks.Rows(currow).Cells(TOACC_COLUMN).ReadOnly = False
            End If

            currow += 1
        Next

    End Sub

    Private Sub SetUpGrid()

        'Clear the grid
        dgvwLinks.Rows.Clear()
        ' Always 100 rows; this is the capacity that LoadGLLinkExpressionIntoGrid checks against.
        For i As Integer = 1 To 100

            Dim newRow As New DataGridViewRow()
            newRow.Cells.Add(New DataGridViewTextBoxCell())
            newRow.Cells.Add(New DataGridViewTextBoxCell())

            Dim fromDetailCell As New AccSetDetailCell()
            Dim toDetailCell As New AccSetDetailCell()

            ' Both detail cells raise Browse into one handler, which finds the row from
            ' CurrentCell rather than from the sender.
            AddHandler fromDetailCell.Browse, AddressOf HandleDetailBrowse
            AddHandler toDetailCell.Browse, AddressOf HandleDetailBrowse

            newRow.Cells.Add(fromDetailCell)
            newRow.Cells.Add(toDetailCell)

            newRow.SetValues(New Object() {"+", "No", "", ""})

            dgvwLinks.Rows.Add(newRow)
        Next
    End Sub
    ''' <summary>
    ''' The row's Yes/No flag decides the picker: Yes opens the account-set picker over
    ''' mlstAccountSets, No opens the main-or-full account picker. On OK the choice goes into
    ''' whichever cell is current, From or To, and the expression is rebuilt. Each picker is
    ''' disposed here, but the shared icon is not.
    ''' </summary>
    Friend Sub HandleDetailBrowse(ByVal sender As Object, ByVal e As EventArgs)

        If dgvwLinks.CurrentCell Is Nothing Then
            Exit Sub
        End If

        If (IsGridRowAccountSet(dgvwLinks.CurrentCell.RowIndex) = True) Then

            Dim accSetPicker As New frmAccountSetPicker(mlstAccountSets)
            accSetPicker.Icon = mobjPickerIcon

            accSetPicker.ShowDialog()

            If accSetPicker.DialogResult = Windows.Forms.DialogResult.OK Then

                Me.dgvwLinks.CurrentCell.Value = accSetPicker.SelectedAccountSetName
                RefreshGLLinkExpression()
            End If
            accSetPicker.Dispose()
        Else
            Dim mainAccOrFullAccountPicker As New frmMainOrFullAccountPicker(mlstMainAccounts, mlstAccounts)
            mainAccOrFullAccountPicker.Icon = mobjPickerIcon

            mainAccOrFullAccountPicker.ShowDialog()

            If mainAccOrFullAccountPicker.DialogResult = Windows.Forms.DialogResult.OK Then

                Me.dgvwLinks.CurrentCell.Value = mainAccOrFullAccountPicker.SelectedMainAccountOrFullAccountNumber
                RefreshGLLinkExpression()
            End If
            mainAccOrFullAccountPicker.Dispose()
        End If

    End Sub
    ''' <summary>
    ''' A row is skipped when its sign, Yes/No value or From value is Nothing, or when From is
    ''' empty. A "-" sign marks the item as subtracted. For example, "-", "No", "4000", "4999" gives
    ''' AddRange(True, "4000", "4999"), and "+", "No", "1000", "" gives AddPartOrFullAccount(False,
    ''' "1000"). For Yes rows only From is passed and To is ignored. cmdOK_Click treats a null or
    ''' empty result as a grid with no items.
    ''' </summary>
    Private Function GetGLLinkExpressionFromGrid() As String

        Dim usageBuilder As New SimpleNonNestedGLExpressionStringBuilder

        For Each row As DataGridViewRow In dgvwLinks.Rows
            Dim setOrRange As Object
            Dim toBrowseObject As Object
            Dim plusOrMinus As Object
            Dim fromBrowseObject As Object

            plusOrMinus = row.Cells(PLUSMINUS_COLUMN).Value
            setOrRange = row.Cells(ACCOUNTSET_YN_COLUMN).Value
            fromBrowseObject = row.Cells(FROMACC_COLUMN).Value
            toBrowseObject = row.Cells(TOACC_COLUMN).Value

            '*** HOW TO DETERMINE IF THE ROW WILL BE USED IN THE GL LINK EXPR******
            '1. Is the plus minus cell non empty?
            '2. Is the fromBrowseCell non empty?


            If plusOrMinus Is Nothing Then
                'Do Nothing
            Else
                If setOrRange Is Nothing Then
                    Continue For
                ElseIf fromBrowseObject Is Nothing Then
                    Continue For
                Else
                    If String.IsNullOrEmpty(fromBrowseObject.ToString) Then
                        'Do Nothing
                        Continue For
                    End If

                    '*** HOW TO DETERMINE WHETHER TO ADD AN ACCSET, ACC OR ACC TO ACC RANGE ******
                    If (IsGridRowAccountSet(row.Index)) Then '' ==> TRUE THEN ITS A ACCSET
                        usageBuilder.AddAccountSet(plusOrMinus.ToString = PLUSMINUS_MINUS, fromBrowseObject.ToString)
                    ElseIf String.IsNullOrEmpty(toBrowseObject.ToString) Then 'This a Account
                        usageBuilder.AddPartOrFullAccount(plusOrMinus.ToString = PLUSMINUS_MINUS, fromBrowseObject.ToString)
                    Else
                        ''This is Account From-To Range
                        usageBuilder.AddRange(plusOrMinus.ToString = PLUSMINUS_MINUS, fromBrowseObject.ToString, toBrowseObject.ToString)
                    End If
                End If
            End If
        Next

        Return usageBuilder.GetUsageExpressionText()

    End Function

    Private Sub RefreshGLLinkExpression()

        txtAccSetExpression.Text = GetGLLinkExpressionFromGrid()

    End Sub

    ''' <summary>
    ''' Indexes outside the grid count as not an account set; the cell value is compared loosely
    ''' with "Yes".
    ''' </summary>
    Private Function IsGridRowAccountSet(ByVal rowIndex As Integer) As Boolean

        If rowIndex < 0 Or rowIndex >= dgvwLinks.Rows.Count Then
            Return False
        End If

        If dgvwLinks.Rows(rowIndex).Cells(ACCOUNTSET_YN_COLUMN).Value = ACCSET_YES Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Any value other than "-", including an empty or Nothing cell, becomes "-".
    ''' </summary>
    Private Function TogglePLUSMINUS(ByVal plusorminus As String) As String
        If plusorminus = PLUSMINUS_MINUS Then
            Return PLUSMINUS_PLUS
        Else
            Return PLUSMINUS_MINUS
        End If
    End Function

    ''' <summary>
    ''' Any value other than "Yes" becomes "Yes".
    ''' </summary>
    Private Function ToggleAccSetYN(ByVal accsetYN As String) As String
        If accsetYN = ACCSET_YES Then
            Return ACCSET_NO
        Else
            Return ACCSET_YES
        End If
    End Function

    ''' <summary>
    ''' Only the upper bound is checked, because the one caller passes a row index it has already
    ''' checked.
    ''' </summary>
    Private Sub ClearAccFromAndTo(ByVal rowindex As Integer)

        If rowindex > dgvwLinks.Rows.Count - 1 Then
            Exit Sub
        End If

        dgvwLinks.Rows(rowindex).Cells(FROMACC_COLUMN).Value = ""
        dgvwLinks.Rows(rowindex).Cells(TOACC_COLUMN).Value = ""

    End Sub

    ''' <summary>
    ''' Yes locks To, because a set uses only From. No unlocks both. From is never locked by this
    ''' method.
    ''' </summary>
    Private Sub EnableOrDisableColumnsForAccSetYN(ByVal rowindex As Integer)

        If (rowindex < 0 Or rowindex > dgvwLinks.Rows.Count - 1) Then
            Exit Sub
        End If

        If (dgvwLinks.Rows(rowindex).Cells(ACCOUNTSET_YN_COLUMN).Value = ACCSET_YES) Then
            dgvwLinks.Rows(rowindex).Cells(TOACC_COLUMN).ReadOnly = True
        Else
            dgvwLinks.Rows(rowindex).Cells(FROMACC_COLUMN).ReadOnly = False
            dgvwLinks.Rows(rowindex).Cells(TOACC_COLUMN).ReadOnly = False
        End If

    End Sub

    ''' <summary>
    ''' A single click toggles a cell. On the Yes/No column the steps run in order: toggle, clear
    ''' From and To (their old values belong to the other kind of item), set the lock on To, then
    ''' rebuild the expression.
    ''' </summary>
    Private Sub dgvwLinks_CellClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles dgvwLinks.CellClick
        If (e.RowIndex < 0 Or e.ColumnIndex < 0) Then
            Exit Sub
        End If

        If (e.RowIndex > dgvwLinks.Rows.Count - 1 Or e.ColumnIndex > dgvwLinks.Columns.Count - 1) Then
            Return
        End If

        Dim currentCell As DataGridViewCell = dgvwLinks.Rows(e.RowIndex).Cells(e.ColumnIndex)

        If (e.ColumnIndex = PLUSMINUS_COLUMN) Then
            currentCell.Value = TogglePLUSMINUS(currentCell.Value)
            RefreshGLLinkExpression()
        End If

        If e.ColumnIndex = ACCOUNTSET_YN_COLUMN Then
            currentCell.Value = ToggleAccSetYN(currentCell.Value)
            ClearAccFromAndTo(e.RowIndex)
            EnableOrDisableColumnsForAccSetYN(e.RowIndex)
            RefreshGLLinkExpression()
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds 100 fresh rows with new Browse handlers and empties the expression box. Name and
    ''' description are kept.
    ''' </summary>
    Public Sub CmdClearClick(ByVal sender As Object, ByVal e As EventArgs) Handles cmdClear.Click
        SetUpGrid()
        txtAccSetExpression.Text = ""
    End Sub

    ''' <summary>
    ''' Stops on a blank name, then rebuilds the expression from the grid rather than reading the
    ''' text box, so error text shown there is never saved. When editing, the object passed to the
    ''' constructor is changed in place. Any exception is shown in a message box and the dialog
    ''' stays open.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click

        Try

            If Not txtName.Text Is Nothing Then
                If txtName.Text.Trim = "" Then
                    MsgBox("Please enter a name", MsgBoxStyle.Information)
                    Exit Sub
                End If
            End If

            Dim usageExpr As String = GetGLLinkExpressionFromGrid()
            If String.IsNullOrEmpty(usageExpr) Then
                MsgBox("Please enter at least one item on the grid", MsgBoxStyle.Information)
                Exit Sub
            End If

            'Create Account Set Definition
            If mobjAccSet Is Nothing Then
                mobjAccSet = New GLAccountSet()
            End If

            mobjAccSet.AccountSetName = txtName.Text
            mobjAccSet.AccountSetDescription = txtDescription.Text
            mobjAccSet.AccountSetExpressionText = usageExpr


            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' The account set's fields are written only on OK, so cancelling leaves an edited set
    ''' unchanged.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCancel.Click

        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()

    End Sub

    End Class
