' Shows a wizard step where the user names a new report layout in an Excel workbook and, if the
' workbook's first sheet has no column set yet, picks an identifier column. Once the control is
' loaded, LoadIDSelector runs at idle priority to get Excel, build the ColumnSet and
' ColumnSetManager for the first sheet, and decide whether an identifier column is needed. The
' Next button and the Enter key both call LoadNewLayout. It runs CheckLayoutName, saves an
' identifier column when the set has none, and then raises ButtonClicked so the host menu can move
' to the next step.
Imports Evdavia
Imports Evdavia.XLBI
Imports Evdavia.NET
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Threading

Partial Public Class WizardDialogNewName : Inherits System.Windows.Controls.UserControl
    Implements iMenuChild
    ''' <summary>
    ''' Raised with "CLOSE" and an empty identifier by the Back button, or with "ReportLayout" and
    ''' the prefixed name from GetName once validation passes.
    ''' </summary>
    Public Event ButtonClicked(ByVal ButtonCaption As String, ByVal ChildIdentifier As String) Implements iMenuChild.ButtonClicked
    Private gObjXLApp As Object
    Private gObjWB As Object
    ''' <summary>
    ''' gObjCS and gObjCSManager are both built from the active workbook and first sheet in
    ''' LoadIDSelector, and are cleared when the control unloads.
    ''' </summary>
    Private gObjCS As ColumnSet
    Private gObjCSManager As ColumnSetManager
    ''' <summary>
    ''' True only when no column set exists yet; CheckID then requires a choice in cbColumns.
    ''' </summary>
    Private gBlnIDColumnNeeded As Boolean

    Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        Try
            ' Errors here are reported under the "NewNameNew" context rather than stopping
            ' construction.
            If Globals.ThisAddIn.ThemeLoaded Then RemoveDefaultThemeFromDictionary(Me.Resources)

        Catch ex As Exception
            AppErrorHandler(ex.Message, "NewNameNew")
        End Try

        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Private Sub WizardDialogNewName_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        tbEnterLayoutName.Text = GetResValue("ENTER_LAYOUT_NAME_WIZARDDIALOGNEWNAME", "Enter Layout Name")
        btnClose.Content = GetResValue("BACK_WIZARDDIALOGNEWNAME", "Back")
        btnNext.Content = GetResValue("NEXT_WIZARDDIALOGNEWNAME", "Next")

        Try
            ' Queued at ApplicationIdle so the Excel lookup and storyboard run after the loaded
            ' control has finished its pending layout and input work.
            Dim del As New TheDelegate(AddressOf LoadIDSelector)
            Me.Dispatcher.BeginInvoke(del, System.Windows.Threading.DispatcherPriority.ApplicationIdle, New Object() {})
        Catch ex As Exception
            AppErrorHandler(ex.Message, "NewNameLoad")
        End Try
    End Sub

#Region "Initialization"
    Public Delegate Sub TheDelegate()


    Private Sub WizardDialogNewName_Unloaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Unloaded
        ' Drops the workbook-related references, then forces a collection and waits for finalizers
        ' so the dropped objects are collected now rather than later.
        gObjCSManager = Nothing
        gObjCS = Nothing
        gObjWB = Nothing
        gObjXLApp = Nothing
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.WaitForFullGCComplete()
    End Sub


    Private Sub LoadIDSelector()
        Try
            ' Reset first, so a reload that cannot get Excel leaves the ID selector closed and
            ' CheckID not demanding an ID.
            gObjXLApp = Nothing

            gBlnIDColumnNeeded = False

            Try
                gObjXLApp = GetExcelApplication(Globals.ThisAddIn.WorkbookName)
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, GetResValue("ERROR_ACQUIRING_EXCEL_WIZARDDIALOGNEWNAME_LOADIDSELECTOR", "Error Acquiring Excel"))
            End Try

            ' When Excel could not be acquired, the user has already seen a message box, and the
            ' column-set objects are left unset.
            If gObjXLApp IsNot Nothing Then
                gObjWB = gObjXLApp.ActiveWorkbook
                gObjCS = New ColumnSet(gObjWB, Globals.ThisAddIn.GetFirstSheetName)
                gObjCSManager = New ColumnSetManager(gObjWB, Globals.ThisAddIn.GetFirstSheetName)
                ' Only a sheet without a column set opens the ID selector; the combo is refilled
                ' from scratch with the names of the data columns.
                If gObjCSManager.DoesColumnSetExist = False Then
                    gBlnIDColumnNeeded = True

                    Dim stry6 As System.Windows.Media.Animation.Storyboard = CType(Resources("OpenIDSelector"), System.Windows.Media.Animation.Storyboard)
                    stry6.Begin(Me)

                    Dim objDataColumn As StaticColumn
                    cbColumns.Items.Clear()
                    For Each objDataColumn In gObjCS.DataColumns
                        cbColumns.Items.Add(objDataColumn.Name)
                    Next
                End If
            End If
        Catch ex As Exception
            AppErrorHandler(ex.Message, "LoadIDSelector")
        End Try
    End Sub
#End Region

    Private Sub btnClose_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnClose.Click
        RaiseEvent ButtonClicked("CLOSE", "")
    End Sub

    Private Sub btnNext_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnNext.Click
        Try
            LoadNewLayout()
        Catch ex As Exception
            AppErrorHandler(ex.Message, "NewNameNext")
        End Try
    End Sub

    ''' <summary>
    ''' The column creation and event run only after CheckLayoutName returns True.
    ''' </summary>
    Private Sub LoadNewLayout()
        If CheckLayoutName() = True Then
            Dim objDataColumn As StaticColumn = gObjCS.GetNewDataColumn
            ' Whether to save a new identifier column depends on the column set having zero
            ' identifier columns, and its name comes from the selected combo value.
            If gObjCS.IdentifierColumns.Length = 0 Then
                objDataColumn.Name = cbColumns.SelectedValue
                gObjCS.AddIdentifierColumn(objDataColumn)
                gObjCS.Save()
            End If
            RaiseEvent ButtonClicked("ReportLayout", GetName)
        End If
    End Sub


    ''' <summary>
    ''' Checks run in a fixed order: empty name, identifier choice, illegal characters, uniqueness.
    ''' Each runs only if the earlier ones passed, so only the first failure is shown. The result is
    ''' True only when Excel is reached and ReportManager reports no report with this name; failing
    ''' to reach Excel gives False with just a message box.
    ''' </summary>
    Private Function CheckLayoutName() As Boolean
        CheckLayoutName = False
        Dim blnValid1 As Boolean = True

        Try
            Dim strName As String = txtSheetName.Text
            If String.IsNullOrEmpty(strName) Then
                ShowValidationError(GetResValue("NO_NAME_SPECIFIED_WIZARDDIALOGNEWNAME_CHECKLAYOUTNAME", "No Name Specified"))
                blnValid1 = False
            End If

            If blnValid1 Then
                If CheckID() = False Then
                    ShowValidationError(GetResValue("SELECTED_ID_INVALID_WIZARDDIALOGNEWNAME_CHECKLAYOUTNAME", "Selected ID Invalid"))
                    blnValid1 = False
                End If

                If blnValid1 Then
                    If ContainsIllegalChars(strName, True) Then
                        ShowValidationError(GetResValue("NAME_CONTAINS_ILLEGAL_CHAR_WIZARDDIALOGNEWNAME_CHECKLOAYOUTNAME", "Name Contains Illegal Characters"))
                        blnValid1 = False
                    End If
                    If blnValid1 Then 'check if name is unique
                        Dim objXLAppExists As Object = Nothing
                        Try
                            objXLAppExists = GetExcelApplication(Globals.ThisAddIn.WorkbookName)
                        Catch ex As Exception
                            MsgBox(ex.Message, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, GetResValue("ERROR_ACQUIRING_EXCEL_WIZARDIDALOGNEWNAME_CHECKLAYOUTNAME", "Error Acquiring Excel"))
                        End Try
                        If objXLAppExists IsNot Nothing Then
                            Dim objRM As New ReportManager(objXLAppExists.ActiveWorkbook)
                            If objRM.DoesReportExist(strName) = True Then
                                ShowValidationError(GetResValue("NAME_ALREADY_EXISTS_WIZARDDIALOGNEWNAME_CHECKLAYOUTNAME", "Name Already Exists"))
                            Else
                                CheckLayoutName = True
                            End If
                        End If
                        ' The temporary Excel reference is dropped and collected right after the
                        ' uniqueness lookup, the same way the Unloaded handler does.
                        objXLAppExists = Nothing
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                        GC.WaitForFullGCComplete()
                    End If
                End If
            End If
        Catch ex As Exception
            AppErrorHandler(ex.Message, "CheckLayoutName")
        End Try
    End Function

    ''' <summary>
    ''' Plays the invalid-name storyboard, shows the message, and selects the whole name so the user
    ''' can retype it at once.
    ''' </summary>
    Private Sub ShowValidationError(ByVal Message As String)
        RunAnimation("NameInvalid")
        textBlockError.Text = Message
        txtSheetName.SelectAll()
        txtSheetName.Focus()
    End Sub

    Private Sub InitMenuChild() Implements iMenuChild.InitMenuChild
        txtSheetName.Focus()
    End Sub

    ''' <summary>
    ''' Always True when no identifier column is needed. Otherwise it is False when nothing is
    ''' selected (index -1), when the manager is missing, or when the manager reports the chosen
    ''' column as not unique. Only the last case plays the duplicates animation; the others play the
    ''' generic one.
    ''' </summary>
    Private Function CheckID() As Boolean
        CheckID = True
        Dim blnIsColumnSelectedNotUnique As Boolean = False
        If gBlnIDColumnNeeded Then
            If cbColumns.SelectedIndex = -1 Then
                CheckID = False
            Else
                If gObjCSManager IsNot Nothing Then
                    If gObjCSManager.IsWannabeIdentifierColumnUnique(cbColumns.SelectedValue) = False Then
                        blnIsColumnSelectedNotUnique = True
                        CheckID = False
                    End If
                Else
                    CheckID = False
                End If
            End If
        End If

        If CheckID = False Then
            If blnIsColumnSelectedNotUnique = True Then
                RunAnimation("IDInvalidDuplicates")
            Else
                RunAnimation("IDInvalid")
            End If
        End If
    End Function

    ''' <summary>
    ''' Storyboard names missing from Resources are skipped without error.
    ''' </summary>
    Private Sub RunAnimation(ByVal Name As String)
        If Resources(Name) IsNot Nothing Then
            Dim stry6 As System.Windows.Media.Animation.Storyboard = CType(Resources(Name), System.Windows.Media.Animation.Storyboard)
            stry6.Begin(Me)
        End If
    End Sub


    ''' <summary>
    ''' Tests only for an empty name and plays the animation, without setting any error text.
    ''' </summary>
    Private Function CheckName() As Boolean
        CheckName = True

        Dim strName As String = txtSheetName.Text
        If String.IsNullOrEmpty(strName) Then
            RunAnimation("NameInvalid")
            CheckName = False
        End If
    End Function

    Private Function GetName() As String
        ' Puts a fixed three-character prefix before the raw text: typing "Sales" gives that
        ' prefix followed by "Sales". The uniqueness check in CheckLayoutName uses the unprefixed
        ' text.
        Return "╚╚╚" & txtSheetName.Text
    End Function

    Private Sub txtSheetName_KeyDown(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles txtSheetName.KeyDown
        ' Enter runs the same path as the Next button and logs errors under the same "NewNameNext"
        ' context.
        If e.Key = Windows.Input.Key.Enter Then
            Try
                LoadNewLayout()
            Catch ex As Exception
                AppErrorHandler(ex.Message, "NewNameNext")
            End Try
        End If
    End Sub
End Class
