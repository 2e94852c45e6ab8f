''ac_acc_dim record
Class AccountAttributeValue
    Private _Company As String
    Public Property Company() As String
        Get
            Return _Company
        End Get
        Set(ByVal value As String)
            _Company = value
        End Set
    End Property

    ''' <summary>
    ''' Company and Value are stored exactly as given, with no trimming or checks, so Nothing and
    ''' empty values pass through unchanged.
    ''' </summary>
    Private _Value As String
    Public Property Value() As String
        Get
            Return _Value
        End Get
        Set(ByVal value As String)
            _Value = value
        End Set
    End Property

End Class
