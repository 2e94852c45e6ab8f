''' <summary>
''' Int32-keyed cache whose entries map substrings to account lists; eviction and pinning are
''' inherited.
''' </summary>
Friend Class AccountsSubstringCache
	Inherits FinancialCacheBase(Of Int32, Dictionary(Of String, List(Of Account)))

#Region " Private variables "

#End Region

	' For this kind of cache, we need to associate the account number substring to the array of accounts (with their key or numbers) 

#Region " Public methods "
#End Region

#Region " Private methods "
#End Region

End Class
