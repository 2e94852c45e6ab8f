Imports Sage.BI.ExcelFunctions.SageReportSelections
Imports ExcelDna.Integration
Imports ExcelDna.Integration.CustomUI
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Reflection

Imports Sage.BI.Data.MemoryDB
Imports Sage.BI.ExcelFunctions.ExcelSheetProtection
Imports Sage.BI.ExcelFunctions.Sage.BI.ExcelFunctions.Configuration

Partial Public Class ThisAddIn
    Implements IExcelAddIn

    Public Shared Sub DetermineAccountsUsedInFormulasInWorkBook()
        Dim blnInteractive As Boolean = True
        Dim strPrevActiveSheetName As String
        Try
            ' The previous Interactive value is captured first so that the Finally block can
            ' restore it even if a later step fails.
            blnInteractive = _app.Interactive
            _app.Interactive = False
            'As we are programatically activating worksheets to interrogate and 
            'determine the accounts used by formulas on each worksheet
            'we want to prevent the interactive version of the intelligence 
            'task pane from being activated.
            Dim blnMissingAccountSheetExists As Boolean = False
            Dim blnMissingAccountHeadingInserted As Boolean = False
            Dim blnAllAccountFound As Boolean = True
            strPrevActiveSheetName = CurrentWorkbook.ActiveSheet.Name
            Dim shtMissingAccounts As Microsoft.Office.Interop.Excel.Worksheet = Nothing
            Dim lngRowOffset As Integer = 1
            Dim intSheet As Integer = 0

            Dim shtCurr As Microsoft.Office.Interop.Excel.Worksheet

            'Check if there already exists a "Missing Accounts" sheet.
            ClearMissingAccountsSheetIfExists()
            For Each shtCurr In CurrentWorkbook.Worksheets
                ' The check ignores case because Excel sheet names are not case-sensitive, so
                ' adding a second sheet with this name would fail.
                If String.Compare(MISSING_ACCOUNTS_SHEETNAME, shtCurr.Name, True) = 0 Then
                    blnMissingAccountSheetExists = True
                End If
            Next

            ' Reactivates the sheet that was active before the clearing step, so the per-sheet
            ' loop starts from the user's original view.
            CurrentWorkbook.Worksheets(strPrevActiveSheetName).Activate()
            Application.DoEvents()

            For Each sheet As Object In CurrentWorkbook.Worksheets
                intSheet = intSheet + 1
                Dim strSheetName As String = CurrentWorkbook.Worksheets(intSheet).Name
                ' Caching has to be switched on before the sheet is recalculated so that its
                ' formulas record the accounts they use. GLRuleEngineInvoked is reset for each
                ' sheet so one sheet's flag does not carry into the next.
                FinancialReportingBase.CacheFormulaAccountsMode = True
                FinancialReportingBase.GLRuleEngineInvoked = False

                ' The workbook calculation mode is saved and set to manual so that the
                ' EnableCalculation toggle recalculates only this sheet. The saved mode is
                ' restored once the pending messages have been pumped.
                Dim xlCalc As Microsoft.Office.Interop.Excel.XlCalculation = CurrentWorkbook.Worksheets(intSheet).Application.Calculation
                CurrentWorkbook.Worksheets(intSheet).Application.Calculation = Microsoft.Office.Interop.Excel.XlCalculation.xlCalculationManual
                'toggling EnableCalculation forces Excel to calculate the current worksheet
                If (sheet.EnableCalculation) Then
                    sheet.EnableCalculation = False
                    sheet.EnableCalculation = True
                End If
                Application.DoEvents()
                CurrentWorkbook.Worksheets(intSheet).Application.Calculation = xlCalc

                Dim colAccNamesForSheetFormulas As List(Of Account) = FinancialReportingBase.GetCachedAccountsForFomulas()

                'create lists to hold accounts used in fomulas and missing accounts
                Dim lstAccountsUsedInFormulas As New List(Of UniqueAccountId)
                Dim lstAccountAbsentInSheetFormulas As New List(Of UniqueAccountId)

                Application.DoEvents()

                ' A sheet whose formulas cached no accounts, and that never invoked the GL rule
                ' engine, is skipped and reported as having nothing missing. If the GL rule engine
                ' ran but no accounts were cached, every account in the memory store is listed as
                ' missing for that sheet.
                If (colAccNamesForSheetFormulas.Count > 0) OrElse FinancialReportingBase.GLRuleEngineInvoked Then
                    For Each nameAcc As Account In colAccNamesForSheetFormulas
                        Dim accID As New UniqueAccountId
                        accID.AccountKey = nameAcc.AccountKey
                        accID.AccountNumber = nameAcc.AccountNumber
                        accID.Company = nameAcc.Company
                        lstAccountsUsedInFormulas.Add(accID)
                    Next

                    For Each accountInMemStore As Account In CurrentWBMemStore.Accounts
                        Dim accID As New UniqueAccountId
                        accID.AccountKey = accountInMemStore.AccountKey
                        accID.AccountNumber = accountInMemStore.AccountNumber
                        accID.Company = accountInMemStore.Company
                        ' Contains uses UniqueAccountId's equality, so a match is only as strict
                        ' as that comparison of the copied fields.
                        If Not lstAccountsUsedInFormulas.Contains(accID) Then
                            lstAccountAbsentInSheetFormulas.Add(accID)
                        End If
                    Next
                End If

                If lstAccountAbsentInSheetFormulas.Count > 0 Then
                    Dim strAlteredActiveSheetName As String 'Note: renaming this variable (as opposed to using the same variable as strPrevActiveSheetName did) 
                    'and making all these changes around get report and report page loading caused the GL rule related exception
                    'that was being thrown in here to disappear and this bug fix to work.
                    If Not blnMissingAccountHeadingInserted Then
                        If Not blnMissingAccountSheetExists Then
                            'Add missing account sheet
                            shtMissingAccounts = CurrentWorkbook.Worksheets.Add(After:=CurrentWorkbook.Worksheets(CurrentWorkbook.Worksheets.Count))
                            shtMissingAccounts.Select()
                            shtMissingAccounts.Activate()
                            shtMissingAccounts.Application.ActiveWindow.DisplayGridlines = False
                            shtMissingAccounts.Name = MISSING_ACCOUNTS_SHEETNAME
                        Else
                            'Clear sheet if it already exists in case we have results displayed in DiagnosticHelper.VB
                            'Parse and Execute.		
                            shtMissingAccounts = CurrentWorkbook.Worksheets(MISSING_ACCOUNTS_SHEETNAME)
                            shtMissingAccounts.Select()
                            shtMissingAccounts.Activate()
                            shtMissingAccounts.Cells.ClearContents()
                            shtMissingAccounts.Cells.ClearFormats()
                            shtMissingAccounts.Cells.Clear()
                            shtMissingAccounts.Cells(1, 1).Select()
                        End If

                        blnMissingAccountHeadingInserted = True
                    End If

                    strAlteredActiveSheetName = strSheetName

                    Dim cacheLocal As IMissingAccountsConfiguration = GetMissingAccountsConfiguration()
                    Dim dictMissingAccountDetails As IResultSet = cacheLocal.GetMissingAccountDetails(CurrentWBMemStore.ReportDB, lstAccountAbsentInSheetFormulas)
                    Dim excelData As Object = GetMissingAccountsExcelData(dictMissingAccountDetails)

                    ' The heading takes row lngRowOffset and the table fills the rows below it
                    ' through intEndRow, which works out to lngRowOffset + UBound(excelData, 1).
                    ' For example, with an offset of 1 and 3 accounts, UBound is 4, so the table
                    ' covers rows 2 to 5.
                    Dim intEndRow As Integer = lngRowOffset + 1 + UBound(excelData, 1) - 1
                    Dim intTotalCols As Integer = UBound(excelData, 2)

                    'Add heading
                    Dim missingAccountsHeading As Object = shtMissingAccounts.Range(shtMissingAccounts.Cells(lngRowOffset, 1), shtMissingAccounts.Cells(lngRowOffset, intTotalCols + 10))
                    missingAccountsHeading.Cells(1).Value = "Missing Accounts for " & strAlteredActiveSheetName
                    missingAccountsHeading.MergeCells = True
                    missingAccountsHeading.Font.Name = "Segoe UI Semibold"
                    missingAccountsHeading.Font.Size = 24
                    missingAccountsHeading.Columns.AutoFit()

                    'Draw table
                    Dim table As Object = shtMissingAccounts.Range(shtMissingAccounts.Cells(lngRowOffset + 1, 1), shtMissingAccounts.Cells(intEndRow, intTotalCols))
                    table.Value = excelData 'fill table

                    table.Columns.AutoFit()
                    table.Font.Name = "Segoe UI"
                    table.Font.Size = 10
                    table.Font.Color = Color.FromArgb(77, 74, 83)

                    table.Rows(1).Interior.Color = Color.FromArgb(52, 178, 52)
                    For Each c As Object In table.Rows(1).Cells
                        c.BorderAround(Microsoft.Office.Interop.Excel.XlLineStyle.xlContinuous, Microsoft.Office.Interop.Excel.XlBorderWeight.xlThin, 2, Color.White)
                    Next
                    table.Rows(1).Font.Name = "Segoe UI Semibold"
                    table.Rows(1).Font.Size = 12
                    table.Rows(1).Font.Color = Color.White

                    table.Rows(1).Columns.AutoFit()
                    table.Columns.AutoFit()

                    'Set value for total rows inserted
                    lngRowOffset = intEndRow + 2
                    blnAllAccountFound = False
                End If
                FinancialReportingBase.CacheFormulaAccountsMode = False
                Application.DoEvents()

                'Give the excel thread some time to refresh the UI 
                System.Threading.Thread.Sleep(100)
            Next
            'Show the UI for MissingAccounts
            If blnAllAccountFound Then
                _itp.ShowMissingAccountsNotification(StringResourceTable.GetStringByResourceID("LABEL_MISSING_ACCOUNTS_HEADING"), StringResourceTable.GetStringByResourceID("LABEL_MISSING_ACCOUNTS_BODY_GOOD"))
            Else
                shtMissingAccounts.Select()
                shtMissingAccounts.Activate()
                _itp.ShowMissingAccountsNotification(StringResourceTable.GetStringByResourceID("LABEL_MISSING_ACCOUNTS_HEADING"), StringResourceTable.GetStringByResourceID("LABEL_MISSING_ACCOUNTS_BODY_BAD"))
            End If

        Catch ex As Exception
            ' Rethrowing with Throw keeps the original stack trace. The Finally block still
            ' restores the application state.
            Throw
        Finally
            'Reset interactive mode
            FinancialReportingBase.CacheFormulaAccountsMode = False
            _app.Interactive = blnInteractive
        End Try
    End Sub

    ''' <summary>
    ''' IT 2048 - This is moved here from DiagnosticHelper.  The only caller of DiagnosticHelper.GetExcelDataForResultSet() is this method.
    '''           and for some reason only problem occurs when called from this Class (Thisaddin).
    ''' </summary>
    ''' <param name="resultSet"></param>
    ''' <returns></returns>
    Friend Shared Function GetMissingAccountsExcelData(ByVal resultSet As IResultSet) As Object(,)
        Dim arrRet(,) As Object = Nothing
        Dim strError As String = ""
        Try
            Dim rs As IResultSet = resultSet
            If rs Is Nothing Then
                arrRet = Nothing
            Else
                Dim lngRowCount As Integer = 0
                Dim lngRow As Long
                ' Data starts at row 2 because row 1 of the array holds the column names.
                Dim lngRowAdjusted As Integer = 2
                Dim lngCol As Integer
                Dim lngCol2 As Integer

                'Get the row count first
                lngRowCount = lngRowCount + rs.Rows.Count

                ' The array is 1-based in both dimensions so that its indices match worksheet rows
                ' and columns when it is assigned to Range.Value. Row 1 holds the column names, so
                ' 3 result rows with 4 columns give arrRet(1 To 4, 1 To 4).
                arrRet = CType(Array.CreateInstance(GetType(Object), New Integer() {lngRowCount + 1, rs.ColumnNames.Length}, New Integer() {1, 1}), Object(,))

                'Populate the names for the columns
                For lngCol = 0 To rs.ColumnNames.Length - 1
                    arrRet(1, lngCol + 1) = rs.ColumnNames(lngCol)
                Next lngCol

                For lngRow = 1 To rs.Rows.Count
                    With rs.Rows(CInt(lngRow - 1))
                        ' Each row's values fill columns from 1 onward. A row is expected to have
                        ' no more values than there are column names.
                        For lngCol2 = 0 To CType(.Values, Object()).Length - 1
                            arrRet(lngRowAdjusted, lngCol2 + 1) = CType(.Values, Object())(lngCol2)
                        Next lngCol2

                        lngRowAdjusted = lngRowAdjusted + 1
                    End With
                Next lngRow

                'When the value returned from TALVOTO is string, then Excel shows the value 
                'in Right alignment for eg - Australian Dollar. In order to make the value left alligned as string,
                '1. get row index from array and check the value in row 2. if it is string, then add ' in first char 
                '(UI will hide ' and diaply left aligned value)
                Dim strArray As New List(Of Integer)
                ' Text columns are chosen only from the first data row, which is array row 2. This
                ' is skipped when the result set has no rows. A column counts as text when that
                ' first value is a String that does not start with "=".
                If arrRet.GetUpperBound(0) > 1 Then
                    For intCol As Integer = 1 To rs.ColumnNames.Length
                        If ((Not arrRet(2, intCol) Is Nothing AndAlso GetType(System.String) = arrRet(2, intCol).GetType()) AndAlso (Not arrRet(2, intCol).ToString().StartsWith("="))) Then
                            strArray.Add(intCol)
                        End If
                    Next
                End If

                ' Every non-Nothing value in a chosen column gets the apostrophe prefix, whatever
                ' its own type, so Excel stores the whole column as text.
                For intRow As Integer = 2 To arrRet.GetUpperBound(0)
                    For Each indexArray As Integer In strArray
                        If arrRet(intRow, indexArray) IsNot Nothing Then
                            arrRet(intRow, indexArray) = "'" & arrRet(intRow, indexArray)
                        End If
                    Next
                Next
            End If

        Catch ex As Exception
            'Quietly fail
        End Try

        Return arrRet
    End Function

#Region "Excel hooks"
    Public Sub WorkbookBeforeClose(ByVal workbook As Microsoft.Office.Interop.Excel.Workbook, ByRef cancel As Boolean)
        ' Closing is never cancelled here. This handler only releases per-workbook state.
        cancel = False

        If workbook Is Nothing Then
            Return
        End If

        If _currwb Is Nothing Then
            Return
        End If

        'Note that as soon as WorkbookBeforeClose is called, we can 
        'no long reference the Current workbook.  Therefore we cannot use
        'IsSageExcelFunctionsWorkbook (replies on CurrentWorkbook
        'in several properties).  For the benefit of people developing empty 
        'workbooks with just BI-CORE installed (and upgrading without launching
        'Excel while BI-CORE is installed) we'll just check the name of 
        'the workbook to determine if there's something for us to destroy. We use
        'IsSageExcelFunctionsWorkbook though if we're removing a memstore..
        If CurrentWorkbookIsValidForSageExcelFunctions Then
            Try
                'Check if the memory store with this workbook's unique identifier exists,
                'if so remove it from the list of memstores
                If CurrentWBMemStore IsNot Nothing AndAlso mdictMemStores IsNot Nothing AndAlso mdictMemStores.ContainsKey(CurrentWBMemStore.ID) Then
                    mdictMemStores.Remove(CurrentWBMemStore.ID)
                End If

                'If using Excel SDI mode, then remove the task pane entry as well.
                If mblnExcelUsingSDI Then
                    ' In SDI mode each workbook window has its own pane, so its entry is removed
                    ' by this workbook's key.
                    Dim strTaskPaneStoreKey As String = GetTaskPaneStoreKey(workbook)
                    If Not String.IsNullOrEmpty(strTaskPaneStoreKey) AndAlso mdictTaskPanesForExcelSDIMode.ContainsKey(strTaskPaneStoreKey) Then
                        mdictTaskPanesForExcelSDIMode.Remove(strTaskPaneStoreKey)
                    End If
                End If

                'if this is the last workbook in Excel using the BI Intelligence,
                'then hide the BI intelligence, so that if the user opens another
                'Excel instance, the BI Intelligence is hidden too.  This only 
                'applies if Excel is in MDI mode
                If Not mblnExcelUsingSDI AndAlso _app IsNot Nothing AndAlso _app.Workbooks.Count = 1 AndAlso _ctp IsNot Nothing Then
                    _ctp.Visible = False
                End If
            Catch ex As Exception
                HandleError(ex)
            End Try
        End If
    End Sub

    Private Shared Function IsSageExcelFunctionsWorkbook(ByVal workbook As Object) As Boolean
        If workbook Is Nothing Then
            Return False
        Else
            'Setting to false has the benefit of avoiding running popups in workbook with multiple BI-CORE
            'data models, most of which the user may not care about if SEF workbook already detected, consider them
            'BI workbooks instead
            Dim blnIsSEFWorkbook As Boolean = False
            ' Stops at the first data model whose configuration accepts the workbook.
            ' mlstRDAConfigs must already be populated, because For Each over Nothing throws.
            For Each rdaConfig As RDAConfiguration In mlstRDAConfigs
                Dim sefWorkbookInfo As New ExcelFunctionsWorkbookInfo(workbook, rdaConfig.DataModel)
                If sefWorkbookInfo.IsValidForExcelFunctions Then
                    blnIsSEFWorkbook = True
                    Exit For
                End If
            Next
            Return blnIsSEFWorkbook
        End If
    End Function

    Private Shared Function IsBICoreWorkbook(ByVal workbook As Object) As Boolean
        If workbook Is Nothing Then
            Return False
        Else
            Dim biWorkbookInfo As New BIWorkbookInfo(workbook)
            Return biWorkbookInfo.IsBIWorkbook()
        End If
    End Function

    Private Shared Function GetExcelVersion(ByVal app As Microsoft.Office.Interop.Excel.Application) As Long
        ' International(3) is the decimal separator. Swapping it in lets the version text, for
        ' example "12.0", convert under the current culture, which gives 12.
        Dim separator As String = app.International(3)
        Return CType(app.Version.ToString.Replace(".", separator), Long)
    End Function

    Private Shared Function CreateTaskPane(Optional ByVal forWindow As Object = Nothing) As Tuple(Of CustomTaskPane, IntelligenceTaskPaneWinPhoneStyle)
        Dim ctp As CustomTaskPane
        Try
            If forWindow Is Nothing Then
                ctp = CustomTaskPaneFactory.CreateCustomTaskPane(GetType(Panel), " ")
            Else
                ctp = CustomTaskPaneFactory.CreateCustomTaskPane(GetType(Panel), " ", forWindow)
            End If
        Catch ex As Exception
            'Probably excel 2003 or earlier
            If GetExcelVersion(_app) > 11 Then
                Throw ex
            Else
                Return Nothing
            End If
        End Try

        Dim pnl As Panel = DirectCast(ctp.ContentControl, Panel)
        pnl.Anchor = AnchorStyles.Right Or AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left

        Dim itp As IntelligenceTaskPaneWinPhoneStyle = New IntelligenceTaskPaneWinPhoneStyle

        ctp.Width = itp.Width + 7
        pnl.Width = ctp.Width
        pnl.Height = ctp.Height - 25
        pnl.BackColor = Color.White

        ' Handlers are attached before Initialise so that any events it raises reach them.
        AddHandler itp.CompanyChanged, AddressOf tp_CompanyChange
        AddHandler itp.ReportTreesChanged, AddressOf tp_ReportingTreesChanged
        AddHandler itp.ViewChanged, AddressOf tp_ViewChanged
        AddHandler itp.BeforeSetHeightNeededForGoodViewing, AddressOf tp_BeforeSetHeightNeededForGoodViewing
        AddHandler itp.AfterSetHeightNeededForGoodViewing, AddressOf tp_AfterSetHeightNeededForGoodViewing
        AddHandler itp.ErrorOccurred, AddressOf tp_ErrorOccurred

        pnl.Controls.Add(itp)
        itp.Left = 0
        ' AutoScroll lets the pane scroll when the task pane is shorter than the intelligence
        ' control.
        pnl.AutoScroll = True
        AddHandler pnl.SizeChanged, AddressOf pnl_SizeChanged

        itp.Initialise()
        itp.Refresh()

        ctp.DockPosition = MsoCTPDockPosition.msoCTPDockPositionRight

        Return New Tuple(Of CustomTaskPane, IntelligenceTaskPaneWinPhoneStyle)(ctp, itp)
    End Function

    Public Sub SetupTaskPaneForExcelMDIMode()
        ' The pane is built only once. If creation returned Nothing, _ctp stays Nothing and the
        ' next call tries again.
        If _ctp Is Nothing Then
            Dim tupSEFParts As Tuple(Of CustomTaskPane, IntelligenceTaskPaneWinPhoneStyle) = ThisAddIn.CreateTaskPane()
            If tupSEFParts IsNot Nothing Then
                _ctp = tupSEFParts.Item1
                _itp = tupSEFParts.Item2
            End If
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Saves the panel's scroll position before the control changes its height, so the After
    ''' handler can put it back and the view does not jump.
    ''' </summary>
    Private Shared Sub tp_BeforeSetHeightNeededForGoodViewing()
        If _ctp IsNot Nothing Then
            Dim pnl As Panel = DirectCast(_ctp.ContentControl, Panel)
            mBeforeGoodViewingHeightAutoScrollPos = pnl.AutoScrollPosition
        End If
    End Sub
    Private Shared Sub tp_AfterSetHeightNeededForGoodViewing()
        If _ctp IsNot Nothing Then
            Dim pnl As Panel = DirectCast(_ctp.ContentControl, Panel)
            pnl.AutoScrollPosition = mBeforeGoodViewingHeightAutoScrollPos
        End If
    End Sub
End Class
