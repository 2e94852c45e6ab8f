' Hosts a dialog for listing and maintaining reporting trees. On load it repurposes the buttons of
' the hosted publishing-directives panel, replaces the panel's grid content with a tree-list
' control built from the controller's active workbook and trees path, and wires that control's
' add, edit, delete, rename and duplicate events to the handlers here. Each handler reads the
' list's current selection, asks the user through message boxes or an input-string dialog, then
' calls the controller's tree manager. Delete, rename and duplicate rebuild the list and notify
' the controller. Add and edit close this form and hand over to the tree configuration routine
' instead.
Imports Evdavia.NET.WpfUi.Publishing

Class frmManageReportingTrees

    ''' <summary>
    ''' The list control shown in the panel grid; SetUpucManageTrees replaces it with a new instance
    ''' each time it runs.
    ''' </summary>
    Private ucManageTrees As ucManageTrees
    ''' <summary>
    ''' Supplied by the constructor; it provides the Excel application, the trees path, the tree
    ''' manager and the change notification used by every handler.
    ''' </summary>
    Private mobjController As ReportingTreeUIController

    Public Sub New(ByVal controller As ReportingTreeUIController)

        ' This call is required by the designer.
        InitializeComponent()

        ' A fixed 560 by 380 size, no maximize or minimize, and a fixed single border keep the
        ' user from resizing the dialog.
        Me.Width = 560
        Me.Height = 380
        MaximizeBox = False
        MinimizeBox = False
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedSingle

        ' Add any initialization after the InitializeComponent() call.
        mobjController = controller
    End Sub

    Private Sub frmManageReportingTrees_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        ' Each time the form gains focus, the WPF panel is laid out again and its Windows Forms
        ' host is repainted so the hosted content is redrawn.
        PublishingDirectives1.UpdateLayout()
        ElementHost2.Refresh()
    End Sub

    Private Sub frmManageReportingTrees_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles MyBase.HelpRequested
        ShowHelpFile()
    End Sub

    Private Sub frmManageReportingTrees_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try
            ' Close is the only visible panel action; the tree actions come from the list
            ' control's own events wired in SetUpucManageTrees.
            PublishingDirectives1.btnCancel.Content = GetResValue("CLOSE_FRMMANAGEREPORTINGTREES_LOAD", "Close")
            PublishingDirectives1.btnCancel.Margin = New System.Windows.Thickness(0, 0, 18, 10)
            PublishingDirectives1.btnOK.Visibility = System.Windows.Visibility.Collapsed
            PublishingDirectives1.btnTest.Visibility = System.Windows.Visibility.Collapsed

            ' Close only calls Me.Close and sets no dialog result.
            AddHandler PublishingDirectives1.btnCancel.Click, AddressOf btnClose_Click
            Me.Text = GetResValue("MANAGE_REPORTING_TREES_FRMMANAGEREPORTINGTREES", "Manage Reporting Trees")

            SetUpucManageTrees()

            AssignBitmapToFormIcon(My.Resources.reporttreeicon, Me)

            ' The list is already built by this point; if Excel is editing a cell, the user is
            ' asked to finish and the form closes during its own load.
            If IsExcelInEditMode(mobjController.ExcelApplication) Then
                AppInfoMessage(GetResValue("CELL_EDITED_EXCEL_FRMMANAGEREPORTINGTREES_LOAD", "A cell is currently being edited in Excel, please finish editing this cell before trying again."), GetResValue("REPORTING_TREES_FRMMANAGEREPORTINGTREES_LOAD", "Reporting Trees"))
                Me.Close()
            End If

        Catch ex As Exception
            ' Errors during load are reported through the shared handler, and the form stays open.
            AppErrorHandler(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Tries Application.Goto with a fixed reference string; an exception whose message begins with
    ''' "Goto method" counts as edit mode. Success, or any other exception, gives False.
    ''' </summary>
    Private Function IsExcelInEditMode(ByVal oExcel As Microsoft.Office.Interop.Excel.Application) As Boolean
        Dim bEditMode As Boolean = False

        Try
            oExcel.Goto("###")
        Catch ex As Exception
            If ex.Message.StartsWith("Goto method") Then
                bEditMode = True
            End If
        End Try

        Return bEditMode
    End Function

    ''' <summary>
    ''' Rebuilds the list from scratch so it shows the current trees: clears the grid, creates a
    ''' control for the active workbook and trees path, and copies the OK button's template and
    ''' foreground so the control's buttons match the panel. It then hooks the five action events.
    ''' It runs on load and after each delete, rename and duplicate.
    ''' </summary>
    Private Sub SetUpucManageTrees()

        Me.PublishingDirectives1.gridMain.Children.Clear()
        Me.ucManageTrees = New ucManageTrees(mobjController.ExcelApplication.ActiveWorkbook, mobjController.ReportingTreesPath)
        Me.ucManageTrees.SetButtonTemplates(Me.PublishingDirectives1.btnOK.Template, Me.PublishingDirectives1.btnOK.Foreground)
        Me.PublishingDirectives1.gridMain.Children.Add(Me.ucManageTrees)
        Me.ucManageTrees.HorizontalAlignment = System.Windows.HorizontalAlignment.Stretch
        Me.ucManageTrees.VerticalAlignment = System.Windows.VerticalAlignment.Stretch

        AddHandler Me.ucManageTrees.AddClick, AddressOf ucAdd_Click

        AddHandler Me.ucManageTrees.EditClick, AddressOf ucEdit_Click

        AddHandler Me.ucManageTrees.DeleteClick, AddressOf ucDelete_Click

        AddHandler Me.ucManageTrees.RenameClick, AddressOf ucRename_Click

        AddHandler Me.ucManageTrees.DuplicateClick, AddressOf ucDuplicate_Click

    End Sub

    ''' <summary>
    ''' Prompts for a name with an empty default. A new name is checked for illegal file-name
    ''' characters, which throws a UserError caught below. Configuration then starts with True as
    ''' its third argument, where edit passes False.
    ''' </summary>
    Private Sub ucAdd_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim frmInputStr As New frmInputString(Me.mobjController, GetResValue("REPORTING_TREE_NAME_FRMMANAGEREPORTINGTREES_UCADD_CLICK", "Enter Reporting Tree Name"), "")

            frmInputStr.ShowDialog()

            If frmInputStr.DialogResult = Windows.Forms.DialogResult.OK Then
                Dim sTreeName As String = frmInputStr.InputValue
                ' For a name that already exists, a message is shown and the handler calls itself,
                ' so the prompt repeats until the user enters an unused name or cancels.
                If mobjController.ReportTreeManager.DoesTreeExist(sTreeName) Then
                    AppInfoMessage(GetResValue("REPORTING_TREE_FRMMANAGEREPORTINGTREES_UCADD_CLICK", "The Reporting Tree """) & sTreeName & GetResValue("ALREADY_EXISTS_FRMMANAGEREPORTINGTREES_UCADD_CLICK", """ already exists. Please use a different name."), GetResValue("REP_TREE_EXISTS_FRMMANAGEREPORTINGTREES_UCADD_CLICK", "Reporting Tree already exists"))
                    ucAdd_Click(sender, e)
                Else
                    AssertNoInvalidFileNameChars(sTreeName)
                    ' The form is hidden and pending messages are processed before it closes, so
                    ' it has left the screen by the time the configuration routine runs.
                    Me.Hide()
                    Application.DoEvents()
                    Me.Close()
                    UserConfigureReportingTrees(mobjController, sTreeName, True)
                End If
            End If

        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing when the list has no selection.
    ''' </summary>
    Private Sub ucEdit_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim selectedMetadata As TreeMeta

        Try
            selectedMetadata = Me.ucManageTrees.SelectedReportingTree
            'Don't do anything if no selection was made.
            If Not selectedMetadata Is Nothing Then
                Me.Hide()
                ' Unlike add, Excel is made visible first, and this form closes only after the
                ' configuration call returns.
                mobjController.ExcelApplication.Visible = True
                Application.DoEvents()
                UserConfigureReportingTrees(mobjController, selectedMetadata.Name, False)
                Me.Close()
            End If

        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' A referenced tree needs two confirmations. The first confirms the deletion; the second lists
    ''' the layouts that use the tree and warns that the tree will be removed from them. Answering
    ''' No to either leaves everything unchanged. An unreferenced tree is deleted after the first
    ''' confirmation.
    ''' </summary>
    Private Sub ucDelete_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim selectedMetadata As TreeMeta

        Try

            selectedMetadata = Me.ucManageTrees.SelectedReportingTree

            If Not selectedMetadata Is Nothing Then

                If MsgBox(GetResValue("SURE_DEL_REP_TREE_FRMMANAGEREPORTINGTREES_UCDELETE_CLICK", "Are you sure you want to delete this Reporting Tree?"), MsgBoxStyle.YesNo Or _
                MsgBoxStyle.Exclamation Or MsgBoxStyle.Critical, GetResValue("DEL_REP_TREE1_FRMMANAGEREPORTINGTREES_UCDELETE_CLICK", "Delete Reporting Tree")) = MsgBoxResult.Yes Then

                    Dim lstLayouts As Collections.ObjectModel.ObservableCollection(Of String) = GetLayoutsWithReportingTree(mobjController, selectedMetadata.Name)

                    Dim blnOKToContinue As Boolean = False

                    If lstLayouts.Count > 0 Then

                        ' With layouts A and B, the text is a line break, then " > A", a line
                        ' break, " > B" and a line break, so each layout sits on its own line
                        ' between the two sentences.
                        Dim sLayouts As String = vbCrLf
                        For Each sLayout As String In lstLayouts
                            sLayouts += " > " & sLayout & vbCrLf
                        Next

                        If MsgBox(GetResValue("REP_TREE_USED_FRMMANAGEREPORTINGTREES_UCDELETE_CLICK", "This Reporting Tree is used in the following layouts:") & vbCrLf & sLayouts & vbCrLf & _
                                  GetResValue("SR_DEL_REP_TREE_WTH_LYT_FRMMANAGEREPORTINGTREES_UCDELETE_CLICK", "Are you sure you want to delete it (this will remove the Reporting Tree from the above layouts)?"), MsgBoxStyle.YesNo Or MsgBoxStyle.Information, _
                                  GetResValue("DEL_REP_TREE2_FRMMANAGEREPORTINGTREES_UCDELETE_CLICK", "Delete Reporting Tree")) = MsgBoxResult.Yes Then

                            ' The layouts are cleared of the tree before the tree itself is
                            ' deleted below.
                            RemoveReportingTreeFromLayouts(mobjController, selectedMetadata.Name)

                            blnOKToContinue = True

                        End If

                    Else
                        blnOKToContinue = True
                    End If

                    If blnOKToContinue Then
                        ' After deletion the list is rebuilt before the controller announces the
                        ' change.
                        mobjController.ReportTreeManager.DeleteTree(selectedMetadata.Name)
                        SetUpucManageTrees()
                        mobjController.OnTreesChanged()
                    End If

                End If
            End If
        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' The prompt defaults to the selected tree's current name. The illegal-character check runs
    ''' before the empty check, and an empty name does nothing. A name the tree manager already
    ''' knows gets a message and no rename.
    ''' </summary>
    Private Sub ucRename_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try

            If Not Me.ucManageTrees.SelectedReportingTree Is Nothing Then
                Dim frmInputStr As New frmInputString(Me.mobjController, GetResValue("NEW_TREE_NAME_FRMMANAGEREPORTINGTREES_UCRENAME_CLICK", "Enter New Reporting Tree Name"), Me.ucManageTrees.SelectedReportingTree.Name)

                frmInputStr.ShowDialog()
                If frmInputStr.DialogResult = Windows.Forms.DialogResult.OK Then
                    Dim Fname As String = frmInputStr.InputValue

                    AssertNoInvalidFileNameChars(Fname)
                    If Not String.IsNullOrEmpty(Fname) Then
                        ' The selection is read again after the dialog closes, and its name is the
                        ' rename source.
                        Dim selectedMetadata As TreeMeta = Me.ucManageTrees.SelectedReportingTree
                        Dim sNewTreeFullPath As String = WrapPath(mobjController.ReportingTreesPath) & Fname & ".tre"

                        If Not mobjController.ReportTreeManager.DoesTreeExist(Fname) Then

                            mobjController.ReportTreeManager.RenameTree(selectedMetadata.Name, Fname)
                            SetUpucManageTrees()
                            mobjController.OnTreesChanged()

                        Else
                            MessageBox.Show(GetResValue("REP_TREE_ALREADY_EXISTS_FRMMANAGEREPORTINGTREES_UCRENAME_CLICK", "A Reporting tree with that name already exists."), GetResValue("REP_TREE_EXISTS_FRMMANAGEREPORTINGTREES_UCRENAME_CLICK", "Report Tree Exists"), MessageBoxButtons.OK, MessageBoxIcon.Information)

                        End If
                        selectedMetadata = Nothing
                    End If
                End If
            End If
        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The prompt defaults to "Copy of " followed by the selected name. Unlike rename, there is no
    ''' empty-name check before the existence test and the copy.
    ''' </summary>
    Private Sub ucDuplicate_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try

            If Not Me.ucManageTrees.SelectedReportingTree Is Nothing Then
                Dim frmInputStr As New frmInputString(Me.mobjController, GetResValue("NEW_TREE_NAME_FRMMANAGEREPORTINGTREES_UCDUPLICATE_CLICK", "Enter New Reporting Tree Name"), GetResValue("COPY_OF_FRMMANAGEREPORTINGTREES_UCDUPLICATE_CLICK", "Copy of ") & Me.ucManageTrees.SelectedReportingTree.Name)
                frmInputStr.ShowDialog()
                If frmInputStr.DialogResult = Windows.Forms.DialogResult.OK Then
                    Dim Fname As String = frmInputStr.InputValue

                    AssertNoInvalidFileNameChars(Fname)

                    Dim selectedMetadata As TreeMeta = Me.ucManageTrees.SelectedReportingTree
                    Dim sNewTreeFullPath As String = WrapPath(mobjController.ReportingTreesPath) & Fname & ".tre"
                    If Not mobjController.ReportTreeManager.DoesTreeExist(Fname) Then

                        ' Copies the selected tree under the new name, then refreshes the list and
                        ' notifies the controller, as rename does.
                        mobjController.ReportTreeManager.CopyReportTree(selectedMetadata.Name, Fname)

                        SetUpucManageTrees()
                        mobjController.OnTreesChanged()
                    Else
                        MessageBox.Show(GetResValue("REP_TREE_ALREADY_EXISTS_FRMMANAGEREPORTINGTREES_UCDUPLICATE_CLICK", "A Reporting tree with that name already exists."), GetResValue("REP_TREE_EXISTS_FRMMANAGEREPORTINGTREES_UCDUPLICATE_CLICK", "Report Tree Exists"), MessageBoxButtons.OK, MessageBoxIcon.Information)

                    End If
                    selectedMetadata = Nothing
                End If
            End If
        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Throws a UserError naming the rejected file name when the shared check finds illegal
    ''' characters. Each caller's Try block passes the message to AppErrorHandler, so the operation
    ''' stops before any tree change.
    ''' </summary>
    Private Sub AssertNoInvalidFileNameChars(ByVal FileName As String)
        If ContainsIllegalFileNameChars(FileName) Then
            Throw New UserError(String.Format(GetResValue("FILE_ILLGL_CHR_FRMMANAGEREPORTINGTREES_ASSERTNOINVALIDFILENAMECHARS", "The filename specified {0} contains illegal characters."), FileName))
        End If
    End Sub

End Class
