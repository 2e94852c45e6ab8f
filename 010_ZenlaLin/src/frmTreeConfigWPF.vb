''' <summary>
''' Hosts the reporting-tree editor in a Windows Forms window and controls how edits are saved and
''' how the window closes. Save, Apply, Close and the window's own close all go through SaveTree on
''' the tree control. They also share one flag, mblnAlreadyClosing, which tells FormClosing whether
''' the user has already decided what to do with changes. The cell handler keeps a unit's
''' distribution-instruction list in step with the instructions that still exist before offering a
''' pick dialog. On an allowed close the form clears the add-in's edit-tree state and disposes
''' itself.
''' </summary>
Public Class frmTreeConfigWPF
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Tree editor control that Save, Apply, the cell handler and the closing prompt all act on.
    ''' </summary>
    Dim mucReportingTree As Global.Evdavia.NET.WinUI.ReportingTrees.ucReportingTree
    Dim mblnCreateNewTree As Boolean
    Dim mstrTreeFileName As String
    ''' <summary>
    ''' Set just before a deliberate Close so FormClosing skips its save prompt; FormClosing clears
    ''' it again.
    ''' </summary>
    Dim mblnAlreadyClosing As Boolean
    Dim treeHost As System.Windows.Forms.Integration.WindowsFormsHost = New System.Windows.Forms.Integration.WindowsFormsHost


    Public Sub New(ByVal TreeFileName As String, ByVal CreateNewTree As Boolean)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        mblnCreateNewTree = CreateNewTree

        Dim TreeName As String
        ' Replace drops every ".tre" in the name, not only a trailing one.
        TreeName = modCommon.GetFileNameFromPath(TreeFileName).Replace(".tre", "")
        Me.Text = Me.Text & " - " & TreeName

        ' Add any initialization after the InitializeComponent() call.
        mstrTreeFileName = TreeFileName

        mblnAlreadyClosing = False

        Me.MinimumSize = New System.Drawing.Size(478, 404)

    End Sub
    Private Sub frmTreeConfigWPF_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated

        Me.reportingTreeBase.UpdateLayout()
        If Not eleHostRepTreeBase Is Nothing Then eleHostRepTreeBase.Refresh()

    End Sub
    Private Sub frmTreeConfigWPF_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Overwrites the title the constructor set, using the resource caption plus the same
        ' trimmed file name.
        Me.Text = modResource.GetResValue("EDIT_REPORTING_TREE_FRMTREECONFIGWPF_LOAD", "Edit Reporting Tree") & " - " & modCommon.GetFileNameFromPath(mstrTreeFileName).Replace(".tre", "")    'store this one in resource

        Me.BringFormToFront()

    End Sub

    ''' <summary>
    ''' Keeps the window on top for about one second after loading; a one-shot timer then lets it
    ''' fall back to normal z-order.
    ''' </summary>
    Private Sub BringFormToFront()
        Me.TopMost = True
        Dim tTopMost As New Timer()
        tTopMost.Interval = 1000
        AddHandler tTopMost.Tick, AddressOf tTopMost_Tick
        tTopMost.Enabled = True

    End Sub
    Private Sub tTopMost_Tick(ByVal sender As Object, ByVal e As EventArgs)
        ' Disabling the timer inside its first tick makes it fire only once.
        DirectCast(sender, Timer).Enabled = False
        Me.TopMost = False
        sender = Nothing
    End Sub

    Private Function GetInfoNamefromTreeName(ByVal TreeName As String) As String
        Dim intSlash As Integer
        Dim strInfoName As String

        strInfoName = ""

        ' Swaps the last extension for .INF, so Tree.v2.tre gives Tree.v2.INF; a name with no dot
        ' gives an empty string.
        intSlash = TreeName.LastIndexOf(".")
        If (intSlash > -1) Then
            strInfoName = TreeName.Substring(0, intSlash) & ".INF"
        End If

        Return strInfoName
    End Function

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            ' If SaveTree throws, the flag stays False and Close is never reached, so the error is
            ' reported and the form stays open.
            mucReportingTree.SaveTree()
            mblnAlreadyClosing = True
            Me.Close()
        Catch ex As Exception

            AppErrorHandler(ex.Message)

        End Try

    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            ' The flag is set first so FormClosing closes without asking, which drops any edits
            ' made since the last save.
            mblnAlreadyClosing = True
            Me.Hide()
            Me.Close()
        Catch ex As Exception

            AppErrorHandler(ex.Message)

        End Try
    End Sub
    Private Sub btnApply_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            ' Saves but keeps the form open; the flag is untouched, so a later close still
            ' prompts.
            mucReportingTree.SaveTree()
        Catch ex As Exception

            AppErrorHandler(ex.Message)

        End Try

    End Sub


    ''' <summary>
    ''' e(5) holds the unit's semicolon-separated directive names and e(6) its row number for
    ''' UpdateDistributionListCell, so e needs at least seven entries.
    ''' </summary>
    Private Sub btnCell_Click(ByVal e() As String)

        Dim oEditNumberFormat As New frmSetupDistReportingUnit
        Dim optStrings() As String
        Dim opts() As String
        Dim strItem As String
        Dim intIndex As Integer
        Dim strNotExist As String
        Dim strOptions As String
        Dim strAddDirective As String
        Dim sNotExist As String

        ' A blank list or a lone ";" means there are no current directives, so opts stays Nothing
        ' and the existence check is skipped.
        If (e(5).Trim = "") Or (e(5).Trim = ";") Then
            opts = Nothing
        Else
            ' Items are trimmed in place, so "A; B" becomes "A" and "B"; the empty piece in "A;;B"
            ' is kept as an empty string.
            optStrings = e(5).Split(CChar(";"))
            intIndex = 0
            For Each strItem In optStrings
                optStrings(intIndex) = strItem.Trim
                intIndex = intIndex + 1
            Next
            opts = optStrings
        End If

        If HasDistributionInstructions() Then

            'Check to see if all of the directives passed in actually exist
            'Remove those which don't and alert the user to their removal
            If Not opts Is Nothing Then
                sNotExist = ""
                strOptions = ""
                ' Starts from the raw e(5) text, so the entries that stay keep their spacing.
                strOptions = e(5)
                For Each strAddDirective In opts
                    ' Each missing directive is purged from every tree and dropped from strOptions
                    ' by comparing trimmed entries, so "A; B; C" without A becomes "B; C".
                    If Not DoesDirectiveExist(strAddDirective) Then
                        DeleteDirectiveFromAllFoundReportingTrees(strAddDirective)
                        If sNotExist = "" Then
                            sNotExist = "- " & strAddDirective
                        Else
                            sNotExist = sNotExist & vbCrLf & "- " & strAddDirective
                        End If
                        strOptions = String.Join(";", Array.FindAll(strOptions.Split(CChar(";")), Function(s As String) s.Trim <> strAddDirective)).Trim
                    End If
                Next
                ' The cell is rewritten and the user is told only when at least one directive was
                ' dropped.
                If sNotExist <> "" Then
                    mucReportingTree.UpdateDistributionListCell(CInt(e(6)), strOptions)
                    strNotExist = GetResValue("DIST_INSTR_REM_TREE_UNIT_FRMTREECONFIGWPF_BTNCELL_CLICK", "The following Distribution Instructions have been removed from this Reporting Tree Unit since they have been removed or renamed. :") & vbCrLf & sNotExist
                    Call AppInfoMessage(strNotExist, GetResValue("DIST_INSTR_REM_FRMTREECONFIGWPF_BTNCELL_CLICK", "Distribution Instructions removed"))
                End If
            End If

            ' The pick dialog starts from the trimmed opts. On OK its chosen directives replace
            ' the cell's list; on any other result the cell keeps its value.
            Dim dlgData As frmInputCheckTest = New frmInputCheckTest(opts, GetResValue("DIST_INSTR_FRMTREECONFIGWPF_BTNCELL_CLICK", "Select Distribution Instruction(s):"))
            If dlgData.ShowDialog() = System.Windows.Forms.DialogResult.OK Then

                mucReportingTree.UpdateDistributionListCell(CInt(e(6)), dlgData.GetDirectivesToUse())
            End If
            dlgData.Dispose()

        Else
            AppInfoMessage(GetResValue("NO_DIST_INSTR_FRMTREECONFIGWPF_BTNCELL_CLICK", "No Distribution Instructions available."), GetResValue("SEL_DIST_INSTR_FRMTREECONFIGWPF_BTNCELL_CLICK", "Select Distribution Instruction(s)"))
        End If
    End Sub

    Private Sub frmTreeConfigWPF_HelpRequested(ByVal sender As System.Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles Me.HelpRequested
        ShowHelpFile()
    End Sub

    ''' <summary>
    ''' Yes saves and closes, and a failed save is reported and keeps the form open. No closes
    ''' without saving. Cancel keeps the form open.
    ''' </summary>
    Private Sub frmTreeConfigWPF_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Defaults to closing; only a Cancel answer or a failed save turns it off.
        Dim blnAllowClose As Boolean = True
        Dim resp As MsgBoxResult

        If mblnAlreadyClosing = False Then
            resp = MsgBox(GetResValue("SAVE_LAYOUT_CHANGES_FRMTREECONFIGWPF_FORMCLOSING", "Would you like to save your layout changes?"), MsgBoxStyle.YesNoCancel + MsgBoxStyle.Question, GetResValue("SAVE_CHANGES_FRMTREECONFIGWPF_FORMCLOSING", "Save Changes"))
            If resp = MsgBoxResult.Yes Then
                Try
                    mucReportingTree.SaveTree()
                Catch ex As Exception
                    AppErrorHandler(ex.Message)
                    blnAllowClose = False
                End Try
            ElseIf resp = MsgBoxResult.No Then
                'OK dont save the tree
            Else
                'the user clicked cancel so they don't want to close this form
                blnAllowClose = False
            End If
        End If

        ' Cleared on every pass so a set flag covers only the close it was set for.
        mblnAlreadyClosing = False

        If (blnAllowClose) Then
            ' Resets the add-in's record of an open edit-tree window and detaches the hosted child
            ' before the form is disposed.
            Globals.ThisAddIn.EditTreeOpen = False
            Globals.ThisAddIn.EditTreeHwnd = Nothing
            Me.eleHostRepTreeBase.Child = Nothing
            Me.eleHostRepTreeBase = Nothing
            Me.Dispose()
        Else
            e.Cancel = True
        End If
    End Sub
End Class
