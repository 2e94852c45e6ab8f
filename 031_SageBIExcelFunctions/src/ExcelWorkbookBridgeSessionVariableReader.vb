''' <summary>
''' The session variables a workbook carries for the integration bridge: its names beginning SV_ (the prefix is
''' dropped from the variable's name). Those beginning SV_ENCPT_ hold scrambled values and are not public.
''' </summary>
Friend Class ExcelWorkbookBridgeSessionVariableReader

    Private Const SESSION_VARIABLE_PREFIX As String = "SV_"
    Private Const PRIVATE_SESSION_VARIABLE_PREFIX As String = "SV_ENCPT_"

    Private mlstSessionVariables As New List(Of BridgeSessionVariable)

    Public Sub New(ByVal workbook As Microsoft.Office.Interop.Excel.Workbook)
        For Each objName As Object In workbook.Names
            Dim strName As String = objName.Name
            If strName.StartsWith(SESSION_VARIABLE_PREFIX, StringComparison.OrdinalIgnoreCase) Then
                mlstSessionVariables.Add(New BridgeSessionVariable(strName.Substring(SESSION_VARIABLE_PREFIX.Length),
                                                                   ExcelUtilities.NamedRangeToString(objName.Value),
                                                                   Not strName.StartsWith(PRIVATE_SESSION_VARIABLE_PREFIX, StringComparison.OrdinalIgnoreCase)))
            End If
        Next
    End Sub

    Public ReadOnly Property SessionVariables() As List(Of BridgeSessionVariable)
        Get
            Return mlstSessionVariables
        End Get
    End Property
End Class
