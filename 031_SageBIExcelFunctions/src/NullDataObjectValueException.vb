''' <summary>
''' Exception for a null value in a property at a given row of a financial data object; each read of
''' Message fills the ERR_DATA_NULLVALUE_IN_DATAOBJECT_COLUMN resource with the property name, the
''' row number and the object name, in that order.
''' </summary>
Friend Class NullDataObjectValueException
    Inherits Exception

    Private mstrFinancialDataObjectName As String
    Private mintRowNumber As Integer
    Private mstrPropertyName As String
    Public Sub New(ByVal financialDataObjectName As String, ByVal rowNumber As Integer, ByVal propertyName As String)
        mstrFinancialDataObjectName = financialDataObjectName
        mintRowNumber = rowNumber
        mstrPropertyName = propertyName
    End Sub

    Public Overrides ReadOnly Property Message() As String
        Get
            Dim strError As String = "ERR_DATA_NULLVALUE_IN_DATAOBJECT_COLUMN"
            Dim strDetalMsg As String
            strDetalMsg = StringResourceTable.GetStringByResourceID(strError, mstrPropertyName, mintRowNumber, mstrFinancialDataObjectName)
            Return strDetalMsg
        End Get
    End Property

End Class
