''' <summary>
''' Exception for a set of column values that repeats in a financial data object, carrying the
''' object name, the row number and two arrays of column names and values that are matched by index.
''' The message is built again each time Message is read. It fills the ERR_DATA_DUPLICATE_DATAOBJECT
''' resource with the row, the object name, one "name : value" line per column, and the column names
''' joined by commas.
''' </summary>
Friend Class DuplicateDataObjectMemCacheKeyException
    Inherits Exception

    Private mstrDuplicateInFinancialDataObjectName As String
    Private mintDuplicateInRowNumber As Integer
    Private marrDuplicateInCombinationOfColumnNames() As String
    Private marrDuplicateValues() As String
    Public Sub New(ByVal duplicateInFinancialDataObjectName As String, ByVal duplicateInRowNumber As Integer _
                    , ByVal duplicateInCombinationOfColumnNames() As String, ByVal duplicateValues() As String)
        mstrDuplicateInFinancialDataObjectName = duplicateInFinancialDataObjectName
        mintDuplicateInRowNumber = duplicateInRowNumber
        marrDuplicateInCombinationOfColumnNames = duplicateInCombinationOfColumnNames
        marrDuplicateValues = duplicateValues
    End Sub

    Public Overrides ReadOnly Property Message() As String
        Get
            Dim strWholeCombinationValue As String = ""
            Dim strWholeCombinationColumnName As String = ""
            Dim strDetalMsg As String = ""
            ' If either array is Nothing or the lengths differ, both strings stay empty and the
            ' message is formatted without the column detail.
            If Not marrDuplicateInCombinationOfColumnNames Is Nothing AndAlso Not marrDuplicateValues Is Nothing AndAlso marrDuplicateInCombinationOfColumnNames.Length = marrDuplicateValues.Length Then
                For i As Integer = 0 To marrDuplicateInCombinationOfColumnNames.Length - 1
                    ' A separator goes before every entry except the first; the value text is
                    ' never empty after one pass because " : " is always appended, so for columns
                    ' {"A","B"} and values {"1","2"} this gives "A : 1", a new line, "B : 2", and
                    ' "A,B".
                    If Not String.IsNullOrEmpty(strWholeCombinationValue) Then
                        strWholeCombinationValue &= vbNewLine
                        strWholeCombinationColumnName &= ","
                    End If
                    strWholeCombinationValue &= marrDuplicateInCombinationOfColumnNames(i) & " : " & marrDuplicateValues(i)
                    strWholeCombinationColumnName &= marrDuplicateInCombinationOfColumnNames(i)
                Next
            End If
            strDetalMsg = StringResourceTable.GetStringByResourceID("ERR_DATA_DUPLICATE_DATAOBJECT", _
                                  mintDuplicateInRowNumber, mstrDuplicateInFinancialDataObjectName, strWholeCombinationValue, strWholeCombinationColumnName)
            Return strDetalMsg
        End Get
    End Property
End Class
