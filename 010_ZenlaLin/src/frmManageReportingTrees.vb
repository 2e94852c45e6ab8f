' Hosts a WPF reporting-tree manager inside a fixed-size WinForms dialog, using
' PublishingDirectives1 as a frame whose grid is replaced by the manager control. Load sets up the
' Close button, builds the manager through SetUpucManageTrees, and closes the dialog again if
' Excel is editing a cell. The manager's Add, Edit, Delete, Rename and Duplicate events come back
' here. Add and Edit close the dialog and hand off to UserConfigureReportingTrees, while Delete,
' Rename and Duplicate work directly on .tre files in the reporting-trees folder and then rebuild
' the manager. Name checks throw UserError from AssertNoInvalidFileNameChars, which each handler's
' Catch turns into an AppErrorHandler message.
Imports ALXLBIRNDR
Imports System.Collections.ObjectModel

Public Class frmManageReportingTrees

    ''' <summary>
    ''' Fixes the dialog at 560 by 380 with a single border and no maximize or minimize box, so the
    ''' user cannot resize it.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Width = 560
        Me.Height = 380

        Me.MaximizeBox = False
        Me.MinimizeBox = False

        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle

    End Sub

    ''' <summary>
    ''' Re-measures the hosted panel and repaints the ElementHost whenever the form is activated, so
    ''' the WPF content is redrawn.
    ''' </summary>
    Private Sub frmManageReportingTrees_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        Me.PublishingDirectives1.UpdateLayout()
        Me.ElementHost2.Refresh()
    End Sub

    Private Sub frmManageReportingTrees_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles Me.HelpRequested
        ShowHelpFile()
    End Sub

    Private Sub frmManageReportingTrees_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try

            ' Cancel becomes the only footer button, relabeled Close, given a right and bottom
            ' margin, and wired to btnClose_Click; OK and Test are collapsed.
            PublishingDirectives1.btnCancel.Content = GetResValue("CLOSE_FRMMANAGEREPORTINGTREES_LOAD", "Close")
            PublishingDirectives1.btnCancel.Margin = New System.Windows.Thickness(0, 0, 18, 10)
            PublishingDirectives1.btnOK.Visibility = Windows.Visibility.Collapsed
            PublishingDirectives1.btnTest.Visibility = Windows.Visibility.Collapsed

            AddHandler PublishingDirectives1.btnCancel.Click, AddressOf btnClose_Click

            Me.Text = GetResValue("MANAGE_REPORTING_TREES_FRMMANAGEREPORTINGTREES", "Manage Reporting Trees")

            SetUpucManageTrees()
            AssignBitmapToFormIcon(My.Resources.repTreeFull, Me)

            ' The check runs after the manager is built. If a cell is being edited, the user sees
            ' an information message and the form closes before any tree work starts.
            If IsExcelInEditMode(Globals.ThisAddIn.Application) = True Then
                AppInfoMessage(GetResValue("CELL_EDITED_EXCEL_FRMMANAGEREPORTINGTREES_LOAD", "A cell is currently being edited in Excel, please finish editing this cell before trying again."), GetResValue("REPORTING_TREES_FRMMANAGEREPORTINGTREES_LOAD", "Reporting Trees"))
                Me.Close()
            End If

        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Detects Excel's cell-edit mode by calling Goto with a reference that is not a valid range
    ''' and inspecting the failure. Only an exception whose message begins with "Goto method" counts
    ''' as edit mode; a call that succeeds or any other exception returns False.
    ''' </summary>
    Private Function IsExcelInEditMode(ByVal oExcel As Microsoft.Office.Interop.Excel.Application) As Boolean
        Dim retVal As Boolean = False
        Try
            ' Test for valid range 
            oExcel.Goto("###")
        Catch ex As Exception
            If ex.Message.StartsWith("Goto method") Then
                retVal = True
            End If
        End Try
        Return retVal
    End Function

    Private ucManageTrees As Global.Evdavia.NET.WpfUi.Publishing.ucManageTrees
    ''' <summary>
    ''' Rebuilds the manager each time. The grid is cleared, and a new control is built for the
    ''' active workbook and trees path, styled from the collapsed OK button, with all five events
    ''' wired to the new instance. Delete, Rename and Duplicate call this to refresh the list.
    ''' </summary>
    Private Sub SetUpucManageTrees()
        PublishingDirectives1.gridMain.Children.Clear()
        ucManageTrees = New Global.Evdavia.NET.WpfUi.Publishing.ucManageTrees(Globals.ThisAddIn.Application.ActiveWorkbook, GetReportingTreesPath())
        ucManageTrees.SetButtonTemplates(PublishingDirectives1.btnOK.Template, PublishingDirectives1.btnOK.Foreground)
        PublishingDirectives1.gridMain.Children.Add(ucManageTrees)
        ucManageTrees.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        ucManageTrees.VerticalAlignment = Windows.VerticalAlignment.Stretch
        AddHandler ucManageTrees.AddClick, AddressOf ucAdd_Click
        AddHandler ucManageTrees.EditClick, AddressOf ucEdit_Click
        AddHandler ucManageTrees.DeleteClick, AddressOf ucDelete_Click
        AddHandler ucManageTrees.RenameClick, AddressOf ucRename_Click
        AddHandler ucManageTrees.DuplicateClick, AddressOf ucDuplicate_Click
    End Sub

    Private Sub ucAdd_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try

            Using frmGetName As New frmInputString(GetResValue("REPORTING_TREE_NAME_FRMMANAGEREPORTINGTREES_UCADD_CLICK", "Enter Reporting Tree Name"), "")
                frmGetName.ShowDialog()

                If frmGetName.DialogResult = System.Windows.Forms.DialogResult.OK Then
                    Dim newReportingTree As String = frmGetName.InputValue
                    ' A name that already has a .tre file is refused with a message, and this
                    ' handler calls itself to show the input dialog again. This repeats until the
                    ' user gives an unused name or cancels.
                    If System.IO.File.Exists(GetReportingTreesPath() & "\\" & newReportingTree & ".tre") Then
                        AppInfoMessage(GetResValue("REPORTING_TREE_FRMMANAGEREPORTINGTREES_UCADD_CLICK", "The Reporting Tree """) & newReportingTree & GetResValue("ALREADY_EXISTS_FRMMANAGEREPORTINGTREES_UCADD_CLICK", """ already exists. Please use a different name."), GetResValue("REP_TREE_EXISTS_FRMMANAGEREPORTINGTREES_UCADD_CLICK", "Reporting Tree already exists"))
                        ucAdd_Click(sender, e) 'Show the dialog again so the user can enter another name.
                        Exit Sub

                    End If

                    ' Illegal characters or an @ throw UserError here, which the Catch below
                    ' reports, so the form stays open and no tree is created.
                    AssertNoInvalidFileNameChars(newReportingTree)

                    ' The dialog is hidden, pending messages are processed and the form is closed
                    ' before the tree editor opens for the new name, with True passed where Edit
                    ' passes False.
                    Me.Hide()
                    System.Windows.Forms.Application.DoEvents()
                    Me.Close()
                    UserConfigureReportingTrees(newReportingTree, True)
                End If
            End Using

        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    Private Sub ucEdit_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            ' Nothing happens without a selection. Excel is made visible, and the form stays
            ' hidden but open while UserConfigureReportingTrees runs on the tree's file path,
            ' closing only after it returns.
            Dim selectedItem As Global.Evdavia.NET.WpfUi.Publishing.TreeMeta = ucManageTrees.SelectedReportingTree
            If Not selectedItem Is Nothing Then
                Me.Hide()
                Globals.ThisAddIn.Application.Visible = True
                System.Windows.Forms.Application.DoEvents()
                UserConfigureReportingTrees(selectedItem.TreePath, False)
                Me.Close()
            End If
        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    Private Sub ucDelete_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim selectedItem As Global.Evdavia.NET.WpfUi.Publishing.TreeMeta = ucManageTrees.SelectedReportingTree
            If Not selectedItem Is Nothing Then
                If MsgBox(GetResValue("SURE_DEL_REP_TREE_FRMMANAGEREPORTINGTREES_UCDELETE_CLICK", "Are you sure you want to delete this Reporting Tree?"), MsgBoxStyle.YesNo Or MsgBoxStyle.Question, GetResValue("DEL_REP_TREE1_FRMMANAGEREPORTINGTREES_UCDELETE_CLICK", "Delete Reporting Tree")) = MsgBoxResult.Yes Then

                    ' If any layouts use the tree, a second confirmation lists them, and the tree
                    ' is removed from those layouts before the file is deleted. Declining leaves
                    ' both the layouts and the file untouched.
                    Dim usedLayouts As ObservableCollection(Of String) = GetLayoutsWithReportingTree(selectedItem.Name)
                    Dim proceedWithDelete As Boolean = False
                    If usedLayouts.Count > 0 Then
                        ' Builds one line per layout. For example, layouts A and B give a leading
                        ' newline, then " > A" and " > B", each followed by a newline.
                        Dim strLayoutNames = vbNewLine
                        For Each strLayoutName In usedLayouts
                            strLayoutNames = strLayoutNames & " > " & strLayoutName & vbNewLine
                        Next
                        If MsgBox(GetResValue("REP_TREE_USED_FRMMANAGEREPORTINGTREES_UCDELETE_CLICK", "This Reporting Tree is used in the following layouts:") & vbNewLine & strLayoutNames & vbNewLine & GetResValue("SR_DEL_REP_TREE_WTH_LYT_FRMMANAGEREPORTINGTREES_UCDELETE_CLICK", "Are you sure you want to delete it (this will remove the Reporting Tree from the above layouts)?"), MsgBoxStyle.YesNo Or MsgBoxStyle.Information, GetResValue("DEL_REP_TREE2_FRMMANAGEREPORTINGTREES_UCDELETE_CLICK", "Delete Reporting Tree")) = MsgBoxResult.Yes Then
                            RemoveReportingTreeFromLayouts(selectedItem.Name)
                            proceedWithDelete = True
                        End If
                    Else
                        proceedWithDelete = True
                    End If

                    If proceedWithDelete = True Then
                        ' Only the .tre file is deleted, after any layout references were removed,
                        ' and then the manager is rebuilt.
                        System.IO.File.Delete(selectedItem.TreePath)
                        SetUpucManageTrees()
                    End If
                End If
            End If
        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    Private Sub ucRename_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            If Not ucManageTrees.SelectedReportingTree Is Nothing Then
                Using frmGetName As New frmInputString(GetResValue("NEW_TREE_NAME_FRMMANAGEREPORTINGTREES_UCRENAME_CLICK", "Enter New Reporting Tree Name"), ucManageTrees.SelectedReportingTree.Name)
                    frmGetName.ShowDialog()
                    If frmGetName.DialogResult = System.Windows.Forms.DialogResult.OK Then
                        Dim newName As String = frmGetName.InputValue

                        ' The name is validated before the empty check, so illegal characters
                        ' raise an error, while an empty name that passes validation is skipped
                        ' without a message.
                        AssertNoInvalidFileNameChars(newName)

                        If Not newName = String.Empty Then
                            Dim originalTree As Global.Evdavia.NET.WpfUi.Publishing.TreeMeta = ucManageTrees.SelectedReportingTree
                            Dim newReportingTreePath As String = GetReportingTreesPath() & newName & ".tre"
                            ' An existing file with the new name is never overwritten; the user is
                            ' told instead and nothing changes.
                            If System.IO.File.Exists(newReportingTreePath) = False Then

                                ' Renaming is a copy to the new path followed by deleting the
                                ' original. The tree's stored metadata is then rewritten in the
                                ' new file.
                                System.IO.File.Copy(originalTree.TreePath, newReportingTreePath)
                                System.IO.File.Delete(originalTree.TreePath)

                                Dim oRptTree As New Global.Evdavia.NET.ReportTreeInterfaces.ReportTreeEntity(newReportingTreePath)
                                oRptTree.Name = newName

                                ' Children pointing at the root through its old ID are re-pointed
                                ' to the new name before the root's own ID changes, because the
                                ' comparison needs the old ID. For example, with root ID Sales and
                                ' new name Region, every child whose ParentID is Sales gets
                                ' Region, then the root ID becomes Region.
                                If Not oRptTree.Children Is Nothing Then
                                    For Each rptChild As Global.Evdavia.NET.ReportTreeInterfaces.ReportTreeEntity In oRptTree.Children
                                        If rptChild.ParentID = oRptTree.ID Then
                                            rptChild.ParentID = newName
                                        End If
                                    Next
                                End If

                                oRptTree.ID = newName

                                oRptTree.Save(newReportingTreePath)  'update the rptTree metadata to the new name.
                                SetUpucManageTrees()
                            Else
                                MessageBox.Show(GetResValue("REP_TREE_ALREADY_EXISTS_FRMMANAGEREPORTINGTREES_UCRENAME_CLICK", "A Reporting tree with that name already exists."), GetResValue("REP_TREE_EXISTS_FRMMANAGEREPORTINGTREES_UCRENAME_CLICK", "Report Tree Exists"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                            End If
                            originalTree = Nothing
                        End If
                    End If
                End Using
            End If
        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    Private Sub ucDuplicate_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            If Not ucManageTrees.SelectedReportingTree Is Nothing Then
                ' The default offered is the localized "Copy of " prefix followed by the selected
                ' tree's name.
                Using frmGetName As New frmInputString(GetResValue("NEW_TREE_NAME_FRMMANAGEREPORTINGTREES_UCDUPLICATE_CLICK", "Enter New Reporting Tree Name"), GetResValue("COPY_OF_FRMMANAGEREPORTINGTREES_UCDUPLICATE_CLICK", "Copy of ") & ucManageTrees.SelectedReportingTree.Name)
                    frmGetName.ShowDialog()
                    If frmGetName.DialogResult = System.Windows.Forms.DialogResult.OK Then
                        Dim newName As String = frmGetName.InputValue

                        AssertNoInvalidFileNameChars(newName)

                        Dim originalTree As Global.Evdavia.NET.WpfUi.Publishing.TreeMeta = ucManageTrees.SelectedReportingTree
                        Dim newReportingTreePath As String = GetReportingTreesPath() & newName & ".tre"
                        If System.IO.File.Exists(newReportingTreePath) = False Then
                            ' The copy keeps the original's contents, and only Name is set before
                            ' saving. Unlike Rename, the root and child IDs inside the tree stay
                            ' as they were.
                            System.IO.File.Copy(originalTree.TreePath, newReportingTreePath)

                            Dim oRptTree As New Global.Evdavia.NET.ReportTreeInterfaces.ReportTreeEntity(newReportingTreePath)
                            oRptTree.Name = newName
                            oRptTree.Save(newReportingTreePath)  'update the rptTree metadata to the new name.

                            SetUpucManageTrees()
                        Else
                            MessageBox.Show(GetResValue("REP_TREE_ALREADY_EXISTS_FRMMANAGEREPORTINGTREES_UCDUPLICATE_CLICK", "A Reporting tree with that name already exists."), GetResValue("REP_TREE_EXISTS_FRMMANAGEREPORTINGTREES_UCDUPLICATE_CLICK", "Report Tree Exists"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                        End If
                        originalTree = Nothing
                    End If
                End Using
            End If
        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Attached to the panel's Close button in Load.
    ''' </summary>
    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Throws UserError when ContainsIllegalFileNameChars rejects the name or the name contains @.
    ''' Callers rely on their Catch to show the message, which stops the current operation.
    ''' </summary>
    Private Sub AssertNoInvalidFileNameChars(ByVal FileName As String)
        If (ContainsIllegalFileNameChars(FileName) = True) Or (FileName.Contains("@") = True) Then
            Throw New UserError(String.Format(GetResValue("FILE_ILLGL_CHR_FRMMANAGEREPORTINGTREES_ASSERTNOINVALIDFILENAMECHARS", "The filename specified {0} contains illegal characters."), FileName))
        End If
    End Sub

End Class
