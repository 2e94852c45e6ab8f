Option Explicit On
Imports Sage.BI.ExcelFunctions.UI
Imports ADODB

''' <summary>
''' Holds the integration settings resolved when the object is built, namely MetadataPath,
''' IntegrationKey and the integrated-connection flag. GetDrillDownDataFromDrillDownReport then uses
''' them to find a report's query in the metabase file and run it against the target database.
''' </summary>
Friend Class SDKInfo

#Region "Variables"
    ''' <summary>
    ''' ProgID passed to CreateObject by COMInteropBridge.
    ''' </summary>
    Private Const CLSID_COM_BRIDGE As String = "Evdavia.NET.COM.Bridge"
    ''' <summary>
    ''' ProgID for the bridge wrapper; the constructor and GetIntegratedConnectionString each create
    ''' their own instance from it.
    ''' </summary>
    Private Const CLSID_COM_BRIDGE_WRAPPER As String = "PLComBridgeWrapperNET4.SDKInfo"
    ''' <summary>
    ''' Kept so GetIntegratedConnectionString can initialise a fresh wrapper instance with the same
    ''' path the constructor used.
    ''' </summary>
    Private mstrIntegrationPath As String
    Private mstrMetadataPath As String
    Private mstrIntegrationKey As String
    ''' <summary>
    ''' Set only in the non-pre-BI branch of the constructor; otherwise it stays False and
    ''' drill-down builds its connection from the tenant cache.
    ''' </summary>
    Private mblnUsesIntegratedDatabaseConnection As Boolean
    ''' <summary>
    ''' Overwritten by every GetIntegratedConnectionString call; nothing else reads it.
    ''' </summary>
    Private mstrIntegratedDatabaseConnectionString As String

    ''' <summary>
    ''' Decryption key for the db_pswd values read from tenant_conn_cache during drill-down.
    ''' </summary>
    Private Const CACHE_PASSWORD_ENCRPYT_KEY As String = "<cache-password-key>"
    ''' <summary>
    ''' Replaced on every drill-down call after the previous instance is released; Dispose releases
    ''' the last one.
    ''' </summary>
    Private mobjADODBFactory As Object
    ''' <summary>
    ''' Workbook whose named ranges supply the workbook-stored integrated connection settings.
    ''' </summary>
    Private mobjWB As Object
#End Region

    Friend Sub New(ByVal integrationSDKPath As String, ByVal dbtypeFromWorkbookNamedRange As Integer, ByVal workbook As Object)
        mobjWB = workbook
        'Point to the BI Platform install location
        mstrIntegrationPath = integrationSDKPath
        ' Pre-BI branch: no SDK object is created, so the integration key stays empty and both
        ' IsSage300 and IsSageMAS200SQL return False afterwards.
        If IsPreBICoreRaltaza(workbook) Then
            'Metadata is independent of the SDK for raltaza pro
            mstrMetadataPath = IOUtilities.WrapPath(GetRaltazaSharedDataLocation(True)) & "BXDATA"
            mstrIntegrationKey = ""
        Else
            Dim objIntegrationSDK As Object
            ' Session variables are added to the wrapper before initialise is called, so they are
            ' present when the SDK initialises.
            objIntegrationSDK = COMInteropBridgeWrapper()

            'Copy the session variables from this workbook to the session
            Dim oBridgeSessionVariableReader As New ExcelWorkbookBridgeSessionVariableReader(DirectCast(workbook, Microsoft.Office.Interop.Excel.Workbook))
            For Each item As BridgeSessionVariable In oBridgeSessionVariableReader.SessionVariables
                objIntegrationSDK.AddSessionVariable(item.Name, item.Value, item.IsPublic)
            Next
            'Initialise with Sage Integration SDK
            objIntegrationSDK.initialise(integrationSDKPath, "EN")

            mstrMetadataPath = objIntegrationSDK.MetadataPath
            mstrIntegrationKey = objIntegrationSDK.IntegrationKey

            mblnUsesIntegratedDatabaseConnection = objIntegrationSDK.UsesIntegratedDatabaseConnection
        End If

        ' Only the pre-BI path gets a SQL or PVS subfolder appended here; any other database type
        ' leaves the path as built above.
        If IsPreBICoreRaltaza(workbook) AndAlso Not String.IsNullOrEmpty(mstrMetadataPath) Then
            If dbtypeFromWorkbookNamedRange = DB_TYPE.DB_MSSQL Or dbtypeFromWorkbookNamedRange = DB_TYPE.DB_XQPVS Then
                'Metadata path changes with MSSQLServer or PVS (psql)
                If dbtypeFromWorkbookNamedRange = DB_TYPE.DB_MSSQL Then
                    mstrMetadataPath = IOUtilities.WrapPath(mstrMetadataPath) & "SQL"
                End If
                If dbtypeFromWorkbookNamedRange = DB_TYPE.DB_XQPVS Then
                    mstrMetadataPath = IOUtilities.WrapPath(mstrMetadataPath) & "PVS"
                End If
                mstrMetadataPath = IOUtilities.WrapPath(mstrMetadataPath)
            End If
        End If

        ' Cannot overlap with the block above, because the pre-BI path leaves the integration key
        ' empty. Example with DB_MSSQL: "C:\Meta\PVS\" loses its trailing separator, loses "PVS"
        ' to give "C:\Meta\", gains "SQL" and ends as "C:\Meta\SQL\".
        If IsSage300() AndAlso Not String.IsNullOrEmpty(mstrMetadataPath) Then
            If dbtypeFromWorkbookNamedRange = DB_TYPE.DB_MSSQL Or dbtypeFromWorkbookNamedRange = DB_TYPE.DB_XQPVS Then
                'Metadata path changes with MSSQLServer or PVS (psql)
                If mstrMetadataPath.EndsWith("\\") Then
                    mstrMetadataPath = mstrMetadataPath.Substring(0, mstrMetadataPath.Length - 2)
                End If
                If mstrMetadataPath.EndsWith("\") Then
                    mstrMetadataPath = mstrMetadataPath.Substring(0, mstrMetadataPath.Length - 1)
                End If

                ' Case-insensitive check. Removing three characters keeps the backslash before the
                ' folder name. A path without either folder only gains the trailing "\".
                If mstrMetadataPath.ToUpper().EndsWith("\SQL") OrElse
                   mstrMetadataPath.ToUpper().EndsWith("\PVS") Then
                    mstrMetadataPath = mstrMetadataPath.Substring(0, mstrMetadataPath.Length - 3)
                    If dbtypeFromWorkbookNamedRange = DB_TYPE.DB_MSSQL Then
                        mstrMetadataPath = mstrMetadataPath & "SQL"
                    ElseIf dbtypeFromWorkbookNamedRange = DB_TYPE.DB_XQPVS Then
                        mstrMetadataPath = mstrMetadataPath & "PVS"
                    End If
                End If
                mstrMetadataPath = mstrMetadataPath + "\"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns a new late-bound object for CLSID_COM_BRIDGE; CreateObject raises if the ProgID is
    ''' not registered.
    ''' </summary>
    Private Function COMInteropBridge() As Object
        Dim objIntegrationCOMBridge As Object
        objIntegrationCOMBridge = CreateObject(CLSID_COM_BRIDGE)
        COMInteropBridge = objIntegrationCOMBridge
        objIntegrationCOMBridge = Nothing
    End Function

    ''' <summary>
    ''' Each call creates a separate wrapper instance, so state from initialise is not shared
    ''' between callers.
    ''' </summary>
    Private Function COMInteropBridgeWrapper() As Object
        Dim objIntegrationCOMBridgeWrapper As Object
        objIntegrationCOMBridgeWrapper = CreateObject(CLSID_COM_BRIDGE_WRAPPER)
        COMInteropBridgeWrapper = objIntegrationCOMBridgeWrapper
        objIntegrationCOMBridgeWrapper = Nothing
    End Function

    ''' <summary>
    ''' GetDrillDownDataFromDrillDownReport appends the metabase file name directly to this value.
    ''' </summary>
    Public ReadOnly Property MetadataPath() As String
        Get

            MetadataPath = mstrMetadataPath

        End Get

    End Property

    ''' <summary>
    ''' Empty on the pre-BI path; otherwise whatever the SDK reported.
    ''' </summary>
    Public ReadOnly Property IntegrationKey() As String
        Get

            IntegrationKey = mstrIntegrationKey

        End Get

    End Property

    ''' <summary>
    ''' Example: "ACME" becomes "MAS_ACME" when IsSageMAS200SQL is True. The drill-down loop then
    ''' compares it to cached codes case-insensitively.
    ''' </summary>
    Private Function GetRightTenantCode(ByVal fromTenantCode As String) As String

        'Add MAS_ prefix for Sage MAS 200 SQL
        If IsSageMAS200SQL() Then
            Return "MAS_" & fromTenantCode
        End If

        Return fromTenantCode
    End Function

    Private Function IsSageMAS200SQL() As Boolean
        ' Exact comparison with no trimming, unlike IsSage300.
        Return mstrIntegrationKey = "70a5d5ba-0406-4d33-acb5-4cc5766f7b4c"
    End Function

    Private Function IsSage300() As Boolean
        ' Null or empty keys short-circuit before Trim, so they return False rather than raising.
        Return (Not String.IsNullOrEmpty(mstrIntegrationKey)) AndAlso mstrIntegrationKey.Trim() = "623b6a17-7367-43da-8c59-88b78ff2e01f"
    End Function

    ''' <summary>
    ''' Returns "" unless all four named ranges exist. Otherwise it fills %SERVER%, %CAT%, %UID% and
    ''' %PWD% in the metabase format, and leaves any other placeholder untouched.
    ''' </summary>
    Private Function GetIntegratedConnectionStringFromWorkbook(ByVal connectionStringFormat As String) As String
        If Not DoesDBNamedRangesExistInWorkbook() Then
            Return ""
        End If

        Dim server, catalog, UID, PWD As String
        server = ""
        catalog = ""
        UID = ""
        PWD = ""

        Dim sEncPwd As String = "<workbook-credentials-key>"

        Dim connStr As String = connectionStringFormat

        server = ExcelUtilities.NamedRangeToString(mobjWB.Names("SV_AUTO_CONN_SERVER").Value)
        catalog = ExcelUtilities.NamedRangeToString(mobjWB.Names("SV_AUTO_CONN_CATALOG").Value)

        UID = SecString.Unscramble(ExcelUtilities.NamedRangeToString(mobjWB.Names("SV_ENCPT_AUTO_CONN_USER").Value), sEncPwd)
        PWD = SecString.Unscramble(ExcelUtilities.NamedRangeToString(mobjWB.Names("SV_ENCPT_AUTO_CONN_PASSWORD").Value), sEncPwd)
        ' The unscrambled value carries a five-character prefix that is dropped. "abcdeuser1"
        ' yields "user1", and any value of five characters or fewer yields "".
        If String.IsNullOrEmpty(UID) OrElse UID.Length <= 5 Then
            UID = ""
        Else
            UID = UID.Substring(5)
        End If
        If String.IsNullOrEmpty(PWD) OrElse PWD.Length <= 5 Then
            PWD = ""
        Else
            PWD = PWD.Substring(5)
        End If
        connStr = connectionStringFormat.Replace("%SERVER%", server)
        connStr = connStr.Replace("%CAT%", catalog)
        connStr = connStr.Replace("%UID%", UID)
        connStr = connStr.Replace("%PWD%", PWD)
        Return connStr
    End Function
    ''' <summary>
    ''' Requires all four names. A missing workbook or any one absent name returns False.
    ''' </summary>
    Private Function DoesDBNamedRangesExistInWorkbook() As Boolean
        If mobjWB Is Nothing Then
            Return False
        End If
        If ExcelUtilities.DoesNameExistInWorkbook("SV_AUTO_CONN_SERVER", mobjWB) = False OrElse
            ExcelUtilities.DoesNameExistInWorkbook("SV_AUTO_CONN_CATALOG", mobjWB) = False OrElse
            ExcelUtilities.DoesNameExistInWorkbook("SV_ENCPT_AUTO_CONN_USER", mobjWB) = False OrElse
            ExcelUtilities.DoesNameExistInWorkbook("SV_ENCPT_AUTO_CONN_PASSWORD", mobjWB) = False Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Ignores the metabase format string and returns the SDK's complete connection string. Returns
    ''' "" when the integrated flag is off.
    ''' </summary>
    Private Function GetIntegratedConnectionString() As String

        If mblnUsesIntegratedDatabaseConnection = False Then
            Return ""
        End If
        Dim retString As String = ""

        Dim objIntegrationSDK As Object
        objIntegrationSDK = COMInteropBridgeWrapper()

        'initialise with Sage Integration SDK
        objIntegrationSDK.Initialise(mstrIntegrationPath, "EN")
        mstrIntegratedDatabaseConnectionString = objIntegrationSDK.GetIntegratedDatabaseConnectionString()

        retString = mstrIntegratedDatabaseConnectionString
        Return retString

    End Function

    ''' <summary>
    ''' Chain of lookups: report by name, type-1 report_entity to container, container to source SQL
    ''' and connection_info, then connection_type to format. Each empty lookup throws a resource
    ''' message. The returned recordset keeps its target connection open; only the metabase
    ''' connection is closed here.
    ''' </summary>
    Public Function GetDrillDownDataFromDrillDownReport(tenantCode As String, drillDownReportName As String, parameters As List(Of TransactionDrillDownParameter)) As ADODB.Recordset
        Const METABASE_PROVIDER As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source={0};Jet OLEDB:Database Password=<metabase-password>"
        Dim metabaseConnString As String = String.Format(METABASE_PROVIDER, Me.MetadataPath & "evdavia.svd")

        ' Releases the factory from the previous call before creating a new one.
        If mobjADODBFactory IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(mobjADODBFactory) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(mobjADODBFactory)
        mobjADODBFactory = CreateObject("PLADOWrapper.CADOFactory")
        With mobjADODBFactory

            Dim cn As Object
            cn = mobjADODBFactory.NewADODBConnection
            cn.ConnectionString = metabaseConnString
            Try
                cn.Open()
            Catch ex As Exception
                ' The original exception is kept as InnerException, and its message is passed into
                ' the resource text.
                Throw New Exception(StringResourceTable.GetStringByResourceID("ERR_DRILL_COULDNT_CONNECT_TO_METABASE", ex.Message), ex)
            End Try
            Try
                'Read the drilldown report definition from the metabase
                Dim sql As String
                ' Doubling apostrophes keeps the name inside the literal, so "O'Neil" is sent as
                ' 'O''Neil'.
                sql = "select id, name from report where name = '" + drillDownReportName.Replace("'", "''") + "'"
                Dim rs As Object = cn.execute(sql)
                ' EOF and BOF both true means no rows. Only the first row of each lookup is used.
                If rs.EOF And rs.BOF Then
                    Throw New Exception(StringResourceTable.GetStringByResourceID("ERR_DRILL_COULDNT_LOCATE_DRILLDOWN_REPORT", drillDownReportName))
                End If
                Dim drillDownReportId As Long
                drillDownReportId = rs.Fields("id").Value
                ' Only report_entity rows with report_entity_type_id 1 are considered; the first
                ' one's entity_id is taken as the container.
                sql = "select id, entity_id from report_entity where report_entity_type_id = 1 and report_id = " & drillDownReportId
                rs = cn.execute(sql)
                If rs.EOF And rs.BOF Then
                    Throw New Exception(StringResourceTable.GetStringByResourceID("ERR_DRILL_COULDNT_LOCATE_DRILLDOWN_REPORT_CONTAINER_LINK", drillDownReportName))
                End If
                Dim connid As Long
                Dim containerId As Long
                connid = rs.Fields("id").Value
                containerId = rs.Fields("entity_id").Value
                sql = "select [connection_info_id],[source] from [container] where id = " & containerId
                rs = cn.execute(sql)
                If rs.EOF And rs.BOF Then
                    Throw New Exception(StringResourceTable.GetStringByResourceID("ERR_DRILL_DRILLDOWN_REPORT_CONTAINER_DOESNT_EXIST", containerId, drillDownReportName))
                End If
                Dim SQLStatement As String
                SQLStatement = rs.Fields("source").Value

                Dim connectioninfoID As String
                connectioninfoID = rs.Fields("connection_info_id").Value

                Dim connectionStringformat As String
                Dim connectiontypeID As String
                connectionStringformat = ""
                connectiontypeID = ""
                sql = "select [connection_type].[id], [connection_type].[format] from [connection_info] INNER JOIN [connection_type] ON [connection_info].[connection_type_id] = [connection_type].[id] where [connection_info].[id] = " & connectioninfoID
                rs = cn.execute(sql)

                If rs.EOF And rs.BOF Then
                    Throw New Exception(StringResourceTable.GetStringByResourceID("ERR_DRILL_DRILLDOWN_REPORT_CONNECTION_DOESNT_EXIST", connectioninfoID, drillDownReportName))
                End If

                connectiontypeID = rs.Fields("id").Value
                connectionStringformat = rs.Fields("format").Value

                Dim connectionString As String
                ' When integrated, workbook named ranges take precedence. Otherwise the SDK string
                ' is used and the metabase format is ignored.
                If Me.mblnUsesIntegratedDatabaseConnection Then
                    If DoesDBNamedRangesExistInWorkbook() Then
                        connectionString = GetIntegratedConnectionStringFromWorkbook(connectionStringformat)
                    Else
                        connectionString = GetIntegratedConnectionString()
                    End If

                Else
                    ' Fetches every cached tenant for this connection type; the matching tenant is
                    ' chosen client-side in the loop below.
                    sql = "select [tenant].[code], [tenant].[name], [tenant_conn_cache].[db_server], [tenant_conn_cache].[db_catalog], [tenant_conn_cache].[db_uid], [tenant_conn_cache].[db_pswd] from [tenant] INNER JOIN [tenant_conn_cache] ON [tenant].[id] = [tenant_conn_cache].[tenant_id] WHERE [tenant_conn_cache].[conn_type_id] = " & connectiontypeID
                    rs = cn.execute(sql)

                    Dim server As String
                    Dim catalog As String
                    Dim UID As String
                    Dim PWD As String
                    server = ""
                    catalog = ""
                    UID = ""
                    PWD = ""

                    Dim bMatchFound As Boolean = False

                    ' The loop does not stop at a match, so if several rows match, the last one's
                    ' values win. DBNull fields leave "" in place.
                    Do While Not rs.EOF
                        If StringUtilities.SafeValToStringUpper(rs.Fields("code").Value) = StringUtilities.SafeValToStringUpper(GetRightTenantCode(tenantCode)) Then
                            'matching tenant code
                            If rs.Fields("db_server").Value IsNot System.DBNull.Value Then server = rs.Fields("db_server").Value
                            If rs.Fields("db_catalog").Value IsNot System.DBNull.Value Then catalog = rs.Fields("db_catalog").Value
                            If rs.Fields("db_uid").Value IsNot System.DBNull.Value Then UID = rs.Fields("db_uid").Value
                            If rs.Fields("db_pswd").Value IsNot System.DBNull.Value Then PWD = rs.Fields("db_pswd").Value
                            bMatchFound = True
                        End If
                        rs.MoveNext()
                    Loop

                    If Not bMatchFound Then
                        ' The message reports the caller's tenantCode, not the MAS_-prefixed form
                        ' that was compared.
                        Throw New Exception(StringResourceTable.GetStringByResourceID("ERR_DRILL_DRILLDOWN_TENANTCODE_DOESNT_EXIST_IN_TENANT_CACHE", tenantCode))
                    End If

                    Dim pwd2 As String
                    pwd2 = ""
                    'create instance of Blowfisher Encryptor and DecryptString in PWD
                    If Not String.IsNullOrEmpty(PWD) Then
                        Dim encrypt As New clsBlowfish
                        ' Decrypt the password with encrpyt/decrypt key
                        pwd2 = encrypt.DecryptString(PWD, CACHE_PASSWORD_ENCRPYT_KEY, False)
                    Else
                        pwd2 = ""
                    End If

                    connectionString = connectionStringformat.Replace("%SERVER%", server)
                    connectionString = connectionString.Replace("%CAT%", catalog)
                    connectionString = connectionString.Replace("%UID%", UID)
                    connectionString = connectionString.Replace("%PWD%", pwd2)

                End If
                'Apply parameters to drilldown report query
                Dim con As Object
                Dim rdInternal As Object


                Dim cmd As Object 'ADOCommand
                con = mobjADODBFactory.NewADODBConnection
                rdInternal = mobjADODBFactory.NewADODBRecordset

                con.ConnectionString = connectionString
                ' The command timeout is in seconds.
                con.CommandTimeout = 300 'wait up to 5 minutes for commands
                con.Open()

                cmd = mobjADODBFactory.NewADODBCommand()
                'Each placeholder, with its quotes where the query quotes it, becomes a ? whose value is appended in the order they occur
                If parameters.Count > 0 Then
                    ' Names are regex-escaped and joined with "|", and each one matches quoted or
                    ' bare. With @From and @To, "d >= '@From' AND d <= @To" becomes "d >= ? AND d
                    ' <= ?", with @From appended first and @To second. A name used twice appends
                    ' two parameters.
                    Dim names As String = String.Join("|", parameters.Select(Function(p) System.Text.RegularExpressions.Regex.Escape(p.Name)))
                    SQLStatement = System.Text.RegularExpressions.Regex.Replace(SQLStatement, "'(" & names & ")'|" & names,
                        Function(m)
                            Dim p As TransactionDrillDownParameter = parameters.Find(Function(x) x.Name = m.Value.Trim("'"c))
                            ' Values are bound as wide strings, with a declared size of at least 1
                            ' so an empty value still gets a valid size.
                            cmd.Parameters.Append(cmd.CreateParameter(p.Name, DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, Math.Max(1, Len(p.Value)), p.Value))
                            Return "?"
                        End Function)
                End If

                With cmd
                    .ActiveConnection = con
                    .CommandTimeout = 300
                    .CommandText = SQLStatement
                    .CommandType = CommandTypeEnum.adCmdText
                End With

                ' Opening from the command makes the appended parameters bind to the ? markers.
                ' The client-side static read-only cursor is what the caller receives.
                With rdInternal
                    .ActiveConnection = con
                    .CursorLocation = CursorLocationEnum.adUseClient
                    .CursorType = CursorTypeEnum.adOpenStatic
                    .LockType = LockTypeEnum.adLockReadOnly
                    .Open(cmd, , , LockTypeEnum.adLockReadOnly)
                End With
                ' con stays open as the recordset's ActiveConnection; closing it is left to
                ' whoever owns the recordset.
                GetDrillDownDataFromDrillDownReport = rdInternal
            Finally
                ' Runs on success and on every throw above, once cn.Open has succeeded.
                cn.Close()
            End Try
        End With
    End Function

    ''' <summary>
    ''' Releases only the factory; recordsets already returned are not touched.
    ''' </summary>
    Friend Sub Dispose()
        If mobjADODBFactory IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(mobjADODBFactory) Then
            System.Runtime.InteropServices.Marshal.ReleaseComObject(mobjADODBFactory)
        End If
    End Sub

End Class
