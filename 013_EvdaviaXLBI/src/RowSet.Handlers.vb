Partial Public Class RowSet
    ''' <summary>
    ''' A calc row in this set has its new calculation checked against the set's data and calc rows.
    ''' </summary>
    Private Sub CalcRow_BeforeSettingCalc_Parse(calc As String, ByRef parseResult As ExpressionParser.ParseResult)
        parseResult = Me.ParseCalculation(calc)
    End Sub
End Class
