' Resolves which ledger accounts a spreadsheet financial function refers to, and holds the caches
' and modes those functions share. A function passes a link operand, a company, optional
' attribute/value pairs and optionally a reporting-tree path to GetMatchingAccounts. It builds
' uppercase cache keys, takes link matches from GetLinkAccounts and, when a path is given,
' intersects them with GetReportingTreeUnitAccounts, storing results in the workbook MemStore that
' GetWBMemStore loads lazily. All state is Shared, so every derived class sees the same expression
' caches, replayable calls, collected accounts, drill modes and drill-down error. Reflection finds
' derived functions marked for drill-down, and the formula counters count their calls in formula
' text.
Imports Sage.BI.Data.MemoryDB
Imports Sage.BI.Diagnostics
Imports Sage.BI.ExcelFunctions.ExcelFunctions
Imports Sage.BI.ExcelFunctions.Sage.BI.ExcelFunctions.Financial
Imports Sage.BI.ExcelFunctions.UI

Public MustInherit Class FinancialReportingBase

    ''' <summary>
    ''' Link text that stands for every account: IsLinkMatch accepts any account number when the
    ''' operand text equals it, and GetGLLinkExpression substitutes it for empty link text.
    ''' </summary>
    Friend Const WILDCARD_ALL As String = "*"

    ''' <summary>
    ''' Workbook injected by SetUnitTestWorkbook; while it is set, GetExcelWorkbook returns it
    ''' instead of the active Excel workbook, so data loads read from it.
    ''' </summary>
    Private Shared mobjUnitTestWB As Object

    ''' <summary>
    ''' Memoizes parsed year expressions by their exact text: the dictionary is created on first
    ''' use, each distinct text is parsed once, and later calls get the same object back. The
    ''' default comparer is ordinal, so texts that differ only in case are parsed and stored
    ''' separately.
    ''' </summary>
    Protected Shared Function GetGLYearExpression(GLYearExpressionText As String) As GLYear.GLYearExpresssion
        If mshGLYearExpressions Is Nothing Then
            mshGLYearExpressions = New Dictionary(Of String, GLYear.GLYearExpresssion)
        End If

        Dim GLYearexp As GLYear.GLYearExpresssion = Nothing
        If Not mshGLYearExpressions.TryGetValue(GLYearExpressionText, GLYearexp) Then

            GLYearexp = New GLYear.GLYearExpresssion(GLYearExpressionText)
            mshGLYearExpressions.Add(GLYearExpressionText, GLYearexp)
        End If


        Return GLYearexp

    End Function

    ''' <summary>
    ''' Same memoization as GetGLYearExpression, applied to period expressions and kept in its own
    ''' dictionary.
    ''' </summary>
    Protected Shared Function GetGLPeriodExpression(GLPeriodExpressionText As String) As GLPeriod.GLPeriodExpresssion

        GLPeriodExpressionText = GLPeriodExpressionText

        If mshGLPeriodExpressions Is Nothing Then
            mshGLPeriodExpressions = New Dictionary(Of String, GLPeriod.GLPeriodExpresssion)
        End If

        Dim GLPeriodexp As GLPeriod.GLPeriodExpresssion = Nothing
        If Not mshGLPeriodExpressions.TryGetValue(GLPeriodExpressionText, GLPeriodexp) Then

            GLPeriodexp = New GLPeriod.GLPeriodExpresssion(GLPeriodExpressionText)
            mshGLPeriodExpressions.Add(GLPeriodExpressionText, GLPeriodexp)
        End If

        Return GLPeriodexp
    End Function

    ''' <summary>
    ''' Empty or null link text is treated as the wildcard, so a call with no link and a call with
    ''' "*" share one cached expression.
    ''' </summary>
    Protected Shared Function GetGLLinkExpression(GLLinkExpressionText As String) As GLLinkExpression
        If String.IsNullOrEmpty(GLLinkExpressionText) Then
            GLLinkExpressionText = WILDCARD_ALL
        End If

        If mshGLLinkExpressions Is Nothing Then
            mshGLLinkExpressions = New Dictionary(Of String, GLLinkExpression)
        End If
        Dim GLLinkExp As GLLinkExpression = Nothing
        If Not mshGLLinkExpressions.TryGetValue(GLLinkExpressionText, GLLinkExp) Then

            GLLinkExp = New GLLinkExpression(GLLinkExpressionText)
            mshGLLinkExpressions.Add(GLLinkExpressionText, GLLinkExp)
        End If

        Return GLLinkExp
    End Function
    ''' <summary>
    ''' Asks the workbook store once to free least-recently-used cache memory and raises
    ''' ThisAddIn.MemoryReclaimed only when something was freed; the flag is never lowered here.
    ''' Callers protect the cache entries they are about to read before calling this, so the
    ''' eviction cannot drop them.
    ''' </summary>
    Private Shared Sub TryReclaimMemoryIfRAMAboveThreshold()
        Dim memoryReclaimed As Boolean = False
        Dim fMemoryReclaimed As Boolean = False
        fMemoryReclaimed = ThisAddIn.CurrentWBMemStore.FreeSomeCacheLRUMemory()
        If Not fMemoryReclaimed Then
        Else
            memoryReclaimed = True
        End If

        If memoryReclaimed Then
            ThisAddIn.MemoryReclaimed = True
        End If

    End Sub


    ''' <summary>
    ''' Returns the accounts matched by a link operand, a company and attribute/value pairs,
    ''' optionally limited to a reporting-tree unit. Result keys are store keys built from company
    ''' and account key, so the same account number in two companies yields two entries. When
    ''' CacheFormulaAccountsMode is on, the returned accounts are also appended to the collected
    ''' list.
    ''' </summary>
    Friend Shared Function GetMatchingAccounts(ByRef gllinkOperand As GLLinkOperand,
                                        Company As String,
                                        treeUnitPath As String,
                                        ParamArray AttributesAndFilters() As Object) As Dictionary(Of String, Account)


        Dim RetDict As Dictionary(Of String, Account) = Nothing
        Dim wbMemStore As MemStore = ThisAddIn.CurrentWBMemStore

        ' This method only ever sets the flag to True, so whoever wants to know whether matching
        ' ran during one evaluation has to lower it beforehand.
        GLRuleEngineInvoked = True
        Dim linkAccountsCacheKey As String
        Dim reportingTreeUnitAccountsCacheKey As String

        ' With no tree path, or only whitespace, the result is the link match alone, taken from
        ' the link cache with no intersection.
        If String.IsNullOrEmpty(treeUnitPath) OrElse treeUnitPath.Trim = String.Empty Then
            Try
                ' Under memory pressure, the link cache entry this call needs is protected before
                ' the LRU reclaim runs, so freeing memory cannot evict what is about to be read.
                If MemoryMonitor.RAMAboveReclaimThreshold Then
                    linkAccountsCacheKey = GetLinkAccountsCacheKey(gllinkOperand, Company, AttributesAndFilters)

                    GetWBMemStore().LinkAccountsCache.ProtectFromDeletion(linkAccountsCacheKey)
                    TryReclaimMemoryIfRAMAboveThreshold()
                End If
                RetDict = GetLinkAccounts(gllinkOperand, Company, AttributesAndFilters)
            Catch ex As Exception
                Throw
            Finally
                ' Lifts every deletion protection on the link cache, not only the one added above,
                ' and runs even when the lookup throws.
                GetWBMemStore().LinkAccountsCache.RemoveDeletionProtections()
            End Try

        Else
            ' The combined cache key joins link text, company, each attribute/value pair and the
            ' tree path with "^", then uppercases the result. For link "4000", company "C1", the
            ' pair ("Dept","Sales") and path "P1", the key is 4000^C1^{DEPT}=SALES^P1. Pairs are
            ' appended only when the array length is even; an odd-length array contributes
            ' nothing.
            Const keyComponentDelimiter As String = "^"
            Dim accountsSubKey As String
            Dim i As Integer
            Dim linkAccountsKey As String
            Dim linkAccounts As Dictionary(Of String, Account)
            Dim reportTreeUnitAccounts As Dictionary(Of String, Account)
            Dim acntKey As String
            accountsSubKey = String.Join(keyComponentDelimiter, gllinkOperand.Text, Company)

            If Not (AttributesAndFilters Is Nothing) AndAlso (AttributesAndFilters.Length Mod 2 = 0) Then
                For i = LBound(AttributesAndFilters) To UBound(AttributesAndFilters) Step 2

                    accountsSubKey &= keyComponentDelimiter & "{" & AttributesAndFilters(i) & "}=" & AttributesAndFilters(i + 1)
                Next
            End If

            linkAccountsKey = String.Join(keyComponentDelimiter, accountsSubKey, treeUnitPath)

            'not guaranteed
            If Not String.IsNullOrEmpty(linkAccountsKey) Then
                linkAccountsKey = linkAccountsKey.ToUpper
            End If
            'if the link,treeunit and attributes accounts dictionary not present, make it
            If Not wbMemStore.GLLinkAndReportingTreeUnitAccountsCache.GetEntry(linkAccountsKey, RetDict) Then
                Try
                    ' Both source entries, link and tree unit, are protected from eviction before
                    ' memory is reclaimed, and the Finally block removes the protections from both
                    ' caches.
                    If MemoryMonitor.RAMAboveReclaimThreshold Then
                        linkAccountsCacheKey = GetLinkAccountsCacheKey(gllinkOperand, Company, AttributesAndFilters)
                        reportingTreeUnitAccountsCacheKey = GetReportingTreeUnitAccountsCacheKey(treeUnitPath)
                        GetWBMemStore().LinkAccountsCache.ProtectFromDeletion(linkAccountsCacheKey)
                        GetWBMemStore().ReportingTreeUnitAccountsCache.ProtectFromDeletion(reportingTreeUnitAccountsCacheKey)
                        TryReclaimMemoryIfRAMAboveThreshold()
                    End If
                    'search the dictionaries for link and treeunit, add the accounts to our dictionary 
                    RetDict = New Dictionary(Of String, Account)
                    linkAccounts = GetLinkAccounts(gllinkOperand, Company, AttributesAndFilters)

                    reportTreeUnitAccounts = GetReportingTreeUnitAccounts(treeUnitPath)
                    ' Keeps each link account whose store key also appears among the tree unit's
                    ' accounts. Both dictionaries are keyed by GetAccountStoreKey, so a link match
                    ' for account 4000 in company C1 survives only if the tree unit also holds
                    ' 4000 in C1.
                    For Each acntKey In linkAccounts.Keys
                        If reportTreeUnitAccounts.ContainsKey(acntKey) Then
                            RetDict.Add(acntKey, linkAccounts.Item(acntKey))
                        End If
                    Next
                    'reportingtreeunit has all the leaf nodes.
                    wbMemStore.GLLinkAndReportingTreeUnitAccountsCache.AddEntry(linkAccountsKey, RetDict)
                Catch ex As Exception
                    Throw
                Finally
                    GetWBMemStore().LinkAccountsCache.RemoveDeletionProtections()
                    GetWBMemStore().ReportingTreeUnitAccountsCache.RemoveDeletionProtections()
                End Try


            End If
        End If

        ' In formula-accounts mode every returned account is recorded, including repeats;
        ' GetCachedAccountsForFomulas removes the duplicates when the list is read.
        If (CacheFormulaAccountsMode) Then
            CacheAccounts(RetDict.Values.ToArray)
        End If

        Return RetDict
    End Function

    ''' <summary>
    ''' Uses the same parsing and cache as GetCSVStringAsListOfValues, with each value boxed as
    ''' Object for callers that need an object array.
    ''' </summary>
    Protected Shared Function GetCSVStringAsObjectArray(ByVal csvString As String) As Object()
        Return GetCSVStringAsListOfValues(csvString).Select(Function(x) CType(x, Object)).ToArray
    End Function
    ''' <summary>
    ''' Functions recorded by CacheFunctionCall for replay by ExecuteCachedFunctionCalls, holding at
    ''' most one per delegate method name.
    ''' </summary>
    Private Shared mlstCachedFunctionCalls As New List(Of Func(Of Object))
    ''' <summary>
    ''' Accounts appended by GetMatchingAccounts while CacheFormulaAccountsMode is on; the list is
    ''' emptied whenever that mode is switched on.
    ''' </summary>
    Private Shared mlstAccountsUsed As New List(Of Account)

    Private Shared mblnDrillMode As Boolean
    ''' <summary>
    ''' Switching drill mode on also clears any stored transaction drill-down object, so a drill run
    ''' never starts with one left over; switching it off leaves that object alone.
    ''' </summary>
    Protected Friend Shared Property DrillMode() As Boolean
        Get
            Return mblnDrillMode
        End Get
        Set(value As Boolean)
            If value = True Then
                SetTransactionDrillDown(Nothing)
            End If
            mblnDrillMode = value
        End Set
    End Property
    Friend Shared Sub ClearFunctionCallCache()
        mlstCachedFunctionCalls.Clear()
    End Sub

    ''' <summary>
    ''' Records a function for replay unless one whose delegate method has the same name is already
    ''' recorded. The first function registered under a name wins, and later ones with that name are
    ''' ignored.
    ''' </summary>
    Public Shared Sub CacheFunctionCall(func As Func(Of Object))
        Dim CacheInMode As Boolean = False
        For Each f2 As Func(Of Object) In mlstCachedFunctionCalls
            If f2.Method.Name = func.Method.Name Then
                CacheInMode = True
                Exit For
            End If
        Next
        If CacheInMode = False Then
            mlstCachedFunctionCalls.Add(func)
        End If

    End Sub
    ''' <summary>
    ''' Returns a new list of the collected accounts with duplicates removed by the Account type's
    ''' equality; the collected list itself is left unchanged.
    ''' </summary>
    Protected Friend Shared Function GetCachedAccountsForFomulas() As List(Of Account)
        Dim hshRet As New List(Of Account)
        hshRet = mlstAccountsUsed.Distinct.ToList
        Return hshRet
    End Function
    ''' <summary>
    ''' Turning the mode on empties the collected accounts so a fresh collection starts; turning it
    ''' off keeps them, so they can still be read after evaluation.
    ''' </summary>
    Protected Friend Shared Property CacheFormulaAccountsMode() As Boolean
        Get
            Return mblnCacheFormulaAccountsMode
        End Get
        Set(value As Boolean)
            mblnCacheFormulaAccountsMode = value
            If mblnCacheFormulaAccountsMode Then
                mlstAccountsUsed.Clear()
            End If

        End Set
    End Property
    Protected Friend Shared Property GLRuleEngineInvoked() As Boolean
        Get
            Return mblnGLRuleEngineInvoked
        End Get
        Set(value As Boolean)
            mblnGLRuleEngineInvoked = value
        End Set
    End Property

    Protected Friend Shared Property CacheFunctionCallMode() As Boolean
        Get
            Return mblnGLCacheFunctionCallMode
        End Get
        Set(value As Boolean)
            mblnGLCacheFunctionCallMode = value
        End Set
    End Property
    ''' <summary>
    ''' Invokes each recorded function in the order recorded and discards the return values. The
    ''' list is kept, so a second call replays everything again until ClearFunctionCallCache runs,
    ''' and an exception from one function stops the rest.
    ''' </summary>
    Friend Shared Sub ExecuteCachedFunctionCalls()
        For Each f As Func(Of Object) In mlstCachedFunctionCalls
            f.Invoke()
        Next

    End Sub
    '-----------------------------------------------------
    'Drill Down to Balance Functionality
    '----------------------------------------------------

    Public Shared Sub SetTransactionDrillDown(transactionDrillDown As AccountTransactionDrillDownBase)
        ' Stores the object that GetTransactionDrillDown hands back; DrillMode's setter passes
        ' Nothing here when drill mode is switched on.
        mobjTransDrillDown = transactionDrillDown

    End Sub
    Friend Shared Function GetTransactionDrillDown() As Object
        Return mobjTransDrillDown
    End Function
    Private Shared mlstDrillDownToBalancesFunctions As List(Of String)
    ''' <summary>
    ''' Names of Excel functions that can drill down to balances, collected by reflection over every
    ''' loaded assembly. Of the public static methods declared on direct subclasses of this class,
    ''' only those carrying both the Excel function attribute and the balance drill-down attribute
    ''' are listed. An empty result is rebuilt on every access, because the lazy check treats an
    ''' empty list like a missing one.
    ''' </summary>
    Friend Shared ReadOnly Property DrillDownToBalancesFunctions As List(Of String)
        Get
            If mlstDrillDownToBalancesFunctions Is Nothing OrElse mlstDrillDownToBalancesFunctions.Count = 0 Then
                mlstDrillDownToBalancesFunctions = New List(Of String)
                'First get all SageBIExcelFunctions defined in our Excel Function assembly
                Dim assemblies = AppDomain.CurrentDomain.GetAssemblies()
                For Each ass In assemblies
                    Dim UDFClassTypes As Type() = GetLoadableTypes(ass)
                    For Each UDFClassType In UDFClassTypes
                        ' Only direct subclasses qualify; a class that derives from a subclass is
                        ' skipped.
                        If UDFClassType.BaseType Is Nothing OrElse Not UDFClassType.BaseType Is GetType(FinancialReportingBase) Then
                            Continue For
                        End If
                        Dim udfmethodinfo As Reflection.MethodInfo() = UDFClassType.GetMethods(Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.DeclaredOnly)
                        'get all the methods in the class
                        For Each method As Reflection.MethodInfo In udfmethodinfo
                            Dim attribs() As Object = method.GetCustomAttributes(GetType(ExcelDna.Integration.ExcelFunctionAttribute), False)
                            If attribs IsNot Nothing AndAlso attribs.Length > 0 Then 'If the method is an Excel Function.
                                Dim methodAttr() As Object = method.GetCustomAttributes(GetType(CanDrillDownToBalanceAttribute), False) ' Only consider those functions which are known to have accounts. 
                                If methodAttr IsNot Nothing AndAlso methodAttr.Length > 0 Then
                                    mlstDrillDownToBalancesFunctions.Add(method.Name)
                                End If
                            End If
                        Next method
                    Next
                Next
            End If

            Return mlstDrillDownToBalancesFunctions
        End Get
    End Property

    ''' <summary>
    ''' Returns an assembly's types. If some cannot be loaded, it keeps the ones that could and
    ''' drops the null slots the exception leaves for failures, so one broken assembly does not stop
    ''' the scan.
    ''' </summary>
    Private Shared Function GetLoadableTypes(ass As Reflection.Assembly) As Type()
        Try
            Return ass.GetTypes
        Catch ex As Reflection.ReflectionTypeLoadException
            Return ex.Types.Where(Function(t) t IsNot Nothing).ToArray
        End Try
    End Function

    Private Shared mlstDrillDownToTransactionsFunctions As List(Of String)
    ''' <summary>
    ''' Same reflection scan as DrillDownToBalancesFunctions, selecting methods marked with the
    ''' transactions drill-down attribute instead.
    ''' </summary>
    Friend Shared ReadOnly Property DrillDownToTransactionsFunctions As List(Of String)
        Get
            If mlstDrillDownToTransactionsFunctions Is Nothing OrElse mlstDrillDownToTransactionsFunctions.Count = 0 Then
                mlstDrillDownToTransactionsFunctions = New List(Of String)
                'First get all SageBIExcelFunctions defined in our Excel Function assembly
                Dim assemblies = AppDomain.CurrentDomain.GetAssemblies()
                For Each ass In assemblies
                    Dim UDFClassTypes As Type() = GetLoadableTypes(ass)
                    For Each UDFClassType In UDFClassTypes
                        If UDFClassType.BaseType Is Nothing OrElse Not UDFClassType.BaseType Is GetType(FinancialReportingBase) Then
                            Continue For
                        End If
                        Dim udfmethodinfo As Reflection.MethodInfo() = UDFClassType.GetMethods(Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.DeclaredOnly)
                        'get all the methods in the class
                        For Each method As Reflection.MethodInfo In udfmethodinfo
                            Dim attribs() As Object = method.GetCustomAttributes(GetType(ExcelDna.Integration.ExcelFunctionAttribute), False)
                            If attribs IsNot Nothing AndAlso attribs.Length > 0 Then 'If the method is an Excel Function.
                                Dim methodAttr() As Object = method.GetCustomAttributes(GetType(CanDrillDownToTransactionsAttribute), False) ' Only consider those functions which are known to have accounts. 
                                If methodAttr IsNot Nothing AndAlso methodAttr.Length > 0 Then
                                    mlstDrillDownToTransactionsFunctions.Add(method.Name)
                                End If
                            End If
                        Next method
                    Next
                Next
            End If

            Return mlstDrillDownToTransactionsFunctions
        End Get
    End Property

    ''' <summary>
    ''' Returns the current workbook's store, first loading it from the Excel workbook when loading
    ''' is allowed, the store is not yet loaded and no earlier load failed. A failed load is
    ''' therefore not retried here, and passing False returns the store as it is.
    ''' </summary>
    Private Shared Function GetWBMemStore(Optional ByVal loadDataIfNotLoaded As Boolean = True) As MemStore
        Dim loadData As Boolean
        If loadDataIfNotLoaded AndAlso Not ThisAddIn.CurrentWBMemStore.Loaded Then
            loadData = True
        Else
            loadData = False
        End If

        If loadData And Not ThisAddIn.CurrentWBMemStore.LoadFailed Then
            ' GetExcelWorkbook supplies the unit-test workbook when one is set and the active
            ' workbook otherwise.
            ThisAddIn.CurrentWBMemStore.LoadDataFromExcel(GetExcelWorkbook)
        End If

        Return ThisAddIn.CurrentWBMemStore
    End Function

    ''' <summary>
    ''' Despite the name, nothing is thrown: the error is stored for DrillDownToBalanceError to
    ''' report until AddResultSetForDrillDownToAccountBalanceLevel clears it.
    ''' </summary>
    Protected Shared Sub ThrowDrillDownToBalanceError(ByVal err As Exception)
        mexDrillDownToBalanceError = err
    End Sub

    ''' <summary>
    ''' Clears any recorded drill-down error before adding the result set, so a successful add
    ''' replaces an earlier failure; the store is loaded first if needed.
    ''' </summary>
    Protected Shared Sub AddResultSetForDrillDownToAccountBalanceLevel(resultSet As IResultSet)
        mexDrillDownToBalanceError = Nothing
        GetWBMemStore().AddDrillToAccountBalanceLevelResultSet(resultSet)
    End Sub

    Private Shared mexDrillDownToBalanceError As Exception
    Friend Shared ReadOnly Property DrillDownToBalanceError() As Exception
        Get
            Return mexDrillDownToBalanceError
        End Get
    End Property

    ''' <summary>
    ''' Drill-down object set by SetTransactionDrillDown and read back untyped through
    ''' GetTransactionDrillDown.
    ''' </summary>
    Private Shared mobjTransDrillDown As AccountTransactionDrillDownBase
    Private Shared mblnGLRuleEngineInvoked As Boolean

    'End Drill to trans stuff

    Protected Shared Function GetMatchingAccountKeysList(ByRef gllinkOperand As GLLinkOperand,
                                       Company As String,
                                       ParamArray AttributesAndFilters() As Object) As List(Of String)
        ' Reduces the matches to distinct account keys, and the empty path means no tree filter.
        ' Matches are keyed per company, so account key 4000 found in both C1 and C2 appears once
        ' here.
        Return GetMatchingAccounts(gllinkOperand, Company, "", AttributesAndFilters).Values.Select(Function(acc) acc.AccountKey).Distinct.ToList
    End Function

    Protected Shared Function GetMatchingAccountKeysList(ByRef gllinkOperand As GLLinkOperand,
                                       Company As String, treeUnitPath As String,
                                       ParamArray AttributesAndFilters() As Object) As List(Of String)
        ' Same reduction with a reporting-tree path; a blank path behaves like the overload that
        ' takes none.
        Return GetMatchingAccounts(gllinkOperand, Company, treeUnitPath, AttributesAndFilters).Values.Select(Function(acc) acc.AccountKey).Distinct.ToList
    End Function

    Private Shared Sub CacheAccounts(accounts() As Account)
        ' Appends without removing duplicates; de-duplication happens only when the list is read.
        mlstAccountsUsed.AddRange(accounts)
    End Sub

    Protected Shared Function GetMatchingAccountKeysArray(ByRef gllinkOperand As GLLinkOperand,
                                       Company As String,
                                       ParamArray AttributesAndFilters() As Object) As String()
        ' Array form of the key list; the empty path means no tree filter.
        Return GetMatchingAccountKeysList(gllinkOperand, Company, "", AttributesAndFilters).ToArray
    End Function

    Protected Shared Function GetMatchingAccountKeysArray(ByRef gllinkOperand As GLLinkOperand,
                                       Company As String, treeUnitPath As String,
                                       ParamArray AttributesAndFilters() As Object) As String()
        Return GetMatchingAccountKeysList(gllinkOperand, Company, treeUnitPath, AttributesAndFilters).ToArray
    End Function

    Protected Shared Function GetAccount(ByVal accountNumber As String, ByVal companyCode As String) As Account
        ' These lookups go through GetWBMemStore, so the first of them on an unloaded workbook
        ' triggers the data load.
        Return GetWBMemStore().GetAccount(accountNumber, companyCode)
    End Function

    Protected Shared Function GetCompanyName(ByVal companyCode As String) As String
        Return GetWBMemStore().GetCompanyName(companyCode)
    End Function

    Protected Shared Function GetCurrentYear(ByVal companyCode As String) As String
        Return GetWBMemStore().GetCurrentYear(companyCode)
    End Function

    Protected Shared Function GetCurrentPeriod(ByVal companyCode As String) As String
        Return GetWBMemStore().GetCurrentPeriod(companyCode)
    End Function

    Protected Shared Function GetCompanies() As List(Of String)
        Return GetWBMemStore().Companies
    End Function

    Public Shared ReadOnly Property ReportDB() As Database
        Get
            ' Reading this property also loads the store on first access.
            Return GetWBMemStore().ReportDB
        End Get
    End Property

    ''' <summary>
    ''' Returns the start index of each non-overlapping occurrence of searchFor, scanning left to
    ''' right and resuming just past each hit. Searching ",," in "a,,,b" gives only 1, because the
    ''' search resumes at 3. Empty input or empty search text returns an empty list.
    ''' </summary>
    Private Shared Function GetSubStringPositions(ByVal searchFor As String, ByVal searchIn As String) As List(Of Integer)
        Dim PosList As New List(Of Integer)
        Dim currPos As Integer = 0
        Dim searchInLen As Integer = 0

        If String.IsNullOrEmpty(searchIn) OrElse String.IsNullOrEmpty(searchFor) Then
            Return PosList
        End If

        searchInLen = searchIn.Length
        currPos = 0

        Do
            currPos = searchIn.IndexOf(searchFor, currPos)
            If currPos >= 0 Then
                PosList.Add(currPos)
                currPos += searchFor.Length
                ' A start index equal to the length is still valid for IndexOf and simply finds
                ' nothing, so the loop ends on the next pass.
                If currPos <= searchInLen Then
                    Continue Do
                End If
            End If
            Exit Do

        Loop
        Return PosList
    End Function

    ''' <summary>
    ''' Throws with a localized message naming the argument when the value is null or empty;
    ''' whitespace passes.
    ''' </summary>
    Protected Friend Shared Sub AssertFunctionParameterNotEmpty(ByVal val As String, ByVal argName As String)
        If String.IsNullOrEmpty(val) Then
            Throw New Exception(StringResourceTable.GetStringByResourceID("ERR_FUNCTION_ARG_EMPTY", argName))
        End If
    End Sub

    ''' <summary>
    ''' NumberUtilities.IsInt decides what counts as an integer; a failure throws a localized
    ''' message naming the argument.
    ''' </summary>
    Protected Friend Shared Sub AssertIsInt(ByVal val As String, ByVal argName As String)
        If Not NumberUtilities.IsInt(val) Then
            Throw New Exception(StringResourceTable.GetStringByResourceID("ERR_FUNCTION_ARG_ISNOT_NUMBER", argName))
        End If
    End Sub
    ''' <summary>
    ''' Builds the text shown in a cell for a failed evaluation. Out-of-memory gets its own message
    ''' with no exception text, any other exception has its message inserted into the general error
    ''' text, and inner exceptions are not used.
    ''' </summary>
    Protected Friend Shared Function GetFunctionEvalErrorString(ex As Exception) As String
        Dim in_ex As Exception = ex.InnerException
        If TypeOf (ex) Is OutOfMemoryException Then
            Return StringResourceTable.GetStringByResourceID("ERR_FUNCTIONERROR_EXCEL_CELL_OUTOFMEMORY_MESSAGE", "")
        Else
            Return StringResourceTable.GetStringByResourceID("ERR_FUNCTIONERROR_EXCEL_CELL_MESSAGE", ex.Message)
        End If

    End Function

    ''' <summary>
    ''' A workbook not valid for these functions is checked against the data model by the store
    ''' without loading any data. A valid one has its data loaded if needed, and a failed load
    ''' throws with the store's recorded reason.
    ''' </summary>
    Protected Friend Shared Sub AssertWorkbookValid()

        If Not ThisAddIn.CurrentWorkbookIsValidForSageExcelFunctions Then
            GetWBMemStore(False).AssertWorkbookValidForDataModel(ThisAddIn.CurrentWorkbook)
        Else
            Dim wbMemStore As MemStore = GetWBMemStore() 'Do not call GetWBMemStore with loadDataIfNotLoaded = False 
            If wbMemStore.LoadFailed Then
                Throw New Exception(StringResourceTable.GetStringByResourceID("ERR_DATALOAD_FAILED", wbMemStore.LoadFailedErrorMessage))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Looks up the fiscal period by the store key for company, year and period number, uppercased
    ''' before the lookup. Returns the start date as yyyy-MM-dd text, or Nothing when no such period
    ''' exists.
    ''' </summary>
    Protected Friend Shared Function GetFiscalPeriodStartDate(ByVal Company As String, ByVal Year As Long, ByVal Month As Long) As String
        Dim wbMemStore As MemStore = GetWBMemStore()
        Dim FiscalPer As FiscalPeriod = Nothing
        Dim fiscalPeriodCheckKey As String = wbMemStore.GetFiscalPeriodStoreKey(Company, Year, Month)
        fiscalPeriodCheckKey = fiscalPeriodCheckKey.ToUpper()
        If wbMemStore.FiscalPeriods.TryGetValue(fiscalPeriodCheckKey, FiscalPer) Then
            Return FiscalPer.StartDate.ToString("yyyy-MM-dd")
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Same lookup as GetFiscalPeriodStartDate, returning the period's end date.
    ''' </summary>
    Protected Friend Shared Function GetFiscalPeriodEndDate(ByVal Company As String, ByVal Year As Long, ByVal Month As Long) As String
        Dim wbMemStore As MemStore = GetWBMemStore()
        Dim FiscalPer As FiscalPeriod = Nothing
        Dim fiscalPeriodCheckKey As String = wbMemStore.GetFiscalPeriodStoreKey(Company, Year, Month)
        fiscalPeriodCheckKey = fiscalPeriodCheckKey.ToUpper()
        If wbMemStore.FiscalPeriods.TryGetValue(fiscalPeriodCheckKey, FiscalPer) Then
            Return FiscalPer.EndDate.ToString("yyyy-MM-dd")
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Uses the application of the add-in's current workbook rather than GetExcelWorkbook, so a
    ''' unit-test workbook does not affect it.
    ''' </summary>
    Protected Friend Shared ReadOnly Property ExcelApplication() As Microsoft.Office.Interop.Excel.Application
        Get
            Return ThisAddIn.CurrentWorkbook.Application
        End Get
    End Property

    ''' <summary>
    ''' Set before tests and cleared afterwards; while it is set, every data load through
    ''' GetWBMemStore reads from this workbook.
    ''' </summary>
    Friend Shared Sub SetUnitTestWorkbook(ByVal wb As Object)
        mobjUnitTestWB = wb
    End Sub

    Friend Shared Sub ClearUnitTestWorkbook()
        mobjUnitTestWB = Nothing
    End Sub

    ''' <summary>
    ''' Late-bound: ActiveWorkbook is read from the Excel application object exposed by Excel-DNA,
    ''' and the application reference is dropped before returning.
    ''' </summary>
    Friend Shared Function GetExcelWorkbook() As Object
        If mobjUnitTestWB IsNot Nothing Then
            Return mobjUnitTestWB
        Else
            Dim ApplicationObject As Object = Nothing
            Dim wkbk As Object = Nothing
            ApplicationObject = ExcelDna.Integration.ExcelDnaUtil.Application
            wkbk = ApplicationObject.ActiveWorkbook
            ApplicationObject = Nothing
            Return wkbk
        End If
    End Function
    ''' <summary>
    ''' An account is rejected only when it has the named attribute, looked up in upper case, and
    ''' its value differs ignoring case. Accounts lacking the attribute pass, and a null or
    ''' odd-length pair array applies no filter. With ("Dept","Sales"), DEPT "sales" passes, DEPT
    ''' "Ops" fails, and no DEPT passes.
    ''' </summary>
    Private Shared Function IsAttribsFilterMatch(ByRef acc As Account, ByVal ParamArray AttributesAndFilters() As Object) As Object
        Dim blnMatchAttribsAndFilters As Boolean = True
        Dim i As Integer

        If Not (AttributesAndFilters Is Nothing) AndAlso (AttributesAndFilters.Length Mod 2 = 0) Then
            For i = LBound(AttributesAndFilters) To UBound(AttributesAndFilters) Step 2
                '//make sure that the Account has the attribute
                If acc.Attributes.ContainsKey(StringUtilities.SafeValToStringUpper(AttributesAndFilters(i))) AndAlso
                    StringUtilities.SafeValToStringUpper(acc.Attributes.Item(StringUtilities.SafeValToStringUpper(AttributesAndFilters(i)))) <> StringUtilities.SafeValToStringUpper(AttributesAndFilters(i + 1)) Then
                    blnMatchAttribsAndFilters = False
                    Exit For
                End If
            Next
        End If
        Return blnMatchAttribsAndFilters
    End Function
    ''' <summary>
    ''' Key for the link-only cache: link text and company joined by "^", then each attribute pair
    ''' as ^{name}=value, all uppercased. It is the leading part of GetMatchingAccounts' combined
    ''' key, so protections and lookups for the same request agree.
    ''' </summary>
    Private Shared Function GetLinkAccountsCacheKey(ByRef gllinkOperand As GLLinkOperand, ByRef Company As String, ParamArray AttributesAndFilters() As Object) As String
        Dim accountsKey As String = ""
        Const keyComponentDelimiter As String = "^"
        Dim accountsSubKey As String
        Dim i As Integer
        accountsSubKey = String.Join(keyComponentDelimiter, gllinkOperand.Text, Company)

        If Not (AttributesAndFilters Is Nothing) AndAlso (AttributesAndFilters.Length Mod 2 = 0) Then
            For i = LBound(AttributesAndFilters) To UBound(AttributesAndFilters) Step 2
                accountsSubKey &= keyComponentDelimiter & "{" & AttributesAndFilters(i) & "}=" & AttributesAndFilters(i + 1)
            Next
        End If

        accountsKey = accountsSubKey

        'not guaranteed
        If Not String.IsNullOrEmpty(accountsKey) Then
            accountsKey = accountsKey.ToUpper
        End If
        Return accountsKey
    End Function


    'loads all accounts that satisfy the match conditions in the passed in link string. the conditions are company
    'bactuals and fiscal year and a list of attributes and values
    'this function first checks if the GLLinkAccounts already have been loaded
    'GLLinkaccounts is a dictionary of so far referenced sets os link with selected value of company bactyals fiscal year
    'GLLinkAccounts contains the accounts referenced in formula according to link(company,bactuals,fiscal year)
    Friend Shared Function GetLinkAccounts(ByRef gllinkOperand As GLLinkOperand, ByRef Company As String, ParamArray AttributesAndFilters() As Object) As Dictionary(Of String, Account)
        Dim RetAccountsHash As Dictionary(Of String, Account) = Nothing 'wbMemStore.Account subset so far refrenced based on link
        Dim blnLinkMatch As Boolean = False
        Dim tempAcountDict As Dictionary(Of String, Account)
        Dim acc As Account
        Dim tempAcct2Dict As Dictionary(Of String, Account)
        Dim accountsKey As String = ""
        Dim wbMemStore As MemStore = GetWBMemStore()
        ' Results are cached under the link-only key, so the same operand text, company and pairs
        ' in any letter case share one dictionary.
        Dim linksAccountsCacheKey As String = GetLinkAccountsCacheKey(gllinkOperand, Company, AttributesAndFilters)
        wbMemStore.LinkAccountsCache.GetEntry(linksAccountsCacheKey, RetAccountsHash)

        ' On a miss, the new dictionary is registered in the link cache before the scan below
        ' fills it.
        If RetAccountsHash Is Nothing Then
            RetAccountsHash = New Dictionary(Of String, Account)
            Dim currentGLLink As List(Of String) = Nothing
            Dim currentGLLinkAccount As Account = Nothing
            Dim accountSubStringCache As Dictionary(Of String, List(Of Account)) = Nothing
            Dim activeAccountSubStringCache As Boolean = False
            Dim shouldUseSubStringCache As Boolean = False
            Dim intialAcctListForCompiledCache As List(Of Account) = Nothing
            ' For a full or partial account number without wildcards, candidates come from the
            ' store's substring cache for that text length, looked up by the uppercased text. A
            ' text with no entry there yields no candidates and an empty result. Other operands
            ' scan every account in the store.
            If TypeOf gllinkOperand Is GLFullOrPartAccountNumber AndAlso Not String.IsNullOrEmpty(gllinkOperand.Text) Then
                shouldUseSubStringCache = Not DirectCast(gllinkOperand, GLFullOrPartAccountNumber).HasWildcard
                If shouldUseSubStringCache Then accountSubStringCache = wbMemStore.GetAccountSubstringCache(gllinkOperand.Text.Length)
            End If
            If shouldUseSubStringCache AndAlso Not accountSubStringCache Is Nothing Then
                Dim subStringCacheKey As String = ""
                If Not String.IsNullOrEmpty(gllinkOperand.Text) Then subStringCacheKey = gllinkOperand.Text.ToUpper
                accountSubStringCache.TryGetValue(subStringCacheKey, intialAcctListForCompiledCache)
            Else
                intialAcctListForCompiledCache = wbMemStore.Accounts
            End If

            wbMemStore.LinkAccountsCache.AddEntry(linksAccountsCacheKey, RetAccountsHash)

            If Not intialAcctListForCompiledCache Is Nothing Then
                For Each acc In intialAcctListForCompiledCache
                    'perf
                    If shouldUseSubStringCache Then
                        activeAccountSubStringCache = True
                    Else
                        activeAccountSubStringCache = IsLinkMatch(gllinkOperand, acc.AccountNumber)
                    End If
                    'perf
                    If activeAccountSubStringCache Then
                        ' An empty company matches every company; otherwise the companies must be
                        ' equal ignoring case. Accounts that do not match fall into the empty
                        ' branch and are skipped.
                        If (Len(Company) > 0 AndAlso String.Compare(acc.Company, Company, True) <> 0) Then
                        Else
                            'perf: moved company check before attrib loop
                            If Not IsAttribsFilterMatch(acc, AttributesAndFilters) Then
                                Continue For
                            End If
                            ' Keyed by company plus account key; a second account producing the
                            ' same store key would make Add throw.
                            RetAccountsHash.Add(wbMemStore.GetAccountStoreKey(acc.Company, acc.AccountKey), acc)
                        End If

                    End If
                Next
            End If
        End If


        Return RetAccountsHash
    End Function
    ''' <summary>
    ''' The reporting-tree cache key is just the uppercased path, so paths that differ only in case
    ''' share one entry.
    ''' </summary>
    Private Shared Function GetReportingTreeUnitAccountsCacheKey(treeUnitPath As String) As String
        Dim hashKey As String = treeUnitPath

        If Not String.IsNullOrEmpty(hashKey) Then
            hashKey = hashKey.ToUpper
        End If
        Return hashKey
    End Function

    ''' <summary>
    ''' Returns the accounts in a reporting-tree unit, cached by uppercased path. On a miss the unit
    ''' is resolved from the path once, and every account in the store is tested against it by
    ''' account number and company.
    ''' </summary>
    Friend Shared Function GetReportingTreeUnitAccounts(treeUnitPath As String) As Dictionary(Of String, Account)
        Dim RetAccountsHash As Dictionary(Of String, Account) = Nothing 'wbMemStore.Account subset so far refrenced based on link
        Dim blnTreeMatch As Boolean = False
        Dim tempAcountDict As Dictionary(Of String, Account)
        Dim acc As Account
        Dim tempAcct2Dict As Dictionary(Of String, Account)
        Dim wbMemStore As MemStore = GetWBMemStore()
        Dim hashKey As String = GetReportingTreeUnitAccountsCacheKey(treeUnitPath)
        If Not wbMemStore.ReportingTreeUnitAccountsCache.GetEntry(hashKey, RetAccountsHash) Then
            RetAccountsHash = New Dictionary(Of String, Account)
            Dim currentGLLink As List(Of String) = Nothing
            Dim currentGLLinkAccount As Account = Nothing
            Dim treeUnit As Evdavia.NET.ReportTreeInterfaces.ReportTreeEntity = ReportingTreeUnitMatcher.GetReportTreeUnitByPath(treeUnitPath)
            For Each acc In wbMemStore.Accounts
                If ReportingTreeUnitMatcher.IsAccountMatchForReportingUnit(treeUnit, acc.AccountNumber, acc.Company) Then
                    RetAccountsHash.Add(wbMemStore.GetAccountStoreKey(acc.Company, acc.AccountKey), acc)
                End If
            Next
            wbMemStore.ReportingTreeUnitAccountsCache.AddEntry(hashKey, RetAccountsHash)
        End If

        Return RetAccountsHash
    End Function

    ''' <summary>
    ''' An exact account number, ignoring case, or the "*" wildcard matches at once. Otherwise
    ''' partial numbers and ranges use their own IsMatch, and any other operand type matches
    ''' nothing.
    ''' </summary>
    Private Shared Function IsLinkMatch(ByRef gllinkOperand As GLLinkOperand, ByRef accnr As String) As Boolean
        Dim linkMatch As Boolean = False
        If String.Compare(gllinkOperand.Text, accnr, True) = 0 Or gllinkOperand.Text = WILDCARD_ALL Then
            linkMatch = True
        ElseIf TypeOf gllinkOperand Is GLFullOrPartAccountNumber Then
            linkMatch = DirectCast(gllinkOperand, GLFullOrPartAccountNumber).IsMatch(accnr)
        ElseIf TypeOf gllinkOperand Is GLAccountRange Then
            linkMatch = DirectCast(gllinkOperand, GLAccountRange).IsMatch(accnr)
        End If
        Return linkMatch
    End Function


    ''' <summary>
    ''' Counts calls to balance-drillable functions in a formula. Text inside double quotes is
    ''' dropped but the quote characters are kept, so a name inside a string literal is not counted.
    ''' Then, in upper case, each pass takes the first listed name followed by "(", replaces that
    ''' single occurrence with "(" and counts it, until none remains.
    ''' </summary>
    Friend Shared Function GetFormulaDrillDownToBalanceSupportedGLFunctionCount(formula As String) As Integer
        If String.IsNullOrEmpty(formula) Then
            Return 0
        End If
        Dim blnFound As Boolean = False
        Dim supportedAccFunctionsCount As Integer = 0
        Dim cleanedFormula As String = ""
        Dim isOutsideOfQuotedSection = True
        ' For =FN("FN(")+FN(A1) with FN listed, the cleaned text is =FN("")+FN(A1). The first pass
        ' gives =("")+FN(A1), the second gives =("")+(A1), and the third finds nothing, so the
        ' count is 2.
        For i As Integer = 0 To formula.Length - 1
            If formula(i) = """" Then
                isOutsideOfQuotedSection = Not isOutsideOfQuotedSection
                cleanedFormula &= ChrW(34)
            ElseIf isOutsideOfQuotedSection Then
                cleanedFormula &= formula(i)
            End If
        Next

        Dim upperFormula = cleanedFormula.ToUpper
        blnFound = True
        ' Each pass restarts the name list after one replacement, and every replacement shortens
        ' the text, so the loop always ends.
        While blnFound
            blnFound = False
            For Each GLYearFunction In DrillDownToBalancesFunctions
                If String.IsNullOrEmpty(GLYearFunction) Then
                    Continue For
                End If
                If upperFormula.IndexOf(GLYearFunction.ToUpper & "(") >= 0 Then
                    upperFormula = Replace(upperFormula, GLYearFunction.ToUpper & "(", "(", 1, 1)
                    supportedAccFunctionsCount += 1
                    blnFound = True
                    Exit For
                End If
            Next
        End While

        Return supportedAccFunctionsCount

    End Function

    ''' <summary>
    ''' Same counting as the balance version, using the transactions drill-down function names.
    ''' </summary>
    Friend Shared Function GetFormulaDrillDownToTransactionSupportedGLFunctionCount(formula As String) As Integer
        If String.IsNullOrEmpty(formula) Then
            Return 0
        End If
        Dim blnFound As Boolean = False
        Dim supportedAccFunctionsCount As Integer = 0
        Dim cleanedFormula As String = ""
        Dim isOutsideOfQuotedSection = True
        For i As Integer = 0 To formula.Length - 1
            If formula(i) = """" Then
                isOutsideOfQuotedSection = Not isOutsideOfQuotedSection
                cleanedFormula &= ChrW(34)
            ElseIf isOutsideOfQuotedSection Then
                cleanedFormula &= formula(i)
            End If
        Next

        Dim upperFormula = cleanedFormula.ToUpper
        blnFound = True
        While blnFound
            blnFound = False
            For Each GLTransactionsFunction In DrillDownToTransactionsFunctions
                If String.IsNullOrEmpty(GLTransactionsFunction) Then
                    Continue For
                End If
                If upperFormula.IndexOf(GLTransactionsFunction.ToUpper & "(") >= 0 Then
                    upperFormula = Replace(upperFormula, GLTransactionsFunction.ToUpper & "(", "(", 1, 1)
                    supportedAccFunctionsCount += 1
                    blnFound = True
                    Exit For
                End If
            Next
        End While

        Return supportedAccFunctionsCount

    End Function

    Private Shared mblnCacheFormulaAccountsMode As Boolean
    Private Shared mblnGLCacheFunctionCallMode As Boolean


    ''' <summary>
    ''' Parse caches shared by every derived class; no code in this class removes entries from them.
    ''' </summary>
    Private Shared mshGLYearExpressions As Dictionary(Of String, GLYear.GLYearExpresssion)
    Private Shared mshGLPeriodExpressions As Dictionary(Of String, GLPeriod.GLPeriodExpresssion)
    Private Shared mshGLLinkExpressions As Dictionary(Of String, GLLinkExpression)
    ''' <summary>
    ''' Parsed CSV lists keyed by the exact input text; the stored list object is the one later
    ''' calls return.
    ''' </summary>
    Private Shared mshCSVAsListOfValues As Dictionary(Of String, List(Of String))


    ''' <summary>
    ''' Splits comma-separated text in which a doubled comma stands for a literal comma. Results are
    ''' cached per input text and the same list object is returned on later calls, so callers should
    ''' not change it. An empty input returns a single empty value and is not cached.
    ''' </summary>
    Protected Shared Function GetCSVStringAsListOfValues(ByVal csvString As String) As List(Of String)
        Dim PosList As List(Of Integer)
        Dim posListEmptyValues As List(Of Integer)
        Dim currPos As Integer
        Dim ListValues As List(Of String) = Nothing

        If mshCSVAsListOfValues Is Nothing Then
            mshCSVAsListOfValues = New Dictionary(Of String, List(Of String))
        End If

        If mshCSVAsListOfValues.TryGetValue(csvString, ListValues) Then
            Return ListValues
        End If

        posListEmptyValues = New List(Of Integer)
        PosList = New List(Of Integer)
        currPos = 0
        ListValues = New List(Of String)
        If String.IsNullOrEmpty(csvString) Then
            ListValues.Add("")
            Return ListValues
        End If
        Dim csvStringLen As Integer = csvString.Length
        ' Doubled-comma pairs are located first so their commas can be taken out of the separator
        ' list.
        posListEmptyValues = GetSubStringPositions(",,", csvString)
        PosList = GetSubStringPositions(",", csvString)

        Dim foundSeparatorToRemove As Boolean
        ' Removes every separator that lies inside a doubled pair, restarting the scan after each
        ' removal because RemoveAt shifts the indexes. For "A,,B,C" the pair is at 1 and the
        ' commas are at 1, 2 and 4, so only 4 remains a separator.
        Do
            foundSeparatorToRemove = False
            For i As Integer = 0 To PosList.Count - 1
                For j As Integer = 0 To posListEmptyValues.Count - 1
                    If PosList.Item(i) >= posListEmptyValues.Item(j) AndAlso PosList.Item(i) <= posListEmptyValues.Item(j) + ",,".Length - 1 Then
                        PosList.RemoveAt(i)
                        foundSeparatorToRemove = True
                        Exit For 'breaks of inner for loop since the pos list collection has changed by removing an item
                    End If
                Next
                If foundSeparatorToRemove Then Exit For 'breaks out of the outer for loop
            Next
        Loop While foundSeparatorToRemove 'continue from the beginning of the outer for loop

        Dim newString As String = ""
        ' With no real separator the whole text is one value, with doubled commas turned back into
        ' single ones.
        If PosList.Count = 0 Then
            newString = csvString.Replace(",,", ",")
            ListValues.Add(newString)
        Else
            Dim currPosInCSV As Integer = 0

            ' Cuts the text at each remaining separator and adds the tail after the last one.
            ' Continuing "A,,B,C": the piece before 4 is "A,,B", unescaped to "A,B", and the tail
            ' is "C". A separator at 0 gives an empty first value, and one at the very end gives
            ' an empty last value.
            For i As Integer = 0 To PosList.Count - 1
                If PosList.Item(i) = 0 Then
                    newString = ""
                    currPosInCSV = ",".Length
                Else
                    newString = csvString.Substring(currPosInCSV, PosList.Item(i) - currPosInCSV)
                    currPosInCSV = PosList.Item(i) + ",".Length
                End If
                newString = newString.Replace(",,", ",")
                ListValues.Add(newString)
                If i = PosList.Count - 1 Then
                    If PosList.Item(i) = csvStringLen - ",".Length Then
                        newString = ""
                    Else
                        newString = csvString.Substring(PosList.Item(i) + ",".Length)
                    End If
                    newString = newString.Replace(",,", ",")
                    ListValues.Add(newString)
                End If
            Next
        End If

        ' With more than one value, empty values are dropped, so ",A" yields just A. If all values
        ' are empty, one empty value is kept so the list is never empty.
        If ListValues.Count > 1 Then
            Dim lstNonEmpty As New List(Of String)
            For Each value As String In ListValues
                If Not String.IsNullOrEmpty(value) Then
                    lstNonEmpty.Add(value)
                End If
            Next
            ListValues = lstNonEmpty
            If ListValues.Count = 0 Then
                ListValues.Add("")
            End If
        End If
        mshCSVAsListOfValues.Add(csvString, ListValues)

        Return ListValues
    End Function

    ''' <summary>
    ''' A null unit returns an empty array; otherwise the matcher's rows for the given table and
    ''' columns are returned as an array.
    ''' </summary>
    Protected Shared Function GetReportDBTableRowsMatchingDimensionalReportingTreeUnit(reportTreeUnit As Evdavia.NET.ReportTreeInterfaces.ReportTreeEntity,
                                                                                       tableName As String,
                                                                                       companyColumn As String,
                                                                                       dimensionKeyColumn As String,
                                                                                       dimensionValueColumn As String) As Integer()
        If reportTreeUnit Is Nothing Then
            Return {}
        End If
        Return ReportingTreeUnitMatcher.GetReportDBTableRowsMatchingDimensionalReportingTreeReportingUnit(reportTreeUnit, tableName, companyColumn, dimensionKeyColumn, dimensionValueColumn).ToArray
    End Function

    ''' <summary>
    ''' A null, empty or whitespace path returns an empty array without consulting the matcher;
    ''' otherwise the matcher resolves the path and returns the matching rows.
    ''' </summary>
    Protected Shared Function GetReportDBTableRowsMatchingDimensionalReportingTreeUnitPath(reportTreeUnitPath As String,
                                                                                       tableName As String,
                                                                                       companyColumn As String,
                                                                                       dimensionKeyColumn As String,
                                                                                       dimensionValueColumn As String) As Integer()
        If String.IsNullOrWhiteSpace(reportTreeUnitPath) Then
            Return {}
        End If

        Return ReportingTreeUnitMatcher.GetReportDBTableRowsMatchingDimensionalReportingTreeReportingUnitPath(reportTreeUnitPath, tableName, companyColumn, dimensionKeyColumn, dimensionValueColumn).ToArray

    End Function

End Class
