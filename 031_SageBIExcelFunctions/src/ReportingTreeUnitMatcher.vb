Imports Evdavia.NET.ReportTreeInterfaces
Imports System.Text
Imports Sage.BI.Data.MemoryDB

''' <summary>
''' Working with the Evdavia API seems to be quite process intensive at times. 
''' Additionally, patching back into ODBC tables using path names, as with Account Sets, has turned out to
''' be hard on resources. This class for now precompiles a list of all unit path names since they won't
''' change that often, they are easier to deal with at runtime, as least on modest datasets, Enterprise Tree
''' adoption should increase as customers gradually move to fully relational databases, since they allow more ease
''' of modification of trees without full Excel resync of data. With this in mind, we want to use relational lookups
''' as much as possible, which is where this code comes in handy.
''' </summary>
''' <remarks></remarks>
Friend Class ReportingTreeUnitMatcher

    ''' <summary>
    ''' Maps an upper-cased tree name to a second map, from an upper-cased unit path (without the
    ''' root) to every unit with that path. The entries live until ClearCaches runs, so changes to a
    ''' tree in its store are not seen before then.
    ''' </summary>
    Private Shared mdictTreesWithPaths As New System.Collections.Generic.Dictionary(Of String, System.Collections.Generic.Dictionary(Of String, System.Collections.Generic.List(Of Evdavia.NET.ReportTreeInterfaces.ReportTreeEntity)))

    ''' <summary>
    ''' renders a report tree unit path into something suitable for path matching, ie WrapPath("Test1>Test2") = "Test1>Test2\"
    ''' why is this needed? because its a potential error to miss the slash at the end, 
    ''' so rather than add it to touch points around the code we protect the code by wrapping 
    ''' everything through this function.
    ''' </summary>
    ''' <param name="path"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function WrapPath(ByVal path As String) As String
        ' A null or empty path comes back unchanged, so the result can still be empty and carries
        ' no slash.
        WrapPath = path
        If String.IsNullOrEmpty(path) = False Then
            ' Add a end slash if one is not present (this is to make string comparisons accurate)
            WrapPath = path
            If WrapPath.EndsWith("\") = False Then
                WrapPath &= "\"
            End If
        End If
    End Function

    ''' <summary>
    ''' Both caches are cleared together because mdictUnitByPathCache holds units taken from the
    ''' trees in mdictTreesWithPaths. Clearing only one would keep serving units from a tree that
    ''' has been dropped. After this, the next lookup reloads from the tree store.
    ''' </summary>
    Friend Shared Sub ClearCaches()
        If mdictTreesWithPaths IsNot Nothing Then
            mdictTreesWithPaths.Clear()
        End If
        If mdictUnitByPathCache IsNot Nothing Then
            mdictUnitByPathCache.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Throws if the store has no tree of that name. The key is upper-cased, so tree names are
    ''' case-insensitive. If an entry for the name already exists, the tree fetched here is thrown
    ''' away and the cached map is kept.
    ''' </summary>
    Private Shared Sub LoadReportingTree(ByVal treeName As String)
        Dim rtm As Evdavia.NET.ReportTreeInterfaces.ReportTreeManager = GetReportingTreeManager()
        If rtm.DoesTreeExist(treeName) = False Then
            Throw New Exception(StringResourceTable.GetStringByResourceID("ERR_REPORT_TREE_NOTFOUND_DOESNT_EXIST", {treeName}))
        End If
        Dim rpu As ReportTreeEntity = rtm.GetExistingReportingTree(treeName)
        Dim upperName As String = treeName.ToUpper()
        If mdictTreesWithPaths.ContainsKey(upperName) = False Then
            mdictTreesWithPaths.Add(upperName, BuildReportTreeUnitPathDictionary(rpu))
        End If
    End Sub

    ''' <summary>
    ''' Builds one key per unit: the names from the topmost ancestor down to the unit, joined by
    ''' "&gt;" and upper-cased, with the first name dropped. For example, Tree &gt; Test 1 &gt;
    ''' Income gives "TEST 1&gt;INCOME". The root itself gets the empty key "".
    ''' </summary>
    Private Shared Function BuildReportTreeUnitPathDictionary(ByVal rootUnit As Evdavia.NET.ReportTreeInterfaces.ReportTreeEntity) As Dictionary(Of String, List(Of Evdavia.NET.ReportTreeInterfaces.ReportTreeEntity))
        Dim sb As New StringBuilder
        Dim pieces As New List(Of String)
        Dim nullPath As String = ""
        Dim path As String = nullPath
        Dim ret As New Dictionary(Of String, List(Of ReportTreeEntity))
        Dim units As List(Of ReportTreeEntity) = GetAllReportingTreeEntities(rootUnit)
        For Each u As ReportTreeEntity In units
            pieces.Clear()
            pieces.Add(u.Name)
            Dim p As IEntityObject = u.Parent
            While p IsNot Nothing
                pieces.Add(p.Name)
                p = p.Parent
            End While
            ' Names were collected from the leaf upward, so the list is reversed to put the
            ' topmost ancestor first.
            pieces.Reverse()
            'remove the root unit from the path
            pieces.RemoveAt(0)
            path = String.Join(">", pieces.ToArray())
            ' Only the root produces an empty path, and it is stored under "" as is.
            If String.IsNullOrEmpty(path) = False Then
                path = path.ToUpper()
            End If
            If ret.ContainsKey(path) Then
                'multiple units can have the same name in some implementations of enterprise trees, so 
                'this is handled via maintaining lists of matching entities instead.
                ret(path).Add(u)
            Else
                ret.Add(path, New ReportTreeEntity() {u}.ToList())
            End If
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Depth-first, parent before children. The starting unit is always the first item. A unit
    ''' whose Children is Nothing is treated as a leaf. Each tree level adds one level of recursion.
    ''' </summary>
    Private Shared Function GetAllReportingTreeEntities(ByVal startingFrom As Evdavia.NET.ReportTreeInterfaces.ReportTreeEntity) As List(Of Evdavia.NET.ReportTreeInterfaces.ReportTreeEntity)
        GetAllReportingTreeEntities = New List(Of ReportTreeEntity)
        GetAllReportingTreeEntities.Add(startingFrom)
        If startingFrom.Children IsNot Nothing Then
            For Each r As ReportTreeEntity In startingFrom.Children
                GetAllReportingTreeEntities.AddRange(GetAllReportingTreeEntities(CType(r, ReportTreeEntity)))
            Next
        End If
    End Function

    ''' <summary>
    ''' Given a unit and a set of accounts, returns the list of accounts which match that unit
    ''' </summary>
    ''' <param name="unit"></param>
    ''' <param name="accounts"></param>
    ''' <returns></returns>
    ''' <remarks>This method has been optimized for speed in that it assumes all accounts passed in should be checked for 
    ''' the company code of this unit (if there is one specified).  Otherwise we'd get an inaccurate result... for example 
    ''' one account could match against 10 GL accounts in 5 companies and we need to only return the single company specified
    ''' by the account passed in.</remarks>
    Friend Shared Function GetAccountsMatchingReportingUnit(ByVal unit As Evdavia.NET.ReportTreeInterfaces.ReportTreeEntity, ByVal accounts As List(Of Account)) As List(Of Account)
        ' Returns an empty list when the unit itself has no match rule, even if its descendants
        ' have rules.
        GetAccountsMatchingReportingUnit = New List(Of Account)
        Dim units As List(Of Evdavia.NET.ReportTreeInterfaces.ReportTreeEntity) = GetAllReportingTreeEntities(unit)
        Dim isAccountMatch As Boolean = False
        Dim db As Global.Sage.BI.Data.MemoryDB.Database = FinancialReportingBase.ReportDB
        If unit.MatchRule Is Nothing Then
            Return GetAccountsMatchingReportingUnit
        End If
        Dim rule As String = unit.MatchRule.MatchRuleString
        Dim reportingUnitCompanyCode As String = unit.CompanyCode
        Dim ms As MemStore = ThisAddIn.CurrentWBMemStore
        For Each acc As Account In accounts
            ' Reset for each account. A unit without a rule never sets a match, because any true
            ' result leaves the inner loop at once.
            isAccountMatch = False
            For Each u As Evdavia.NET.ReportTreeInterfaces.ReportTreeEntity In units
                If u.MatchRule IsNot Nothing Then
                    isAccountMatch = u.MatchRule.IsMatch(acc.AccountNumber)
                End If
                ' The company check runs only when both the account and the unit carry a company.
                ' An account with no company matches on the rule alone. "@ANY" on the unit accepts
                ' every company, and all comparisons ignore case.
                If isAccountMatch AndAlso acc.Company IsNot Nothing AndAlso _
                    String.IsNullOrEmpty(u.CompanyCode) = False AndAlso _
                        String.IsNullOrEmpty(acc.Company) = False Then
                    'check company code
                    If String.Compare(u.CompanyCode, "@ANY", True) <> 0 AndAlso _
                        String.Compare(acc.Company, u.CompanyCode, True) <> 0 Then
                        isAccountMatch = False
                    End If
                End If
                If isAccountMatch Then
                    GetAccountsMatchingReportingUnit.Add(acc)
                    ' Leaving at the first matching unit adds each account at most once, and in
                    ' input order.
                    Exit For
                End If
            Next
        Next
    End Function

    ''' <summary>
    ''' Given a reporting unit and a dimensional table in the report DB, get all
    ''' rows in the table that can be matched to the reporting unit in some form.
    ''' </summary>
    ''' <param name="reportTreeUnitPath">Full path to the reporting tree entity.  For example: TestTree>Test 1>Accounts>Income</param>
    ''' <param name="tableName">The table to search.</param>
    ''' <param name="companyColumn">The table's column storing company codes, if any.</param>
    ''' <param name="keyColumn">The column storing account numbers.</param>
    ''' <param name="valueColumn">The column storing values.</param>
    ''' <returns>All row IDs of the dimensional table that can be matchd to this reporting unit.</returns>
    ''' <remarks></remarks>
    Friend Shared Function GetReportDBTableRowsMatchingDimensionalReportingTreeReportingUnitPath(ByVal reportTreeUnitPath As String, _
                                                                                                 ByVal tableName As String, _
                                                                                                 ByVal companyColumn As String, _
                                                                                                 ByVal keyColumn As String, _
                                                                                                 ByVal valueColumn As String) As Integer()
        ' Resolves the path through the cached lookup, so it raises the same path and tree errors
        ' as GetReportTreeUnitByPath.
        Return GetReportDBTableRowsMatchingDimensionalReportingTreeReportingUnit(GetReportTreeUnitByPath(reportTreeUnitPath), _
                                                                                 tableName, companyColumn, _
                                                                                 keyColumn, valueColumn)
    End Function

    ''' <summary>
    ''' Given a reporting unit and a dimensional table in the report DB, get all
    ''' rows in the table that can be matched to the reporting unit in some form.
    ''' </summary>
    ''' <param name="unit">The reporting unit.</param>
    ''' <param name="tableName">The table to search.</param>
    ''' <param name="companyColumn">The table's column storing company codes, if any.</param>
    ''' <param name="keyColumn">The column storing account numbers.</param>
    ''' <param name="valueColumn">The column storing values.</param>
    ''' <returns>All row IDs of the dimensional table that can be matchd to this reporting unit.</returns>
    ''' <remarks></remarks>
    Friend Shared Function GetReportDBTableRowsMatchingDimensionalReportingTreeReportingUnit(ByVal unit As Evdavia.NET.ReportTreeInterfaces.ReportTreeEntity, _
                                                                                             ByVal tableName As String, _
                                                                                             ByVal companyColumn As String, _
                                                                                             ByVal keyColumn As String, _
                                                                                             ByVal valueColumn As String) As Integer()
        Dim db As Global.Sage.BI.Data.MemoryDB.Database = FinancialReportingBase.ReportDB
        Dim units As List(Of Evdavia.NET.ReportTreeInterfaces.ReportTreeEntity) = GetAllReportingTreeEntities(unit)
        Dim rowNums As New System.Collections.Generic.List(Of Integer)
        Dim whereCriteria As New List(Of String)
        Dim columnsToSelect As New List(Of String)
        Dim t As ITable = db.GetTable(tableName)
        ' The criteria built below line up with these columns by position. keyColumn is filtered
        ' by the column name on the left of "=", valueColumn by the CSV values on the right, and
        ' companyColumn by the company code.
        whereCriteria.Add(keyColumn)
        whereCriteria.Add(valueColumn)
        columnsToSelect.Add(keyColumn)
        columnsToSelect.Add(valueColumn)
        columnsToSelect.Add(companyColumn)
        For Each rtu As Evdavia.NET.ReportTreeInterfaces.ReportTreeEntity In units
            If rtu.MatchRule Is Nothing = False AndAlso _
                String.IsNullOrEmpty(rtu.MatchRule.MatchRuleString) = False Then
                Dim matchString As String = rtu.MatchRule.MatchRuleString
                ' A match rule string holds rules separated by ";", each shaped like Dept=10,20.
                ' Empty entries from doubled or trailing ";" are skipped below.
                Dim rules As String() = matchString.Split(New String() {";"}, System.StringSplitOptions.None)
                If rules Is Nothing Then
                    Continue For
                End If
                For Each rule As String In rules
                    If String.IsNullOrEmpty(rule) Then
                        Continue For
                    End If
                    If rule.Contains("=") = False Then
                        Continue For
                    End If
                    Dim queryColumns As New List(Of String)
                    Dim criteria As New List(Of Object())
                    Dim pieces As String() = rule.Split(New String() {"="}, System.StringSplitOptions.None)
                    If pieces IsNot Nothing Then
                        ' A rule with more than one "=" splits into more than two pieces and is
                        ' skipped.
                        If pieces.Length = 2 Then
                            Dim columnName As String = pieces(0)
                            Dim values As String = pieces(1)
                            Dim valuesArray As Object() = StringUtilities.GetCSVStringAsObjectArray(values)
                            criteria.Add(New Object() {columnName})
                            criteria.Add(valuesArray)
                            queryColumns = whereCriteria
                            'add company code to match criteria
                            If criteria.Count <> 0 AndAlso queryColumns.Count <> 0 Then 'avoid empty input
                                ' The company criterion is added only for a real code. When it is,
                                ' the query switches to the three-column list so that the three
                                ' criteria arrays still line up. With no code or "@ANY", rows from
                                ' any company match.
                                If String.IsNullOrEmpty(rtu.CompanyCode) = False _
                                    AndAlso String.Compare(rtu.CompanyCode, "@ANY", True) <> 0 Then
                                    criteria.Add(New Object() {rtu.CompanyCode})
                                    queryColumns = columnsToSelect
                                End If
                                'run the query on this rule and add any rows found to the
                                'list of all matching rows
                                rowNums.AddRange(t.FilterAndGetRowNumbersList(queryColumns.ToArray(), _
                                                                              criteria.ToArray()))
                            End If
                        End If
                    End If
                Next
            End If
        Next
        ' The same row can be found through several units or several rules, so duplicates are
        ' removed.
        Return rowNums.Distinct().ToArray()
    End Function

    ''' <summary>
    ''' Applies the same rule and company checks as GetAccountsMatchingReportingUnit to a single
    ''' account. True when the unit or any descendant matches. Unlike the list version, a unit with
    ''' no rule of its own can still match through its descendants.
    ''' </summary>
    Friend Shared Function IsAccountMatchForReportingUnit(ByVal unit As Evdavia.NET.ReportTreeInterfaces.ReportTreeEntity, _
                                                                ByVal accountNumber As String, _
                                                                ByVal companyCode As String) As Boolean
        Dim units As List(Of Evdavia.NET.ReportTreeInterfaces.ReportTreeEntity) = GetAllReportingTreeEntities(unit)
        Dim isAccountMatch As Boolean = False
        For Each u As Evdavia.NET.ReportTreeInterfaces.ReportTreeEntity In units
            If u.MatchRule IsNot Nothing Then
                isAccountMatch = u.MatchRule.IsMatch(accountNumber)
            End If
            If isAccountMatch AndAlso companyCode IsNot Nothing AndAlso _
                String.IsNullOrEmpty(u.CompanyCode) = False AndAlso _
                    String.IsNullOrEmpty(companyCode) = False Then
                'check company code
                If String.Compare(u.CompanyCode, "@ANY", True) <> 0 AndAlso _
                    String.Compare(companyCode, u.CompanyCode, True) <> 0 Then
                    isAccountMatch = False
                End If
            End If
            If isAccountMatch Then
                Exit For
            End If
        Next
        Return isAccountMatch
    End Function

    Friend Shared Function IsAccountMatchForReportingUnitPath(ByVal fullUnitPath As String, _
                                                                ByVal accountNumber As String, _
                                                                ByVal companyCode As String) As Boolean
        Dim unit As ReportTreeEntity = GetReportTreeUnitByPath(fullUnitPath)
        If unit Is Nothing Then
            Throw New Exception(StringResourceTable.GetStringByResourceID("ERR_REPORT_TREEUNITPATH_INVALID_PATH", {fullUnitPath}))
        End If
        Return IsAccountMatchForReportingUnit(unit, accountNumber, companyCode)
    End Function

    ''' <summary>
    ''' Uses the trees path from the workbook info when one is set. Otherwise trees are read from
    ''' the current workbook. A new manager is created on every call.
    ''' </summary>
    Private Shared Function GetReportingTreeManager() As Evdavia.NET.ReportTreeInterfaces.ReportTreeManager
        Dim treeStorePath As String = GetReportingTreesPath()
        If String.IsNullOrEmpty(treeStorePath) = False Then
            Return New Evdavia.NET.ReportTreeInterfaces.ReportTreeManager(treeStorePath)
        Else
            Return New Evdavia.NET.ReportTreeInterfaces.ReportTreeManager(ThisAddIn.CurrentWorkbook)
        End If
    End Function

    Private Shared Function GetReportingTreesPath() As String
        Dim wkbk As Object = ThisAddIn.CurrentWorkbook
        Dim info As New ExcelFunctionsWorkbookInfo(wkbk)
        Return info.ReportingTreesPath
    End Function

    Private Shared Function GetReportTreeUnitPathDictionary(ByVal reportTreeName As String) As System.Collections.Generic.Dictionary(Of String, System.Collections.Generic.List(Of Evdavia.NET.ReportTreeInterfaces.ReportTreeEntity))
        Dim ret As Dictionary(Of String, List(Of ReportTreeEntity)) = Nothing
        If String.IsNullOrEmpty(reportTreeName) Then
            Throw New Exception(StringResourceTable.GetStringByResourceID("ERR_REPORT_TREE_NOTFOUND_NAMEBLANK"))
        End If
        Dim upperName As String = reportTreeName.ToUpper()
        ' The second lookup guards against the load finishing without adding an entry for this
        ' name.
        If mdictTreesWithPaths.TryGetValue(upperName, ret) = False Then
            LoadReportingTree(reportTreeName)
            If mdictTreesWithPaths.TryGetValue(upperName, ret) = False Then
                Throw New Exception(StringResourceTable.GetStringByResourceID("ERR_REPORT_TREE_COULDNT_FIND_UNITPATHS", {reportTreeName}))
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Keyed by the path exactly as the caller passed it, so "Tree&gt;A" and "TREE&gt;a" are cached
    ''' separately even though both resolve to the same unit.
    ''' </summary>
    Private Shared mdictUnitByPathCache As New Dictionary(Of String, ReportTreeEntity)

    ''' <summary>
    ''' Caching is handled automatically inside this object.
    ''' </summary>
    ''' <param name="treeUnitPath"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetReportTreeUnitByPath(ByVal treeUnitPath As String) As Evdavia.NET.ReportTreeInterfaces.ReportTreeEntity
        If String.IsNullOrEmpty(treeUnitPath) Then
            Return Nothing
        ElseIf treeUnitPath.Trim = String.Empty Then
            Return Nothing
        Else
            Dim rpuMatch As Evdavia.NET.ReportTreeInterfaces.ReportTreeEntity = Nothing
            If mdictUnitByPathCache.TryGetValue(treeUnitPath, rpuMatch) Then
                Return rpuMatch
            Else
                'parse reportTreeUnitPath into tree and path
                Dim upd As System.Collections.Generic.Dictionary(Of String, System.Collections.Generic.List(Of Evdavia.NET.ReportTreeInterfaces.ReportTreeEntity))
                Dim s() As String
                Dim reportTreeName As String
                Dim matchingUnits As List(Of Evdavia.NET.ReportTreeInterfaces.ReportTreeEntity) = Nothing
                Dim path As String
                ' "Tree>Test 1>Income" splits into the tree name "Tree" and the unit path "Test
                ' 1>Income". A path with no ">" is rejected. "Tree>" leaves an empty unit path,
                ' which finds the root under its "" key.
                s = treeUnitPath.Split(New String() {">"}, System.StringSplitOptions.None)
                If s.Count <= 1 Then
                    Throw New Exception(StringResourceTable.GetStringByResourceID("ERR_REPORT_TREEUNITPATH_INVALID_PATH", {treeUnitPath}))
                End If
                reportTreeName = s(0)
                path = String.Join(">", s, 1, s.Length - 1)
                If String.IsNullOrEmpty(reportTreeName) Then
                    Throw New Exception(StringResourceTable.GetStringByResourceID("ERR_REPORT_TREEUNITPATH_REPORTTREENAMEBLANK"))
                End If

                ' Upper-casing matches the keys built in BuildReportTreeUnitPathDictionary, so
                ' unit paths are case-insensitive.
                Dim upperTreeUnitName As String = path.ToUpper
                ' the server side pivot function is case unsensitive
                ' therefore the path is always converted to UP
                upd = GetReportTreeUnitPathDictionary(reportTreeName)
                If upd.TryGetValue(upperTreeUnitName, matchingUnits) = False Then
                    Throw New Exception(StringResourceTable.GetStringByResourceID("ERR_REPORT_TREEUNITPATH_DOESNT_EXIST", {path}))
                End If
                If matchingUnits Is Nothing Then
                    'error, we should always get a list back
                    Throw New Exception(StringResourceTable.GetStringByResourceID("ERR_REPORT_TREEUNITPATH_NULLUNITS_FOUND"))
                ElseIf matchingUnits.Count = 0 Then
                    Throw New Exception(StringResourceTable.GetStringByResourceID("ERR_REPORT_TREEUNITPATH_ZEROUNITS_FOUND"))
                End If
                'one unit will always show up
                rpuMatch = matchingUnits(0)
                ' Only successful lookups are cached. Every error above is thrown before this
                ' line, so a failing path is looked up again on the next call.
                mdictUnitByPathCache.Add(treeUnitPath, rpuMatch)
                Return rpuMatch
            End If
        End If
    End Function

End Class
