' Fetches details for accounts a report is missing, using the in-memory report database and the
' RDA configuration. It finds the ACCOUNTS domain object and maps its Company, AccountKey and
' AccountNumber properties, via the aliases in the load query's SELECT list, to real column names.
' It then runs a DISTINCT select of all load-query columns, filtered by the companies and account
' keys taken from the missing accounts. When the config, the ACCOUNTS object, its load query or
' its properties are absent, it returns Nothing.
Imports Sage.BI.Data.MemoryDB
Imports Configuration = Sage.BI.ExcelFunctions.Sage.BI.ExcelFunctions.Configuration

Friend Class DefaultMissingAccountsConfiguration
    Implements IMissingAccountsConfiguration

    Private _memstore As MemStore
    Private _config As Configuration.RDAConfiguration

    Public Sub New(memstore As MemStore, config As Configuration.RDAConfiguration)
        _memstore = memstore
        _config = config
    End Sub

    ''' <summary>
    ''' Matches the object name case-insensitively and returns the first match; it returns Nothing
    ''' if any level of the config is missing.
    ''' </summary>
    Private Function GetAccountsDataObjectConfig() As Configuration.ReportingDomainObjectConfig
        If Not _config Is Nothing AndAlso Not _config.ReportingDomainModel Is Nothing AndAlso Not _config.ReportingDomainModel.DomainObjects Is Nothing Then
            For Each mc As Configuration.ReportingDomainObjectConfig In _config.ReportingDomainModel.DomainObjects
                If Not String.IsNullOrEmpty(mc.Name) AndAlso mc.Name.ToUpper() = "ACCOUNTS" Then
                    Return mc
                End If
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' The filter tests company and key separately, not as pairs. For example, missing (A,1) and
    ''' (B,2) give company IN (A,B) AND key IN (1,2), which also matches an account (A,2) if one
    ''' exists.
    ''' </summary>
    Function GetMissingAccountDetails(reportDB As Data.MemoryDB.Database, missingAccountKeys As System.Collections.Generic.List(Of UniqueAccountId)) As Data.MemoryDB.IResultSet Implements IMissingAccountsConfiguration.GetMissingAccountDetails
        Dim result As Data.MemoryDB.IResultSet = Nothing
        Dim accountsDOConfig As Configuration.ReportingDomainObjectConfig = Me.GetAccountsDataObjectConfig()
        If Not accountsDOConfig Is Nothing AndAlso Not accountsDOConfig.LoadQuery Is Nothing AndAlso Not accountsDOConfig.Properties Is Nothing Then
            Dim companyColumn, accountKeyColumn, accountNumberColumn As String
            Dim colList As New List(Of String)
            Dim keyList As New List(Of String)
            Dim noList As New List(Of String)
            Dim compList As New List(Of String)

            companyColumn = ""
            accountKeyColumn = ""
            accountNumberColumn = ""

            ' Each list is made distinct with a linear Contains check, so the query's IN lists
            ' carry no repeats.
            For Each uak As UniqueAccountId In missingAccountKeys
                If Not compList.Contains(uak.Company) Then
                    compList.Add(uak.Company)
                End If

                If Not keyList.Contains(uak.AccountKey) Then
                    keyList.Add(uak.AccountKey)
                End If

                If Not noList.Contains(uak.AccountNumber) Then
                    noList.Add(uak.AccountNumber)
                End If
            Next

            ' Property names are compared in upper case; if a name appears twice, the later
            ' property's DataSourceName wins.
            For Each pr As Configuration.ReportingDomainObjectProperty In accountsDOConfig.Properties
                Select Case pr.Name.ToUpper
                    Case "COMPANY"
                        companyColumn = pr.DataSourceName

                    Case "ACCOUNTKEY"
                        accountKeyColumn = pr.DataSourceName

                    Case "ACCOUNTNUMBER"
                        accountNumberColumn = pr.DataSourceName

                End Select
            Next

            ' Mapping runs in two steps: a property's DataSourceName is matched against a SELECT
            ' alias and replaced with that column's Name; for example, alias cmp with Name
            ' t.company_code turns companyColumn from cmp into t.company_code. With no matching
            ' alias, the DataSourceName is used unchanged.
            For Each s As Configuration.ConfigSELECTColumn In accountsDOConfig.LoadQuery.SELECTColumns
                colList.Add(s.Name)

                If s.AliasName = companyColumn Then
                    companyColumn = s.Name
                End If

                If s.AliasName = accountKeyColumn Then
                    accountKeyColumn = s.Name
                End If

                If s.AliasName = accountNumberColumn Then
                    accountNumberColumn = s.Name
                End If

            Next

            Dim tableName As String = accountsDOConfig.LoadQuery.FROM.TableName

            result = reportDB.SELECT.DISTINCT.COLUMNS(colList.ToArray).FROM(tableName).WHERE.COLUMN(companyColumn).IN(compList.ToArray).AND.COLUMN(accountKeyColumn).IN(keyList.ToArray).Execute()
        End If
        Return result
    End Function
End Class
