''' <summary>
''' Holds one general-ledger account: its company, key, number, description, type code and a
''' per-instance dictionary of named string attributes. Company starts as an empty string while the
''' other string fields start as Nothing. Every property is a plain get/set over its field except
''' Attributes. The parameterless constructor sets nothing.
''' </summary>
Public Class Account

#Region " Private variables "

	Private _Company As String = "" 'created to avoid an null exception in calculator - Account constructor was not called
	Private _MainAccountCode As String
	Private _AccountTypeCode As String
	Private _AccountType As String
	Private _AccountKey As String
	Private _AccountNumber As String
	Private _AccountDescription As String
	Private _Attributes As New Dictionary(Of String, String)

#End Region

#Region " Public properties "

	Public Property Company() As String
		Get
			Return _Company
		End Get
		Set(ByVal value As String)
			_Company = value
		End Set
	End Property

	Public Property AccountKey() As String
		Get
			Return _AccountKey
		End Get
		Set(ByVal Value As String)
			_AccountKey = Value
		End Set
	End Property

	Public Property AccountNumber() As String
		Get
			Return _AccountNumber
		End Get
		Set(ByVal Value As String)
			_AccountNumber = Value
		End Set
	End Property

	Public Property AccountDescription() As String
		Get
			Return _AccountDescription
		End Get
		Set(ByVal Value As String)
			_AccountDescription = Value
		End Set
	End Property

	Public Property AccountTypeCode() As String
		Get
			Return _AccountTypeCode
		End Get
		Set(ByVal Value As String)
			_AccountTypeCode = Value
		End Set
	End Property

	''' <summary>
	''' Read-only only in the sense that the dictionary cannot be replaced: callers get this
	''' account's own dictionary and can add, change or remove its entries.
	''' </summary>
	Public ReadOnly Property Attributes() As Dictionary(Of String, String)
		Get
			Return _Attributes
		End Get
	End Property

#End Region

#Region " Constructor "

	Public Sub New()

	End Sub

#End Region

End Class
