''' <summary>
''' The month a workbook's layouts report up to: one of the twelve months (in Excel's language),
''' kept in the workbook's name ENG_BI_CURRENT_MONTH beside its other ENG_BI_ settings.
''' </summary>
Public Class ChangeMonth
    Private Const CURRENT_MONTH_NAME As String = "ENG_BI_CURRENT_MONTH"
    Private ReadOnly mobjWb As Object

    Public Sub New(ByVal Workbook As Object)
        mobjWb = Workbook
    End Sub

    Public ReadOnly Property Months As List(Of String)
        Get
            Return Globalization.CultureInfo.CurrentCulture.DateTimeFormat.MonthNames.Where(Function(m) m.Length > 0).ToList
        End Get
    End Property

    ''' <summary>The stored month; this month of the calendar while none is stored. Only a listed month can be set.</summary>
    Public Property CurrentMonth As String
        Get
            If DoesNameExist(CURRENT_MONTH_NAME, mobjWb) Then Return NamedRangeToString(mobjWb.Names.Item(CURRENT_MONTH_NAME).Value)
            Return Months(Date.Today.Month - 1)
        End Get
        Set(ByVal value As String)
            If Not Months.Contains(value) Then Throw New ArgumentException(String.Format(GetResValue("ZENLALIN_CHANGEMONTH_UNKNOWN_MONTH", "'{0}' is not a month."), value))
            mobjWb.Names.Add(Name:=CURRENT_MONTH_NAME, RefersTo:="=""" & value & """")
        End Set
    End Property
End Class
