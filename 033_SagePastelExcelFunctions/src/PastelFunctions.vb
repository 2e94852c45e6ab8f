Imports Sage.BI.Data
Imports Sage.BI.Data.MemoryDB
Imports ExcelDna.Integration
Imports Sage.BI.ExcelFunctions

''' <summary>
''' Pastel Financial Reporting Functions
''' </summary>
''' <remarks> 
''' These functions use the nominal code key in the general ledger account table and the account key in the actuals table to communicate and match information.
''' </remarks>
Public NotInheritable Class PastelFunctions
   Inherits FinancialReportingBase
   Implements IMissingAccountsConfiguration

#Region "Variables"
   ''' <summary>
   ''' Shared by every drill-mode call. The drill-down evaluators append one result set per
   ''' company, and FinaliseActualDrillDown or FinaliseGeneralDrillDown removes the empty ones
   ''' and passes the rest on. Each drill-mode function clears it before evaluating.
   ''' </summary>
   Private Shared mobjDrillRSes As New List(Of IResultSet)
#End Region

   ''' <summary>
   ''' Builds the attribute filter passed to GetMatchingAccountKeysArray as a flat list of name,
   ''' value pairs, adding a pair only for each non-empty category. For example, FinancialCategory
   ''' "B" with an empty ReportWriterCategory gives {"FinancialCategory", "B"}; with both set the
   ''' result has four elements, the financial category pair first.
   ''' </summary>
   Protected Friend Shared Function GetAttributesArray(ByVal FinancialCategory As String, ByVal ReportWriterCategory As String) As Object()
      ' With neither category there is no filter at all, so Nothing is returned instead of an
      ' empty array.
      If (String.IsNullOrEmpty(FinancialCategory) And String.IsNullOrEmpty(ReportWriterCategory)) Then Return Nothing

      Dim lstAttrVals As New List(Of Object)

      If Not String.IsNullOrEmpty(FinancialCategory) Then
         lstAttrVals.Add("FinancialCategory")
         lstAttrVals.Add(FinancialCategory)
      End If

      If Not String.IsNullOrEmpty(ReportWriterCategory) Then
         lstAttrVals.Add("ReportCategoryCode")
         lstAttrVals.Add(ReportWriterCategory)
      End If

      Return lstAttrVals.ToArray
   End Function
   ''' <summary>
   ''' Returns the fiscal year from the general ledger
   ''' </summary>
   ''' <param name="Company">Integration layer. Use what is required.</param>
   ''' <remarks>Integration layer. Use what is required.</remarks>
   <ExcelFunction(Description:="Returns the fiscal year from the general ledger", Category:="Pastel Functions", HelpTopic:="Sage.Pastel.ExcelFunctions-en.chm!11")> _
   Public Shared Function CurrentYearPastel( _
      <ExcelArgument("a company code retrieved from the general ledger.")> _
      ByVal Company As String) As Object
      Try
         ' Call to check if the Workbook state is valid to run a function else throw exception
         AssertWorkbookValid()
         Dim rs As IResultSet
         Dim rtn As String = ""

         ' Reads the year from the Settings row whose CompanyName equals the argument; only the
         ' first matching row is used, and a company with no row gives an empty string rather than
         ' an error.
         rs = ReportDB.SELECT.COLUMN("CurrentFiscalYear").FROM("Settings").WHERE.COLUMN("CompanyName").EQUALSTO(Company).Execute

         If rs.Rows.Count <= 0 Then
            rtn = ""
         Else
            rtn = Convert.ToString(rs.Rows(0).Values(0))
         End If

         Return rtn
      Catch ex As MissingDataModelTablesWorksheetsException
         ' Missing data model worksheets are reported as the Excel #N/A error value; every other
         ' failure becomes the text from GetFunctionEvalErrorString, so nothing is thrown back to
         ' Excel.
         Return ExcelError.ExcelErrorNA
      Catch ex As Exception
         Return FinancialReportingBase.GetFunctionEvalErrorString(ex)
      End Try
   End Function
   ''' <summary>
   ''' Returns the current period from the general ledger
   ''' </summary>
   ''' <remarks>Integration layer. Use what is required.</remarks>
   <ExcelFunction(Description:="Returns the current period from the general ledger", Category:="Pastel Functions", HelpTopic:="Sage.Pastel.ExcelFunctions-en.chm!12")> _
   Public Shared Function CurrentPeriodPastel( _
      <ExcelArgument("a company code retrieved from the general ledger.")> _
      ByVal Company As String) As Object
      Try
         ' Call to check if the Workbook state is valid to run a function else throw exception
         AssertWorkbookValid()
         Dim rs As IResultSet
         Dim rtn As String = ""

         ' Same lookup as CurrentYearPastel but reading CurrentFiscalPeriod; a company with no
         ' Settings row gives an empty string.
         rs = ReportDB.SELECT.COLUMN("CurrentFiscalPeriod").FROM("Settings").WHERE.COLUMN("CompanyName").EQUALSTO(Company).Execute

         If rs.Rows.Count <= 0 Then
            rtn = ""
         Else
            rtn = Convert.ToString(rs.Rows(0).Values(0))
         End If

         Return rtn
      Catch ex As MissingDataModelTablesWorksheetsException
         Return ExcelError.ExcelErrorNA
      Catch ex As Exception
         Return FinancialReportingBase.GetFunctionEvalErrorString(ex)
      End Try
   End Function
   ''' <summary>
   ''' Returns the account description of an account
   ''' </summary>
   ''' <remarks>Integration layer. Use what is required.</remarks>
   <ExcelFunction(Description:="Returns the name of an account", Category:="Pastel Functions", HelpTopic:="Sage.Pastel.ExcelFunctions-en.chm!13")> _
   Public Shared Function GLAccDescPastel( _
      <ExcelArgument("a company code retrieved from the general ledger.")> _
      ByVal Company As String, _
      <ExcelArgument("the account code from the accounts or financial category list " & _
                     "retrieved from the general ledger.")> ByVal AccountNumber As String) As Object
      Try
         ' Call to check if the Workbook state is valid to run a function else throw exception
         AssertWorkbookValid()
         ' GetAccountName gives an empty string for an unknown account, so the cell shows a blank
         ' rather than an error.
         Return GetAccountName(Company, AccountNumber)
      Catch ex As MissingDataModelTablesWorksheetsException
         Return ExcelError.ExcelErrorNA
      Catch ex As Exception
         Return FinancialReportingBase.GetFunctionEvalErrorString(ex)
      End Try
   End Function
   ''' <summary>
   ''' Looks an account description up by both number and company, since the same account number can
   ''' exist in several companies; the first matching row wins and no match gives an empty string.
   ''' </summary>
   Private Shared Function GetAccountName(ByVal Company As String, ByVal Account As String) As String
      Dim rs As IResultSet
      Dim rtn As String = ""

      rs = ReportDB.SELECT.COLUMN("GLAccountDescription").FROM("Accounts").WHERE. _
         COLUMN("GLAccountNumber").EQUALSTO(Account).AND. _
         COLUMN("CompanyName").EQUALSTO(Company).Execute

      If rs.Rows.Count <= 0 Then
         rtn = ""
      Else
         rtn = Convert.ToString(rs.Rows(0).Values(0))
      End If

      Return rtn
   End Function
   ''' <summary>
   ''' Sums the given balance column of Actuals_Fin over the chosen years and periods, one query per
   ''' company, restricted to the account keys GetMatchingAccountKeysArray returns for the operand,
   ''' that company, the tree unit path and the category filter. Per-company totals are added, so
   ''' companies A and B with sums 10 and 5 give 15, and an empty company list gives 0.
   ''' </summary>
   Private Shared Function GetActual(ByVal gllinkoperand As GLLinkOperand, ByVal companies As List(Of String), ByVal years() As Object, ByVal periods() As Object, ByVal balancecolumn As String, ByVal FinancialCategory As String, ByVal ReportWriterCategory As String, ByVal ReportTreeUnitPath As String) As Double
      Dim Actual As Double = 0
      For Each currentcompany As String In companies
         ' The key list is built inside the loop because it depends on currentcompany; the SUM
         ' query yields one row whose first value is the company total, added here as a Double.
         Actual += ReportDB.SELECT.SUM(balancecolumn). _
                      FROM("Actuals_Fin").WHERE.COLUMN("GLAccountNumber").IN(FinancialReportingBase.GetMatchingAccountKeysArray(gllinkoperand, currentcompany, ReportTreeUnitPath, GetAttributesArray(FinancialCategory, ReportWriterCategory))).AND. _
                      COLUMN("FiscalYear").IN(years).AND. _
                      COLUMN("FiscalPeriod").IN(periods).AND. _
                      COLUMN("CompanyName").EqualsTo(currentcompany).Execute.Rows(0).Values(0)
      Next
      Return Actual
   End Function
   ''' <summary>
   ''' Same per-company summation as GetActual, also over Actuals_Fin; the caller picks the column,
   ''' and GLBudgetPastel passes BudgetAmount so the same rows yield budget figures.
   ''' </summary>
   Private Shared Function GetBudget(ByVal gllinkoperand As GLLinkOperand, ByVal companies As List(Of String), ByVal years() As Object, ByVal periods() As Object, ByVal balancecolumn As String, ByVal FinancialCategory As String, ByVal ReportWriterCategory As String, ByVal ReportTreeUnitPath As String) As Double
      Dim Actual As Double = 0
      For Each currentcompany As String In companies
         Actual += ReportDB.SELECT.SUM(balancecolumn). _
                      FROM("Actuals_Fin").WHERE.COLUMN("GLAccountNumber").IN(FinancialReportingBase.GetMatchingAccountKeysArray(gllinkoperand, currentcompany, ReportTreeUnitPath, GetAttributesArray(FinancialCategory, ReportWriterCategory))).AND. _
                      COLUMN("FiscalYear").IN(years).AND. _
                      COLUMN("FiscalPeriod").IN(periods).AND. _
                      COLUMN("CompanyName").EqualsTo(currentcompany).Execute.Rows(0).Values(0)
      Next
      Return Actual
   End Function
   ''' <summary>
   ''' Drill-mode counterpart of GetActual: instead of summing, it runs one joined query per company
   ''' and appends each result set to mobjDrillRSes. Each row gives account, description, company,
   ''' year and period, with captions taken from the string resource table.
   ''' </summary>
   Private Shared Function GetActualDrillDown(ByVal gllinkoperand As GLLinkOperand, ByVal companies As List(Of String), ByVal years() As Object, ByVal periods() As Object, ByVal balancecolumn As String, ByVal FinancialCategory As String, ByVal ReportWriterCategory As String, ByVal ReportingTreeUnit As String) As Double
      Dim CompanyCode As String
      Dim rs As IResultSet

      For Each CompanyCode In companies
         ' The amount column is a worksheet formula built per row that calls GLActualPastel for
         ' that row's company, account, year and period with this call's category and tree unit
         ' arguments, so each drilled row recalculates its own amount. Joining on both account
         ' number and company keeps another company's account with the same number out of the
         ' rows.
         rs = ReportDB.SELECT. _
                                  COLUMN("Accounts", "GLAccountNumber").As(IntegratedStringResourceTable.GetStringByResourceID("BALDRILLDOWN_ACTUAL_COLUMN_ACCOUNT")). _
                                  COLUMN("Accounts", "GLAccountDescription").As(IntegratedStringResourceTable.GetStringByResourceID("BALDRILLDOWN_ACTUAL_COLUMN_ACCOUNTDESC")). _
                                  COLUMN("Actuals_Fin", "CompanyName").As(IntegratedStringResourceTable.GetStringByResourceID("BALDRILLDOWN_ACTUAL_COLUMN_COMPANYNO")). _
                                  COLUMN("Actuals_Fin", "FiscalYear").As(IntegratedStringResourceTable.GetStringByResourceID("BALDRILLDOWN_ACTUAL_COLUMN_FISCALYEARNUMBER")). _
                                  COLUMN("Actuals_Fin", "FiscalPeriod").As(IntegratedStringResourceTable.GetStringByResourceID("BALDRILLDOWN_ACTUAL_COLUMN_FISCALPERIOD")). _
                                  StringTemplate("=GLActualPastel(""{Actuals_Fin,CompanyName}"",""{Accounts,GLAccountNumber}"",{Actuals_Fin,FiscalYear},{Actuals_Fin,FiscalPeriod},""" & FinancialCategory & """,""" & ReportWriterCategory & """,""" & ReportingTreeUnit & """)").As(IntegratedStringResourceTable.GetStringByResourceID("BALDRILLDOWN_ACTUAL_COLUMN_AMOUNT")).FROM("Actuals_Fin").INNERJOIN("Accounts").ON.COLUMN("Actuals_Fin", "GLAccountNumber").EqualsTo.COLUMN("Accounts", "GLAccountNumber").AND.COLUMN("Actuals_Fin", "CompanyName").EqualsTo.COLUMN("Accounts", "CompanyName"). _
                                   WHERE.COLUMN("GLAccountNumber").IN(FinancialReportingBase.GetMatchingAccountKeysArray(gllinkoperand, CompanyCode, GetAttributesArray(FinancialCategory, ReportWriterCategory))).AND. _
                                   COLUMN("FiscalYear").In(years).AND. _
                                   COLUMN("FiscalPeriod").In(periods).AND. _
                                   COLUMN("CompanyName").EqualsTo(CompanyCode).Execute
         ' Added even when it has no rows; FinaliseActualDrillDown discards empty sets afterwards.
         mobjDrillRSes.Add(rs)
      Next

      ' In drill mode the return value carries no amount; the gathered result sets are the output.
      Return 0
   End Function
   ''' <summary>
   ''' Drill-mode counterpart of GetBudget with the same per-company pattern as GetActualDrillDown,
   ''' except that the amount column holds the stored balance column value and the company
   ''' description column is filled with the fixed text "N/A".
   ''' </summary>
   Private Shared Function GetBudgetDrillDown(ByVal gllinkoperand As GLLinkOperand, ByVal companies As List(Of String), ByVal years() As Object, ByVal periods() As Object, ByVal balancecolumn As String, ByVal FinancialCategory As String, ByVal ReportingCategory As String) As Double
      Dim CompanyCode As String
      Dim rs As IResultSet

      For Each CompanyCode In companies
         rs = ReportDB.SELECT.COLUMN("Accounts", "GLAccountNumber").As(IntegratedStringResourceTable.GetStringByResourceID("BALDRILLDOWN_ACTUAL_COLUMN_ACCOUNT")). _
            COLUMN("Accounts", "GLAccountDescription").As(IntegratedStringResourceTable.GetStringByResourceID("BALDRILLDOWN_ACTUAL_COLUMN_ACCOUNTDESC")). _
            COLUMN("Actuals_Fin", "CompanyName").As(IntegratedStringResourceTable.GetStringByResourceID("BALDRILLDOWN_ACTUAL_COLUMN_COMPANYNO")). _
            StringTemplate("N/A").As(IntegratedStringResourceTable.GetStringByResourceID("BALDRILLDOWN_ACTUAL_COLUMN_COMPANYDESC")). _
            COLUMN("Actuals_Fin", "FiscalYear").As(IntegratedStringResourceTable.GetStringByResourceID("BALDRILLDOWN_ACTUAL_COLUMN_FISCALYEARNUMBER")). _
            COLUMN("Actuals_Fin", "FiscalPeriod").As(IntegratedStringResourceTable.GetStringByResourceID("BALDRILLDOWN_ACTUAL_COLUMN_FISCALPERIOD")). _
            COLUMN("Actuals_Fin", balancecolumn).As(IntegratedStringResourceTable.GetStringByResourceID("BALDRILLDOWN_ACTUAL_COLUMN_AMOUNT")). _
            FROM("Actuals_Fin").INNERJOIN("Accounts").ON.COLUMN("Actuals_Fin", "GLAccountNumber").EqualsTo.COLUMN("Accounts", "GLAccountNumber").AND.COLUMN("Actuals_Fin", "CompanyName").EqualsTo.COLUMN("Accounts", "CompanyName"). _
            WHERE.COLUMN("GLAccountNumber").IN(FinancialReportingBase.GetMatchingAccountKeysArray(gllinkoperand, CompanyCode, GetAttributesArray(FinancialCategory, ReportingCategory))).AND. _
            COLUMN("FiscalYear").In(years).AND. _
            COLUMN("FiscalPeriod").In(periods).AND. _
            COLUMN("CompanyName").EqualsTo(CompanyCode).Execute
         ' One set per company, pruned afterwards by FinaliseGeneralDrillDown.
         mobjDrillRSes.Add(rs)
      Next

      Return 0
   End Function
   ''' <summary>
   ''' Column of Actuals_Fin summed for actual amounts; GLActualPastel hands it to both evaluators.
   ''' </summary>
   Private Shared Function GetBalanceColumnGLActualPastel() As String
      Return "LedgerAmount"
   End Function
   ''' <summary>
   ''' Column summed for budget amounts; GLBudgetPastel hands it to both evaluators.
   ''' </summary>
   Private Shared Function GetBalanceColumnGLBudgetPastel() As String
      Return "BudgetAmount"
   End Function
   ''' <summary>
   ''' Returns the month to date general ledger actual amount
   ''' </summary>
   ''' <param name="Year">This function incorporates the BetweenYears() function</param>
   ''' <param name="Period">This function incorporates the BetweenPeriods() function</param>
   ''' <remarks> Balance:=Cumulative
   ''' </remarks>
   <ExcelFunction(Description:="Returns the month to date general ledger actual amount", Category:="Pastel Functions", HelpTopic:="Sage.Pastel.ExcelFunctions-en.chm!5")> _
   <CanDrillDownToTransactions()> _
   <CanDrillDownToBalance()> _
   Public Shared Function GLActualPastel( _
      <ExcelArgument("a company code retrieved from the general ledger.")> _
      ByVal Company As String, _
      <ExcelArgument("the account code from the accounts or financial category list " & _
                     "retrieved from the general ledger.")> ByVal Account As String, _
      <ExcelArgument("the fiscal year to return data on. The default is the current year " & _
                     "in your general ledger.")> ByVal Year As String, _
      <ExcelArgument("the period to return data on. The default is the current period " & _
                     "in your general ledger.")> ByVal Period As String, _
      <ExcelArgument("a financial category retrieved from the general ledger.")> _
      ByVal FinancialCategory As String, _
      <ExcelArgument("the reporting category retrieved from the general ledger.")> _
      ByVal ReportingCategory As String, _
      <ExcelArgument("is a reporting tree unit in the format : Treename>Parent>" & _
                    "Parent>unit.  For example, Worldwide Enterprises>New York>NY Sales" & _
                    ">NY Retail Sales")> ByVal ReportTreeUnitPath As String) As Object
      Try
         ' Call to check if the Workbook state is valid to run a function else throw exception
         AssertWorkbookValid()

         ' Year and Period have to be non-empty; each may be an expression that
         ' GetGLYearExpression or GetGLPeriodExpression reduces to an array of distinct values,
         ' used as IN lists in every query.
         AssertFunctionParameterNotEmpty(Year, "Year")
         AssertFunctionParameterNotEmpty(Period, "Period")

         Dim fldActual As Double = 0
         Dim Years As Object() = GetGLYearExpression(Year).DistinctYearsObjectArray
         Dim Periods As Object() = GetGLPeriodExpression(Period).DistinctPeriodsObjectArray
         ' Blank Company means every company from GetCompanies; otherwise the comma-separated text
         ' is split and cached by GetCompanyCodes.
         Dim Companies As List(Of String) = GetCompanyCodes(Company)
         Dim Categories() As Object = GetCSVStringAsObjectArray(FinancialCategory)
         ' The account text becomes a GL link expression; its Evaluate call takes the evaluator
         ' chosen below and produces the value returned to the cell.
         Dim glle As GLLinkExpression = GetGLLinkExpression(Account)
         Dim BalanceColumn As String = GetBalanceColumnGLActualPastel()
         Dim evaluator As Func(Of GLLinkOperand, Double)

         ' The evaluator is chosen once here so the same expression evaluation serves both modes:
         ' drill mode gathers result sets, normal mode sums amounts.
         If FinancialReportingBase.DrillMode Then
            mobjDrillRSes.Clear()
            evaluator = Function(gllinkoperand As GLLinkOperand) GetActualDrillDown(gllinkoperand, Companies, Years, Periods, BalanceColumn, FinancialCategory, ReportingCategory, ReportTreeUnitPath)
         Else
            evaluator = Function(gllinkoperand As GLLinkOperand) GetActual(gllinkoperand, Companies, Years, Periods, BalanceColumn, FinancialCategory, ReportingCategory, ReportTreeUnitPath)
         End If

         ' In cache mode a closure repeating this exact call, with all seven arguments, is
         ' registered with FinancialReportingBase before evaluation.
         If FinancialReportingBase.CacheFunctionCallMode Then
            FinancialReportingBase.CacheFunctionCall(Function() GLActualPastel(Company, Account, Year, Period, FinancialCategory, ReportingCategory, ReportTreeUnitPath))
         End If

         fldActual = glle.Evaluate(evaluator)

         ' Runs after evaluation, once mobjDrillRSes holds the sets added for every operand and
         ' company of this call.
         If FinancialReportingBase.DrillMode Then _
            FinaliseActualDrillDown(Account, Companies, Years, Periods, FinancialCategory, ReportingCategory, ReportTreeUnitPath)

         Return fldActual

      Catch ex As Exception
         Return FinancialReportingBase.GetFunctionEvalErrorString(ex)
      End Try
   End Function

   ''' <summary>
   ''' Prunes the result sets gathered by GetActualDrillDown and chooses the drill target. When
   ''' exactly one non-empty set with one row remains, for one company, one year and one period, and
   ''' that row's account equals the Account argument, it sets up a transaction drill-down;
   ''' otherwise every remaining set goes to the account balance drill-down.
   ''' </summary>
   Private Shared Sub FinaliseActualDrillDown(ByVal MasterSubAccount As String, ByVal companies As List(Of String), ByVal years() As Object, ByVal periods() As Object, ByVal FinancialCategory As String, ByVal ReportingCategory As String, ByVal ReportingTreeUnit As String)
      Dim i As Integer
      ' remove all empty result sets
      While True
         ' Each pass finds the first empty set and removes it, restarting the scan after every
         ' removal so shifted indexes are not skipped; a pass that finds none ends the loop. For
         ' example, sets with 0, 3 and 0 rows lose index 0, then index 1, leaving the 3-row set.
         Dim ineli As Integer = -1
         For i = 0 To mobjDrillRSes.Count - 1
            If mobjDrillRSes(i).Rows.Count = 0 AndAlso mobjDrillRSes.Count > 0 Then
               ineli = i
               Exit For
            End If
         Next

         If ineli = -1 Then
            Exit While
         End If
         mobjDrillRSes.RemoveAt(ineli)
      End While

      Try
         ' set the action if we have a single actual
         If mobjDrillRSes.Count = 1 AndAlso _
           mobjDrillRSes(0).Rows.Count = 1 AndAlso _
           (Not companies Is Nothing) AndAlso companies.Count = 1 AndAlso _
           (Not years Is Nothing) AndAlso years.Length = 1 AndAlso _
           (MasterSubAccount = mobjDrillRSes(0).Rows(0).Values(0)) AndAlso _
           (Not periods Is Nothing) AndAlso periods.Length = 1 Then
            ' Name of the drill macro, passed to the drill-down object together with the company's
            ' tenant code from GetCompanyIdentifier.
            Const PastelGLDrillMacro As String = "Report Designer - GL Drill 1-0 (Pv14)"
            ' A properly formed actual may be drilled through to the transaction level
            Dim ardti As New AccountTransactionDrillDownViaIntelligence(FinancialReportingBase.ExcelApplication, GetCompanyIdentifier(companies(0).ToString), PastelGLDrillMacro)
            ' The account number comes from the single row's first column, which the test above
            ' already matched against MasterSubAccount.
            Dim AccountNumber As String = CStr(mobjDrillRSes(0).Rows(0).Values(0))
            ' GetAccount resolves that number within the single company; the parameter sent is the
            ' AccountNumber of the returned account.
            Dim Account As Account = GetAccount(AccountNumber, companies(0).ToString)
            ardti.AddParameter("@CONAME@", companies(0).ToString)
            ardti.AddParameter("@ACCOUNT@", Account.AccountNumber)
            ardti.AddParameter("@GLYEAR@", years(0).ToString)
            ' Single-digit periods are zero-padded to two characters, so period 4 is sent as "04"
            ' while period 12 stays "12".
            If periods(0).ToString.Length = 1 Then _
               ardti.AddParameter("@PERIOD@", "0" & periods(0).ToString) _
            Else ardti.AddParameter("@PERIOD@", periods(0).ToString)
            ardti.AddParameter("@FC_CODE@", FinancialCategory)
            ardti.AddParameter("@RC_CODE@", ReportingCategory)
            ' Exit Sub skips the balance-level handling below, so a single actual drills to
            ' transactions only.
            SetTransactionDrillDown(ardti)
            Exit Sub
         End If

         For Each rs As IResultSet In mobjDrillRSes
            AddResultSetForDrillDownToAccountBalanceLevel(rs)
         Next
      Catch ex As Exception
         ' Failures are passed to GetFunctionEvalErrorString and the sub ends normally, so
         ' GLActualPastel still returns its computed value.
         GetFunctionEvalErrorString(ex)
      End Try
   End Sub
   ''' <summary>
   ''' Same empty-set pruning as FinaliseActualDrillDown but with no transaction-level case: every
   ''' non-empty set goes to the account balance drill-down. The budget and opening balance
   ''' functions use it.
   ''' </summary>
   Private Shared Sub FinaliseGeneralDrillDown()
      Dim i As Integer
      ' remove all empty result sets
      While True
         Dim ineli As Integer = -1
         For i = 0 To mobjDrillRSes.Count - 1
            If mobjDrillRSes(i).Rows.Count = 0 AndAlso mobjDrillRSes.Count > 0 Then
               ineli = i
               Exit For
            End If
         Next

         If ineli = -1 Then
            Exit While
         End If
         mobjDrillRSes.RemoveAt(ineli)
      End While

      For Each rs As IResultSet In mobjDrillRSes
         AddResultSetForDrillDownToAccountBalanceLevel(rs)
      Next
   End Sub

   ''' <summary>
   ''' Returns the month to date general ledger budget amount
   ''' </summary>
   ''' <param name="Year">This function incorporates the BetweenYears() function</param>
   ''' <param name="Period">This function incorporates the BetweenPeriods() function</param>
   ''' <remarks> Balance:=Cumulative
   ''' </remarks>
   <ExcelFunction(Description:="Returns the month to date general ledger budget amount", Category:="Pastel Functions", HelpTopic:="Sage.Pastel.ExcelFunctions-en.chm!5")> _
   <CanDrillDownToBalance()> _
   Public Shared Function GLBudgetPastel( _
      <ExcelArgument("a company code retrieved from the general ledger.")> _
      ByVal Company As String, _
      <ExcelArgument("the account code from the accounts or financial category list " & _
                     "retrieved from the general ledger.")> ByVal Account As String, _
      <ExcelArgument("the fiscal year to return data on. The default is the current year " & _
                     "in your general ledger.")> ByVal Year As String, _
      <ExcelArgument("the period to return data on. The default is the current period " & _
                     "in your general ledger.")> ByVal Period As String, _
      <ExcelArgument("a financial category retrieved from the general ledger.")> _
      ByVal FinancialCategory As String, _
      <ExcelArgument("the reporting category retrieved from the general ledger.")> _
      ByVal ReportingCategory As String, _
      <ExcelArgument("is a reporting tree unit in the format : Treename>Parent>" & _
                     "Parent>unit.  For example, Worldwide Enterprises>New York>NY Sales" & _
                     ">NY Retail Sales")> ByVal ReportTreeUnitPath As String) As Object
      Try
         ' Call to check if the Workbook state is valid to run a function else throw exception
         AssertWorkbookValid()

         AssertFunctionParameterNotEmpty(Year, "Year")
         AssertFunctionParameterNotEmpty(Period, "Period")

         Dim fldActual As Double = 0
         Dim Years As Object() = GetGLYearExpression(Year).DistinctYearsObjectArray
         Dim Periods As Object() = GetGLPeriodExpression(Period).DistinctPeriodsObjectArray
         Dim Companies As List(Of String) = GetCompanyCodes(Company)
         Dim Categories() As Object = GetCSVStringAsObjectArray(FinancialCategory)
         Dim glle As GLLinkExpression = GetGLLinkExpression(Account)
         Dim BalanceColumn As String = GetBalanceColumnGLBudgetPastel()
         Dim evaluator As Func(Of GLLinkOperand, Double)

         If FinancialReportingBase.DrillMode Then
            ' Cleared first, as in GLActualPastel, so that only this call's result sets are
            ' passed on.
            mobjDrillRSes.Clear()
            ' GetBudgetDrillDown takes no tree unit path; its account keys come from the operand,
            ' the company and the category filter.
            evaluator = Function(gllinkoperand As GLLinkOperand) GetBudgetDrillDown(gllinkoperand, Companies, Years, Periods, BalanceColumn, FinancialCategory, ReportingCategory)
         Else
            evaluator = Function(gllinkoperand As GLLinkOperand) GetBudget(gllinkoperand, Companies, Years, Periods, BalanceColumn, FinancialCategory, ReportingCategory, ReportTreeUnitPath)
         End If

         fldActual = glle.Evaluate(evaluator)

         ' Here the cache closure is registered after evaluation, once the amount has been
         ' computed.
         If FinancialReportingBase.CacheFunctionCallMode Then
            FinancialReportingBase.CacheFunctionCall(Function() GLBudgetPastel(Company, Account, Year, Period, FinancialCategory, ReportingCategory, ReportTreeUnitPath))
         End If

         ' This function has CanDrillDownToBalance but not CanDrillDownToTransactions, so the
         ' general finaliser is used.
         If FinancialReportingBase.DrillMode Then _
            FinaliseGeneralDrillDown()

         Return fldActual
      Catch ex As Exception
         Return FinancialReportingBase.GetFunctionEvalErrorString(ex)
      End Try
   End Function

   <ExcelFunction(Description:="Returns an exchange rate", Category:="Pastel Functions", HelpTopic:="Sage.Pastel.ExcelFunctions-en.chm!14")> _
   Public Shared Function GLExchangeRatePastel( _
               <ExcelArgument("a company code retrieved from the general ledger.")> _
               ByVal Company As String, _
               <ExcelArgument("the fiscal year to return data on. The default is the current year " & _
                    "in your general ledger.")> ByVal Year As String, _
               <ExcelArgument("the period to return data on. The default is the current period " & _
                    "in your general ledger.")> ByVal Period As String, _
                ByVal CurrencyCode As String) As Object
      Try
         AssertWorkbookValid()

         ' Unlike the balance functions, Company is required here, and Year and Period must each
         ' be a single integer because they are compared with EQUALSTO rather than expanded into
         ' lists.
         AssertFunctionParameterNotEmpty(Company, "Company")
         AssertFunctionParameterNotEmpty(Year, "Year")
         AssertFunctionParameterNotEmpty(Period, "Period")
         AssertFunctionParameterNotEmpty(CurrencyCode, "CurrencyCode")
         AssertIsInt(Year, "Year")
         AssertIsInt(Period, "Period")

         ' Throws when the summed rate for the company, currency, year and period is zero; the
         ' Catch below turns that into the error text returned to the cell.
         AssertExchangeRateExists(Company, Year, Period, CurrencyCode)
         ' RateThisYear of all rows matching the four keys is summed and converted to Double.
         Dim dExchangeRate As Double = CType(ReportDB.SELECT.SUM("RateThisYear").FROM("ExchangeRates").WHERE.COLUMN("FiscalYear").EQUALSTO(Year).AND. _
                                         COLUMN("FiscalPeriod").EQUALSTO(Period).AND. _
                                         COLUMN("CompanyName").EQUALSTO(Company).AND. _
                                         COLUMN("CurrencyCode").EQUALSTO(CurrencyCode).Execute.Rows(0).Values(0), Double)

         ' Repeats the zero test of AssertExchangeRateExists on the same query result.
         If dExchangeRate = 0 Then _
            Throw New Exception("No exchange rate found for this period for Currency [" & CurrencyCode & "]")

         Return dExchangeRate

      Catch Ex As Exception
         Return FinancialReportingBase.GetFunctionEvalErrorString(Ex)
      End Try
   End Function

   ''' <summary>
   ''' Runs the same summed-rate query as GLExchangeRatePastel and throws when the sum is zero,
   ''' naming the currency code in the message.
   ''' </summary>
   Private Shared Sub AssertExchangeRateExists(ByVal Company As String, ByVal Year As String, ByVal Period As String, ByVal CurrencyCode As String)
      Dim dExchangeRate As Double = CType(ReportDB.SELECT.SUM("RateThisYear").FROM("ExchangeRates").WHERE.COLUMN("FiscalYear").EQUALSTO(Year).AND. _
                                         COLUMN("FiscalPeriod").EQUALSTO(Period).AND. _
                                         COLUMN("CompanyName").EQUALSTO(Company).AND. _
                                         COLUMN("CurrencyCode").EQUALSTO(CurrencyCode).Execute.Rows(0).Values(0), Double)

      If dExchangeRate = 0 Then _
         Throw New Exception("No exchange rate found for this period for Currency [" & CurrencyCode & "]")
   End Sub

   ''' <summary>
   ''' Returns the year to date general ledger actual amount
   ''' </summary>
   ''' <param name="Year">This function incorporates the BetweenYears() function</param>
   ''' <param name="Period">This function incorporates the BetweenPeriods() function</param>
   ''' <remarks>Balance:=Cumulative GLActualYTD incorporates the BetweenPeriods() function</remarks>
   <ExcelFunction(Description:="Returns the year to date general ledger actual amount", Category:="Pastel Functions", HelpTopic:="Sage.Pastel.ExcelFunctions-en.chm!6")> _
   <CanDrillDownToTransactions()> _
   <CanDrillDownToBalance()> _
   Public Shared Function GLActualYTDPastel( _
      <ExcelArgument("a company code retrieved from the general ledger.")> _
      ByVal Company As String, _
      <ExcelArgument("the account code from the accounts or financial category list " & _
                     "retrieved from the general ledger.")> ByVal Account As String, _
      <ExcelArgument("the fiscal year to return data on. The default is the current year " & _
                     "in your general ledger.")> ByVal Year As String, _
      <ExcelArgument("the period to return data on. The default is the current period " & _
                     "in your general ledger.")> ByVal Period As String, _
      <ExcelArgument("a financial category retrieved from the general ledger.")> _
    ByVal FinancialCategory As String, _
    <ExcelArgument("the reporting category retrieved from the general ledger.")> _
     ByVal ReportingCategory As String, _
     <ExcelArgument("is a reporting tree unit in the format : Treename>Parent>" & _
                    "Parent>unit.  For example, Worldwide Enterprises>New York>NY Sales" & _
                    ">NY Retail Sales")> ByVal ReportTreeUnitPath As String) As Object
      Try
         ' Call to check if the Workbook state is valid to run a function else throw exception
         AssertWorkbookValid()

         AssertFunctionParameterNotEmpty(Year, "Year")
         AssertFunctionParameterNotEmpty(Period, "Period")
         ' Period must be one integer because it is spliced into a range below; a value that is
         ' already a range, such as "1 TO 3", is rejected here.
         AssertIsInt(Period, "Period")

         ' Turns Period into a range starting at period 1, so Period "3" becomes "1 TO 3" and
         ' GLActualPastel sums periods one to three; Year passes through unchanged and may still
         ' be an expression. Errors inside GLActualPastel come back as its returned text, not as
         ' exceptions.
         Return GLActualPastel(Company, Account, Year, "1 TO " & Period, FinancialCategory, ReportingCategory, ReportTreeUnitPath)
      Catch ex As Exception
         Return FinancialReportingBase.GetFunctionEvalErrorString(ex)
      End Try
   End Function

   ''' <summary>
   ''' Returns the year to date general ledger budget amount
   ''' </summary>
   ''' <param name="Year">This function incorporates the BetweenYears() function</param>
   ''' <param name="Period">This function incorporates the BetweenPeriods() function</param>
   ''' <remarks>Balance:=Cumulative GLActualYTD incorporates the BetweenPeriods() function</remarks>
   <ExcelFunction(Description:="Returns the year to date general ledger budget amount", Category:="Pastel Functions", HelpTopic:="Sage.Pastel.ExcelFunctions-en.chm!6")> _
   <CanDrillDownToBalance()> _
   Public Shared Function GLBudgetYTDPastel( _
      <ExcelArgument("a company code retrieved from the general ledger.")> _
      ByVal Company As String, _
      <ExcelArgument("the account code from the accounts or financial category list " & _
                     "retrieved from the general ledger.")> ByVal Account As String, _
      <ExcelArgument("the fiscal year to return data on. The default is the current year " & _
                     "in your general ledger.")> ByVal Year As String, _
      <ExcelArgument("the period to return data on. The default is the current period " & _
                     "in your general ledger.")> ByVal Period As String, _
      <ExcelArgument("a financial category retrieved from the general ledger.")> _
        ByVal FinancialCategory As String, _
        <ExcelArgument("the reporting category retrieved from the general ledger.")> _
         ByVal ReportingCategory As String, _
         <ExcelArgument("is a reporting tree unit in the format : Treename>Parent>" & _
                        "Parent>unit.  For example, Worldwide Enterprises>New York>NY Sales" & _
                        ">NY Retail Sales")> ByVal ReportTreeUnitPath As String) As Object
      Try
         ' Call to check if the Workbook state is valid to run a function else throw exception
         AssertWorkbookValid()

         AssertFunctionParameterNotEmpty(Year, "Year")
         AssertFunctionParameterNotEmpty(Period, "Period")
         AssertIsInt(Period, "Period")

         ' Same range rewrite as GLActualYTDPastel, here over budget amounts: Period "6" becomes
         ' "1 TO 6".
         Return GLBudgetPastel(Company, Account, Year, "1 TO " & Period, FinancialCategory, ReportingCategory, ReportTreeUnitPath)
      Catch ex As Exception
         Return FinancialReportingBase.GetFunctionEvalErrorString(ex)
      End Try
   End Function

   ''' <summary>
   ''' Sums the period 1 rows of Actuals_Fin for the given years, per company, restricted to the
   ''' account keys matched for the operand, company, tree unit path and category filter.
   ''' </summary>
   Private Shared Function GetOpeningBalance(ByVal gllinkoperand As GLLinkOperand, ByVal companies As List(Of String), ByVal years() As Object, ByVal balancecolumn As String, ByVal FinancialCategory As String, ByVal ReportingCategory As String, ByVal ReportTreeUnitPath As String) As Double
      ' The column argument is overwritten, so OpeningBalances is summed whatever the caller
      ' passes.
      balancecolumn = "OpeningBalances"

      Dim OpeningBalance As Double = 0
      For Each currentcompany As String In companies
         ' Per-company totals are added: companies A and B with opening sums 100 and 40 give 140.
         OpeningBalance += ReportDB.SELECT.SUM(balancecolumn). _
                      FROM("Actuals_Fin").WHERE.COLUMN("GLAccountNumber").IN(FinancialReportingBase.GetMatchingAccountKeysArray(gllinkoperand, currentcompany, ReportTreeUnitPath, GetAttributesArray(FinancialCategory, ReportingCategory))).AND. _
                      COLUMN("FiscalYear").IN(years).AND. _
                      COLUMN("FiscalPeriod").In({1}).AND. _
                      COLUMN("CompanyName").EqualsTo(currentcompany).Execute.Rows(0).Values(0)
      Next

      Return OpeningBalance
   End Function

   ''' <summary>
   ''' Reads the FinancialCategory of the first Accounts row whose Account column is among the
   ''' operand's matched keys, looked up with an empty company code, and reports whether that code
   ''' marks a balance sheet account.
   ''' </summary>
   Private Shared Function IsBalanceSheetAccount(ByVal gllinkoperand As GLLinkOperand, ByVal companies As List(Of String), ByVal years() As Object, ByVal balancecolumn As String, ByVal FinancialCategory As String, ByVal ReportingCategory As String) As Boolean
      Dim IsBalSheetAcc As Boolean = False
      Dim FinancialCategoryCode As String = ""

      FinancialCategoryCode = ReportDB.SELECT.TOP(1). _
         COLUMN("FinancialCategory").FROM("Accounts").WHERE. _
         COLUMN("Account").IN(FinancialReportingBase.GetMatchingAccountKeysArray(gllinkoperand, "", GetAttributesArray(FinancialCategory, ReportingCategory))).Execute.Rows(0).Values(0)

      If FinancialCategoryCode Is Nothing Then
         ' If we have no match then we don't know if it's a balance or P&L account so assume it isn't
         IsBalSheetAcc = False
      Else
         ' Match type against known report writer categories
         Select Case FinancialCategoryCode
            ' Only the exact code "B" gives True; every other code gives False.
            Case "B" ' Balance Sheet
               IsBalSheetAcc = True
            Case Else
               IsBalSheetAcc = False
         End Select
      End If

      Return IsBalSheetAcc
   End Function

   ''' <summary>
   ''' Always returns 0 and adds one result set per company to mobjDrillRSes. The period column
   ''' is filled with "N/A" because these rows are per year, not per period: the period 1 rows of
   ''' Actuals_Fin, whose balance column GetOpeningBalance sums.
   ''' </summary>
   Private Shared Function GetOpeningBalanceDrillDown(ByVal gllinkoperand As GLLinkOperand, ByVal companies As List(Of String), ByVal years() As Object, ByVal balancecolumn As String, ByVal FinancialCategory As String, ByVal ReportingCategory As String) As Double
      Dim CompanyCode As String
      Dim rs As IResultSet

      For Each CompanyCode In companies
         ' The WHERE clause qualifies the account and company columns with Actuals_Fin, since both
         ' joined tables have them; only period 1 rows are read.
         rs = ReportDB.SELECT.COLUMN("Accounts", "GLAccountNumber").As(IntegratedStringResourceTable.GetStringByResourceID("BALDRILLDOWN_OPENBAL_COLUMN_ACCOUNT")). _
               COLUMN("Accounts", "GLAccountDescription").As(IntegratedStringResourceTable.GetStringByResourceID("BALDRILLDOWN_OPENBAL_COLUMN_ACCOUNTDESC")). _
                COLUMN("Actuals_Fin", "CompanyName").As(IntegratedStringResourceTable.GetStringByResourceID("BALDRILLDOWN_OPENBAL_COLUMN_COMPANYNO")). _
                StringTemplate("N/A").As(IntegratedStringResourceTable.GetStringByResourceID("BALDRILLDOWN_OPENBAL_COLUMN_COMPANYDESC")). _
                COLUMN("Actuals_Fin", "FiscalYear").As(IntegratedStringResourceTable.GetStringByResourceID("BALDRILLDOWN_OPENBAL_COLUMN_FISCALYEARNUMBER")). _
                StringTemplate("N/A").As(IntegratedStringResourceTable.GetStringByResourceID("BALDRILLDOWN_OPENBAL_COLUMN_FISCALPERIOD")). _
                COLUMN("Actuals_Fin", balancecolumn).As(IntegratedStringResourceTable.GetStringByResourceID("BALDRILLDOWN_OPENBAL_COLUMN_AMOUNT")). _
                FROM("Actuals_Fin").INNERJOIN("Accounts").ON.COLUMN("Actuals_Fin", "GLAccountNumber").EqualsTo.COLUMN("Accounts", "GLAccountNumber").AND.COLUMN("Actuals_Fin", "CompanyName").EqualsTo.COLUMN("Accounts", "CompanyName"). _
                 WHERE.COLUMN("Actuals_Fin", "GLAccountNumber").IN(FinancialReportingBase.GetMatchingAccountKeysArray(gllinkoperand, CompanyCode, GetAttributesArray(FinancialCategory, ReportingCategory))).AND. _
                 COLUMN("FiscalYear").IN(years).AND. _
                 COLUMN("FiscalPeriod").In({"1"}).AND. _
                 COLUMN("Actuals_Fin", "CompanyName").EQUALSTO(CompanyCode).Execute
         mobjDrillRSes.Add(rs)
      Next

      Return 0
   End Function
   ''' <summary>
   ''' Returns the opening balance general ledger amount
   ''' </summary>
   ''' <param name="Year">This function incorporates the AtYear() function</param>
   <ExcelFunction(Description:="Returns the opening balance general ledger amount", Category:="Pastel Functions", HelpTopic:="Sage.Pastel.ExcelFunctions-en.chm!1")> _
   <CanDrillDownToBalance()> _
   Public Shared Function GLOpeningBalancePastel( _
       <ExcelArgument("a company code retrieved from the general ledger.")> _
       ByVal Company As String, _
       <ExcelArgument("the account code from the accounts or financial category list " & _
                      "retrieved from the general ledger.")> ByVal Account As String, _
       <ExcelArgument("the fiscal year to return data on. The default is the current year " & _
                      "in your general ledger.")> ByVal Year As String, _
       <ExcelArgument("a financial category retrieved from the general ledger.")> _
       ByVal FinancialCategory As String, _
       <ExcelArgument("the reporting category retrieved from the general ledger.")> _
       ByVal ReportingCategory As String, _
       <ExcelArgument("is a reporting tree unit in the format : Treename>Parent>" & _
                     "Parent>unit.  For example, Worldwide Enterprises>New York>NY Sales" & _
                     ">NY Retail Sales")> ByVal ReportTreeUnitPath As String) As Object
      Try
         ' Call to check if the Workbook state is valid to run a function else throw exception
         AssertWorkbookValid()

         AssertFunctionParameterNotEmpty(Year, "Year")
         ' Year must be a single integer; it becomes the one-element years list, as text like the
         ' years of GetGLYearExpression (a joined query matches text only).
         AssertIsInt(Year, "Year")

         Dim fldOB As Double = 0
         ' The year passes through Integer before becoming text, so "05" becomes "5", and exactly
         ' one year is queried.
         Dim Years() As Object = {CType(Year, Integer).ToString}
         Dim Companies As List(Of String) = GetCompanyCodes(Company)
         Dim Categories() As Object = GetCSVStringAsObjectArray(FinancialCategory)
         Dim glle As GLLinkExpression = GetGLLinkExpression(Account)
         ' This column is read by the drill-down query. GetOpeningBalance sets the same column
         ' itself.
         Dim BalanceColumn As String = "OpeningBalances"
         Dim evaluator As Func(Of GLLinkOperand, Double)

         If FinancialReportingBase.DrillMode Then
            mobjDrillRSes.Clear()
            ' Both evaluators use the same single-year array; only GetOpeningBalance also takes
            ' the tree unit path.
            evaluator = Function(gllinkoperand As GLLinkOperand) GetOpeningBalanceDrillDown(gllinkoperand, Companies, Years, BalanceColumn, FinancialCategory, ReportingCategory)
         Else
            evaluator = Function(gllinkoperand As GLLinkOperand) GetOpeningBalance(gllinkoperand, Companies, Years, BalanceColumn, FinancialCategory, ReportingCategory, ReportTreeUnitPath)
         End If

         fldOB = glle.Evaluate(evaluator)

         If FinancialReportingBase.CacheFunctionCallMode Then
            FinancialReportingBase.CacheFunctionCall(Function() GLOpeningBalancePastel(Company, Account, Year, FinancialCategory, ReportingCategory, ReportTreeUnitPath))
         End If
         If FinancialReportingBase.DrillMode Then
            FinaliseGeneralDrillDown()
         End If

         Return fldOB
      Catch ex As Exception
         Return FinancialReportingBase.GetFunctionEvalErrorString(ex)
      End Try
   End Function

   ''' <summary>
   ''' Determines whether the prior fiscal year is closed.
   ''' </summary>
   ''' <remarks>If the prior year is closed, then we need to pick up the opening balance, if it is open, then it does not 
   ''' pick up the opening balance. This function exists only for the purpose of resolving this problem.</remarks>
   Private Shared Function IsPriorYearClosed(ByVal Year As String) As Boolean
      ' Static locals keep the last year asked about and its answer between calls, so repeated
      ' calls for one year query FiscalYearDetail once.
      Static sPrevYear As String = ""
      Dim iState As Integer
      Dim rs As IResultSet

      Static sPriorYearClosed As Boolean = False
      ' Only a year different from the previous call triggers a lookup; otherwise the stored flag
      ' is returned.
      If Not sPrevYear = Year Then
         ' Reads the period 1 row of the year before: Year "5" queries fiscal year "4". The year
         ' must be numeric text, or Convert.ToInt32 throws.
         rs = ReportDB.SELECT.TOP(1).COLUMN("FiscalYearStatus").FROM("FiscalYearDetail").WHERE. _
            COLUMN("FiscalYear").EQUALSTO((Convert.ToInt32(Year) - 1).ToString).AND. _
            COLUMN("FiscalPeriod").EQUALSTO(1.ToString).Execute

         ' A missing prior-year row is given status 3, so it is handled like that status below.
         If rs.Rows.Count <= 0 Then
            iState = 3
         Else
            ' Convert to integer
            iState = Convert.ToInt32(rs.Rows(0).Values(0))
         End If

         ' Only status 3 sets the closed flag; any other value clears it.
         If iState = 3 Then
            sPriorYearClosed = True
         Else
            sPriorYearClosed = False
         End If
      End If

      ' Recorded after the lookup so the next call with the same year reuses the stored flag.
      sPrevYear = Year

      Return sPriorYearClosed
   End Function

   ''' <summary>
   ''' Computes a closing balance by adding the results of two worksheet functions of this class, so
   ''' it inherits their argument rules, tree unit filtering, caching and drill behaviour.
   ''' </summary>
   <CanDrillDownToTransactions()> _
   <CanDrillDownToBalance()> _
   <ExcelFunction(Description:="Returns the closing balance general ledger amount", Category:="Pastel Functions", HelpTopic:="Sage.Pastel.ExcelFunctions-en.chm!3")> _
   Public Shared Function GLClosingBalancePastel( _
       <ExcelArgument("a company code retrieved from the general ledger.")> _
       ByVal Company As String, _
       <ExcelArgument("the account code from the accounts or financial category list " & _
                      "retrieved from the general ledger.")> ByVal Account As String, _
       <ExcelArgument("the fiscal year to return data on. The default is the current year " & _
                      "in your general ledger.")> ByVal Year As String, _
       <ExcelArgument("the period to return data on. The default is the current period " & _
                      "in your general ledger.")> ByVal Period As String, _
       <ExcelArgument("a financial category retrieved from the general ledger.")> _
       ByVal FinancialCategory As String, _
        <ExcelArgument("the reporting category retrieved from the general ledger.")> _
       ByVal ReportingCategory As String, _
       <ExcelArgument("is a reporting tree unit in the format : Treename>Parent>" & _
                     "Parent>unit.  For example, Worldwide Enterprises>New York>NY Sales" & _
                     ">NY Retail Sales")> ByVal ReportTreeUnitPath As String) As Object
      Try
         Dim fldClosingBalance As Double = 0

         ' Call to check if the Workbook state is valid to run a function else throw exception
         AssertWorkbookValid()

         AssertFunctionParameterNotEmpty(Year, "Year")
         AssertFunctionParameterNotEmpty(Period, "Period")
         ' Period must be one integer, as GLActualYTDPastel requires; Year is checked for an
         ' integer inside GLOpeningBalancePastel.
         AssertIsInt(Period, "Period")

         ' Calculate closing balance
         fldClosingBalance = GLOpeningBalancePastel(Company, Account, Year, FinancialCategory, ReportingCategory, ReportTreeUnitPath)
         ' Closing balance is the year's opening amount plus the actuals from period 1 through
         ' Period: an opening of 100 plus periods 1 to 3 totalling 25 gives 125.
         fldClosingBalance += GLActualYTDPastel(Company, Account, Year, Period, FinancialCategory, ReportingCategory, ReportTreeUnitPath)

         Return fldClosingBalance
      Catch ex As Exception
         Return FinancialReportingBase.GetFunctionEvalErrorString(ex)
      End Try
   End Function

   ''' <summary>
   ''' Returns the row numbers of the named ReportDB table that match the tree unit path on any of
   ''' nine dimension view and code column pairs, with CompanyCode as the company column.
   ''' </summary>
   Private Shared Function GetRowNumbersForTree(ByVal ReportTreeUnitPath As String, ByVal TableName As String) As Integer()
      ' Static locals hold the last path, table and result, so consecutive calls with the same
      ' pair return the stored array without querying again.
      Static sPrevTreeUnitPath As String = ""
      Static sPrevTableName As String = ""
      Static matchedRows() As Integer

      If (sPrevTreeUnitPath <> ReportTreeUnitPath) Or (sPrevTableName <> TableName) Then

         ' Get the list of accounts that match the nominated Reporting Tree Unit Path
         ' Check all Company sources if we are in a Multi-ex version
         Dim arrCol As Integer()() = { _
               GetReportDBTableRowsMatchingDimensionalReportingTreeUnitPath(ReportTreeUnitPath, TableName, "CompanyCode", "DimViewCode1", "DimensionCode1"), _
               GetReportDBTableRowsMatchingDimensionalReportingTreeUnitPath(ReportTreeUnitPath, TableName, "CompanyCode", "DimViewCode2", "DimensionCode2"), _
               GetReportDBTableRowsMatchingDimensionalReportingTreeUnitPath(ReportTreeUnitPath, TableName, "CompanyCode", "DimViewCode3", "DimensionCode3"), _
               GetReportDBTableRowsMatchingDimensionalReportingTreeUnitPath(ReportTreeUnitPath, TableName, "CompanyCode", "DimViewCode4", "DimensionCode4"), _
               GetReportDBTableRowsMatchingDimensionalReportingTreeUnitPath(ReportTreeUnitPath, TableName, "CompanyCode", "DimViewCode5", "DimensionCode5"), _
               GetReportDBTableRowsMatchingDimensionalReportingTreeUnitPath(ReportTreeUnitPath, TableName, "CompanyCode", "DimViewCode6", "DimensionCode6"), _
               GetReportDBTableRowsMatchingDimensionalReportingTreeUnitPath(ReportTreeUnitPath, TableName, "CompanyCode", "DimViewCode7", "DimensionCode7"), _
               GetReportDBTableRowsMatchingDimensionalReportingTreeUnitPath(ReportTreeUnitPath, TableName, "CompanyCode", "DimViewCode8", "DimensionCode8"), _
               GetReportDBTableRowsMatchingDimensionalReportingTreeUnitPath(ReportTreeUnitPath, TableName, "CompanyCode", "DimViewCode9", "DimensionCode9")}
         ' The nine arrays are concatenated without removing repeats, so a row matching on two
         ' dimensions appears twice.
         matchedRows = UnionMultipleArrays(arrCol)
      End If

      ' Updated on every call so the next call compares against this one.
      sPrevTreeUnitPath = ReportTreeUnitPath
      sPrevTableName = TableName

      Return matchedRows
   End Function

   ''' <summary>
   ''' Concatenates two arrays, X's elements first; repeats are kept, so {1, 2} and {2, 3} give {1,
   ''' 2, 2, 3}.
   ''' </summary>
   Private Shared Function Union2Arrays(ByVal arrX As Integer(), ByVal arrY As Integer()) As Integer()
      Dim arrRtn As Integer()

      ' The upper bound is the total length minus one, so two empty inputs give a zero-length
      ' array.
      ReDim arrRtn(arrX.Length + arrY.Length - 1)
      Dim dict As New Dictionary(Of Integer, Integer)

      Array.Copy(arrX, 0, arrRtn, 0, arrX.Length)
      Array.Copy(arrY, 0, arrRtn, arrX.Length, arrY.Length)

      Return arrRtn
   End Function

   ''' <summary>
   ''' Removes repeated values using a dictionary keyed by value; {1, 2, 2, 3} gives the three
   ''' values 1, 2 and 3.
   ''' </summary>
   Private Shared Function DistinctArray(ByVal arrX As Integer()) As Integer()
      Dim arrRtn As Integer()
      Dim dict As New Dictionary(Of Integer, Integer)

      For Each iX As Integer In arrX
         If Not dict.ContainsKey(iX) Then _
            dict.Add(iX, iX)
      Next

      arrRtn = dict.Keys.ToArray

      Return arrRtn
   End Function

   ''' <summary>
   ''' Folds Union2Arrays over the inputs starting from an empty array, giving every element of
   ''' every array in argument order; with no arrays the result is empty.
   ''' </summary>
   Private Shared Function UnionMultipleArrays(ByVal ParamArray arrDataArrays As Integer()()) As Integer()
      Dim arrRtn As Integer() = New Integer() {}

      For Each arrLoop As Integer() In arrDataArrays
         arrRtn = Union2Arrays(arrRtn, arrLoop)
      Next

      Return arrRtn
   End Function

   ''' <summary>
   ''' Concatenation followed by DistinctArray, so each value appears once in the result.
   ''' </summary>
   Private Shared Function UnionMultipleArraysDistinct(ByVal ParamArray arrDataArrays As Integer()()) As Integer()
      Dim arrRtn As Integer() = UnionMultipleArrays(arrDataArrays)
      arrRtn = DistinctArray(arrRtn)

      Return arrRtn
   End Function

   ''' <summary>
   ''' Lists company, number, description and financial category description for the accounts behind
   ''' the given missing keys, querying the database passed in rather than the shared ReportDB.
   ''' </summary>
   Public Function GetMissingAccountDetails(ByVal reportDB As Database, ByVal missingAccountKeys As List(Of UniqueAccountId)) As IResultSet Implements IMissingAccountsConfiguration.GetMissingAccountDetails
      Dim Accounts() As String
      ' Account numbers are copied in key order; ctr indexes the next slot to fill.
      ReDim Accounts(missingAccountKeys.Count)
      Dim ctr As Integer = 0
      For Each un As UniqueAccountId In missingAccountKeys
         Accounts(ctr) = un.AccountNumber
         ctr = ctr + 1
      Next
      ' The query filters by account number, which other companies share; the rows kept are those
      ' whose company and number belong to one missing key. DISTINCT removes duplicate rows.
      Dim rs As IResultSet = reportDB.SELECT.DISTINCT.COLUMN("Accounts", "CompanyName").As("Company Name").COLUMN("Accounts", "GLAccountNumber").As("Account Number").COLUMN("Accounts", "GLAccountDescription").As("Account Description").COLUMN("Accounts", "FinancialCategoryDescription").As("Financial Category").FROM("Accounts").WHERE.COLUMN("GLAccountNumber").IN(Accounts).Execute()
      ' The filter relies on the select order: value 0 is the company name and value 1 the account
      ' number, so reordering the columns breaks the match. With keys (A, 100) and (B, 200), a row
      ' for company B, account 100 is removed.
      rs.Rows.RemoveAll(Function(row) Not missingAccountKeys.Exists(Function(un) un.Company = CStr(row.Values(0)) AndAlso un.AccountNumber = CStr(row.Values(1))))
      Return rs
   End Function

   ''' <summary>
   ''' Maps a company name to the TenantCode of its first Settings row; the transaction drill-down
   ''' uses it to identify the company.
   ''' </summary>
   Private Shared Function GetCompanyIdentifier(ByVal CompanyName As String) As String
      Dim rsCompany As IResultSet = ReportDB.SELECT.COLUMN("TenantCode").FROM("Settings").WHERE. _
         COLUMN("CompanyName").EQUALSTO(CompanyName).Execute
      Return rsCompany.Rows(0).Values(0).ToString
   End Function

   ''' <summary>
   ''' Cache from the exact company text typed in a cell to its parsed list, shared by all calls and
   ''' created on first use; nothing in this class removes entries.
   ''' </summary>
   Private Shared mdictCompanyCodes As Dictionary(Of String, List(Of String))

   Private Shared Function GetCompanyCodes(ByVal userEnteredCompany As String) As List(Of String)
      If mdictCompanyCodes Is Nothing Then _
         mdictCompanyCodes = New Dictionary(Of String, List(Of String))

      ' Blank or whitespace text falls back to GetCompanies and is not cached.
      If String.IsNullOrEmpty(userEnteredCompany) OrElse String.IsNullOrWhiteSpace(userEnteredCompany) Then _
         Return GetCompanies()

      ' Keys are the raw text, so "A,B" and "A, B" are cached separately; callers receive the
      ' cached list object itself.
      If mdictCompanyCodes.ContainsKey(userEnteredCompany) Then _
           Return mdictCompanyCodes(userEnteredCompany)

      Dim lstCoys As New List(Of String)

      Dim lst As List(Of String) = GetCSVStringAsListOfValues(userEnteredCompany)

      If Not lst Is Nothing Then
         For Each sItem As String In lst
            ' Blank items are dropped, so text listing only blanks yields an empty list and the
            ' per-company loops then add nothing.
            If String.IsNullOrEmpty(sItem) Or String.IsNullOrWhiteSpace(sItem) Then
               ' We have no company
            Else
               lstCoys.Add(sItem)
            End If
         Next
      End If

      ' Stored before returning so later calls with the same text skip parsing.
      mdictCompanyCodes.Add(userEnteredCompany, lstCoys)

      Return lstCoys
   End Function

End Class
