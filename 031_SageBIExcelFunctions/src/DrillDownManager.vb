Imports Microsoft.Office.Interop

''' <summary>
''' Drives a drill-down from the active cell through the shared FinancialReportingBase cache and
''' mode flags.
''' </summary>
Friend Class DrillDownManager
    Private _excelApp As Excel.Application, _memstore As MemStore
    Public Sub New(excelApp As Excel.Application, memcache As MemStore)
        _excelApp = excelApp
        _memstore = memcache
    End Sub
    Private Function IsTransactionDrillDown() As Boolean
        Return (FinancialReportingBase.GetTransactionDrillDown() IsNot Nothing)
    End Function

    Friend Sub ExecuteDrillDownOnActiveCell()
        Dim expectedDrillableFunctionCount As Integer
        Try
            ' A blank cell returns an empty Formula, so there is nothing to evaluate.
            If String.IsNullOrEmpty(_excelApp.ActiveCell.Formula) Then
                Throw New DrillDownException(StringResourceTable.GetStringByResourceID("ERR_DRILLDOWN_EMPTYCELL"))
            End If
            'DD is initiated by double clicking a cell that contains a formula.

            '1. validate that cell function can be drilled down to account level.
            expectedDrillableFunctionCount = FinancialReportingBase.GetFormulaDrillDownToBalanceSupportedGLFunctionCount(_excelApp.ActiveCell.Formula)


            'Only cells with formulas that contain one and only one drillable function can be Drilled to account level.
            If expectedDrillableFunctionCount > 1 Then
                Throw New DrillDownException(StringResourceTable.GetStringByResourceID("ERR_DRILLDOWN_CELLFORMULA_HAS_MORE_THAN_ONE_DRILLABLE_FUNCTION"))
            End If
            If expectedDrillableFunctionCount = 0 Then
                Throw New DrillDownException(StringResourceTable.GetStringByResourceID("ERR_DRILLDOWN_CELLFORMULA_NOTDRILLABLE_TO_BALANCE"))
            End If
            ' Cleared first so result sets and cached calls from an earlier drill-down do not
            ' mix with this cell's calls.
            _memstore.ClearDrillToAccountBalanceLevelResultSets()
            FinancialReportingBase.ClearFunctionCallCache()
            ' Must be set before Evaluate so the calls made while evaluating land in the
            ' cleared cache.
            FinancialReportingBase.CacheFunctionCallMode = True
            'Evaluate to cache the DD enabled function calls in formula.
            _excelApp.Evaluate(_excelApp.ActiveCell.Formula)
            ' Capture ends before replay, and DrillMode stays on only while the cached calls
            ' execute.
            FinancialReportingBase.CacheFunctionCallMode = False
            FinancialReportingBase.DrillMode    = True
            Try
                FinancialReportingBase.ExecuteCachedFunctionCalls()
            Catch ex As Exception
                ' Any replay failure surfaces with this one message, as a plain Exception
                ' rather than a DrillDownException.
                Throw New Exception(StringResourceTable.GetStringByResourceID("ERR_DRILLDOWN_CACHED_FUNCTION_EVALUATION_FAILURE"))
            End Try

            FinancialReportingBase.DrillMode = False
            'If GL Account Balances were available, try drilling into transactions
            'If transactions are not available or the formula does not contain a drillable transaction function, then drill down to the account level.

            Dim expectedTransactionDrillDownFunctionCount As Integer
            ' Checked only after the replay, so that a transaction drill-down set up by it is
            ' seen. If it is Nothing, balances are shown instead.
            If IsTransactionDrillDown() Then
                'Validate a cell is drillable to account transactions.
                expectedTransactionDrillDownFunctionCount = FinancialReportingBase.GetFormulaDrillDownToTransactionSupportedGLFunctionCount(_excelApp.ActiveCell.Formula)
                'Only cells with a formulas that contain at least one drillable function can be Drilled to transaction level.
                If expectedTransactionDrillDownFunctionCount = 0 Then
                    Throw New DrillDownException(StringResourceTable.GetStringByResourceID("ERR_DRILLDOWN_CELLFORMULA_NOTDRILLABLE_TO_TRANSACTIONS"))
                End If

                'Exception will be thrown if SetupDrillDownToTransaction for the drillable account balance functin was not called.
                Dim drillDown As AccountTransactionDrillDownBase
                ' DirectCast throws InvalidCastException if the stored object is not an
                ' AccountTransactionDrillDownBase.
                drillDown = DirectCast(FinancialReportingBase.GetTransactionDrillDown(), AccountTransactionDrillDownBase)
                drillDown.Execute()

            Else
                Dim drillDown As AccountBalanceDrillDown
                drillDown = New AccountBalanceDrillDown(_excelApp, _memstore)
                drillDown.Execute()
            End If

        Finally
            'Reset drill mode to false after initiating drill down to account level.
            FinancialReportingBase.DrillMode = False
            ' Runs even when validation or evaluation throws, so the shared flags are never
            ' left set for later calls.
            FinancialReportingBase.CacheFunctionCallMode = False
        End Try
    End Sub
End Class
