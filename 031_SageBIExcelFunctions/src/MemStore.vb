Imports Sage.BI.ExcelFunctions.Sage.BI.ExcelFunctions.Configuration
Imports Sage.BI.Diagnostics
Imports System.Text
Imports Sage.BI.Data.MemoryDB
Imports Microsoft.Office.Interop.Excel
Imports ExcelDna.Integration
Imports System.Xml

''' <summary>
''' Holds one configuration's workbook data in a memory database, plus account, company,
''' settings and fiscal-period lookups and report caches. Loading happens at most once per
''' instance.
''' </summary>
Friend Class MemStore

    ' core data holders
    Private mlstCompanies As New List(Of String)
    Private mdictAccounts As New Dictionary(Of String, Account)
    Private mlstAccounts As New List(Of Account)

    Private mobjLinkAccountsCache As New GLLinkAccountsCache
    Private mobjReportingTreeUnitAccountsCache As New ReportingTreeUnitAccountsCache
    Private mobjGLLinkAndReportingTreeUnitAccountsCache As New GLLinkAndReportingTreeUnitAccountsCache


    Private mobjAccSubLenCache As New AccountsSubstringCache()

    Private mdictFiscalPeriodInfo As New Dictionary(Of String, FiscalPeriod)

    Private mlstDrillToAccountBalanceLevelResultSets As New List(Of IResultSet)

    Private mdictFinancialSettings As New Dictionary(Of String, FinancialSettings)
    Private mlstFinancialSettings As New List(Of FinancialSettings)

    Private mlstAccountAttribNames As New List(Of String)

    Private mobjKeyBuilder As New StringBuilder

    'the new report memory db
    Private mobjReportDB As Database

    Private mstrID As String
    Public ReadOnly Property ID() As String
        Get
            Return mstrID
        End Get
    End Property

    Private mblnLoaded As Boolean
    Private mblnLoadFailed As Boolean
    Private mstrLoadFailedErrorMessage As String

    Private mobjRDAConfig As RDAConfiguration

    Public Const KEY_DELIMITER As String = "^"

    '+BISDK-318
    Private mobjReportingTreeConfigInstance As IReportingTreeConfiguration
    '-BISDK-318

#Region "Constructor"
    ''' <summary>
    ''' Reads ExcelDnaUtil.Application, so this must run where Excel-DNA can reach the Excel
    ''' application. config may be Nothing and is resolved later from the calling worksheet
    ''' function.
    ''' </summary>
    Sub New(ByVal id As String, ByVal config As RDAConfiguration)
        mstrID = id
        mobjRDAConfig = config
        mobjExcelMemInfo = New ExcelMemInfo(CType(ExcelDnaUtil.Application, Microsoft.Office.Interop.Excel.Application))

        ' The memory info lets the database raise AboveThresholdWarning, which is handled by
        ' Database_AboveThresholdWarningEventHandler.
        Me.mobjReportDB = New Database(CType(mobjExcelMemInfo, IMemoryInfo))
        AddHandler mobjReportDB.AboveThresholdWarning, AddressOf Database_AboveThresholdWarningEventHandler

        '+BISDK-318
        mobjReportingTreeConfigInstance = Nothing
        '-BISDK-318
    End Sub

    Sub New(ByVal id As String, ByVal config As RDAConfiguration, _
            ByVal reportingTreeConfigInstance As IReportingTreeConfiguration)
        mstrID = id
        mobjRDAConfig = config
        mobjExcelMemInfo = New ExcelMemInfo(CType(ExcelDnaUtil.Application, Microsoft.Office.Interop.Excel.Application))

        Me.mobjReportDB = New Database(CType(mobjExcelMemInfo, IMemoryInfo))
        AddHandler mobjReportDB.AboveThresholdWarning, AddressOf Database_AboveThresholdWarningEventHandler

        '+BISDK-318
        mobjReportingTreeConfigInstance = reportingTreeConfigInstance
        '-BISDK-318
    End Sub
#End Region

#Region "Load Events"

    Friend Event LoadStart()
    ''' <summary>
    ''' percentage runs from 0 to 100. status names the table or domain object about to load,
    ''' and is "" with the final 100.
    ''' </summary>
    Friend Event LoadProgress(ByVal percentage As Integer, ByVal status As String)
    Friend Event LoadComplete()
    'BISDK-416
    Friend Event LoadError(ByVal ex As Exception, ByRef cancelExceptionBubble As Boolean)
    Friend Event LoadWarning(warning As String)
#End Region

#Region "Accessors"

    Public ReadOnly Property Config() As RDAConfiguration
        Get
            Return mobjRDAConfig
        End Get
    End Property

    Public ReadOnly Property Companies() As List(Of String)
        Get
            Return mlstCompanies
        End Get
    End Property

    Public ReadOnly Property Settings() As List(Of FinancialSettings)
        Get
            Return mlstFinancialSettings
        End Get
    End Property

    Public ReadOnly Property FiscalPeriods() As Dictionary(Of String, FiscalPeriod)
        Get
            Return mdictFiscalPeriodInfo
        End Get
    End Property

    Friend ReadOnly Property Accounts() As List(Of Account)
        Get
            ' Built from mdictAccounts on the first read while the list is empty, then
            ' returned unchanged. It is ordered by AccountNumber using the default string
            ' comparer.
            If mlstAccounts.Count = 0 Then
                For Each objacc As Account In Me.mdictAccounts.Values
                    mlstAccounts.Add(objacc)
                Next
                mlstAccounts = (From itm In mlstAccounts Order By itm.AccountNumber).ToList
            End If
            Return mlstAccounts
        End Get
    End Property

    Friend ReadOnly Property LinkAccountsCache() As GLLinkAccountsCache
        Get
            Return mobjLinkAccountsCache
        End Get
    End Property

    Friend ReadOnly Property ReportingTreeUnitAccountsCache() As ReportingTreeUnitAccountsCache
        Get
            Return mobjReportingTreeUnitAccountsCache
        End Get
    End Property

    Friend ReadOnly Property GLLinkAndReportingTreeUnitAccountsCache() As GLLinkAndReportingTreeUnitAccountsCache
        Get
            Return mobjGLLinkAndReportingTreeUnitAccountsCache
        End Get
    End Property

    Public Property Loaded() As Boolean
        Get
            Return mblnLoaded
        End Get
        Set(ByVal value As Boolean)
            mblnLoaded = value
        End Set
    End Property

    Public ReadOnly Property LoadFailed() As Boolean
        Get
            Return mblnLoadFailed
        End Get
    End Property

    Public ReadOnly Property LoadFailedErrorMessage() As String
        Get
            Return mstrLoadFailedErrorMessage
        End Get
    End Property


    ''' <summary>
    ''' Only removes the references held in the list.
    ''' </summary>
    Public Sub ClearDrillToAccountBalanceLevelResultSets()
        'remember the memory handler aw-resultset classes will dispose en-cache rtu load data results...
        'in the GLDynamicDrillTo Resultset handler for GL Account balance level RPTU codes drilled down
        Me.mlstDrillToAccountBalanceLevelResultSets.Clear()
    End Sub


    'Asset newly constructed result sets for GL Account balance level RPTU codes drilled down, which can be
    'unloaded when later the cache is unloaded later.
    Public Sub AddDrillToAccountBalanceLevelResultSet(ByVal drillResultSet As IResultSet)
        Me.mlstDrillToAccountBalanceLevelResultSets.Add(drillResultSet)
    End Sub

    ''' <summary>
    ''' Returns a copy, so changes made to the store afterwards do not affect the returned
    ''' array.
    ''' </summary>
    Public Function GetDrillToAccountBalanceLevelResultSets() As IResultSet()
        Return Me.mlstDrillToAccountBalanceLevelResultSets.ToArray()
    End Function

    Friend Function GetCurrentYear(ByVal companyCode As String) As String
        Dim strKey As String
        Dim objSettings As FinancialSettings


        strKey = GetFinancialSettingsStoreKey(companyCode)
        objSettings = Nothing
        ' The store key is upper-cased, so the company code matches regardless of case. A
        ' company without settings throws.
        If mdictFinancialSettings.TryGetValue(strKey, objSettings) = True Then
            Return objSettings.CurrentYear
        Else
            Throw New Exception(StringResourceTable.GetStringByResourceID("ERR_NO_CURRENT_YEAR_FOUND_FOR_COMPANY", companyCode))
        End If
    End Function

    Friend Function GetCompanyName(ByVal companyCode As String) As String
        Dim strKey As String
        Dim objSettings As FinancialSettings

        strKey = GetFinancialSettingsStoreKey(companyCode)
        objSettings = Nothing

        ' An empty code never throws. It returns every company name joined with commas, in
        ' dictionary order.
        If String.IsNullOrEmpty(companyCode) Then
            Dim lstCompanyNames As New List(Of String)
            For Each objItem As FinancialSettings In Me.mdictFinancialSettings.Values
                lstCompanyNames.Add(objItem.CompanyName)
            Next
            Return String.Join(",", lstCompanyNames.ToArray())
        End If

        If mdictFinancialSettings.TryGetValue(strKey, objSettings) = True Then
            Return objSettings.CompanyName
        Else
            Throw New Exception(StringResourceTable.GetStringByResourceID("ERR_NO_COMPANYNAME_FOUND_FOR_COMPANY", companyCode))
        End If
    End Function

    Friend Function GetCurrentPeriod(ByVal companyCode As String) As String
        Dim strKey As String
        Dim objSettings As FinancialSettings


        strKey = GetFinancialSettingsStoreKey(companyCode)
        objSettings = Nothing
        If mdictFinancialSettings.TryGetValue(strKey, objSettings) = True Then
            Return objSettings.CurrentPeriod
        Else
            Throw New Exception(StringResourceTable.GetStringByResourceID("ERR_NO_CURRENT_PERIOD_FOUND_FOR_COMPANY", companyCode))
        End If
    End Function

    ''' <summary>
    ''' A linear scan with exact, case-sensitive matching on number and company, unlike the
    ''' upper-cased store keys. Returns the first match, or Nothing.
    ''' </summary>
    Friend Function GetAccount(ByVal accountNumber As String, ByVal companyCode As String) As Account
        Dim objAccount As Account
        objAccount = Nothing
        For Each objAcc As Account In Me.mdictAccounts.Values
            If objAcc.AccountNumber = accountNumber AndAlso objAcc.Company = companyCode Then
                objAccount = objAcc
                Exit For
            End If
        Next
        Return objAccount
    End Function

#End Region

#Region "Store keys"

    ''' <summary>
    ''' Joins the parts with KEY_DELIMITER and upper-cases the result, so lookups by store key
    ''' ignore case. For example ("c1", "4000") gives "C1^4000". A Nothing array gives "". The
    ''' instance builder is reused, and setting Length to 0 resets it on each call.
    ''' </summary>
    Private Function GetStoreKey(ByVal ParamArray keyParts As String()) As String
        Dim strResult As String

        strResult = ""

        If keyParts IsNot Nothing Then
            Me.mobjKeyBuilder.Length = 0
            For itr As Integer = 0 To keyParts.Length - 1
                If itr > 0 Then
                    Me.mobjKeyBuilder.Append(MemStore.KEY_DELIMITER)
                End If
                If String.IsNullOrEmpty(keyParts(itr)) Then
                    ' Null or empty parts still keep their delimiter position, so ("", "X")
                    ' gives "^X" and not "X".
                    Me.mobjKeyBuilder.Append(CType("", String))
                Else
                    Me.mobjKeyBuilder.Append(keyParts(itr))
                End If
            Next
            strResult = Me.mobjKeyBuilder.ToString()
            strResult = strResult.ToUpper()
        End If

        Return strResult
    End Function

    Friend Function GetFinancialSettingsStoreKey(ByVal companyCode As String) As String
        Return GetStoreKey(companyCode)
    End Function

    Friend Function GetFiscalPeriodStoreKey(ByVal companyCode As String, ByVal Year As Integer, ByVal Period As Integer) As String
        Return GetStoreKey(companyCode, CType(Year, String), CType(Period, String))
    End Function

    Friend Function GetAccountStoreKey(ByVal companyCode As String, ByVal accountKey As String) As String
        Return GetStoreKey(companyCode, accountKey)
    End Function

#End Region

    ''' <summary>
    ''' Returns the member name from a lambda. Value-type members arrive boxed, as
    ''' Convert(x.Year). The Convert wrapper is stripped and the first segment, the parameter
    ''' name, is dropped, so this gives "Year", and x.A.B gives "A.B". Any other expression
    ''' gives "".
    ''' </summary>
    Private Function GetPropName(Of T)(ByVal expressionWithProperty As System.Linq.Expressions.Expression(Of Func(Of T, Object))) As String
        If TypeOf expressionWithProperty.Body Is System.Linq.Expressions.MemberExpression Then
            Dim expAsMemberExpression As System.Linq.Expressions.MemberExpression
            expAsMemberExpression = CType(expressionWithProperty.Body, System.Linq.Expressions.MemberExpression)
            Return expAsMemberExpression.Member.Name
        ElseIf TypeOf expressionWithProperty.Body Is System.Linq.Expressions.UnaryExpression Then
            Dim expAsUnaryExpression As System.Linq.Expressions.UnaryExpression
            Dim strFullNameArr() As String
            Dim strFullName As String
            Dim strResult As String

            expAsUnaryExpression = CType(expressionWithProperty.Body, System.Linq.Expressions.UnaryExpression)
            strFullName = expAsUnaryExpression.ToString
            strFullName = strFullName.Replace("Convert(", "")
            strFullName = strFullName.Replace(")", "")
            strResult = ""

            strFullNameArr = strFullName.Split(New String() {"."}, StringSplitOptions.None)

            For itr As Integer = 1 To strFullNameArr.Length - 1
                If strResult <> "" Then strResult = strResult & "."
                strResult = strResult & strFullNameArr(itr)
            Next
            Return strResult
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Groups accounts by their upper-cased prefix of length len. For example, len 2 on "4000",
    ''' "4100" and "5100" gives "40" -&gt; [4000], "41" -&gt; [4100] and "51" -&gt; [5100].
    ''' Accounts shorter than len are left out. Each len is built once and cached until
    ''' ClearAccountSubLenCache. Each list follows account-number order.
    ''' </summary>
    Friend Function GetAccountSubstringCache(ByVal len As Integer) As Dictionary(Of String, List(Of Account))
        Dim dictRes As Dictionary(Of String, List(Of Account))
        Dim lstAccounts As List(Of Account)
        Dim strElem As String

        dictRes = Nothing
        If Not mobjAccSubLenCache.GetEntry(len, dictRes) Then
            dictRes = New Dictionary(Of String, List(Of Account))

            'if the requested cache length is not present, create it and add it.
            For Each objAccount As Account In Accounts
                If objAccount.AccountNumber.Length >= len Then
                    strElem = objAccount.AccountNumber.Substring(0, len)
                    ' The only empty prefix comes from len 0, which puts every account under
                    ' the key "".
                    If Not String.IsNullOrEmpty(strElem) Then
                        strElem = strElem.ToUpper
                    End If
                    lstAccounts = Nothing
                    If Not dictRes.TryGetValue(strElem, lstAccounts) Then
                        lstAccounts = New List(Of Account)
                        dictRes.Add(strElem, lstAccounts)
                    End If
                    lstAccounts.Add(objAccount)
                End If
            Next

            mobjAccSubLenCache.AddEntry(len, dictRes)
        End If

        Return dictRes

    End Function

    ''' <summary>
    ''' Keys are company^year^period, for example "C1^5^12". A later duplicate is ignored.
    ''' </summary>
    Private Sub LoadFiscalPeriodsFromList(ByVal fiscalPeriods As List(Of FiscalPeriod))
        mdictFiscalPeriodInfo = New Dictionary(Of String, FiscalPeriod)
        For Each objFiscalPeriod As FiscalPeriod In fiscalPeriods
            If Not mdictFiscalPeriodInfo.ContainsKey(GetFiscalPeriodStoreKey(objFiscalPeriod.Company, objFiscalPeriod.Year, objFiscalPeriod.Period)) Then
                mdictFiscalPeriodInfo.Add(GetFiscalPeriodStoreKey(objFiscalPeriod.Company, objFiscalPeriod.Year, objFiscalPeriod.Period), objFiscalPeriod)
            End If
        Next
    End Sub

    Private Sub LoadSettingsFromList(ByVal settings As List(Of FinancialSettings))
        mdictFinancialSettings = New Dictionary(Of String, FinancialSettings)
        ' Settings keeps the list exactly as given, including duplicates. The dictionary keeps
        ' only the first entry per company.
        mlstFinancialSettings = settings
        For Each objSettings As FinancialSettings In settings
            If Not mdictFinancialSettings.ContainsKey(GetFinancialSettingsStoreKey(objSettings.Company)) Then
                mdictFinancialSettings.Add(GetFinancialSettingsStoreKey(objSettings.Company), objSettings)
            End If
        Next
    End Sub

    Private Sub LoadCompaniesFromList(ByVal companies As List(Of Company))
        ' Company codes are sorted, and duplicates are kept.
        mlstCompanies = (From x In companies Select x.Code).ToList
        mlstCompanies.Sort()
    End Sub

    ''' <summary>
    ''' Builds the account dictionary keyed by company and account key, case-insensitively. A
    ''' duplicate key throws DuplicateDataObjectMemCacheKeyException with its position in the
    ''' list. Any failure also sets LoadFailed and the error message. The return value is the
    ''' number of accounts added.
    ''' </summary>
    Private Function LoadAccountsFromList(ByVal accounts As List(Of Account)) As Long
        Try
            Dim strKey As String
            Dim insertIndex As Integer

            strKey = ""
            insertIndex = 0
            mdictAccounts = New Dictionary(Of String, Account)

            'detect and flag Account data dictionary keys sequences with duplicate entries
            mlstAccountAttribNames = New List(Of String)

            For Each objacc As Account In accounts
                strKey = GetAccountStoreKey(objacc.Company, objacc.AccountKey)
                If mdictAccounts.ContainsKey(strKey) Then
                    Throw New DuplicateDataObjectMemCacheKeyException("Accounts", accounts.IndexOf(objacc), {NameOf(objacc.AccountKey), NameOf(objacc.Company)}, {objacc.AccountKey, objacc.Company})
                Else
                    mdictAccounts.Add(strKey, objacc)
                End If

                Dim objAccAccounts As List(Of String) = Nothing

                insertIndex += 1
            Next
            Return insertIndex
        Catch ex As System.OutOfMemoryException
            mblnLoadFailed = True
            Me.mstrLoadFailedErrorMessage = StringResourceTable.GetStringByResourceID("ERR_FUNCTIONERROR_EXCEL_CELL_OUTOFMEMORY_MESSAGE", "")
            Throw ex
        Catch ex As Exception
            mblnLoadFailed = True
            mstrLoadFailedErrorMessage = ex.Message
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Walks the stack from the outermost frame inward, so it returns the outermost method
    ''' carrying ExcelFunctionAttribute, or Nothing. Frame 0 is this method and is never
    ''' examined.
    ''' </summary>
    Private Function GetCallingRDAFunction() As System.Reflection.MethodBase

        Dim objRDAFunction As System.Reflection.MethodBase = Nothing
        Dim objCallStack As New System.Diagnostics.StackTrace()

        For intFrameIndex = objCallStack.FrameCount - 1 To 1 Step -1

            Dim objFrame As System.Reflection.MethodBase = objCallStack.GetFrame(intFrameIndex).GetMethod()
            Dim customAttributes As Object()

            customAttributes = objFrame.GetCustomAttributes(GetType(ExcelFunctionAttribute), False)
            If customAttributes IsNot Nothing AndAlso customAttributes.Length > 0 Then
                objRDAFunction = objFrame
                Exit For
            End If
        Next
        Return objRDAFunction
    End Function

    Private Function GetConfigFromCallingRDAFunction() As RDAConfiguration
        If mobjRDAConfig IsNot Nothing Then Return mobjRDAConfig

        'get calling RDA Function  - Should get the first method on the stack which has an ExceFunctionAttribute
        Dim objCallerRDAFunction As System.Reflection.MethodBase
        Dim objConfig As RDAConfiguration = Nothing
        objCallerRDAFunction = GetCallingRDAFunction()
        If objCallerRDAFunction IsNot Nothing Then
            'Get the Config for that RDA Function   (Not the UDF Chart and Report)
            objConfig = ThisAddIn.GetRDAConfigurationForRDAFunctionName(objCallerRDAFunction.Name)
        End If
        Return objConfig
    End Function

    Private mobjExcelMemInfo As ExcelMemInfo
    Private mobjLastValidationError As Exception

    ''' <summary>
    ''' Once a validation error is recorded, every later call on this instance rethrows that
    ''' same exception. Missing sheet data is checked before the licence check.
    ''' </summary>
    Friend Sub AssertWorkbookValidForDataModel(ByVal workbook As Object)

        If Me.mobjLastValidationError IsNot Nothing Then
            ' No valid way to recover after we encounter one of these during a session
            Throw mobjLastValidationError
        End If

        ' A config passed to the constructor is used as is. Only a Nothing config is resolved
        ' from the calling worksheet function.
        If mobjRDAConfig Is Nothing Then
            mobjRDAConfig = GetConfigFromCallingRDAFunction()
        End If

        Dim objETInfo As New ExcelFunctionsWorkbookInfo(workbook,
                                                            mobjRDAConfig.DataModel)

        If Not objETInfo.IsValidForExcelFunctions Then
            If Not objETInfo.HasSheetDataForAllDataModelTables Then
                Dim ex = New MissingDataModelTablesWorksheetsException(objETInfo.GetDataModelTablesWithNoSheetData)
                Me.mobjLastValidationError = ex
                Throw ex
            End If

            If Not objETInfo.HasReportDesignerLicense Then
                Dim ex = New ReportDesignerNotLicensedException
                Me.mobjLastValidationError = ex
                Throw ex
            End If
        End If

    End Sub

    Friend ReadOnly Property ReportDB As Database
        Get
            Return mobjReportDB
        End Get
    End Property

    ''' <summary>
    ''' Creates one memory-database table per configured table. Dimension tables map "text",
    ''' "int" and "date" to String, Integer and DateTime, and anything else to String. Measure
    ''' tables put their dimension columns first and have no "int" mapping, so those columns
    ''' become String. Every measure column is Double.
    ''' </summary>
    Private Sub SetupMemDBFromDWDataModel()


        Dim lstColumnTypes As List(Of Type)

        For Each thisDimensionTable As ConfigDimensionTable In Me.mobjRDAConfig.DataModel.DimensionTables

            lstColumnTypes = New List(Of Type)
            For Each thisDimensionColumn As ConfigDimensionColumn In thisDimensionTable.DimensionColumns
                If thisDimensionColumn.DataType = "text" Then
                    lstColumnTypes.Add(GetType(String))
                ElseIf thisDimensionColumn.DataType = "int" Then
                    lstColumnTypes.Add(GetType(Integer))
                ElseIf thisDimensionColumn.DataType = "date" Then
                    lstColumnTypes.Add(GetType(DateTime))
                Else
                    ' Default to text
                    lstColumnTypes.Add(GetType(String))
                End If
            Next
            mobjReportDB.AddTable(thisDimensionTable.Name, thisDimensionTable.DimensionColumns.Select(Of String)(Function(dimtblcol) dimtblcol.Name).ToArray(), lstColumnTypes.ToArray())
        Next


        Dim lstColumnNames As List(Of String)
        Dim lstType As List(Of Type)

        For Each thisMeasureTable As ConfigMeasureTable In Me.mobjRDAConfig.DataModel.MeasureTables
            lstColumnNames = (From dimtblcol In thisMeasureTable.DimensionColumns Select dimtblcol.Name).ToList
            lstColumnNames.AddRange((From mtblcol In thisMeasureTable.MeasureColumns Select mtblcol.Name).ToList)

            lstType = New List(Of Type)
            For Each thisDimensionColumn As ConfigDimensionColumn In thisMeasureTable.DimensionColumns
                If thisDimensionColumn.DataType = "text" Then
                    lstType.Add(GetType(String))
                ElseIf thisDimensionColumn.DataType = "date" Then
                    lstType.Add(GetType(DateTime))
                Else
                    ' Default to text
                    lstType.Add(GetType(String))
                End If
            Next
            ' For example, 2 dimension and 3 measure columns give [String, String, Double,
            ' Double, Double].
            lstType.AddRange(Enumerable.Repeat(Of Type)(GetType(Double), thisMeasureTable.MeasureColumns.Length))

            mobjReportDB.AddTable(thisMeasureTable.Name, lstColumnNames.ToArray(), lstType.ToArray())
        Next

    End Sub

    ''' <summary>
    ''' Excel returns a bare value, not an array, when Range.Value is read on a single cell.
    ''' Wrapping it in a 1x1 array with lower bounds of 1 lets callers index (row, 1) the same
    ''' way as for multi-cell reads. A one-cell column holds only the header, so the data loops
    ''' from 2 do not run.
    ''' </summary>
    Private Function GetRangeValueAsArray(ByVal rangeValue As Object) As Object(,)
        ' Range values should come back as 2-dimensional arrays, but single-cell ranges seem to cause values to come back as single objects
        If (Not (TypeOf rangeValue Is Object(,))) Then
            ' Wrap the return value into a two-dimensional array to match cases where we have multiple cells
            Dim ret As Object(,) = DirectCast(Array.CreateInstance(GetType(Object), {1, 1}, {1, 1}), Object(,))
            ret(1, 1) = rangeValue
            Return ret
        End If

        Return DirectCast(rangeValue, Object(,))

    End Function

    ''' <summary>
    ''' Loads a measure table without a pivot dimension from its sheet, adding one table row for
    ''' every data row.
    ''' </summary>
    Private Sub LoadMeasureTableFromExcel(ByVal workbook As Workbook, ByVal tblconfig As ConfigMeasureTable)

        Dim objWS As Worksheet
        Dim objDimRVArr As New List(Of Object(,))
        Dim objMeasureRVArr As New List(Of Object(,))
        Dim objLO As ListObject
        Dim intLastRowIndex As Integer
        Dim intTotalColCount As Integer

        Dim blnIsRawData As Boolean = False
        Dim blnIsTableData As Boolean = False


        Dim dt As ITable = mobjReportDB.GetTable(tblconfig.Name)

        objLO = Nothing
        objWS = CType(workbook.Worksheets(tblconfig.DataSourceName), Worksheet)

        'get the type of the desire sheet ...raw data or table data sheet
        blnIsRawData = ExcelFunctionsWorkbookInfo.IsSheetRawDataSheet(objWS)
        blnIsTableData = ExcelFunctionsWorkbookInfo.IsSheetTableDataSheet(objWS)

        'retrieve its insertion index and extent
        'For RawData sheets...
        If blnIsRawData Then
            ' On raw-data sheets, rows are read from sheet row 1 down to the row count of the
            ' RawData name. Row 1 is taken as the header.
            intLastRowIndex = objWS.Range("RawData").Rows.Count
        Else
            'For TableData sheets...
            objLO = CType(ExcelFunctionsWorkbookInfo.GetSheetDataTable(objWS), ListObject)
            ' ListRows.Count excludes the header, so adding 1 counts it in. For example, 10
            ' list rows give 11, which is the header plus data rows 2 to 11.
            intLastRowIndex = objLO.ListRows.Count + 1
        End If

        'load up the dimension columns and pass them to the data object as arrays.
        For Each objDimensionColumn As ConfigDimensionColumn In tblconfig.DimensionColumns

            'get raw data
            If blnIsRawData Then
                Dim iColIndex As Integer
                iColIndex = objWS.Range(objDimensionColumn.DataSourceColumn).Column
                objDimRVArr.Add(GetRangeValueAsArray(objWS.Range(objWS.Cells(1, iColIndex), objWS.Cells(intLastRowIndex, iColIndex)).Value))
            Else
                'For TableData sheets...
                For itr As Integer = 1 To objLO.ListColumns.Count
                    Dim objListColumn As ListColumn
                    Dim colindex As Integer
                    objListColumn = objLO.ListColumns(itr)
                    If Not String.IsNullOrEmpty(objListColumn.Name) AndAlso objListColumn.Name.ToUpper() = objDimensionColumn.DataSourceColumn.ToUpper Then
                        ' This converts the list-column position to a sheet column. For
                        ' example, a table whose header starts in column 3 puts its 2nd list
                        ' column at sheet column 4.
                        colindex = objLO.HeaderRowRange.Column + (itr - 1)
                        ' The range starts at the header row. Array row 1 is the header, and
                        ' array row k is data row k-1, matching the raw-data layout.
                        objDimRVArr.Add(GetRangeValueAsArray(objWS.Range(objWS.Cells(objLO.HeaderRowRange.Row, colindex), objWS.Cells(objLO.HeaderRowRange.Row + intLastRowIndex - 1, colindex)).Value))
                    End If
                Next
            End If

            'special case: if datatype is int, convert to int. This fixes layout problems when showing numbers.
            If objDimensionColumn.DataType = "int" Then
                ' This converts the array just added for this column. CInt turns a blank cell
                ' into 0 and rounds halves to even, so 2.5 becomes 2. Text that is not numeric
                ' throws and fails the whole load. Row 1, the header, is skipped.
                Dim objRV As Object(,)
                objRV = objDimRVArr(objDimRVArr.Count - 1)
                For iRow As Integer = 2 To intLastRowIndex
                    objRV(iRow, 1) = CInt(objRV(iRow, 1))
                Next
            End If
        Next
        'finished loading up the dimension columns
        'now load the measure columns


        'load measures with values of 0 however...
        'the drill down formula needs every cell to be available on Account to Account balance
        'level drill downs


        For Each objMeasureColumn As ConfigMeasureColumn In tblconfig.MeasureColumns

            'get raw data
            If blnIsRawData Then
                Dim iColIndex As Integer
                iColIndex = objWS.Range(objMeasureColumn.DataSourceColumn).Column
                objMeasureRVArr.Add(GetRangeValueAsArray(objWS.Range(objWS.Cells(1, iColIndex), objWS.Cells(intLastRowIndex, iColIndex)).Value))
            Else
                'For TableData sheets...
                For itr As Integer = 1 To objLO.ListColumns.Count
                    Dim objListColumn As ListColumn
                    Dim colindex As Integer
                    objListColumn = objLO.ListColumns(itr)
                    If Not String.IsNullOrEmpty(objListColumn.Name) AndAlso objListColumn.Name.ToUpper() = objMeasureColumn.DataSourceColumn.ToUpper Then
                        colindex = objLO.HeaderRowRange.Column + (itr - 1)
                        objMeasureRVArr.Add(GetRangeValueAsArray(objWS.Range(objWS.Cells(objLO.HeaderRowRange.Row, colindex), objWS.Cells(objLO.HeaderRowRange.Row + intLastRowIndex - 1, colindex)).Value))

                    End If
                Next
            End If

        Next
        ' finished loading up the measure columns

        ' what remains. for each cell in an array, build a list of values
        ' these make up one row.

        intTotalColCount = objDimRVArr.Count + objMeasureRVArr.Count
        Dim rowidx As Integer
        ' Row values are placed dimensions first, then measures, which is the column order
        ' given to AddTable. This path keeps zero and blank measure rows.
        For iRow As Integer = 2 To intLastRowIndex
            rowidx = 0
            Dim rowvalues() As Object
            ' ReDim allocates a new array on every pass, so each AddRow gets its own array.
            ' All slots are overwritten below.
            ReDim Preserve rowvalues(intTotalColCount - 1)

            For Each cellarr As Object(,) In objDimRVArr
                rowvalues(rowidx) = cellarr(iRow, 1)
                rowidx += 1
            Next

            For Each cellarr As Object(,) In objMeasureRVArr
                rowvalues(rowidx) = cellarr(iRow, 1)
                rowidx += 1
            Next

            dt.AddRow(rowvalues)
        Next

    End Sub

    Private Function IsCrossTabMeasureTable(ByVal measureTable As ConfigMeasureTable) As Boolean
        Dim bRet As Boolean = False
        For Each dimColumn As ConfigDimensionColumn In measureTable.DimensionColumns
            If dimColumn.IsCrossTabPivot Then
                bRet = True
                Exit For
            End If
        Next
        Return bRet
    End Function

    ''' <summary>
    ''' Loads a measure table in which one dimension is a cross-tab pivot. The sheet holds one
    ''' measure column per pivot value, and each sheet row is unfolded into one table row per
    ''' pivot value.
    ''' </summary>
    Private Sub LoadMeasureTableFromExcelCrossTab(ByVal workbook As Workbook, ByVal tblconfig As ConfigMeasureTable)

        Dim objDimRVArr As New List(Of Object(,))
        Dim objMeasureRVArr As New List(Of Object(,))
        Dim objLO As ListObject
        Dim intLastRowIndex As Integer
        Dim intTotalColCount As Integer
        Dim blnIsRawData As Boolean = False
        Dim blnIsTableData As Boolean = False
        Dim dt As ITable = mobjReportDB.GetTable(tblconfig.Name)
        objLO = Nothing
        Dim objWS As Worksheet = CType(workbook.Worksheets(tblconfig.DataSourceName), Worksheet)

        'get the type of the desire sheet ...raw data or table data sheet
        blnIsRawData = ExcelFunctionsWorkbookInfo.IsSheetRawDataSheet(objWS)
        blnIsTableData = ExcelFunctionsWorkbookInfo.IsSheetTableDataSheet(objWS)

        'retrieve its insertion index and extent
        'For RawData sheets...
        If blnIsRawData Then
            intLastRowIndex = objWS.Range("RawData").Rows.Count
        Else
            'For TableData sheets...
            objLO = CType(ExcelFunctionsWorkbookInfo.GetSheetDataTable(objWS), ListObject)
            intLastRowIndex = objLO.ListRows.Count + 1
        End If

        'load up the dimension columns and pass them to the data object as arrays.
        For Each objDimensionColumn As ConfigDimensionColumn In tblconfig.DimensionColumns
            If objDimensionColumn.IsCrossTabPivot Then
                ' Nothing marks the pivot column but keeps its place. The dimension arrays
                ' must stay in the same order as the table columns built in
                ' SetupMemDBFromDWDataModel, and the row loop below fills this slot with the
                ' pivot value.
                objDimRVArr.Add(Nothing)
                Continue For
            End If

            'get raw data
            If blnIsRawData Then
                Dim iColIndex As Integer
                iColIndex = objWS.Range(objDimensionColumn.DataSourceColumn).Column
                objDimRVArr.Add(GetRangeValueAsArray(objWS.Range(objWS.Cells(1, iColIndex), objWS.Cells(intLastRowIndex, iColIndex)).Value))
            Else
                'For TableData sheets...
                For itr As Integer = 1 To objLO.ListColumns.Count
                    Dim objListColumn As ListColumn
                    Dim colindex As Integer
                    objListColumn = objLO.ListColumns(itr)
                    If Not String.IsNullOrEmpty(objListColumn.Name) AndAlso objListColumn.Name.ToUpper() = objDimensionColumn.DataSourceColumn.ToUpper Then
                        colindex = objLO.HeaderRowRange.Column + (itr - 1)
                        objDimRVArr.Add(GetRangeValueAsArray(objWS.Range(objWS.Cells(objLO.HeaderRowRange.Row, colindex), objWS.Cells(objLO.HeaderRowRange.Row + intLastRowIndex - 1, colindex)).Value))
                    End If
                Next
            End If

            'special case: if datatype is int, convert to int. This fixes layout problems when showing numbers.
            If objDimensionColumn.DataType = "int" Then
                Dim objRV As Object(,)
                objRV = objDimRVArr(objDimRVArr.Count - 1)
                For iRow As Integer = 2 To intLastRowIndex
                    objRV(iRow, 1) = CInt(objRV(iRow, 1))
                Next
            End If

        Next
        'finished loading up the dimension columns
        'now load the measure columns

        '+BISDK-506, BISDK-307
        '- Issue if CrossTab has columns that may not exist in the data source -- or may not be added to the reportdb table as they are all null
        '   - Align all columns in the reportdb table regardless.
        '- This does mean that we need to see if there are actually and values for any given row to decide whether that series should be added or ignored.
        Dim dictPivotValuesWithCrossTabColumns As Dictionary(Of String, List(Of String))
        ' Each key is a distinct pivot value. Its list holds one source column per measure
        ' column, in MeasureColumns order, so the measure arrays line up with the table's
        ' measure columns.
        dictPivotValuesWithCrossTabColumns = GetUniquePivotValuesWithColumnsFromMeasureTableCrossTabs(tblconfig)
        For Each strPivotValue As String In dictPivotValuesWithCrossTabColumns.Keys

            Dim lstColumnNamesToMap As List(Of String) = dictPivotValuesWithCrossTabColumns(strPivotValue)
            ' The measure arrays are read again from the sheet for each pivot value. The
            ' dimension arrays are read once and shared by every pivot value.
            objMeasureRVArr.Clear()
            For Each strColumnName As String In lstColumnNamesToMap
                If String.IsNullOrEmpty(strColumnName) Then
                    ' No source column for this pivot value, so an all-blank column keeps the measures aligned.
                    objMeasureRVArr.Add(DirectCast(Array.CreateInstance(GetType(Object), {intLastRowIndex, 1}, {1, 1}), Object(,)))
                    Continue For
                End If
                'get raw data
                If blnIsRawData Then
                    Dim iColIndex As Integer
                    iColIndex = objWS.Range(strColumnName).Column
                    objMeasureRVArr.Add(GetRangeValueAsArray(objWS.Range(objWS.Cells(1, iColIndex), objWS.Cells(intLastRowIndex, iColIndex)).Value))
                Else
                    'For TableData sheets...
                    For itr As Integer = 1 To objLO.ListColumns.Count
                        Dim objListColumn As ListColumn
                        Dim colindex As Integer
                        objListColumn = objLO.ListColumns(itr)
                        If Not String.IsNullOrEmpty(objListColumn.Name) AndAlso objListColumn.Name.ToUpper() = strColumnName.ToUpper Then
                            colindex = objLO.HeaderRowRange.Column + (itr - 1)
                            objMeasureRVArr.Add(GetRangeValueAsArray(objWS.Range(objWS.Cells(objLO.HeaderRowRange.Row, colindex), objWS.Cells(objLO.HeaderRowRange.Row + intLastRowIndex - 1, colindex)).Value))
                        End If
                    Next
                End If
            Next

            ' finished loading up the measure columns
            ' what remains. for each cell in an array, build a list of values
            ' these make up one row.
            '+BISDK-536 - Issue if the data row is all zeros or blank... then it should not be added to the table
            intTotalColCount = objDimRVArr.Count + objMeasureRVArr.Count
            Dim rowidx As Integer
            Dim blnIsRowAllZeroOrBlank As Boolean
            For iRow As Integer = 2 To intLastRowIndex
                rowidx = 0
                Dim rowvalues() As Object
                ReDim Preserve rowvalues(intTotalColCount - 1)

                For Each cellarr As Object(,) In objDimRVArr
                    If cellarr Is Nothing Then
                        ' The pivot dimension has no sheet column, so its slot takes the
                        ' current pivot value. One sheet row becomes one table row per pivot
                        ' value. For example, 100 data rows and pivot values "P1" and "P2"
                        ' give up to 200 table rows.
                        rowvalues(rowidx) = strPivotValue
                    Else
                        rowvalues(rowidx) = cellarr(iRow, 1)
                    End If
                    rowidx += 1
                Next

                blnIsRowAllZeroOrBlank = True
                For Each cellarr As Object(,) In objMeasureRVArr
                    ' A measure counts as non-zero only when the cell is not blank and not 0.
                    ' One such measure is enough to keep the row.
                    If Not cellarr(iRow, 1) Is Nothing AndAlso cellarr(iRow, 1) <> 0 Then
                        rowvalues(rowidx) = cellarr(iRow, 1)
                        blnIsRowAllZeroOrBlank = False
                    Else
                        rowvalues(rowidx) = cellarr(iRow, 1)
                        ' Blank measure cells become 0R, so the Double measure column always
                        ' gets a number.
                        If rowvalues(rowidx) Is Nothing Then rowvalues(rowidx) = 0R
                    End If
                    rowidx += 1
                Next
                ' When DontIgnoreZeroRowsOnLoad is set, every row is kept. Otherwise rows
                ' whose measures are all zero or blank are dropped for this pivot value.
                If tblconfig.DontIgnoreZeroRowsOnLoad Then
                    dt.AddRow(rowvalues)
                Else
                    If Not blnIsRowAllZeroOrBlank Then
                        dt.AddRow(rowvalues)
                    End If
                End If

            Next
        Next
        '-BISDK-536
        '-BISDK-307
        '-BISDK-506

    End Sub

    ''' <summary>
    ''' Maps each distinct pivot value to the source columns that feed the measure columns for
    ''' that value. With no cross-tabs configured it returns an empty dictionary, and the
    ''' cross-tab loader then adds no rows.
    ''' </summary>
    Private Function GetUniquePivotValuesWithColumnsFromMeasureTableCrossTabs(ByVal measureTable As ConfigMeasureTable) As Dictionary(Of String, List(Of String))
        Dim dictResult As New Dictionary(Of String, List(Of String))

        If measureTable.DataSourceCrossTabs Is Nothing Then Return dictResult

        Dim dictUniqueValues As New Dictionary(Of String, String)
        For Each crosstab As ConfigCrossTab In measureTable.DataSourceCrossTabs
            If crosstab.Columns Is Nothing Then Continue For
            For Each ctColumn As ConfigCrossTabColumn In crosstab.Columns
                Dim strActPivotValue As String = ctColumn.PivotValue
                ' Cross-tab columns with an empty pivot value are not treated as pivot values.
                If String.IsNullOrEmpty(strActPivotValue) Then Continue For
                Dim strActPivotValueUC As String = strActPivotValue.ToUpper()
                ' Pivot values are compared upper-cased, and the first spelling met is the one
                ' kept. So "p1" and "P1" give a single entry under whichever came first.
                If Not dictUniqueValues.ContainsKey(strActPivotValueUC) Then
                    dictUniqueValues.Add(strActPivotValueUC, strActPivotValue)
                End If
            Next
        Next

        For Each strActPivotValue As String In dictUniqueValues.Values
            Dim strPivotValue As String = strActPivotValue
            Dim lstColumnKeys As New List(Of String)
            dictResult.Add(strPivotValue, lstColumnKeys)
            For Each measureCol As ConfigMeasureColumn In measureTable.MeasureColumns
                Dim strColKey As String = ""
                ' A measure column without a cross-tab name reads the same plain source column
                ' for every pivot value. A named one reads the column of that cross-tab whose
                ' pivot value matches, compared case-insensitively. strColKey stays "" when
                ' nothing matches.
                If String.IsNullOrEmpty(measureCol.CrossTabName) Then
                    strColKey = measureCol.DataSourceColumn
                Else
                    Dim crosstab As ConfigCrossTab = Nothing
                    For Each objact As ConfigCrossTab In measureTable.DataSourceCrossTabs
                        If objact.Name.ToUpper() = measureCol.CrossTabName.ToUpper() Then
                            crosstab = objact
                            Exit For
                        End If
                    Next
                    For Each ctColumn As ConfigCrossTabColumn In crosstab.Columns
                        If ctColumn.PivotValue.ToUpper() = strActPivotValue.ToUpper() Then
                            strColKey = ctColumn.DataSourceColumn
                            Exit For
                        End If
                    Next
                End If
                lstColumnKeys.Add(strColKey)
            Next
        Next

        Return dictResult
    End Function

    Private Sub LoadDimensionTableFromExcel(ByVal workbook As Workbook, ByVal tblconfig As ConfigDimensionTable)

        Dim objWS As Worksheet
        Dim objDimRVArr As New List(Of Object(,))
        Dim objRowVals As List(Of Object)
        Dim objLO As ListObject
        Dim intLastRowIndex As Integer

        Dim blnIsRawData As Boolean = False
        Dim blnIsTableData As Boolean = False


        Dim dt As ITable = mobjReportDB.GetTable(tblconfig.Name)

        objLO = Nothing
        objWS = CType(workbook.Worksheets(tblconfig.DataSourceName), Worksheet)

        'get the type of the desire sheet ...raw data or table data sheet
        blnIsRawData = ExcelFunctionsWorkbookInfo.IsSheetRawDataSheet(objWS)
        blnIsTableData = ExcelFunctionsWorkbookInfo.IsSheetTableDataSheet(objWS)

        'retrieve its insertion index and extent
        'For RawData sheets...
        If blnIsRawData Then
            intLastRowIndex = objWS.Range("RawData").Rows.Count
        Else
            'For TableData sheets...
            objLO = CType(ExcelFunctionsWorkbookInfo.GetSheetDataTable(objWS), ListObject)
            intLastRowIndex = objLO.ListRows.Count + 1
        End If

        'load up the dimension columns and pass them to the data object as arrays.
        For Each objDimensionColumn As ConfigDimensionColumn In tblconfig.DimensionColumns

            'get raw data
            If blnIsRawData Then
                Dim iColIndex As Integer
                iColIndex = objWS.Range(objDimensionColumn.DataSourceColumn).Column
                objDimRVArr.Add(GetRangeValueAsArray(objWS.Range(objWS.Cells(1, iColIndex), objWS.Cells(intLastRowIndex, iColIndex)).Value))
            Else
                'For TableData sheets...
                For itr As Integer = 1 To objLO.ListColumns.Count
                    Dim objListColumn As ListColumn
                    Dim colindex As Integer
                    objListColumn = objLO.ListColumns(itr)
                    If Not String.IsNullOrEmpty(objListColumn.Name) AndAlso objListColumn.Name.ToUpper() = objDimensionColumn.DataSourceColumn.ToUpper Then
                        colindex = objLO.HeaderRowRange.Column + (itr - 1)
                        objDimRVArr.Add(GetRangeValueAsArray(objWS.Range(objWS.Cells(objLO.HeaderRowRange.Row, colindex), objWS.Cells(objLO.HeaderRowRange.Row + intLastRowIndex - 1, colindex)).Value))
                    End If
                Next
            End If

            'special case: if datatype is int, convert to int. This fixes layout problems when showing numbers.
            If objDimensionColumn.DataType = "int" Then
                Dim objRV As Object(,)
                objRV = objDimRVArr(objDimRVArr.Count - 1)
                For iRow As Integer = 2 To intLastRowIndex
                    objRV(iRow, 1) = CInt(objRV(iRow, 1))
                Next
            End If

            'special case: if datatype is text, convert to text. This fixes layout problems when showing numbers.
            If objDimensionColumn.DataType = "text" Then
                ' Text dimensions are turned into strings, so a numeric cell such as 4000.0 is
                ' stored as "4000".
                Dim objRV As Object(,)
                objRV = objDimRVArr(objDimRVArr.Count - 1)
                For iRow As Integer = 2 To intLastRowIndex
                    objRV(iRow, 1) = CStr(objRV(iRow, 1))
                Next
            End If

        Next
        'finished loading up the dimension columns

        objRowVals = New List(Of Object)
        For iRow As Integer = 2 To intLastRowIndex

            objRowVals.Clear()
            For Each cellarr As Object(,) In objDimRVArr
                objRowVals.Add(cellarr(iRow, 1))
            Next
            dt.AddRow(objRowVals.ToArray())
        Next

    End Sub

    ''' <summary>
    ''' Only the "FINANCIALS" domain and its objects ACCOUNTS, COMPANIES, SETTINGS and
    ''' FISCALYEARDETAILS are handled, compared case-insensitively. Other names, and objects
    ''' with no name, properties or load query, are skipped silently.
    ''' </summary>
    Private Sub LoadDomainObjectFromExcel(ByVal domainName As String,
                                       ByVal domainObject As ReportingDomainObjectConfig)


        Dim strAttribValues() As String
        Dim strAttribName As String

        If Not String.IsNullOrEmpty(domainName) Then
            If domainObject Is Nothing Then Return
            If String.IsNullOrEmpty(domainObject.Name) Then Return
            If domainObject.Properties Is Nothing Then Return
            If domainObject.Properties.Length = 0 Then Return
            If domainObject.LoadQuery Is Nothing Then Return

            If domainName.ToUpper = "FINANCIALS" Then


                If domainObject.Name.ToUpper = "ACCOUNTS" Then

                    Dim lstAccounts As New List(Of Account)

                    Dim objAccount As Account

                    Dim objReportDBDataResultSet As IResultSet
                    objReportDBDataResultSet = XMLSELECTQueryProcessor.Execute(domainObject.LoadQuery, Me.ReportDB, Nothing, Nothing)

                    For Each objrow As IResultSetRow In objReportDBDataResultSet.Rows
                        objAccount = New Account

                        'The row values are an array. The layout of the array is guaranteed by a call to a fucntion in XMLSELECTQueryProcessor.
                        'The index the XMLSELECTQueryProcessor uses is element.queryindex - 1, so namely what is mentioned in the query.
                        'As queryindex - 1 is always < element.queryindex and always >=0 ....
                        'We are guaranteed that every array fetched by the different element.queryindex will be in the same position
                        'in the array, even though the array may be bigger than expected....
                        'Also note, an attribute with a dot will NOT be at the same place at all times, so that is why
                        'we are doing a name match here here.

                        For Each objprop As ReportingDomainObjectProperty In domainObject.Properties
                            If objprop.Name.ToUpper = "ATTRIBUTES" Then
                                ' The ATTRIBUTES DataSourceName is a comma-separated list of
                                ' result columns, with no trimming. Each one is stored under
                                ' its upper-cased name as a string, so "Type,Group" gives the
                                ' keys "TYPE" and "GROUP".
                                strAttribValues = objprop.DataSourceName.Split(New String() {","}, StringSplitOptions.None)
                                For Each strAttribName In strAttribValues
                                    ' Array.IndexOf gives -1 for a name not found in
                                    ' ColumnNames, and indexing with -1 throws.
                                    objAccount.Attributes.Add(StringUtilities.SafeValToStringUpper(strAttribName), CStr(CType(objrow.Values, Object())(Array.IndexOf(objReportDBDataResultSet.ColumnNames, strAttribName))))
                                Next
                            Else
                                ' The property name must match a public property of Account
                                ' exactly, with the same case. The column value is assigned
                                ' without conversion, so its type must match the property type
                                ' or SetValue throws.
                                GetType(Account).GetProperty(objprop.Name).SetValue(objAccount, CType(CType(objrow.Values, Object())(Array.IndexOf(objReportDBDataResultSet.ColumnNames, objprop.DataSourceName)), Object), Nothing)
                            End If

                        Next


                        lstAccounts.Add(objAccount)
                    Next

                    ' This replaces all accounts. Two rows with the same company and account
                    ' key throw here.
                    LoadAccountsFromList(lstAccounts)

                End If


                If domainObject.Name.ToUpper = "COMPANIES" Then

                    Dim lstCompanies As New List(Of Company)

                    Dim objCompany As Company

                    Dim objReportDBDataResultSet As IResultSet
                    objReportDBDataResultSet = XMLSELECTQueryProcessor.Execute(domainObject.LoadQuery, Me.ReportDB, Nothing, Nothing)

                    For Each objrow As IResultSetRow In objReportDBDataResultSet.Rows
                        objCompany = New Company

                        'The row values are an array. The layout of the array is guaranteed by a call to a fucntion in XMLSELECTQueryProcessor.
                        'The index the XMLSELECTQueryProcessor uses is element.queryindex - 1, so namely what is mentioned in the query.
                        'As queryindex - 1 is always < element.queryindex and always >=0 ....
                        'We are guaranteed that every array fetched by the different element.queryindex will be in the same position
                        'in the array, even though the array may be bigger than expected....
                        'Also note, an attribute with a dot will NOT be at the same place at all times, so that is why
                        'we are doing a name match here here.

                        For Each objprop As ReportingDomainObjectProperty In domainObject.Properties
                            GetType(Company).GetProperty(objprop.Name).SetValue(objCompany, CType(CType(objrow.Values, Object())(Array.IndexOf(objReportDBDataResultSet.ColumnNames, objprop.DataSourceName)), Object), Nothing)
                        Next


                        lstCompanies.Add(objCompany)
                    Next

                    LoadCompaniesFromList(lstCompanies)

                End If

                If domainObject.Name.ToUpper = "SETTINGS" Then

                    Dim lstSettings As New List(Of FinancialSettings)

                    Dim objSetting As FinancialSettings

                    Dim objReportDBDataResultSet As IResultSet
                    objReportDBDataResultSet = XMLSELECTQueryProcessor.Execute(domainObject.LoadQuery, Me.ReportDB, Nothing, Nothing)

                    For Each objrow As IResultSetRow In objReportDBDataResultSet.Rows
                        objSetting = New FinancialSettings

                        'The row values are an array. The layout of the array is guaranteed by a call to a fucntion in XMLSELECTQueryProcessor.
                        'The index the XMLSELECTQueryProcessor uses is element.queryindex - 1, so namely what is mentioned in the query.
                        'As queryindex - 1 is always < element.queryindex and always >=0 ....
                        'We are guaranteed that every array fetched by the different element.queryindex will be in the same position
                        'in the array, even though the array may be bigger than expected....
                        'Also note, an attribute with a dot will NOT be at the same place at all times, so that is why
                        'we are doing a name match here here.

                        For Each objprop As ReportingDomainObjectProperty In domainObject.Properties
                            GetType(FinancialSettings).GetProperty(objprop.Name).SetValue(objSetting, CType(CType(objrow.Values, Object())(Array.IndexOf(objReportDBDataResultSet.ColumnNames, objprop.DataSourceName)), Object), Nothing)
                        Next


                        lstSettings.Add(objSetting)
                    Next

                    LoadSettingsFromList(lstSettings)

                End If

                If domainObject.Name.ToUpper = "FISCALYEARDETAILS" Then

                    Dim lstFiscalPeriods As New List(Of FiscalPeriod)

                    Dim objFiscalPeriod As FiscalPeriod

                    Dim objReportDBDataResultSet As IResultSet
                    objReportDBDataResultSet = XMLSELECTQueryProcessor.Execute(domainObject.LoadQuery, Me.ReportDB, Nothing, Nothing)

                    For Each objrow As IResultSetRow In objReportDBDataResultSet.Rows
                        objFiscalPeriod = New FiscalPeriod

                        'The row values are an array. The layout of the array is guaranteed by a call to a fucntion in XMLSELECTQueryProcessor.
                        'The index the XMLSELECTQueryProcessor uses is element.queryindex - 1, so namely what is mentioned in the query.
                        'As queryindex - 1 is always < element.queryindex and always >=0 ....
                        'We are guaranteed that every array fetched by the different element.queryindex will be in the same position
                        'in the array, even though the array may be bigger than expected....
                        'Also note, an attribute with a dot will NOT be at the same place at all times, so that is why
                        'we are doing a name match here here.

                        For Each objprop As ReportingDomainObjectProperty In domainObject.Properties
                            GetType(FiscalPeriod).GetProperty(objprop.Name).SetValue(objFiscalPeriod, CType(CType(objrow.Values, Object())(Array.IndexOf(objReportDBDataResultSet.ColumnNames, objprop.DataSourceName)), Object), Nothing)
                        Next


                        lstFiscalPeriods.Add(objFiscalPeriod)
                    Next

                    ' Duplicate company, year and period rows are dropped silently, and the
                    ' first one is kept.
                    LoadFiscalPeriodsFromList(lstFiscalPeriods)

                End If

            End If

        End If


    End Sub

    ''' <summary>
    ''' Loads at most once per instance. After a success or a recorded failure, later calls
    ''' return at once without retrying. The order is: schema, validation, new caches, dimension
    ''' tables, measure tables, then domain objects. The domain objects run queries against the
    ''' tables loaded before them.
    ''' </summary>
    Public Sub LoadDataFromExcel(ByVal objWB As Microsoft.Office.Interop.Excel.Workbook)

        Dim stTemp As String = ""

        'If already loaded then do not proceed to load the data
        If Me.Loaded Then Return

        'Check if the load process has already failed 
        If Me.LoadFailed = True Then Return

        Try
            Dim intCurrentProgress As Integer
            Dim intTotalCount As Integer

            intCurrentProgress = 0
            intTotalCount = 0

            'Here, based on the idea that the MemStore will be populated from XML instead of from Excel
            'in future, we only check if the load process has already failed. If we are performing
            'the load from Excel, then further checks are naturally performed, and if the wrong version 
            'data is found, the object is disposed of.

            'Check if data exists for all tables to be loaded

            If mobjRDAConfig Is Nothing Then
                mobjRDAConfig = GetConfigFromCallingRDAFunction()
            End If

            SetupMemDBFromDWDataModel()

            ' Validation runs after the tables are created. Any validation exception lands in
            ' the Catch below and marks the load as failed.
            AssertWorkbookValidForDataModel(objWB)

            'Performance Optimization: Allocate a new cache instance for each report definition (and companycode) 
            'When we reload a ReportDefinition, we load from DataSourceTables, so we are regeneration
            'most of the GetAmount(Less/Above) calculations (accross various -different dimensions)
            'By using a new instance of generic GLLinkAccountsCache per report (and companycode), we can improve 
            'performance in multi-page (with few/none GetAmount calculations taking place is only few retain pages).
            mobjLinkAccountsCache = New GLLinkAccountsCache()

            'we are allocating these cache containers here becasue the DB population process resets the DB
            'having undisposed resources in the cache will result in many IResultSet disposal error later on.
            Me.mobjReportingTreeUnitAccountsCache = New ReportingTreeUnitAccountsCache()
            Me.mobjGLLinkAndReportingTreeUnitAccountsCache = New GLLinkAndReportingTreeUnitAccountsCache()

            'determine the upper bound currentload progress by calculating the total number of tables to be loaded
            If Me.mobjRDAConfig.DataModel.DimensionTables IsNot Nothing Then
                intTotalCount += Me.mobjRDAConfig.DataModel.DimensionTables.Length
            End If
            If Me.mobjRDAConfig.DataModel.MeasureTables IsNot Nothing Then
                intTotalCount += Me.mobjRDAConfig.DataModel.MeasureTables.Length
            End If

            If Me.mobjRDAConfig.ReportingDomainModel IsNot Nothing AndAlso
            Me.mobjRDAConfig.ReportingDomainModel.DomainObjects IsNot Nothing Then
                intTotalCount += Me.mobjRDAConfig.ReportingDomainModel.DomainObjects.Length
            End If


            'Mark the point at which the load process starts
            RaiseEvent LoadStart()

            If Me.mobjRDAConfig.DataModel.DimensionTables IsNot Nothing Then
                For Each objdimconfig As ConfigDimensionTable In Me.mobjRDAConfig.DataModel.DimensionTables
                    ' Progress is raised before each item, so the last item reports (n-1)/n.
                    ' For example, with 10 items the 6th reports 50. The final 100 comes after
                    ' the loops. With no items the loops never divide.
                    RaiseEvent LoadProgress(CInt((intCurrentProgress / intTotalCount) * 100), objdimconfig.Name)
                    LoadDimensionTableFromExcel(objWB, objdimconfig)
                    intCurrentProgress += 1
                Next
            End If

            If Me.mobjRDAConfig.DataModel.MeasureTables IsNot Nothing Then
                For Each objmeasconfig As ConfigMeasureTable In Me.mobjRDAConfig.DataModel.MeasureTables
                    RaiseEvent LoadProgress(CInt((intCurrentProgress / intTotalCount) * 100), objmeasconfig.Name)

                    If IsCrossTabMeasureTable(objmeasconfig) Then
                        LoadMeasureTableFromExcelCrossTab(objWB, objmeasconfig)
                    Else
                        LoadMeasureTableFromExcel(objWB, objmeasconfig)
                    End If

                    intCurrentProgress += 1
                Next
            End If

            If Me.mobjRDAConfig.ReportingDomainModel IsNot Nothing AndAlso
           Me.mobjRDAConfig.ReportingDomainModel.DomainObjects IsNot Nothing Then
                For Each objdomainobjectconfig As ReportingDomainObjectConfig In Me.mobjRDAConfig.ReportingDomainModel.DomainObjects
                    RaiseEvent LoadProgress(CInt((intCurrentProgress / intTotalCount) * 100), objdomainobjectconfig.Name)
                    LoadDomainObjectFromExcel(Me.mobjRDAConfig.ReportingDomainModel.Name, objdomainobjectconfig)
                    intCurrentProgress += 1
                Next
            End If

            'Mark the point at which the load process ends
            RaiseEvent LoadProgress(100, "")
            RaiseEvent LoadComplete()

            ' Loaded is set only after LoadComplete has been raised, so LoadComplete handlers
            ' still see Loaded = False.
            Me.Loaded = True

            'START: code added for STA-15732, STA-15735, STA-15736, STA-15737
            Try

                'Launch the Evdavia.NET.DebugTools code now
                LaunchMemStoreDebugger()

            Catch ex As Exception
                'Ignore any error thrown by the loading of the DebugTools dll
                'Since this code is used by Product Development only
            End Try
            'END: code added for STA-15732, STA-15735, STA-15736, STA-15737

        Catch ex As Exception
            ' LoadFailed is set before LoadError is raised, so a handler that cancels the
            ' bubble still leaves this instance permanently failed. Its message is kept in
            ' LoadFailedErrorMessage.
            mblnLoadFailed = True
            If TypeOf ex Is System.OutOfMemoryException Then
                mstrLoadFailedErrorMessage = StringResourceTable.GetStringByResourceID("ERR_FUNCTIONERROR_EXCEL_CELL_OUTOFMEMORY_MESSAGE", "")
            Else
                mstrLoadFailedErrorMessage = ex.Message
            End If

            'BISDK-416
            Dim cancelExceptionBubble As Boolean = False
            RaiseEvent LoadError(ex, cancelExceptionBubble)
            ' LoadError handlers can set cancelExceptionBubble ByRef to swallow the error.
            ' Otherwise Throw rethrows it with its original stack.
            If Not cancelExceptionBubble Then
                Throw
            End If

        End Try

    End Sub

    Friend Sub ClearReportingTreesCache()
        mobjGLLinkAndReportingTreeUnitAccountsCache.Clear()
        mobjReportingTreeUnitAccountsCache.Clear()
    End Sub

    Friend Sub ClearAccountSubLenCache()
        mobjAccSubLenCache.Clear()
    End Sub

    ''' <summary>
    ''' Or, not OrElse, is used, so all three caches are always asked to clear their
    ''' non-protected entries. The result is True if any of them freed something.
    ''' </summary>
    Friend Function FreeSomeCacheLRUMemory() As Boolean
        Dim bRet As Boolean = False
        bRet = bRet Or mobjLinkAccountsCache.ClearNonProtected
        bRet = bRet Or mobjGLLinkAndReportingTreeUnitAccountsCache.ClearNonProtected
        bRet = bRet Or mobjReportingTreeUnitAccountsCache.ClearNonProtected
        Return bRet
    End Function

    Private Sub ClearExclusions()
    End Sub

    ''' <summary>
    ''' Is64BitProcess reports the process, not the operating system. Only a 64-bit process
    ''' therefore gets the 64-bit message.
    ''' </summary>
    Public Sub Database_AboveThresholdWarningEventHandler()
        Dim blnCancelExceptionBubble As Boolean = False
        If Environment.Is64BitProcess Then
            RaiseEvent LoadWarning(StringResourceTable.GetStringByResourceID("WARNING_LARGE_DATA_64BIT", ""))
        Else
            '2.5 GB on a 32-bit machine - above this MAY cause an out of memory error
            If mobjExcelMemInfo.TotalPhysicalMemory >= 2572 Then
                RaiseEvent LoadWarning(StringResourceTable.GetStringByResourceID("WARNING_LARGE_DATA_32BIT_ABOVE3GB", ""))
            Else
                RaiseEvent LoadWarning(StringResourceTable.GetStringByResourceID("WARNING_LARGE_DATA_32BIT_NOT_ABOVE3GB", ""))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs only when a particular assembly file sits in the install directory. Any failure is
    ''' rethrown wrapped, with the full original text. LoadDataFromExcel ignores it.
    ''' </summary>
    Public Sub LaunchMemStoreDebugger()

        Dim strAssemblyName As String

        Dim objDebugData As Object


        Try

            Try

                'Get the path to the install directory
                strAssemblyName = My.Application.Info.DirectoryPath

                'Get the path to Evdavia.NET.DebugTools.dll
                strAssemblyName = IOUtilities.WrapPath(strAssemblyName) & "Evdavia.NET.DebugTools.dll"

                'Check if file exists
                If IO.File.Exists(strAssemblyName) = True Then

                    'Attempt to load
                    objDebugData = GetObject(strAssemblyName, " Evdavia.NET.DebugTools.Data")

                    objDebugData.Launch(Me.mobjReportDB)

                    If objDebugData Is Nothing Then
                        Throw New Exception("Evdavia.NET.DebugTools component not loaded")
                    End If

                End If

            Catch ex As Exception
                'Additional info added to exception thrown
                Throw New Exception("Exception occurred instantiating Evdavia.NET.DebugTools:" & Environment.NewLine & Environment.NewLine & ex.ToString())
            End Try

        Finally

            objDebugData = Nothing

        End Try
    End Sub

    Public Function GetObject(ByVal Assembly As String, ByVal ClassID As String, Optional ByVal argstopass() As Object = Nothing) As Object

        Dim objAssembly As Reflection.Assembly
        Dim varReturnObject As Object
        objAssembly = Nothing
        varReturnObject = Nothing

        Try

            Dim assemblyPath As String
            ' A name containing "\" is used as a path as given. Anything else is resolved
            ' against the application directory.
            If Assembly.Contains("\") Then
                assemblyPath = Assembly
            Else
                assemblyPath = My.Application.Info.DirectoryPath & "\" & Assembly
            End If

            If IO.File.Exists(assemblyPath) Then
                Try
                    objAssembly = Reflection.Assembly.LoadFrom(assemblyPath)
                Catch ex As Exception
                    Throw New Exception(String.Format("Could not load the assembly {0}. " & "\n\l" & " \n\l {1}", assemblyPath, ex.Message))
                End Try

                Try
                    If argstopass Is Nothing Then
                        ' CreateInstance returns Nothing when the type is not found, which is
                        ' why the result is checked below. Without arguments the class name is
                        ' matched ignoring case, and with arguments it is matched exactly.
                        varReturnObject = objAssembly.CreateInstance(ClassID, True)
                    Else
                        varReturnObject = objAssembly.CreateInstance(ClassID, False, System.Reflection.BindingFlags.CreateInstance, Nothing, argstopass, Nothing, Nothing)
                    End If

                    If varReturnObject Is Nothing Then
                        Throw New Exception(String.Format("Failed to get an instance of the Class {0} from {1}", ClassID, assemblyPath))
                    End If

                Catch ex As Exception
                    Throw New Exception(String.Format("Coluld not load the Class {0} from the the assembly {1}. " & "\n\l" & " \n\l  {2}", ClassID, assemblyPath, ex.Message))
                End Try
            Else
                Throw New Exception(String.Format("The assembly {0} could not be found.", assemblyPath))
            End If

            objAssembly = Nothing
            If varReturnObject Is Nothing Then
                Return Nothing
            Else
                Return varReturnObject
            End If


        Catch ex As Exception
            Throw ex
        Finally
            objAssembly = Nothing
            varReturnObject = Nothing
        End Try


    End Function

End Class
