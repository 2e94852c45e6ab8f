' Drills down to transactions by running a report through an SDK and writing its recordset to a
' new sheet. The base class keeps an ordered list of name/value parameters that callers fill
' through AddParameter before calling Execute. The Intelligence variant reads the SDK location and
' database type from workbook names, opens SDKInfo, fetches an ADODB recordset for the tenant,
' report and parameters, then builds a uniquely named sheet with date and time column formats and
' a table. Excel alerts are off during the run and restored afterwards, and the recordset and SDK
' are released whether the run succeeds or fails.
Imports Sage.BI.ExcelFunctions.Sage.BI.ExcelFunctions.AccountTransaction
Imports Sage.BI.Diagnostics

''' <summary>
''' The list is created in the constructor and Parameters returns that same instance, so changes
''' made through the property reach Execute too.
''' </summary>
Public MustInherit Class AccountTransactionDrillDownBase
    Private mlstParams As List(Of TransactionDrillDownParameter)

    Public MustOverride Sub Execute()

    ''' <summary>
    ''' Duplicate names are kept, and the list keeps the order in which they were added.
    ''' </summary>
    Public Sub AddParameter(name As String, value As String)
        mlstParams.Add(New TransactionDrillDownParameter(name, value))
    End Sub

    Public ReadOnly Property Parameters As List(Of TransactionDrillDownParameter)
        Get
            Return mlstParams
        End Get
    End Property

    Protected Sub New()
        mlstParams = New List(Of TransactionDrillDownParameter)
    End Sub

End Class

Public Class AccountTransactionDrillDownViaIntelligence
    Inherits AccountTransactionDrillDownBase

    Private _excelApp As Microsoft.Office.Interop.Excel.Application
    Private _tenantCode As String
    Private _reportName As String

    Public Sub New(excelApp As Microsoft.Office.Interop.Excel.Application, tenantCode As String, reportName As String)
        _excelApp = excelApp
        _tenantCode = tenantCode
        _reportName = reportName
    End Sub

    ''' <summary>
    ''' A workbook name's Value is its formula text, e.g. ="abc"; Mid from 3 drops the leading ="
    ''' and the second Mid drops the closing quote, giving abc. This runs inside Execute's Try, so a
    ''' missing name ends as a DrillDownException.
    ''' </summary>
    Private Function GetSDKPath() As String
        Dim sPath As String
        sPath = _excelApp.ActiveWorkbook.Names.Item("ENG_BI_CORE_LOCATION").Value

        sPath = Mid(sPath, 3)
        sPath = Mid(sPath, 1, Len(sPath) - 1)
        Return sPath
    End Function

    ''' <summary>
    ''' Returns -1 when SV_DBTYPE is absent or its unquoted text is not an integer; for example,
    ''' ="2" is stripped the same way as the SDK path and yields 2.
    ''' </summary>
    Private Function GetDBType() As Integer
        Dim nameExist As Boolean
        Dim iDBType As Integer
        Dim SDBType As String
        nameExist = ExcelUtilities.DoesNameExistInWorkbook("SV_DBTYPE", _excelApp.ActiveWorkbook)
        If nameExist = True Then
            iDBType = -1
            SDBType = _excelApp.ActiveWorkbook.Names.Item("SV_DBTYPE").Value
            SDBType = Mid(SDBType, 3)
            SDBType = Mid(SDBType, 1, Len(SDBType) - 1)
            If Integer.TryParse(SDBType, iDBType) = True Then
                Return iDBType
            Else
                Return -1
            End If

        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Uses the same free-name search as the balance drill-down, but with the transaction sheet
    ''' prefix.
    ''' </summary>
    Private Function GetDrillSheetName() As String
        Dim drillSheetCleanName As String = StringResourceTable.GetStringByResourceID("LABEL_TRANSACTION_DRILLDOWN_SHEET_PREFIX")
        Dim drillSheetIndex As Integer = 0
        Dim notFound As Boolean = False

        Do While notFound = False
            notFound = True
            For Each item As Object In _excelApp.ActiveWorkbook.Worksheets
                If item.Name = drillSheetCleanName & If(drillSheetIndex = 0, "", "(" & drillSheetIndex & ")") Then
                    notFound = False
                    Exit For
                End If
            Next
            If notFound = False Then
                drillSheetIndex += 1
            End If
        Loop

        Return drillSheetCleanName & If(drillSheetIndex = 0, "", "(" & drillSheetIndex & ")")

    End Function

    Public Overrides Sub Execute()
        Dim sdk As SDKInfo = Nothing
        Dim oRs As ADODB.Recordset = Nothing

        ' The user's own DisplayAlerts setting is saved so the Finally block can restore it
        ' whether or not the drill succeeds.
        Dim previousDisplayAlert As Boolean = _excelApp.DisplayAlerts

        Try
            _excelApp.DisplayAlerts = False

            sdk = New SDKInfo(Me.GetSDKPath(), Me.GetDBType(), _excelApp.ActiveWorkbook)
            oRs = sdk.GetDrillDownDataFromDrillDownReport(_tenantCode, _reportName, Me.Parameters)

            If oRs.RecordCount <= 0 Then
                Throw New DrillDownException(StringResourceTable.GetStringByResourceID("ERR_DRILL_TRANSACTION_DRILLDOWN_NODATA"))
            End If

            Dim lstDateInteger As New List(Of Integer)(), lstFloatInteger As New List(Of Integer)()
            Dim oWS As Microsoft.Office.Interop.Excel.Worksheet
            oWS = CType(_excelApp.ActiveWorkbook.Worksheets.Add(, _excelApp.ActiveWorkbook.ActiveSheet), Microsoft.Office.Interop.Excel.Worksheet)
            oWS.Select()
            oWS.Activate()

            oWS.Name = Me.GetDrillSheetName()

            ' Row 1 gets the field names. The 1-based numbers of date-type and adDBTime columns
            ' are collected so their formats can be set below.
            For i As Integer = 0 To oRs.Fields.Count - 1
                oWS.Cells(1, i + 1).Value = oRs.Fields(i).Name

                If oRs.Fields(i).Type = ADODB.DataTypeEnum.adDate OrElse
                    oRs.Fields(i).Type = ADODB.DataTypeEnum.adDBDate OrElse
                    oRs.Fields(i).Type = ADODB.DataTypeEnum.adDBTimeStamp Then
                    lstDateInteger.Add(i + 1)

                ElseIf oRs.Fields(i).Type = ADODB.DataTypeEnum.adDBTime Then
                    lstFloatInteger.Add(i + 1)
                End If
            Next i
            ' Formats are set on whole columns before the paste so the incoming values show as
            ' dates and times, not as serial numbers.
            For Each j As Integer In lstDateInteger
                oWS.Columns(j, Type.Missing).NumberFormat = "m/d/yyyy"
            Next
            For Each j As Integer In lstFloatInteger
                oWS.Columns(j, Type.Missing).NumberFormat = "hh:mm:ss"
            Next

            ' CopyFromRecordSet pastes from the recordset's current position into A2 and the cells
            ' after it, directly under the header row.
            oWS.Cells(2, 1).CopyFromRecordSet(oRs)

            ' The sheet is new and starts at A1, so UsedRange matches the header plus the pasted
            ' rows; xlYes treats row 1 as headers.
            oWS.ListObjects.Add(Microsoft.Office.Interop.Excel.XlListObjectSourceType.xlSrcRange _
                                , oWS.Range(oWS.Cells(1, 1), oWS.Cells(oWS.UsedRange.Rows.Count, oWS.UsedRange.Columns.Count)) _
                                , , Microsoft.Office.Interop.Excel.XlYesNoGuess.xlYes)

        Catch ex As Exception
            ' Every failure, including the no-data error, leaves as a DrillDownException. The
            ' wrapper takes ex itself as its inner exception.
            Throw New DrillDownException(ex.Message, ex)
        Finally
            _excelApp.DisplayAlerts = previousDisplayAlert
            If oRs IsNot Nothing Then
                ' A COM recordset is released here rather than left to the garbage collector.
                If System.Runtime.InteropServices.Marshal.IsComObject(oRs) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oRs)
                oRs = Nothing
            End If
            If sdk IsNot Nothing Then
                sdk.Dispose()
                sdk = Nothing
            End If
        End Try
    End Sub
End Class
