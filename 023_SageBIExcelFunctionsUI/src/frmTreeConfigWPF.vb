' Hosts a reporting tree editor in a form, with reportingTreeBase supplying the WPF grids and
' Save, Close and Apply buttons. The constructor only stores the controller, tree file name and
' create-new flag. Build reads these to create a ucReportingTree and a ucPreviewFilteredData,
' wraps each in a WindowsFormsHost and wires the buttons. Save, Apply and the closing prompt all
' persist through the tree control's SaveTree. mblnAlreadyClosing lets Save and Close skip that
' prompt. A click on a tree button cell prunes distribution instructions that no longer exist,
' then offers a picker to choose new ones.
Imports System.IO
Imports System.Windows
Imports System.Windows.Forms.Integration
Imports System.Windows.Controls
Imports System.Windows.Media

Imports Evdavia.XLBI


Imports Evdavia.NET.ReportTreeInterfaces

Friend Class frmTreeConfigWPF


    'Form and control for displaying Reporting Trees

    'Control hosting...
    '##################################################################################

    Public Sub New(ByVal controller As ReportingTreeUIController, ByVal TreeFileName As String, ByVal CreateNewTree As Boolean)

        'This call is required by the Windows Form Designer.

        InitializeComponent()

        ' Build reads this flag to decide between creating a new ReportTreeEntity and opening the
        ' named tree.
        mblnCreateNewTree = CreateNewTree
        ' Removes every ".tre" occurrence from the bare file name, case-sensitively; for example
        ' "Sales.tre" gives "Sales", while "Sales.TRE" is left as is.
        Dim strFName As String = modReportingManagement.GetFileNameFromPath(TreeFileName).Replace(".tre", "")

        ' Load later rebuilds the caption from the resource text and the tree file name.
        Me.Text = Me.Text & " - " & strFName

        ' Stored as passed in; Build later strips the reporting-trees folder from the front of it.
        mstrTreeFileName = TreeFileName
        ' Starts False so that any closing not triggered by Save or Close shows the save prompt.
        mblnAlreadyClosing = False

        mobjController = controller
        ' Keeps the form from shrinking below the size the hosted controls need.
        Me.MinimumSize = New Global.System.Drawing.Size(478, 404)

    End Sub

    Private Sub frmTreeConfigWPF_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated

        ' Every activation forces a WPF layout pass and repaints the host, so the hosted WinForms
        ' content redraws after the form regains focus.
        Me.reportingTreeBase.UpdateLayout()
        If Not Me.eleHostRepTreeBase Is Nothing Then Me.eleHostRepTreeBase.Refresh()

    End Sub

    Private Sub frmTreeConfigWPF_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Replaces the caption set in the constructor with localized text plus the file name,
        ' stripped of ".tre" the same way.
        Me.Text = modLangResource.GetResValue("EDIT_REPORTING_TREE_FRMTREECONFIGWPF_LOAD", "Edit Reporting Tree") & " - " & modReportingManagement.GetFileNameFromPath(mstrTreeFileName).Replace(".tre", "")


        Me.BringFormToFront()

    End Sub
    ''' <summary>
    ''' Makes the form topmost, then starts a one-second timer whose first tick clears TopMost. The
    ''' form comes to the front without staying above other windows.
    ''' </summary>
    Private Sub BringFormToFront()

        Me.TopMost = True

        Dim t As New System.Windows.Forms.Timer
        t.Interval = 1000
        AddHandler t.Tick, AddressOf Me.tTopMost_Tick
        t.Enabled() = True

    End Sub

    Private Sub tTopMost_Tick(ByVal sender As Object, ByVal e As EventArgs)

        ' The timer disables itself on its first tick, so TopMost is cleared exactly once.
        DirectCast(sender, System.Windows.Forms.Timer).Enabled = False
        Me.TopMost = False
        sender = Nothing

    End Sub

    'Variables...
    Private mucReportingTree As ucReportingTree
    ''' <summary>
    ''' True when the form was opened to create a tree instead of editing an existing file.
    ''' </summary>
    Private mblnCreateNewTree As Boolean
    Private mstrTreeFileName As String
    ''' <summary>
    ''' Set by Save and Close so FormClosing skips its prompt; FormClosing resets it on every pass.
    ''' </summary>
    Private mblnAlreadyClosing As Boolean

    Private mobjController As ReportingTreeUIController

    Public Sub Build()


        ' Routes the base control's buttons to this form's handlers; each call of Build adds them
        ' again.
        AddHandler reportingTreeBase.btnSave.Click, AddressOf btnSave_Click
        AddHandler reportingTreeBase.btnClose.Click, AddressOf btnClose_Click
        AddHandler reportingTreeBase.btnApply.Click, AddressOf btnApply_Click



        Dim objReportTreeInfo As ReportTreeInfo

        Dim objHostRepTree As WindowsFormsHost
        Dim objHostPreviewData As WindowsFormsHost


        'Get file path for reporting trees
        Dim strRepTreeFilePath As String = mobjController.ReportingTreesPath
        ' The trees folder is created only when the controller reports a non-empty path; with an
        ' empty path the file name is used unchanged.
        If Not String.IsNullOrEmpty(strRepTreeFilePath) Then
            If Not Directory.Exists(strRepTreeFilePath) Then
                Directory.CreateDirectory(strRepTreeFilePath)
            End If
        End If

        '----------------------------------------------------------------------------
        'Get the report tree object, which contains references to the Excel app 
        'object and the BIConnector object
        objReportTreeInfo = GetReportTreeInfo(mobjController.ExcelApplication)

        ' Makes the file name relative to the trees folder. With folder text P, the name P &
        ' "Sales.tre" becomes "Sales.tre"; Replace removes every occurrence of P, not just a
        ' leading one.
        If Not String.IsNullOrEmpty(strRepTreeFilePath) Then
            'Get the relative path for the chosen tree
            Me.mstrTreeFileName = Me.mstrTreeFileName.Replace(strRepTreeFilePath, "")
        End If


        'Create Reporting Tree UserControl
        If mblnCreateNewTree Then
            ' A new tree gets an entity whose two arguments are both the relative file name;
            ' otherwise the control is given the name to open.
            Me.mucReportingTree = New ucReportingTree(Me.mobjController, strRepTreeFilePath, _
                                                    New ReportTreeEntity(Me.mstrTreeFileName, _
                                                                                              Me.mstrTreeFileName), _
                                                                                                True,
                                                                                                False)
        Else
            Me.mucReportingTree = New ucReportingTree(mobjController, strRepTreeFilePath, Me.mstrTreeFileName, True, False)
        End If

        Me.mucReportingTree.Font = modReportingManagement.GetSegoeFont()

        ' Cell clicks in the tree arrive as a string array in btnCell_Click.
        AddHandler Me.mucReportingTree.ButtonCellClicked, AddressOf btnCell_Click


        'Host Reporting Tree UserControl
        objHostRepTree = New System.Windows.Forms.Integration.WindowsFormsHost()

        ' The host stretches to fill gridTree, so the tree resizes with the form.
        objHostRepTree.Child = Me.mucReportingTree
        objHostRepTree.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        objHostRepTree.VerticalAlignment = Windows.VerticalAlignment.Stretch

        Me.reportingTreeBase.gridTree.Children.Add(objHostRepTree)

        Dim objPreview As ucPreviewFilteredData


        ' The preview is built around the same tree control instance and controller.
        objPreview = New ucPreviewFilteredData(mobjController, Me.mucReportingTree)
        objPreview.Font = modReportingManagement.GetSegoeFont()

        objHostPreviewData = New System.Windows.Forms.Integration.WindowsFormsHost()

        objHostPreviewData.Child = objPreview
        objHostPreviewData.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        objHostPreviewData.VerticalAlignment = Windows.VerticalAlignment.Stretch

        Me.reportingTreeBase.gridPreview.Children.Add(objHostPreviewData)


        objPreview.Visible = True


        Dim objbmReportTreeIcon As Bitmap = My.Resources.reporttreeicon
        modCommon.AssignBitmapToFormIcon(objbmReportTreeIcon, Me)

    End Sub
    ''' <summary>
    ''' Swaps everything after the last dot for ".INF"; for example "Sales.tre" gives "Sales.INF". A
    ''' name with no dot returns "", and a dot in a folder name counts as well.
    ''' </summary>
    Private Function GetInfoNamefromTreeName(ByVal TreeName As String) As String

        'Get INFO name from tree
        'remove .TRE extension add add .INF extension

        Dim offset As Integer
        Dim strINFName As String

        strINFName = ""

        offset = TreeName.LastIndexOf(".")


        If offset > -1 Then

            strINFName = TreeName.Substring(0, offset) + ".INF"

        End If

        GetInfoNamefromTreeName = strINFName

        Exit Function

    End Function
    ''' <summary>
    ''' The flag is set only after SaveTree succeeds. If saving throws, the error is reported, and a
    ''' later close still prompts.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Try
            Me.mucReportingTree.SaveTree()
            mblnAlreadyClosing = True

            Me.Close()

        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Sets the flag before closing, so no save prompt appears and unsaved edits are dropped.
    ''' </summary>
    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Try
            mblnAlreadyClosing = True
            Me.Hide()

            Me.Close()

        Catch ex As Exception
            AppErrorHandler(ex.Message)

        End Try

    End Sub
    ''' <summary>
    ''' Saves without closing and leaves the flag untouched.
    ''' </summary>
    Private Sub btnApply_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try 'Rebuild Publishing Directives
            Me.mucReportingTree.SaveTree()
        Catch ex As Exception
            modReportingManagement.AppErrorHandler(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' e is the clicked cell's data: e(5) holds the ";"-separated directive list, and e(6) is
    ''' converted to the Integer passed back to UpdateDistributionListCell.
    ''' </summary>
    Private Sub btnCell_Click(ByVal e() As String)

        Dim frmSDRU As frmSetupDistReportingUnit

        frmSDRU = New frmSetupDistReportingUnit(mobjController)

        Dim arrCurDirectives() As String
        Dim arrCurDirectives1() As String
        Dim int_loop As Integer

        'Check for existing directives already selected by parent tree

        If e(5).Trim = "" Or e(5).Trim = ";" Then

            ' A blank list or a lone ";" counts as having no current directives.
            arrCurDirectives = Nothing

        Else
            ' Splits on ";" and trims each entry in place, because arrCurDirectives1 refers to the
            ' same array. For example "A; B" gives "A" and "B", and a trailing ";" leaves an empty
            ' entry.
            arrCurDirectives = e(5).Split(";")

            int_loop = 0
            arrCurDirectives1 = arrCurDirectives
            For Each strCurDirective As String In arrCurDirectives1
                arrCurDirectives1(int_loop) = strCurDirective.Trim
                int_loop += 1
            Next
            arrCurDirectives = arrCurDirectives1


        End If

        'Check to see if Distribution Instructions have been built
        'If not, return error message

        If modReportingManagement.HasDistributionInstructions(mobjController) Then

            ' Each current directive is checked against the publishing directive path. A missing
            ' one is deleted from every reporting tree, added to the message and dropped from
            ' curList.
            If arrCurDirectives IsNot Nothing Then
                Dim strInfoMsg As String = ""
                Dim curList As String = ""
                curList = e(5)

                'Ensure directives still exist...
                For Each strCurDirective As String In arrCurDirectives

                    If Not modReportingManagement.DoesDirectiveExist(mobjController.PublishingDirectivePath, strCurDirective) Then


                        'Delete it here, so that it is updated properly in the myfiles.xml..
                        modReportingManagement.DeleteDirectiveFromAllFoundReportingTrees(mobjController, strCurDirective)

                        ' Builds one dash-prefixed line per removed directive for the message
                        ' below.
                        If strInfoMsg = "" Then
                            strInfoMsg = "- " & strCurDirective
                        Else
                            strInfoMsg = strInfoMsg & vbNewLine & "- " & strCurDirective
                        End If
                        ' The "; "-joined text loses the whole matching entry. For example,
                        ' removing "B" from "A; B; C" gives "A; C". When only the entry itself
                        ' remains, it is cleared to "".
                        curList = String.Join("; ", curList.Split(";"c).Select(Function(s) s.Trim).Where(Function(s) s.Length > 0 AndAlso s <> strCurDirective.Trim))

                    End If

                Next

                ' The cell is rewritten and the user told only when at least one directive was
                ' removed.
                If strInfoMsg <> "" Then
                    Me.mucReportingTree.UpdateDistributionListCell(CType(e(6), Integer), curList)
                    modReportingManagement.AppInfoMessage(modLangResource.GetResValue("DIST_INSTR_REM_TREE_UNIT_FRMTREECONFIGWPF_BTNCELL_CLICK", "The following Distribution Instructions have been removed from this Reporting Tree Unit since they have been removed or renamed. :") & vbNewLine & strInfoMsg, modLangResource.GetResValue("DIST_INSTR_REM_FRMTREECONFIGWPF_BTNCELL_CLICK", "Distribution Instructions removed"))
                End If

            End If

            Dim frmIC As frmInputCheckTest

            ' The picker is seeded with the trimmed current directives, or Nothing when there were
            ' none.
            frmIC = New frmInputCheckTest(arrCurDirectives, modLangResource.GetResValue("DIST_INSTR_FRMTREECONFIGWPF_BTNCELL_CLICK", "Select Distribution Instruction(s):"))

            ' Only OK writes the picker's choice back into the cell; cancelling keeps the cell as
            ' it is.
            If frmIC.ShowDialog = Windows.Forms.DialogResult.OK Then
                Me.mucReportingTree.UpdateDistributionListCell(CType(e(6), Integer), frmIC.GetDirectivesToUse)
            End If
            frmIC.Dispose()


        Else

            ' Without any distribution instructions, no picker is shown, only this message.
            modReportingManagement.AppInfoMessage(modLangResource.GetResValue("NO_DIST_INSTR_FRMTREECONFIGWPF_BTNCELL_CLICK", "No Distribution Instructions available."), modLangResource.GetResValue("SEL_DIST_INSTR_FRMTREECONFIGWPF_BTNCELL_CLICK", "Select Distribution Instruction(s)"))

        End If

    End Sub

    Private Sub frmTreeConfigWPF_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles Me.HelpRequested

        'Launch help
        modReportingManagement.ShowHelpFile()

    End Sub

    ''' <summary>
    ''' Prompts unless Save or Close set the flag. Yes saves, and a save error is reported and the
    ''' form stays open. No discards. Cancel or dismissing the box keeps the form open.
    ''' </summary>
    Private Sub frmTreeConfigWPF_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing


        Dim blnClose As Boolean
        blnClose = True

        Dim intResult As MsgBoxResult


        If Not mblnAlreadyClosing Then

            intResult = MsgBox(modLangResource.GetResValue("SAVE_LAYOUT_CHANGES_FRMTREECONFIGWPF_FORMCLOSING", "Would you like to save your layout changes?"), MsgBoxStyle.YesNoCancel + MsgBoxStyle.Question, modLangResource.GetResValue("SAVE_CHANGES_FRMTREECONFIGWPF_FORMCLOSING", "Save Changes"))


            Select Case intResult

                Case MsgBoxResult.Yes
                    Try
                        Me.mucReportingTree.SaveTree()
                    Catch ex As Exception
                        AppErrorHandler(ex.Message)
                        blnClose = False
                    End Try


                Case MsgBoxResult.No
                    'give no error message
                Case Else
                    blnClose = False

            End Select

        End If

        ' Clearing the flag here makes each later closing attempt prompt again unless Save or
        ' Close sets it first.
        mblnAlreadyClosing = False


        ' The hosted content is detached and the host reference dropped before Dispose.
        If blnClose Then

            'Clean up

            Me.eleHostRepTreeBase.Child = Nothing


            Me.eleHostRepTreeBase = Nothing
            Me.Dispose()

        Else

            ' Cancelling the event keeps the form open after a failed save or a Cancel answer.
            e.Cancel = True

        End If

    End Sub
End Class
