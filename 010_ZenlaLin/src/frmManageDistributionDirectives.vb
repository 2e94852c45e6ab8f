' Hosts a WPF manager for distribution instructions inside a fixed-size WinForms dialog, using the
' PublishingDirectives1 panel as a frame whose grid is replaced by the manager control. Load
' relabels the panel's Cancel button as Close, hides OK and Test, and builds the manager through
' SetUpucManageDistDirectives, which wires the manager's Add, Edit, Delete and Rename events back
' to this form. Add and Edit close the dialog and hand off to UserConfigurePublishingDirective.
' Delete and Rename change the stored instructions, remove the name from reporting trees and
' workbook links, and rebuild the manager so its list shows the change.
Imports ALXLBIRNDR

Public Class frmManageDistributionDirectives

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
    ''' Each time the form is activated, the hosted panel re-measures its layout and the ElementHost
    ''' repaints, so the WPF content is redrawn after the dialog regains focus.
    ''' </summary>
    Private Sub frmManageDistributionDirectives_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        Me.PublishingDirectives1.UpdateLayout()
        Me.ElementHost2.Refresh()
    End Sub

    Private Sub frmManageDistributionDirectives_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles Me.HelpRequested
        ShowHelpFile()
    End Sub

    Private Sub frmManageDistributionDirectives_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try

            ' The panel's Cancel button becomes the only footer button: it is relabeled Close,
            ' given a right and bottom margin, and wired to btnClose_Click, while OK and Test are
            ' collapsed.
            PublishingDirectives1.btnCancel.Content = GetResValue("ZENLALIN_MANAGEDISTRIBUTIONDIRECTIVES_CANCEL", "Close")
            PublishingDirectives1.btnCancel.Margin = New System.Windows.Thickness(0, 0, 18, 10)
            PublishingDirectives1.btnOK.Visibility = Windows.Visibility.Collapsed
            PublishingDirectives1.btnTest.Visibility = Windows.Visibility.Collapsed

            AddHandler PublishingDirectives1.btnCancel.Click, AddressOf btnClose_Click

            Me.Text = GetResValue("MNG_DSTRBTN_INSTRCTNS_FRMMANAGEDISTRIBUTIONDIRECTIVES", "Manage Distribution Instructions")

            SetUpucManageDistDirectives()

            AssignBitmapToFormIcon(My.Resources.directives, Me)

        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    Private ucManageDistDirectives As Global.Evdavia.NET.WpfUi.Publishing.ucManageDistDirectives
    Private Sub SetUpucManageDistDirectives()
        ' Rebuilds the manager from scratch. The grid is emptied, a new control is created for the
        ' active workbook and the directive path, and all four events are wired to the new
        ' instance, so calling this again after a change refreshes the list.
        PublishingDirectives1.gridMain.Children.Clear()
        ucManageDistDirectives = New Global.Evdavia.NET.WpfUi.Publishing.ucManageDistDirectives(Globals.ThisAddIn.Application.ActiveWorkbook, GetPublishingDirectivePath())
        ' The collapsed OK button still serves as the source of template and foreground, so the
        ' manager's buttons match the panel's style.
        ucManageDistDirectives.SetButtonTemplates(PublishingDirectives1.btnOK.Template, PublishingDirectives1.btnOK.Foreground)
        PublishingDirectives1.gridMain.Children.Add(ucManageDistDirectives)
        ucManageDistDirectives.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
        ucManageDistDirectives.VerticalAlignment = Windows.VerticalAlignment.Stretch
        ' With no stored instructions the manager's buttons are disabled; with one or more they
        ' are enabled.
        If ucManageDistDirectives.DataSource.DistDirectives.Count = 0 Then
            ucManageDistDirectives.SetButtonEnabledDisabled(False)
        Else
            ucManageDistDirectives.SetButtonEnabledDisabled(True)
        End If
        AddHandler ucManageDistDirectives.AddClick, AddressOf ucAdd_Click
        AddHandler ucManageDistDirectives.EditClick, AddressOf ucEdit_Click
        AddHandler ucManageDistDirectives.DeleteClick, AddressOf ucDelete_Click
        AddHandler ucManageDistDirectives.RenameClick, AddressOf ucRename_Click

    End Sub

    Private Sub ucAdd_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try

            ' An empty default is offered, and any result other than OK leaves this dialog open
            ' with nothing changed.
            Using frmGetName As New frmInputString(GetResValue("DIST_INTR_NAME_FRMMANAGEDISTRIBUTIONDIRECTIVES_UCADD_CLICK", "Enter Distribution Instruction Name"), "")
                frmGetName.ShowDialog()


                If frmGetName.DialogResult = System.Windows.Forms.DialogResult.OK Then

                    ' The entered name is appended directly to the directive path to form the new
                    ' instruction's path, so it is checked for illegal file-name characters first.
                    ' A bad name reports an error and leaves this dialog open.
                    Dim newInstruction As String = frmGetName.InputValue

                    'SIR 27 & 25 do not allow to make file names with illegal chars.
                    If Global.Evdavia.NET.ReportingTrees.SupportingFunctions.ContainsIllegalFileNameChars2(newInstruction) = True Then
                        AppErrorHandler(String.Format(GetResValue("FILE_ILLGL_CHR_FRMMANAGEDISTRIBUTIONDIRECTIVES_UCADD_CLICK", "The filename {0} contains illegal characters"), newInstruction))
                        Exit Sub
                    End If


                    ' The dialog is hidden and pending messages are processed before it closes,
                    ' and only then is configuration started for the new path, with True passed
                    ' where Edit passes False.
                    Me.Hide()
                    System.Windows.Forms.Application.DoEvents()
                    Me.Close()
                    UserConfigurePublishingDirective(GetPublishingDirectivePath() & newInstruction, True)

                End If
            End Using

        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    Private Sub ucEdit_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            ' Nothing happens without a selection. Unlike Add, Excel is made visible first and the
            ' form stays open until UserConfigurePublishingDirective returns.
            Dim selectedItem As Global.Evdavia.NET.WpfUi.Publishing.DistMeta = ucManageDistDirectives.SelectedDirective
            If Not selectedItem Is Nothing Then
                Me.Hide()
                Globals.ThisAddIn.Application.Visible = True
                System.Windows.Forms.Application.DoEvents()
                UserConfigurePublishingDirective(selectedItem.DirPath, False)
                Me.Close()
            End If
        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    Private Sub ucDelete_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim selectedItem As Global.Evdavia.NET.WpfUi.Publishing.DistMeta = ucManageDistDirectives.SelectedDirective
            If Not selectedItem Is Nothing Then
                If MsgBox(GetResValue("SURE_DLT_DIST_INSTR_FRMMANAGEDISTRIBUTIONDIRECTIVES_UCDELETE_CLICK", "Are you sure you want to delete this Distribution Instruction?"), MsgBoxStyle.YesNo Or MsgBoxStyle.Question, GetResValue("DLT_DIST_INSTR_FRMMANAGEDISTRIBUTIONDIRECTIVES_UCDELETE_CLICK", "Delete Distribution Instruction")) = MsgBoxResult.Yes Then
                    ' The stored instruction is removed through the manager first, then the name
                    ' is stripped from every reporting tree found and from workbook links, and
                    ' finally the control is rebuilt so the list no longer shows it.
                    Dim pubDirManager As Global.Evdavia.NET.Publishing.PublishingDirectivesManager = New Global.Evdavia.NET.Publishing.PublishingDirectivesManager(GetPublishingDirectivePath())
                    pubDirManager.DeleteDirective(selectedItem.Name)
                    DeleteDirectiveFromAllFoundReportingTrees(selectedItem.Name)
                    RemoveLinksFromWorkbook(selectedItem.Name)
                    SetUpucManageDistDirectives()
                End If
            End If
        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    Private Sub ucRename_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try

            Dim selectedItem As Global.Evdavia.NET.WpfUi.Publishing.DistMeta = ucManageDistDirectives.SelectedDirective
            If selectedItem Is Nothing Then Exit Sub
            ' The current name is offered as the default. The selection is read before the dialog
            ' opens, so cancelling leaves everything unchanged.
            Using frmGetName As New frmInputString(GetResValue("NEW_INTR_NAME_FRMMANAGEDISTRIBUTIONDIRECTIVES_UCRENAME_CLICK", "Enter new instruction name"), selectedItem.Name)
                frmGetName.ShowDialog()


                If frmGetName.DialogResult = System.Windows.Forms.DialogResult.OK Then
                    If Not selectedItem Is Nothing Then
                        ' The old name is captured before RenameDirective so the cleanup below can
                        ' still refer to it.
                        Dim oldName = selectedItem.Name

                        Dim pubDirManager As Global.Evdavia.NET.Publishing.PublishingDirectivesManager = New Global.Evdavia.NET.Publishing.PublishingDirectivesManager(GetPublishingDirectivePath())

                        Dim newInstructionName As String = frmGetName.InputValue
                        'SIR 27 & 25 do not allow to make file names with illegal chars.
                        If Global.Evdavia.NET.ReportingTrees.SupportingFunctions.ContainsIllegalFileNameChars2(newInstructionName) = True Then
                            AppErrorHandler(String.Format(GetResValue("FILE_ILLGL_CHR_FRMMANAGEDISTRIBUTIONDIRECTIVES_UCRENAME_CLICK", "The filename {0} contains illegal characters"), newInstructionName))
                            Exit Sub
                        End If
                        ' The rename goes through the directive manager. Illegal characters stop
                        ' the operation before any stored instruction changes.
                        pubDirManager.RenameDirective(selectedItem.Name, newInstructionName)

                        ' As on delete, the old name no longer exists, so trees and links drop it.
                        DeleteDirectiveFromAllFoundReportingTrees(oldName)
                        RemoveLinksFromWorkbook(selectedItem.Name)
                        SetUpucManageDistDirectives()
                    End If
                End If
            End Using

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
End Class
