Imports Evdavia.NET.Publishing
Imports Evdavia.NET.PublishingEngine
Imports System.IO
Imports Evdavia.NET.ReportingTrees
Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports Excel = Microsoft.Office.Interop.Excel

Public Module modPublishing


    ''' <summary>
    ''' Appended to directive names to build file names and stripped again to recover names.
    ''' </summary>
    Private Const DISTRIBUTIONDIRECTIVE_FILE_EXTENSION As String = ".rul"

    ''' <summary>
    ''' Get the file name from the given name.
    ''' </summary>
    ''' <param name="directiveName">The directive name.</param>
    ''' <returns>The directive file name from the name.</returns>
    Private Function GetDirectiveFileNameFromName(ByVal directiveName As String) As String
        If String.IsNullOrEmpty(directiveName) Then
            Return directiveName
        End If

        ' Case-sensitive check: "Daily" becomes "Daily.rul", "Daily.rul" is unchanged.
        If Not directiveName.EndsWith(DISTRIBUTIONDIRECTIVE_FILE_EXTENSION) Then
            Return directiveName & DISTRIBUTIONDIRECTIVE_FILE_EXTENSION
        Else
            Return directiveName
        End If

    End Function

    ''' <summary>
    ''' Gets the name of a directive given a full file name.
    ''' </summary>
    ''' <param name="directiveFileName">Name of the directive file.</param>
    ''' <returns>The get directive name from file name.</returns>
    Private Function GetDirectiveNameFromFileName(ByVal directiveFileName As String) As String
        If String.IsNullOrEmpty(directiveFileName) Then
            Return directiveFileName
        End If

        ' Removes every ".rul" in the string, not only a trailing one, e.g. "C:\Dirs\Daily.rul"
        ' gives "C:\Dirs\Daily" before the folder is stripped.
        Dim directiveName As String = Replace(directiveFileName, DISTRIBUTIONDIRECTIVE_FILE_EXTENSION, "")
        ' Only a backslash after the first character triggers stripping to the text after the last
        ' backslash.
        If directiveName.IndexOf("\") > 0 Then
            ' Strip off the folder structure from this name.
            directiveName = directiveName.Substring(directiveName.LastIndexOf("\") + 1)
            Return directiveName
        End If

        Return directiveName

    End Function

    ''' <summary>
    ''' Check to see if this worksheet actually exists.
    ''' </summary>
    ''' <param name="workBook"></param>
    ''' <param name="sheetName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function DoesWorksheetExist(ByVal workBook As Excel.Workbook, ByVal sheetName As String) As Boolean
        ' Called before Worksheets(name) so that a link to a removed sheet is skipped rather than
        ' failing the lookup.
        For Each WS As Excel.Worksheet In workBook.Worksheets
            If WS.Name = sheetName Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Publish the Excel workseet.
    ''' </summary>
    ''' <param name="Args">Name of the worksheet</param>
    Private Sub PublishWorkSheet(ByVal Args As Array)
        ' Cleared on every run so a cancel from an earlier run does not stop this one.
        AppDomain.CurrentDomain.SetData("PublishingCancelled", False)
        ' The progress form aborts this thread on cancel. ThreadAbortException is raised again at
        ' the end of its catch block, so the AppDomain flag is the only way the UI thread learns
        ' of the cancel.
        Try
            Dim Publisher = Args(0)
            Dim WorkSheet = Args(1)
            Publisher.Publish(WorkSheet)
        Catch te As Threading.ThreadAbortException
            ' Indicate that the worksheet wasn't published.
            AppDomain.CurrentDomain.SetData("PublishingCancelled", True)
        Catch ex As Exception
            ' Errors are reported here and not rethrown, so the caller's loop moves on to the next
            ' directive.
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Publish the Excel workbook
    ''' </summary>
    ''' <param name="Args">Name of the workbook</param>
    Private Sub PublishWorkbook(ByVal Args As Array)
        ' Reset for each directive's thread, so the flag read afterwards reflects only this
        ' directive.
        AppDomain.CurrentDomain.SetData("PublishingCancelled", False)
        Try
            ' Args must be {Publisher, List(Of Object) of worksheets}, the array
            ' DistributeReports(workbook) passes to Start.
            Dim Publisher As Global.Evdavia.NET.PublishingEngine.Publisher = Args(0)
            Dim publishingList As List(Of Object) = Args(1)
            Publisher.Publish(publishingList)

            ' Errors are appended across directives, each prefixed with a CRLF, so the text starts
            ' with a line break. Only the parameterless DistributeReports clears these keys before
            ' a run.
            If Publisher.ErrorsOccurred Then
                ' Prepare the error information that needs to be passed back to the main thread.
                Dim existingError As String = AppDomain.CurrentDomain.GetData("PublishingErrors")
                Dim existingErrorDetailed As String = AppDomain.CurrentDomain.GetData("PublishingErrorsDetailed")
                ' GetData returns Nothing for a key that was never set.
                If (existingError Is Nothing) Then
                    existingError = ""
                End If
                If (existingErrorDetailed Is Nothing) Then
                    existingErrorDetailed = ""
                End If

                existingError += vbCrLf & Publisher.Errors
                existingErrorDetailed += vbCrLf & Publisher.DetailedErrors

                AppDomain.CurrentDomain.SetData("PublishingErrorsOccurred", True)
                AppDomain.CurrentDomain.SetData("PublishingErrors", existingError)
                AppDomain.CurrentDomain.SetData("PublishingErrorsDetailed", existingErrorDetailed)

            End If
        Catch te As Threading.ThreadAbortException
            ' Indicate that the workbook wasn't published.
            AppDomain.CurrentDomain.SetData("PublishingCancelled", True)
        Catch ex As Exception
            AppErrorHandler(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Distributes the report
    ''' </summary>
    Public Sub DistributeReports()
        Dim ExcelApp As Object

        ExcelApp = GetExcelApplication("")

        ' Nothing is sent unless validation passes or the user chooses to continue past the listed
        ' problems.
        If ValidateDistributionInstructions(ExcelApp.ActiveWorkbook) Then
            AppDomain.CurrentDomain.SetData("PublishingErrors", "")
            AppDomain.CurrentDomain.SetData("PublishingErrorsDetailed", "")
            AppDomain.CurrentDomain.SetData("PublishingErrorsOccurred", False)

            Call DistributeReports(ExcelApp.ActiveWorkbook)
        End If

        ExcelApp = Nothing
    End Sub

    ''' <summary>
    ''' Is the email address correct?
    ''' </summary>
    ''' <param name="emailAddress">The input email address.</param>
    ''' <returns>True if the address is valid.</returns>
    Public Function EmailAddressCheck(ByVal emailAddress As String) As Boolean
        Dim pattern As String = "^[a-zA-Z][\w\.-]*[a-zA-Z0-9]@[a-zA-Z0-9][\w\.-]*[a-zA-Z0-9]\.[a-zA-Z][a-zA-Z\.]*[a-zA-Z]$"
        Dim emailAddressMatch As Match = Regex.Match(emailAddress, pattern)
        If emailAddressMatch.Success Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' if Distribution Instructions are selected each use for the active workbook is validated to make sure each
    ''' file exists, email format is valid, etc.
    ''' </summary>
    ''' <param name="workbook"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ValidateDistributionInstructions(ByVal workbook As Object) As Boolean
        Try
            Dim strErrorMsg As String = ""

            Dim pvalidate As New PublishValidater


            strErrorMsg = pvalidate.GetValidateDistributionInstructions(workbook)
            ' An empty message list means every instruction passed.
            If strErrorMsg = "" Then
                Return True
            Else
                Dim cResults As New frmScrollableMsgBox(GetResValue("SEND_NOW_MODPUBLISHING_VALIDATEDISTRIBUTIONINSTRUCTIONS", "Send Now"), strErrorMsg, _
                        GetResValue("CONTINUE_MODPUBLISHING_VALIDATEDISTRIBUTIONINSTRUCTIONS", "Continue"), _
                        GetResValue("CANCEL_MODPUBLISHING_VALIDATEDISTRIBUTIONINSTRUCTIONS", "Cancel"), _
                        GetResValue("PROBS_DET_BEFORE_SEND_MODPUBLISHING_VALIDATEDISTRIBUTIONINSTRUCTIONS", "The following problems were detected before sending:"), _
                        GetResValue("IGNORE_ERRORS_CONTINUE_MODPUBLISHING_VALIDATEDISTRIBUTIONINSTRUCTIONS", "Would you like to ignore the above errors and continue sending or cancel the entire distribution?"), _
                        False)
                ' Cancel or closing the dialog returns False and stops the distribution.
                Dim dlgResult As Windows.Forms.DialogResult = cResults.ShowDialog()
                cResults.Dispose()
                Return CBool(dlgResult = Windows.Forms.DialogResult.OK)
            End If
        Catch ex As Exception
            Throw
        Finally
            ' Collection is forced so unreferenced Excel COM wrappers are released promptly. Any
            ' failure here is swallowed so it cannot replace the result or the exception being
            ' thrown.
            Try
                workbook = Nothing
                GC.Collect()
                GC.WaitForPendingFinalizers()
                GC.WaitForFullGCComplete()
            Catch ex As Exception
                ' do nothing
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Create a frmProgress form. The AddTaskAttributes called in the ApplyDistributionDirective class looks up
    ''' the StatusTrackerObject to see if it it nothing or otherwise. In AddTaskAttributes rather than doing
    ''' something like: frm.ProgressBar.Value = ProgressBar.maximum this code does:
    ''' StatusTrackerObject.SetProgress(ProgressBar.maximum)
    ''' So this is important when hooking back into excel as AddTaskAttributes won't trigger the actual
    ''' form objects (ProgressBar, LinkLabel etc...). So we need to asign them individually after the call
    ''' to AddTaskAttributes.
    ''' </summary>
    ''' <param name="workbook"></param>
    ''' <remarks></remarks>
    Public Sub DistributeReports(workbook As Object)
        Dim WBPublishingInfo As WorkbookPublishingInfo
        Dim publishingDirectivePath As String = GetPublishingDirectivePath()
        Dim dirManager As PublishingDirectivesManager = New PublishingDirectivesManager(publishingDirectivePath)
        Dim dirList As String()
        Dim frmExecDist As frmProgress = Nothing
        Dim dblProgress As Double, dblProgressStep As Double
        Dim progTracker As ProgressStatus

        'First try to validate the distribution instructions
        Try

            dirList = dirManager.FileList()
            Dim pd As PublishingDirective
            If dirList.GetUpperBound(0) >= 0 Then
                pd = New PublishingDirective(dirList(0))
            End If

            ' Use WorkbookPublishing information to find out which reports need to be distributed.
            WBPublishingInfo = New WorkbookPublishingInfo(workbook)

            ' With no links the user is told so and nothing is sent.
            If WBPublishingInfo.PublishingDirectiveLinks.Count > 0 Then
                ' Stays True only if no linked directive enables email, folder or FTP publishing,
                ' checked after all links are gathered.
                Dim cancelled As Boolean = True
                ' Collect up the distributions for each directive.
                Dim DirectiveToSheetList As List(Of KeyValuePair(Of PublishingDirective, List(Of Object)))
                DirectiveToSheetList = New List(Of KeyValuePair(Of PublishingDirective, List(Of Object)))
                For Each WBDL As WorksheetPublishingDirectiveLink In WBPublishingInfo.PublishingDirectiveLinks
                    Dim dirPath As String = GetPublishingDirectivePath() & GetDirectiveFileNameFromName(WBDL.PublishingDirectiveName)
                    ' One missing directive file aborts the whole distribution before anything is
                    ' sent.
                    If Not File.Exists(dirPath) Then
                        ' The distribution directive file doesn't exist.
                        Throw New Exception(String.Format(GetResValue("DIST_DIR_FILE_NOT_EXIST_MODPUBLISHING_DISTRIBUTEREPORTS", "The distribution directive file [{0}] does not exist."), dirPath))
                    End If

                    Dim foundDirective As Boolean = False
                    ' Links are grouped by exact directive file path so each file gets one
                    ' Publisher and one thread.
                    For Each storedDirective As KeyValuePair(Of PublishingDirective, List(Of Object)) In DirectiveToSheetList
                        If storedDirective.Key.File = dirPath Then
                            foundDirective = True
                            pd = storedDirective.Key
                            Exit For
                        End If
                    Next

                    Dim pdls As KeyValuePair(Of PublishingDirective, List(Of Object))
                    ' The entry is added before the sheet check, so a directive still gets a
                    ' publishing pass even when none of its sheets exist.
                    If Not foundDirective Then
                        pd = New PublishingDirective(dirPath)
                        pdls = New KeyValuePair(Of PublishingDirective, List(Of Object))(pd, New List(Of Object))
                        DirectiveToSheetList.Add(pdls)
                    Else
                        ' Add the worksheet to the matching entry in the DirectiveToSheetList
                        pdls = DirectiveToSheetList.Find(Function(entry) entry.Key Is pd)
                    End If

                    Dim workSheet As Excel.Worksheet = Nothing
                    Dim pubish As Publisher = Nothing

                    If (DoesWorksheetExist(workbook, WBDL.SheetName)) Then
                        workSheet = CType(workbook.Worksheets(WBDL.SheetName), Excel.Worksheet)
                        Dim foundWorksheet As Boolean = False
                        ' Matching by sheet name means a sheet linked twice to the same directive
                        ' is sent once.
                        For Each ws As Object In pdls.Value
                            If ws.Name = CType(workSheet, Excel.Worksheet).Name Then
                                foundWorksheet = True
                                Exit For
                            End If
                        Next
                        If Not foundWorksheet Then
                            pdls.Value.Add(workSheet)
                        End If
                    End If

                    ' Now grab enabled directives from any instructions that are enabled in the publishingDirective file. If at least one
                    ' Of the methods is enabled - DON'T cancel the distribution.
                    If pd.DirectoryDirective.isEnabled Or pd.EmaileDirective.isEnabled Or pd.FTPDirective.isEnabled Then
                        cancelled = False
                    End If

                Next
                ' The progress form has not been created yet, so the Finally block only runs the
                ' collection.
                If cancelled Then
                    MsgBox(GetResValue("DIST_CANCELLED_NO_OPT_MODPUBLISHING_DISTRIBUTEREPORTS", "Distribution was cancelled as no distribution options (i.e. Email, File Publish, FTP) have been enabled within any of this workbook's selected Distribution Instructions."), MsgBoxStyle.Information, GetResValue("SEND_NOW1_MODPUBLISHING_DISTRIBUTEREPORTS", "Send Now"))
                    Exit Sub
                End If

                ' Shown modeless; the DoEvents loop below keeps it and its Cancel button
                ' responsive.
                frmExecDist = New frmProgress

                frmExecDist.Text = GetResValue("DISTRIBUTING_MODPUBLISHING_DISTRIBUTEREPORTS", "Distributing...")
                frmExecDist.StartPosition = FormStartPosition.CenterScreen
                frmExecDist.Show()

                ' Create and Attach a Status Tracker Object
                progTracker = New ProgressStatus
                frmExecDist.StatusTrackerObject = progTracker

                dblProgress = 0
                ' Count is at least one here because every link adds or reuses an entry. With 4
                ' directives the step is 25.
                dblProgressStep = 100 / DirectiveToSheetList.Count
                For Each KVP As KeyValuePair(Of PublishingDirective, List(Of Object)) In DirectiveToSheetList
                    Dim publishObject = New Publisher(KVP.Key)
                    frmExecDist.PublisherObject = publishObject

                    ' Instantialise the pulishing thread.
                    Dim thrPublish As System.Threading.Thread
                    ' Each directive's sheets are published on their own thread, one directive at
                    ' a time, while this thread pumps messages.
                    thrPublish = New Threading.Thread(AddressOf PublishWorkbook)
                    ' Apartment state can only be set before Start.
                    thrPublish.TrySetApartmentState(Threading.ApartmentState.STA)
                    ' The form aborts this thread if the user cancels.
                    frmExecDist.ThreadToKillOnCancel = thrPublish

                    ' Start the thread.
                    thrPublish.Start(New Object() {publishObject, KVP.Value})

                    ' Leave this event-loop and give the publishing thread some time to start.
                    Threading.Thread.Sleep(10)

                    ' Do processing in event-loop until the publishing thread terminates.
                    Do While thrPublish.IsAlive
                        ' Busy-waits while pumping UI messages until the worker ends.
                        Application.DoEvents()
                    Loop

                    ' Set by the worker's abort handler. Later directives are skipped, and earlier
                    ' ones have already been sent.
                    If (AppDomain.CurrentDomain.GetData("PublishingCancelled") = True) Then
                        Exit For
                    End If

                    dblProgress = dblProgress + dblProgressStep
                    ' With 4 directives this reports 26, 51, 76 and 101.
                    progTracker.SetProgress(dblProgress + 1)
                Next

                ' Hide frmExecDist
                frmExecDist.Hide()
                ' Setting the reference to Nothing keeps the Finally block from disposing the form
                ' again.
                frmExecDist.Dispose()
                frmExecDist = Nothing
            Else
                MsgBox(GetResValue("DIST_CANCELLED_NO_INSTR_MODPUBLISHING_DISTRIBUTEREPORTS", "Distribution was cancelled as no Distribution Instructions have been selected for this workbook."), MsgBoxStyle.Information, GetResValue("SEND_NOW2_MODPUBLISHING_DISTRIBUTEREPORTS", "Send Now"))
            End If
        Catch ex As Exception
            ' A bare Throw keeps the original stack trace.
            Throw
        Finally
            ' Runs on Exit Sub as well as on errors.
            Try
                If frmExecDist IsNot Nothing Then
                    frmExecDist.Dispose()
                    frmExecDist = Nothing
                End If
                workbook = Nothing
                GC.Collect()
                GC.WaitForPendingFinalizers()
                GC.WaitForFullGCComplete()
            Catch ex As Exception

            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Starts one thread per worksheet link, with no up-front validation and no grouping by
    ''' directive file.
    ''' </summary>
    Public Sub DistributeReportsOLD()
        Dim ExcelApp As Object = Nothing
        Dim WBPublishingInfo As WorkbookPublishingInfo
        Dim publishingDirectivePath As String = GetPublishingDirectivePath()
        Dim dirManager As PublishingDirectivesManager = New PublishingDirectivesManager(publishingDirectivePath)
        Dim dirList As String()
        Dim frmExecDist As frmProgress = Nothing
        Dim dblProgress As Double, dblProgressStep As Double
        Dim progTracker As ProgressStatus
        'First try to validate the distribution instructions
        Try
            ExcelApp = GetExcelApplication("")

            dirList = dirManager.FileList()
            Dim pd As PublishingDirective
            If dirList.GetUpperBound(0) >= 0 Then
                pd = New PublishingDirective(dirList(0))
            End If

            ' Use WorkbookPublishing information to find out which reports need to be distributed.
            WBPublishingInfo = New WorkbookPublishingInfo(ExcelApp.ActiveWorkbook)

            If WBPublishingInfo.PublishingDirectiveLinks.Count > 0 Then
                frmExecDist = New frmProgress

                frmExecDist.Text = GetResValue("DISTRIBUTING_MODPUBLISHING_DISTRIBUTEREPORTSOLD", "Distributing...")
                frmExecDist.StartPosition = FormStartPosition.CenterScreen
                frmExecDist.Show()

                'Create and Attach a Status Tracker Object
                progTracker = New ProgressStatus
                frmExecDist.StatusTrackerObject = progTracker

                dblProgress = 0
                dblProgressStep = 100 / WBPublishingInfo.PublishingDirectiveLinks.Count
                For Each WBDL As WorksheetPublishingDirectiveLink In WBPublishingInfo.PublishingDirectiveLinks
                    ' A backslash is inserted between the folder and the file name here.
                    pd = New PublishingDirective(GetPublishingDirectivePath() & "\" & GetDirectiveFileNameFromName(WBDL.PublishingDirectiveName))
                    ' Progress advances per link before that link's sheet is published.
                    dblProgress = dblProgress + dblProgressStep
                    progTracker.SetProgress(dblProgress + 1)

                    If Not File.Exists(pd.File) Then
                        ' The disribution direective file doesn't exist.
                        Throw New Exception(String.Format(GetResValue("DIST_DIR_FILE_NOT_EXIST_MODPUBLISHING_DISTRIBUTEREPORTSOLD", "The disribution directive file [{0}] does not exist."), pd.File))
                    End If
                    Dim workSheet As Excel.Worksheet = Nothing
                    Dim pubish As Publisher = Nothing

                    If (DoesWorksheetExist(ExcelApp.ActiveWorkbook, WBDL.SheetName)) Then
                        workSheet = CType(ExcelApp.ActiveWorkbook.Worksheets(WBDL.SheetName), Excel.Worksheet)
                        pubish = New Publisher(pd)

                        'Set the PubishObject in the frmProgress
                        frmExecDist.PublisherObject = pubish

                        Dim thrPublish As System.Threading.Thread
                        thrPublish = New Threading.Thread(AddressOf PublishWorkSheet)
                        thrPublish.TrySetApartmentState(Threading.ApartmentState.STA)
                        'Pass the thread to the progress form so the form can terminate it if need be.
                        frmExecDist.ThreadToKillOnCancel = thrPublish

                        'Start the thread.
                        thrPublish.Start(New Object() {pubish, workSheet})

                        'Leave this event-loop and give the publishing thread some time to start.
                        Threading.Thread.Sleep(10)

                        'Do processing in event-loop until the publishing thread terminates.
                        Do While thrPublish.IsAlive
                            Application.DoEvents()
                        Loop

                        If (AppDomain.CurrentDomain.GetData("PublishingCancelled") = True) Then
                            Exit For
                        End If
                    End If
                Next

                ' Hide frmExecDist
                frmExecDist.Hide()
                frmExecDist.Dispose()
                frmExecDist = Nothing
            Else
                MsgBox(GetResValue("NO_DIST_INSRT_SELECTED_MODPUBLISHING_DISTRIBUTEREPORTSOLD", "No Distribution Instructions have been selected for this workbook"), MsgBoxStyle.Exclamation, GetResValue("NO_DIST_INSTR_MODPUBLISHING_DISTRIBUTEREPORTSOLD", "No Distribution Instructions"))
            End If
        Catch ex As Exception
            Throw ex
        Finally
            Try
                If frmExecDist IsNot Nothing Then
                    frmExecDist.Dispose()
                    frmExecDist = Nothing
                End If
                ExcelApp = Nothing
                GC.Collect()
                GC.WaitForPendingFinalizers()
                GC.WaitForFullGCComplete()
            Catch ex As Exception

            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Modal, so the form can be disposed as soon as ShowDialog returns.
    ''' </summary>
    Public Sub ShowSetupDistribution()
        Dim frmSetupDistWindow As frmSetupDist = Nothing
        Try
            frmSetupDistWindow = New frmSetupDist
            frmSetupDistWindow.ShowDialog()
        Catch ex As Exception
            Throw ex
        Finally
            If frmSetupDistWindow IsNot Nothing Then
                frmSetupDistWindow.Dispose()
                frmSetupDistWindow = Nothing
            End If
        End Try
    End Sub

    Public Sub ShowSettingsDistribution()
        Dim DistSettings As frmDistributionSettings = Nothing
        Try
            ' Only one settings window may be open. The add-in records that one is open and its
            ' handle.
            If AssertNoOtherDistSettingsWindowsOpen() Then
                DistSettings = New frmDistributionSettings
                ' Show a non-modal window.
                DistSettings.Show()
                Globals.ThisAddIn.DistSettingsOpen = True
                Globals.ThisAddIn.DistSettingsHwnd = DistSettings.Handle
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If DistSettings IsNot Nothing Then
                ' The window is modeless and stays open; only the local reference is dropped, not
                ' disposed.
                DistSettings = Nothing
            End If
        End Try
    End Sub

End Module
