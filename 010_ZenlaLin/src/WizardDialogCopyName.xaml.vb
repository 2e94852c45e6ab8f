' A wizard page, hosted through iMenuChild, that asks for a new name and copies the report layout
' named in the constructor argument. Pressing Return in the name box or clicking Next runs
' CopyLayout. CopyLayout rejects an empty, illegal or existing name and copies the report into the
' active workbook through ReportManager. It then refreshes the ribbon menus and raises
' ButtonClicked with "ReportLayout" and the new name. A rejected name plays the NameInvalid
' storyboard and puts the text back under the cursor for editing. Back raises "LoadReport"
' instead.
Imports System.Windows
Imports System.Windows.Media.Animation
Imports Evdavia.NET.WpfUi.Publishing
Imports Evdavia.XLBI

Partial Public Class WizardDialogCopyName
    Inherits System.Windows.Controls.UserControl
    Implements iMenuChild 'declare that you are implementing the iMenuChild interface

    ''' <summary>
    ''' The host reacts to the command string: "LoadReport" to go back, "ReportLayout" with the new
    ''' name once the copy is saved.
    ''' </summary>
    Public Event ButtonClicked(ByVal strCommand As String, ByVal Args As String) Implements iMenuChild.ButtonClicked
    
    ''' <summary>
    ''' Name of the report to copy, taken from the constructor argument and used as the copy source.
    ''' </summary>
    Private gStrReportFilename As String

    Public Sub New(ByVal Args As String)


        Me.InitializeComponent()

        gStrReportFilename = Args

        Try
            ' Theme loaded by the code below, then removed... 
            ' this is done to prevent a separate copy being loaded by the ribbon
            If Globals.ThisAddIn.ThemeLoaded Then
                RemoveDefaultThemeFromDictionary(Me.Resources)
            End If
        Catch ex As Exception
            ' A failure here is reported, but the control is still constructed.
            AppErrorHandler(ex.Message, "CopyNew")
        End Try

    End Sub
    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnClose.Click
        RaiseEvent ButtonClicked("LoadReport", "")
    End Sub
    
    Private Sub btnNext_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnNext.Click
        CopyLayout()
    End Sub

    Private Sub InitMenuChild() Implements iMenuChild.InitMenuChild
        ' Called by the host when this page is shown, so typing goes straight into the name box.
        Me.txtSheetName.Focus()
    End Sub
    Private Sub txtSheetName_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles txtSheetName.KeyDown
        If e.Key = Input.Key.Return Then
            CopyLayout()
        End If
    End Sub

    Private Sub CopyLayout()

        Try

            Dim sName As String = txtSheetName.Text

            If String.IsNullOrEmpty(sName) Then
                ShowValidationError(GetResValue("NO_NAME_SPECIFIED_WIZARDDIALOGNEWNAME_CHECKLAYOUTNAME", "No Name Specified"))
                Exit Sub
            End If

            If ContainsIllegalChars(sName, True) Then
                ShowValidationError(GetResValue("NAME_CONTAINS_ILLEGAL_CHAR_WIZARDDIALOGNEWNAME_CHECKLOAYOUTNAME", "Name Contains Illegal Characters"))
                Exit Sub
            End If

            ' Stays Nothing if acquiring Excel fails; the error box is shown and the method then
            ' returns without raising ButtonClicked.
            Dim theApp As Object = Nothing
            Try
                theApp = GetExcelApplication(Globals.ThisAddIn.WorkbookName)
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical, GetResValue("ERROR_ACQUIRING_EXCEL_WIZARDDIALOGNEWNAME_LOADIDSELECTOR", "Error Acquiring Excel"))
            End Try

            If theApp IsNot Nothing Then
                Dim reportList As New ReportManager(theApp.ActiveWorkbook)
                If reportList.DoesReportExist(sName) Then
                    ShowValidationError(GetResValue("NAME_ALREADY_EXISTS_WIZARDDIALOGNEWNAME_CHECKLAYOUTNAME", "Name Already Exists"))
                    Exit Sub
                Else
                    ' The copy is saved into the workbook before the ribbon menus are refreshed,
                    ' so the menus can list the new layout.
                    reportList.CopyReport(gStrReportFilename, sName).SaveToWorkbook(theApp.ActiveWorkbook)
                    UpdateRibbonMenus()
                End If
            Else
                Exit Sub
            End If

            ' Dropping the reference and forcing a full collection with finalizers lets the
            ' runtime wrappers around Excel objects be released before control goes back to the
            ' host.
            theApp = Nothing
            GC.Collect()
            GC.WaitForPendingFinalizers()
            GC.WaitForFullGCComplete()

            'close the menu and the navigation window can close its self showing the canvas
            RaiseEvent ButtonClicked("ReportLayout", sName)

        Catch exc As Exception
            AppErrorHandler(exc.Message, "CopyLayout")
        End Try

    End Sub

    Private Sub ShowValidationError(ByVal Message As String)

        ' Nothing plays if the NameInvalid resource is missing, but the message and refocus still
        ' happen.
        RunAnimation("NameInvalid")

        textBlockError.Text = Message
        txtSheetName.SelectAll()
        txtSheetName.Focus()
    End Sub

    Private Sub RunAnimation(ByVal Name As String)
        If Me.Resources(Name) IsNot Nothing Then
            Dim Story As Storyboard = Me.Resources(Name)

            'begin
            Story.Begin(Me)
        End If
    End Sub

    Private Sub UserControl_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        Me.tbEnterNewLayoutName.Text = GetResValue("ENTER_NEW_LAYOUT_NAME_WIZARDDIALOGCOPYNAME", "Enter New Layout Name")
        Me.btnClose.Content = GetResValue("BACK_WIZARDDIALOGCOPYNAME", "Back")
        Me.btnNext.Content = GetResValue("NEXT_WIZARDDIALOGCOPYNAME", "Next")
    End Sub

End Class
