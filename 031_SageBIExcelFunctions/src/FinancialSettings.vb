''' <summary>
''' Stores a company code and name with its current year and current period, all as strings set and
''' read without checks or conversion.
''' </summary>
Class FinancialSettings
    ' ac_settings record
    Private _Company As String
    Public Property Company() As String
        Get
            Return _Company
        End Get
        Set(ByVal value As String)
            _Company = value
        End Set
    End Property

    ' ac_dim record
    Private _CompanyName As String
    Public Property CompanyName() As String
        Get
            Return _CompanyName
        End Get
        Set(ByVal value As String)
            _CompanyName = value
        End Set
    End Property

    ' ac_period record
    Private _CurrentYear As String
    ''' <summary>
    ''' The year and period here are strings, while FiscalPeriod keeps them as Integer, so comparing
    ''' the two needs a conversion.
    ''' </summary>
    Public Property CurrentYear() As String
        Get
            Return _CurrentYear
        End Get
        Set(ByVal value As String)
            _CurrentYear = value
        End Set
    End Property

    ' ac_period record
    Private _CurrentPeriod As String
    Public Property CurrentPeriod() As String
        Get
            Return _CurrentPeriod
        End Get
        Set(ByVal value As String)
            _CurrentPeriod = value
        End Set
    End Property

End Class
