''' <summary>
''' String-keyed cache; each entry maps strings to single Account objects.
''' </summary>
Friend Class ReportingTreeUnitAccountsCache
	Inherits FinancialCacheBase(Of String, Dictionary(Of String, Account))

#Region " Private variables "
#End Region

#Region " Public methods "
#End Region

#Region " Private methods "
#End Region

End Class
