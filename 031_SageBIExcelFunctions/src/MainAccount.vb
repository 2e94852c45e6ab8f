'ac_main_acc record
Class MainAccount
    ''' <summary>
    ''' All seven properties are plain strings, stored and returned as given. Nothing in the class
    ''' checks them, trims them or links one to another, so any consistency between the code and its
    ''' descriptions depends on whoever fills the object.
    ''' </summary>
    Private _Company As String
    Public Property Company() As String
        Get
            Return _Company
        End Get
        Set(ByVal value As String)
            _Company = value
        End Set
    End Property

    Private _MainAccountCode As String
    Public Property MainAccountCode() As String
        Get
            Return _MainAccountCode
        End Get
        Set(ByVal value As String)
            _MainAccountCode = value
        End Set
    End Property

    Private _Description As String
    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(ByVal value As String)
            _Description = value
        End Set
    End Property

    ''' <summary>
    ''' The category, group and type descriptions, and CashFlowsType, are kept as free text; no code
    ''' here restricts them to a fixed set of values.
    ''' </summary>
    Private _AccountCategoryDesc As String
    Public Property AccountCategoryDesc() As String
        Get
            Return _AccountCategoryDesc
        End Get
        Set(ByVal value As String)
            _AccountCategoryDesc = value
        End Set
    End Property

    Private _AccountGroupDesc As String
    Public Property AccountGroupDesc() As String
        Get
            Return _AccountGroupDesc
        End Get
        Set(ByVal value As String)
            _AccountGroupDesc = value
        End Set
    End Property

    Private _AccountTypeDesc As String
    Public Property AccountTypeDesc() As String
        Get
            Return _AccountTypeDesc
        End Get
        Set(ByVal value As String)
            _AccountTypeDesc = value
        End Set
    End Property

    Private _CashFlowsType As String
    Public Property CashFlowsType() As String
        Get
            Return _CashFlowsType
        End Get
        Set(ByVal value As String)
            _CashFlowsType = value
        End Set
    End Property

End Class
