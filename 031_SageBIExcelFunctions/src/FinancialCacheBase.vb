''' <summary>
''' Generic cache that keeps entries in a dictionary, tracks eviction order in a list running from
''' least to most recently used, and keeps a set of pinned keys. AddEntry appends the key to that
''' list and GetEntry moves a hit to its end. ClearLRU evicts the first key. ProtectFromDeletion
''' takes a key out of the list so eviction skips it, and RemoveDeletionProtections puts pinned keys
''' back at the end. ClearNonProtected drops everything except pinned entries, while Clear empties
''' all three collections.
''' </summary>
Friend MustInherit Class FinancialCacheBase(Of TKey, TValue)

#Region " Private variables "
	''' <summary>
	''' Despite the name this is an ordered list: index 0 is the least recently used key.
	''' </summary>
	Private mhsetUsageQueue As New List(Of TKey)
	Private mhsetProtectedKeys As New HashSet(Of TKey)
	Private mdictCacheEntries As New Dictionary(Of TKey, TValue)
#End Region

#Region " Public methods "

	Friend Sub AddEntry(ByVal key As TKey, ByRef entry As TValue)

		' Dictionary.Add throws on a duplicate key, so a key already cached cannot be added again
		' without DeleteEntry first.
		mdictCacheEntries.Add(key, entry)
		mhsetUsageQueue.Add(key)

	End Sub

	Friend Sub DeleteEntry(ByVal key As TKey)

		mdictCacheEntries.Remove(key)

		If mhsetUsageQueue.Contains(key) Then
			mhsetUsageQueue.Remove(key)
		End If
		If mhsetProtectedKeys.Contains(key) Then
			mhsetProtectedKeys.Remove(key)
		End If

	End Sub

	Friend Function GetEntry(ByVal key As TKey, ByRef entry As TValue) As Boolean

		Dim entryfound As Boolean
		entryfound = mdictCacheEntries.TryGetValue(key, entry)
		If entryfound Then
			' Only keys that are in the usage list are moved; a pinned key stays out of it and so
			' stays out of eviction order.
			If mhsetUsageQueue.Contains(key) Then
				mhsetUsageQueue.Remove(key)
				mhsetUsageQueue.Add(key)
			End If
		End If

		Return entryfound

	End Function

	''' <summary>
	''' Returns False when no unpinned key remains. Removing the last unpinned key also replaces
	''' the entry dictionary with a fresh one that keeps the pinned entries, whose keys stay in
	''' mhsetProtectedKeys.
	''' </summary>
	Friend Function ClearLRU() As Boolean

		Dim keyremoved As Boolean = False

		If mhsetUsageQueue.Count > 0 Then
			' Index 0 is the oldest key, because AddEntry and GetEntry both put keys at the end.
			Dim oldestkey As TKey = mhsetUsageQueue(0)
			mdictCacheEntries.Remove(oldestkey)
			mhsetUsageQueue.Remove(oldestkey)
			keyremoved = True

			If mhsetUsageQueue.Count = 0 Then
				mhsetUsageQueue.Clear()
				mhsetUsageQueue = Nothing
				mhsetUsageQueue = New List(Of TKey)

				Dim dictRemaining As New Dictionary(Of TKey, TValue)(mdictCacheEntries)
				mdictCacheEntries.Clear()
				mdictCacheEntries = Nothing
				mdictCacheEntries = dictRemaining
			End If

		End If

		Return keyremoved

	End Function

	Friend Sub Clear()

		If mdictCacheEntries.Count > 0 Then
			mdictCacheEntries.Clear()
			mdictCacheEntries = Nothing
			mdictCacheEntries = New Dictionary(Of TKey, TValue)
		End If

		If mhsetProtectedKeys.Count > 0 Then
			mhsetProtectedKeys.Clear()
			mhsetProtectedKeys = Nothing
			mhsetProtectedKeys = New HashSet(Of TKey)
		End If

		If mhsetUsageQueue.Count > 0 Then
			mhsetUsageQueue.Clear()
			mhsetUsageQueue = Nothing
			mhsetUsageQueue = New List(Of TKey)
		End If

	End Sub

	''' <summary>
	''' Returns True only if some unpinned entries existed and were dropped. Pinned keys whose
	''' entries are absent are skipped, and the usage list is emptied because only pinned entries
	''' survive.
	''' </summary>
	Friend Function ClearNonProtected() As Boolean

		Dim bolKeysClearedOut As Boolean = False
		Dim dictProtectedEntries As New Dictionary(Of TKey, TValue)

		For Each itmKey In mhsetProtectedKeys
			If mdictCacheEntries.ContainsKey(itmKey) Then
				dictProtectedEntries.Add(itmKey, mdictCacheEntries.Item(itmKey))
				mdictCacheEntries.Remove(itmKey)
			End If
		Next


		If mdictCacheEntries.Count > 0 Then
			mdictCacheEntries.Clear()
			mdictCacheEntries = Nothing
			mdictCacheEntries = New Dictionary(Of TKey, TValue)
			bolKeysClearedOut = True
		End If

		If mhsetUsageQueue.Count > 0 Then
			mhsetUsageQueue.Clear()
			mhsetUsageQueue = Nothing
			mhsetUsageQueue = New List(Of TKey)
		End If

		For Each itmKey In mhsetProtectedKeys
			If dictProtectedEntries.ContainsKey(itmKey) Then
				mdictCacheEntries.Add(itmKey, dictProtectedEntries.Item(itmKey))
			End If
		Next

		Return bolKeysClearedOut

	End Function

	Friend Sub ProtectFromDeletion(ByVal key As TKey)

		' Pinning a key that was never added still records it, and removing an absent key from the
		' list does nothing.
		mhsetProtectedKeys.Add(key)
		mhsetUsageQueue.Remove(key)

	End Sub

	Friend Sub RemoveDeletionProtections()

		' Unpinned keys rejoin at the end of the list, so they become the most recently used.
		For Each itmKey In mhsetProtectedKeys
			If Not mhsetUsageQueue.Contains(itmKey) Then
				mhsetUsageQueue.Add(itmKey)
			End If
		Next
		mhsetProtectedKeys.Clear()

	End Sub

	Friend ReadOnly Property Count() As Int32
		Get
			' Pinned entries are not counted because Count reads the usage list rather than the
			' dictionary.
			Return mhsetUsageQueue.Count
		End Get
	End Property

#End Region

End Class
