''' <summary>
''' Plain data holders for account lookups. DimensionMapping and Company only store the strings they
''' are given, with no checks. UniqueAccountId identifies a GL account by company, account key and
''' account number, and compares by value through IEquatable. List(Of UniqueAccountId).Contains and
''' IndexOf use that comparison, so two separate instances with the same three values count as the
''' same account.
''' </summary>
Public Class DimensionMapping

    Private _accountNumber As String
    Private _company As String
    Private _dataTable As String
    Private _dimensionView As String
    Private _dimensionCode As String

    Public Property AccountNumber As String
        Get
            Return _accountNumber
        End Get
        Set(ByVal value As String)
            _accountNumber = value
        End Set
    End Property

    Public Property Company As String
        Get
            Return _company
        End Get
        Set(ByVal value As String)
            _company = value
        End Set
    End Property

    Public Property DataTable As String
        Get
            Return _dataTable
        End Get
        Set(ByVal value As String)
            _dataTable = value
        End Set
    End Property

    Public Property DimensionView As String
        Get
            Return _dimensionView
        End Get
        Set(ByVal value As String)
            _dimensionView = value
        End Set
    End Property

    Public Property DimensionCode As String
        Get
            Return _dimensionCode
        End Get
        Set(ByVal value As String)
            _dimensionCode = value
        End Set
    End Property

    Public Sub New()

    End Sub

End Class

'' ac_dim record
Class Company
    Private _Code As String
    Public Property Code() As String
        Get
            Return _Code
        End Get
        Set(ByVal value As String)
            _Code = value
        End Set
    End Property

    Private _Name As String
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property
End Class

' uniquely identifies a GL account
Public Class UniqueAccountId
    Implements IEquatable(Of UniqueAccountId)

    Public Property Company As String = ""
    Public Property AccountKey As String
    Public Property AccountNumber As String

    ''' <summary>
    ''' All three fields must match. VB string = treats Nothing and an empty string as equal, so an
    ''' unset key equals a blank one. Passing Nothing as other throws.
    ''' </summary>
    Public Overloads Function Equals(other As UniqueAccountId) As Boolean Implements IEquatable(Of UniqueAccountId).Equals
        If other.AccountKey = Me.AccountKey AndAlso other.AccountNumber = Me.AccountNumber AndAlso other.Company = Me.Company Then
            Return True
        End If
        Return False
    End Function
End Class
