' Handles workbook activation for the add-in and builds a report of accounts that the active
' sheet's formulas never use. WorkbookActivated decides whether the newly active workbook is one
' the functions apply to. It switches the shared per-workbook memory store and account-set
' manager, toggles menus and the task pane, and loads string resources and workbook data. It then
' forces any pending sheet recalculations and caches config details in shared fields for other
' threads. DetermineAccountsUsedInFormulasInCurrentWorksheet forces the active sheet to
' recalculate with formula-account caching on, then compares those accounts with the memory
' store's accounts. It writes any accounts that no formula uses to a dedicated sheet, through a
' configuration object created by reflection or a default one.
Imports Microsoft.Office.Interop
Imports ExcelDna.Integration.Rtd
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Reflection
Imports Microsoft.CSharp
Imports System.CodeDom.Compiler
Imports Sage.BI.ExcelFunctions.Sage.BI.ExcelFunctions.Configuration
Imports ExcelDna.Integration
Imports ExcelDna.Integration.CustomUI
Imports Sage.BI.ExcelFunctions.UI.Presentation
Imports System.Security
Imports Sage.BI.ExcelFunctions.UI.Presentation.Models
Imports Sage.BI.ExcelFunctions.RDAtoRDBridge
Imports Sage.BI.ExcelFunctions.UI.Cache

Partial Public Class ThisAddIn
    Implements ExcelDna.Integration.IExcelAddIn

#Region "Fields"
#End Region

#Region "Event Handlers"


    ''' <summary>
    ''' Several paths return early: a null workbook, the same workbook again, an RDA add-in reload,
    ''' a workbook the functions do not apply to, or automatic loading off with no data loaded yet.
    ''' Passing True for the optional flag bypasses only the automatic-loading check.
    ''' </summary>
    Public Shared Sub WorkbookActivated(ByVal workbook As Excel.Workbook, Optional ByVal forceLoadIfNotAutomaticDataLoadFlagSet As Boolean = False)
        If workbook Is Nothing Then
            Exit Sub
        End If

        Try

            ' The flag is set before any early exit, so every non-null call marks activation as
            ' handled, even when nothing else runs.
            mblnHandledWorkbookActivate = True

            'do nothing if both ALX and RDA functions in the same workbook as Activate is called on Add-Ins menu too, which we do not want to act on.....
            If _currwb Is workbook Then
                Exit Sub
            End If

            SetDefaultLanguage()

            ' Assigned after the same-workbook check and before the RDA reload exit. If a reload
            ' or a later exception cuts activation short, re-activating this workbook still exits
            ' at the check above.
            _currwb = workbook

            'store app object for later re-use
            If _app Is Nothing Then
                ' Captured once from the first activated workbook and reused by the other methods
                ' here.
                _app = _currwb.Application
            End If

            ' In SDI mode each workbook has its own window, so the task pane must be attached per
            ' workbook on every activation.
            If mblnExcelUsingSDI Then
                SetTaskPaneForCurrentWorkbookForExcelSDIMode(CType(workbook, Excel.Workbook))
            End If

            ' The menu is added at most once per session and only when the version is above 11.
            ' The done flag is set either way, so older versions do not re-test on each
            ' activation.
            If mblnShowTaskPaneMenuDone = False Then
                If GetExcelVersion(_app) > 11 Then
                    AddShowTaskPaneMenu()
                End If
                mblnShowTaskPaneMenuDone = True
            End If


            'determine if the workbook is found to be associated with a different version of the RDA add-in that was selected to be loaded......
            Dim rdaConfig = GetRDAConfigurationForWorkbook()
            ' mlstRDAConfigNames is indexed in parallel with mlstRDAConfigs. A deferred-load
            ' config that is not the active one triggers a reload request, and activation stops
            ' there.
            If rdaConfig IsNot Nothing Then
                Dim shouldRefreshRDAAddIn As Boolean = False
                Dim intIndexInConfigsList = mlstRDAConfigs.IndexOf(rdaConfig)
                Dim strConfigName = mlstRDAConfigNames(intIndexInConfigsList)
                If mhstDeferLoadConfigs.Contains(strConfigName) AndAlso mstrRDAMultiVersionConfig_ActiveConfig <> strConfigName Then
                    shouldRefreshRDAAddIn = True
                End If
                If shouldRefreshRDAAddIn Then
                    Dim rdiClient = New RDIPCClient()
                    rdiClient.ReloadRDAAddIn(strConfigName)
                    Exit Sub
                End If
            End If


            ' Both are switched before the workbook check, so CurrentWBMemStore refers to this
            ' workbook in everything below.
            SetCurrentWBMemStore(workbook)
            SetCurrentWBAccSetManager(workbook)

            ' For a workbook the functions do not apply to, the cached config path and types are
            ' cleared, the drill-down menu is removed and the task pane is reset and hidden. The
            ' lock is taken only when the field holds an object, because SyncLock cannot lock
            ' Nothing.
            If Not IsSageExcelFunctionsWorkbook(workbook) Then
                If _currwbrdaconfigfilepath IsNot Nothing Then
                    SyncLock _currwbrdaconfigfilepath
                        _currwbrdaconfigfilepath = ""
                    End SyncLock
                Else
                    _currwbrdaconfigfilepath = ""
                End If
                If _currwbrdareportingtreeconfigtype IsNot Nothing Then
                    SyncLock _currwbrdareportingtreeconfigtype
                        _currwbrdareportingtreeconfigtype = Nothing
                    End SyncLock
                Else
                    _currwbrdareportingtreeconfigtype = Nothing
                End If
                If _currwbrdamissingaccountsconfigtype IsNot Nothing Then
                    SyncLock _currwbrdamissingaccountsconfigtype
                        _currwbrdamissingaccountsconfigtype = Nothing
                    End SyncLock
                Else
                    _currwbrdamissingaccountsconfigtype = Nothing
                End If
                _currwbisvalidforfunctions = False
                RemoveDrillDownMenuIfExists()
                ' Our show-task-pane menu and the RDA1 one are shown alternately: the RDA1 menu
                ' here, ours at the matching block for valid workbooks.
                If IsRDA1ShowTaskPaneThere() Then
                    SetRDA1ShowTaskPaneMenuVisibilityIfItIsThere(True)
                    SetMyShowTaskPaneMenuVisibilityIfItIsThere(False)
                End If
                If IsBICoreWorkbook(workbook) Then
                    SetLegacyBIDrillDownMenuVisibilityIfExists(True)
                End If

                If _ctp IsNot Nothing Then
                    _itp.Initialise()
                    _ctp.Visible = False
                End If
                Exit Sub
            End If

            ' Marks the workbook as valid for the functions; the function paths read this flag.
            _currwbisvalidforfunctions = True

            SetLegacyBIDrillDownMenuVisibilityIfExists(False)

            If IsRDA1ShowTaskPaneThere() Then
                SetRDA1ShowTaskPaneMenuVisibilityIfItIsThere(False)
                SetMyShowTaskPaneMenuVisibilityIfItIsThere(True)
            End If
            TrySetLanguage(GetLanguageCode())

            'RDA D&D start
            'If this is RDA workbook and not of the current version then load the strings from the current version of RDA
            'since we removed strings from the specific version in D&D branch.
            If mlstRDAConfigs.Contains(CurrentWBMemStore.Config) Then
                Dim intIndex = mlstRDAConfigs.IndexOf(CurrentWBMemStore.Config)
                Dim strDefaultResourceFilePath = mlstRDAConfigDefaultResourceFilePaths(intIndex)
                If System.IO.File.Exists(strDefaultResourceFilePath) Then
                    Dim strBaseFileName = (New System.IO.FileInfo(strDefaultResourceFilePath)).Name
                    Dim rcdStrings As IStringResourceLoader = New StringResourceLoader()
                    Dim strOverrideFilePath As String
                    Dim strLangCode = GetLanguageCode()
                    Dim strRDA1CurrentLocation = (New System.IO.FileInfo(System.Reflection.Assembly.GetExecutingAssembly().Location)).Directory.FullName
                    ' The override path is the executing assembly's folder, then a language
                    ' subfolder, then the default file's name. For example, with language fr and
                    ' default file Strings.csv it looks for <assembly folder>\fr\Strings.csv. If
                    ' that file is missing, the default file is loaded under "en". Nothing loads
                    ' if the default file itself is missing.
                    strOverrideFilePath = IOUtilities.WrapPath(strRDA1CurrentLocation) + strLangCode + "\" + strBaseFileName
                    If System.IO.File.Exists(strOverrideFilePath) Then
                        IntegratedStringResourceTable.Load(strLangCode, rcdStrings.GetStringsFromCSVResourceFile(strOverrideFilePath))
                    Else
                        IntegratedStringResourceTable.Load("en", rcdStrings.GetStringsFromCSVResourceFile(strDefaultResourceFilePath))
                    End If
                End If
            End If
            'RDA D&D finish


            If forceLoadIfNotAutomaticDataLoadFlagSet = False Then
                ' With automatic loading off and no data loaded, the pane is hidden and activation
                ' stops before data loading, drill-down menu setup and config caching.
                If AutoLoadData = False AndAlso CurrentWBMemStore.Loaded = False Then
                    If _ctp IsNot Nothing Then
                        _ctp.Visible = False
                    End If
                    Exit Sub
                End If
            End If

            If _ctp IsNot Nothing Then
                _itp.Initialise()
                _ctp.Visible = True
            End If

            ' Data is loaded once per memory store. A store whose load failed is not retried on
            ' later activations.
            If Not CurrentWBMemStore.Loaded And Not CurrentWBMemStore.LoadFailed Then
                CurrentWBMemStore.LoadDataFromExcel(workbook)
            End If

            'force recalc on all worksheets that are pending recalculation....
            If mdictWorkbooksToRecalculate.ContainsKey(workbook.Name) Then
                Dim lstWSPendingRecalc As List(Of String) = Nothing
                Dim blnSheetFound As Boolean = False
                lstWSPendingRecalc = mdictWorkbooksToRecalculate(workbook.Name)
                ' The loop reads index 0 before testing the count, so an empty pending list throws
                ' and ends in HandleError. Each pass handles the first name and removes its first
                ' occurrence. A name listed twice is therefore handled twice, and sheets no longer
                ' in the workbook are skipped.
                Do
                    Dim strName As String = lstWSPendingRecalc(0)
                    blnSheetFound = False
                    For Each ws As Excel.Worksheet In workbook.Sheets
                        If String.Compare(strName, ws.Name) = 0 Then
                            blnSheetFound = True
                            Exit For
                        End If
                    Next
                    ' Switching EnableCalculation off and on forces Excel to recalculate that
                    ' sheet. Sheets whose calculation is disabled are left untouched.
                    If blnSheetFound AndAlso workbook.Worksheets(strName).EnableCalculation Then
                        workbook.Worksheets(strName).EnableCalculation = False
                        workbook.Worksheets(strName).EnableCalculation = True
                    End If
                    If lstWSPendingRecalc.Contains(strName) Then
                        lstWSPendingRecalc.Remove(strName)
                    End If
                Loop While lstWSPendingRecalc.Count <> 0
                'remove the workbook from the dictionary after recaluclation
                mdictWorkbooksToRecalculate.Remove(workbook.Name)
            End If

            SetLegacyBIDrillDownMenuVisibilityIfExists(False)

            'only BI plugin will have this drill down menu and we will not have to do anything....
            RemoveDrillDownMenuIfExists()

            AddDrillDownMenuIfNotExists()

            If _ctp IsNot Nothing Then
                ' Pane setup runs only after data loading and menu setup, and only when the pane
                ' exists.
                SetupIntelligenceTaskPaneForWorkbook(workbook)
            End If

            'make the below available to the functions wizard in the right thread - the functions ribbon events happen on different thread
            If _currwbrdaconfigfilepath IsNot Nothing Then
                SyncLock _currwbrdaconfigfilepath
                    _currwbrdaconfigfilepath = GetCurrentRDAConfigFilePath()
                End SyncLock
            Else
                _currwbrdaconfigfilepath = GetCurrentRDAConfigFilePath()
            End If
            If _currwbrdareportingtreeconfigtype IsNot Nothing Then
                SyncLock _currwbrdareportingtreeconfigtype
                    _currwbrdareportingtreeconfigtype = GetCurrentRDAReportingTreeConfigType()
                End SyncLock
            Else
                _currwbrdareportingtreeconfigtype = GetCurrentRDAReportingTreeConfigType()
            End If
            If _currwbrdamissingaccountsconfigtype IsNot Nothing Then
                SyncLock _currwbrdamissingaccountsconfigtype
                    _currwbrdamissingaccountsconfigtype = GetCurrentRDAMissingAccountsConfigType()
                End SyncLock
            Else
                _currwbrdamissingaccountsconfigtype = GetCurrentRDAMissingAccountsConfigType()
            End If

        Catch ex As Exception
            ' Exceptions are reported and not rethrown, so fields set earlier in this call keep
            ' their new values.
            HandleError(ex)
        Finally
        End Try

    End Sub

    ''' <summary>
    ''' Sheet names are matched case-insensitively. The sheet is cleared, not deleted, so later code
    ''' can still find it by name.
    ''' </summary>
    Private Shared Sub ClearMissingAccountsSheetIfExists()
        Dim blnSheetFound As Boolean = False
        For Each wsob In CurrentWorkbook.Worksheets
            If String.Compare(MISSING_ACCOUNTS_SHEETNAME, wsob.Name, True) = 0 Then
                blnSheetFound = True
            End If
        Next
        If blnSheetFound Then
            Dim wsob = CurrentWorkbook.Worksheets(MISSING_ACCOUNTS_SHEETNAME)
            wsob.Cells.ClearContents()
            wsob.Cells.ClearFormats()
            wsob.Cells.Clear()
        End If
    End Sub

    ''' <summary>
    ''' The default configuration is built from the current workbook's memory store and its RDA
    ''' configuration.
    ''' </summary>
    Private Shared Function GetDefaultMissingAccountsConfig() As IMissingAccountsConfiguration
        Dim ma As IMissingAccountsConfiguration
        ma = New DefaultMissingAccountsConfiguration(CurrentWBMemStore, GetRDAConfigurationForWorkbook())
        Return ma
    End Function

    ''' <summary>
    ''' When a type is cached for the current workbook, an instance is made by reflection from its
    ''' full name, which needs a parameterless constructor. Without a cached type the default
    ''' configuration is returned.
    ''' </summary>
    Private Shared Function GetMissingAccountsConfiguration() As IMissingAccountsConfiguration
        Dim retAccConfig As IMissingAccountsConfiguration = Nothing
        If Not CurrentWorkbookRDAMissingAccountsConfigType Is Nothing Then
            retAccConfig = CType(CurrentWorkbookRDAMissingAccountsConfigType.Assembly.CreateInstance(CurrentWorkbookRDAMissingAccountsConfigType.FullName), IMissingAccountsConfiguration)
        Else
            Return GetDefaultMissingAccountsConfig()
        End If
        Return retAccConfig
    End Function

    Public Shared Sub DetermineAccountsUsedInFormulasInCurrentWorksheet()

        Dim blnWasInteractive As Boolean = True

        Try
            ' Interactive mode is turned off for the whole operation and restored to its earlier
            ' value in Finally.
            blnWasInteractive = _app.Interactive
            _app.Interactive = False

            Dim blnMissingAccountsSheetFound = False
            Dim currentWorksheet As Microsoft.Office.Interop.Excel.Worksheet
            currentWorksheet = CurrentWorkbook.ActiveSheet

            ' GLRuleEngineInvoked is reset before recalculation, so afterwards it reflects only
            ' this run. Caching mode is on only around the forced recalculation, and the cached
            ' accounts are read right after it is switched off.
            FinancialReportingBase.GLRuleEngineInvoked = False
            FinancialReportingBase.CacheFormulaAccountsMode = True
            ' The old report is cleared before recalculation, then the sheet's presence is
            ' checked, so an existing sheet is reused.
            ClearMissingAccountsSheetIfExists()

            For Each wsob In CurrentWorkbook.Worksheets
                If String.Compare(MISSING_ACCOUNTS_SHEETNAME, wsob.Name, True) = 0 Then
                    blnMissingAccountsSheetFound = True
                End If
            Next
            ' Calculation is set to manual, the sheet is forced to recalculate, DoEvents processes
            ' pending messages, and then the user's calculation mode is put back.
            Dim initXLCalculationSetting As Excel.XlCalculation = currentWorksheet.Application.Calculation
            currentWorksheet.Application.Calculation = Excel.XlCalculation.xlCalculationManual

            If currentWorksheet.EnableCalculation Then
                currentWorksheet.EnableCalculation = False
                currentWorksheet.EnableCalculation = True
            End If

            System.Windows.Forms.Application.DoEvents()

            currentWorksheet.Application.Calculation = initXLCalculationSetting
            FinancialReportingBase.CacheFormulaAccountsMode = False
            Dim ALXAccounts As List(Of Account) = FinancialReportingBase.GetCachedAccountsForFomulas()
            Dim lstAllFoundAccountsUniqueAccountIdFromFormulas As List(Of UniqueAccountId) = New List(Of UniqueAccountId)
            Dim lstAccountsNotInFormulas As List(Of UniqueAccountId) = New List(Of UniqueAccountId)

            ' Comparison runs only if formulas yielded accounts or the rule engine ran. Otherwise
            ' the missing list stays empty and the "good" message is shown.
            If ALXAccounts.Count > 0 OrElse FinancialReportingBase.GLRuleEngineInvoked Then
                'build Unique Id list of accounts from formulas
                For Each acc In ALXAccounts
                    Dim uniqueAccountIdFromFormula As UniqueAccountId = New UniqueAccountId
                    uniqueAccountIdFromFormula.AccountKey = acc.AccountKey
                    uniqueAccountIdFromFormula.AccountNumber = acc.AccountNumber
                    uniqueAccountIdFromFormula.Company = acc.Company
                    lstAllFoundAccountsUniqueAccountIdFromFormulas.Add(uniqueAccountIdFromFormula)
                Next

                'loop thru all accounts created in the report doc and find accounts that are not used in formulas
                For Each acc In CurrentWBMemStore.Accounts
                    Dim uniqueAccountIdFromReportAcc = New UniqueAccountId
                    uniqueAccountIdFromReportAcc.AccountKey = acc.AccountKey
                    uniqueAccountIdFromReportAcc.AccountNumber = acc.AccountNumber
                    uniqueAccountIdFromReportAcc.Company = acc.Company
                    ' Contains compares identifiers with UniqueAccountId's Equals over key, number
                    ' and company. For example, if the report has A, B and C and the formulas use
                    ' A and C, only B is listed.
                    If Not lstAllFoundAccountsUniqueAccountIdFromFormulas.Contains(uniqueAccountIdFromReportAcc) Then
                        lstAccountsNotInFormulas.Add(uniqueAccountIdFromReportAcc)
                    End If
                Next
            End If

            Dim missingAccountsSheet As Microsoft.Office.Interop.Excel.Worksheet
            If lstAccountsNotInFormulas.Count > 0 Then
                If blnMissingAccountsSheetFound = False Then
                    ' A new sheet is inserted before the active one and becomes active, which is
                    ' why gridlines are turned off on the active window.
                    missingAccountsSheet = CurrentWorkbook.Worksheets.Add(Before:=currentWorksheet)
                    missingAccountsSheet.Application.ActiveWindow.DisplayGridlines = False
                    missingAccountsSheet.Name = MISSING_ACCOUNTS_SHEETNAME
                Else
                    ' An existing report sheet is activated and fully cleared, and A1 is selected
                    ' before the new results are written.
                    missingAccountsSheet = CurrentWorkbook.Worksheets(MISSING_ACCOUNTS_SHEETNAME)
                    missingAccountsSheet.Select()
                    missingAccountsSheet.Activate()
                    missingAccountsSheet.Cells.ClearContents()
                    missingAccountsSheet.Cells.ClearFormats()
                    missingAccountsSheet.Cells.Clear()
                    missingAccountsSheet.Cells(1, 1).Select()
                End If
                Dim missingAcctConfigOb As IMissingAccountsConfiguration = GetMissingAccountsConfiguration()
                Dim reportDBResults = missingAcctConfigOb.GetMissingAccountDetails(CurrentWBMemStore.ReportDB, lstAccountsNotInFormulas)
                Dim resultsArray As Object = GetMissingAccountsExcelData(reportDBResults)
                ' Results start on row 2 under the title row. With a 1-based array of 5 rows and 4
                ' columns, the last row is 2 + 5 - 1 = 6, so the data fills A2:D6.
                Dim lastrowindex As Integer = 2 + UBound(resultsArray, 1) - 1
                Dim lastcolumnindex As Integer = UBound(resultsArray, 2)

                ' The title spans row 1 from column 1 to ten columns past the data and is merged,
                ' so only the first cell holds the text.
                Dim CalcRange = missingAccountsSheet.Range(missingAccountsSheet.Cells(1, 1), missingAccountsSheet.Cells(1, lastcolumnindex + 10))
                CalcRange.Cells(1).Value = "Missing Accounts for " & currentWorksheet.Name
                CalcRange.MergeCells = True
                CalcRange.Font.Name = "Segoe UI Semibold"
                CalcRange.Font.Size = 24
                CalcRange.Columns.AutoFit()

                Dim objDrillDownSheetAccounts = (missingAccountsSheet.Range(missingAccountsSheet.Cells(2, 1), missingAccountsSheet.Cells(lastrowindex, lastcolumnindex)))

                objDrillDownSheetAccounts.Value = resultsArray
                objDrillDownSheetAccounts.Columns.AutoFit()

                objDrillDownSheetAccounts.Font.Name = "Segoe UI"
                objDrillDownSheetAccounts.Font.Size = 10
                objDrillDownSheetAccounts.Font.Color = System.Drawing.Color.FromArgb(77, 74, 83)
                ' The first row of the results array is styled as a header: a green fill, a white
                ' border on each cell and a white semibold font.
                objDrillDownSheetAccounts.Rows(1).Interior.Color = System.Drawing.Color.FromArgb(52, 178, 52)
                For Each objcell In objDrillDownSheetAccounts.Rows(1).Cells
                    objcell.BorderAround(Excel.XlLineStyle.xlContinuous, Excel.XlBorderWeight.xlThin, 2, System.Drawing.Color.White)
                Next

                objDrillDownSheetAccounts.Rows(1).Font.Name = "Segoe UI Semibold"
                objDrillDownSheetAccounts.Rows(1).Font.Size = 12
                objDrillDownSheetAccounts.Rows(1).Font.Color = System.Drawing.Color.White
                objDrillDownSheetAccounts.Rows(1).Columns.AutoFit()
                objDrillDownSheetAccounts.Columns.AutoFit()
                ' The "bad" message is shown when any accounts are missing; the else branch shows
                ' the "good" message.
                _itp.ShowMissingAccountsNotification(StringResourceTable.GetStringByResourceID("LABEL_MISSING_ACCOUNTS_HEADING"),
                                                         StringResourceTable.GetStringByResourceID("LABEL_MISSING_ACCOUNTS_BODY_BAD"))
            Else
                _itp.ShowMissingAccountsNotification(StringResourceTable.GetStringByResourceID("LABEL_MISSING_ACCOUNTS_HEADING"),
                                                       StringResourceTable.GetStringByResourceID("LABEL_MISSING_ACCOUNTS_BODY_GOOD"))
            End If
        Catch ex As Exception
            ' Exceptions are rethrown unchanged. Finally still switches caching mode off and
            ' restores Interactive on every path.
            Throw
        Finally
            FinancialReportingBase.CacheFormulaAccountsMode = False
            _app.Interactive = blnWasInteractive
        End Try
    End Sub

#End Region


End Class
