' Keeps the account sets for one workbook in memory and mirrors each as an XML-serialized
' GLAccountSet in a "*.set" file under the AccountSets folder of the workbook's metadata path. The
' constructor resolves that folder and loads every file in it. Saving writes the file first and
' then replaces or appends the in-memory set; deleting removes the file and then the list entry.
' Set names are matched case-insensitively throughout, and RefreshAccountSets rereads the folder
' from scratch.
Option Strict Off
Option Explicit On

Friend Class AccountSetManager
	Dim mstrAccountSetFilesPath As String
	Dim mlstAccountSets As New List(Of GLAccountSet)
	Dim mobjExcelWB As Object
	Dim mobjBIWorkbookInfo As BIWorkbookInfo

	Public Sub New(ByVal excelWorkbook As Object)
		mobjExcelWB = excelWorkbook
		' The workbook info must exist before GetAccountSetsPath runs, because that method reads
		' its MetaDataPath.
		mobjBIWorkbookInfo = New BIWorkbookInfo(excelWorkbook)

		mstrAccountSetFilesPath = GetAccountSetsPath(mobjExcelWB)
		LoadAccountSets()
	End Sub
	Private Sub CreateAccountSetPathIfNotExists()
		If Not System.IO.Directory.Exists(mstrAccountSetFilesPath) Then
			Call System.IO.Directory.CreateDirectory(mstrAccountSetFilesPath)
		End If
	End Sub
	Private Sub LoadAccountSets()
		Dim lstrAccountSetFiles As String()
		Dim lstrAccountSetFile As String
		Dim lobjAccountSet As GLAccountSet
		' The folder is created first because Directory.GetFiles throws when the folder is
		' missing.
		CreateAccountSetPathIfNotExists()
		lstrAccountSetFiles = System.IO.Directory.GetFiles(mstrAccountSetFilesPath, "*.set")

		' Clearing first makes RefreshAccountSets replace the list instead of appending
		' duplicates.
		mlstAccountSets.Clear()

		For Each lstrAccountSetFile In lstrAccountSetFiles
			' Deserialization errors are not caught, so an unreadable file stops the load with the
			' list holding only the sets read before it.
			lobjAccountSet = GetAccountSetFromFile(lstrAccountSetFile)
			mlstAccountSets.Add(lobjAccountSet)
		Next
	End Sub
	Private Function GetAccountSetFromFile(ByVal file As String) As GLAccountSet
		Dim lobjXSerialize As System.Xml.Serialization.XmlSerializer
		Dim lstrAccountSetDefinition As String
		lobjXSerialize = New System.Xml.Serialization.XmlSerializer(GetType(GLAccountSet))
		lstrAccountSetDefinition = System.IO.File.ReadAllText(file)

		Return CType(lobjXSerialize.Deserialize(New System.IO.StringReader(lstrAccountSetDefinition)), GLAccountSet)
	End Function
	Private Sub SaveAccountSetToFile(ByVal accset As GLAccountSet, ByVal file As String)
		Dim lobjXSerialize As System.Xml.Serialization.XmlSerializer
		Dim lobjStringWriter As New System.IO.StringWriter
		Dim lstrAccountSetDefinition As String = ""
		lobjXSerialize = New System.Xml.Serialization.XmlSerializer(GetType(GLAccountSet))
		lobjXSerialize.Serialize(lobjStringWriter, accset)
		lstrAccountSetDefinition = lobjStringWriter.ToString
		System.IO.File.WriteAllText(file, lstrAccountSetDefinition)

	End Sub
	Private Function GetAccountSetFullFilePath(ByVal accset As GLAccountSet)
		' The file name is the set name plus ".set". For example, a set named "Sales" is stored as
		' "Sales.set" in the AccountSets folder.
		Return IOUtilities.WrapPath(GetAccountSetsPath(mobjExcelWB)) & accset.AccountSetName & ".set"
	End Function
	Public ReadOnly Property AccountSets As List(Of GLAccountSet)
		Get
			Return Me.mlstAccountSets
		End Get
	End Property
	''' <summary>
	''' Returns the first set whose name matches, ignoring case, and throws the resource error
	''' message when none does.
	''' </summary>
	Public Function GetAccountSet(ByVal accountSetName As String) As GLAccountSet
		Dim accset As GLAccountSet = Nothing
		For Each lset As GLAccountSet In Me.AccountSets
			If String.Compare(lset.AccountSetName, accountSetName, True) = 0 Then
				accset = lset
				Exit For
			End If
		Next
		If accset Is Nothing Then
			Throw New Exception(StringResourceTable.GetStringByResourceID("ERR_ACCOUNT_SET_DOESNT_EXIST", accountSetName))
		End If

		Return accset
	End Function

	Private Function DoesAccountSetExistOnFile(ByVal accountSetName As String) As Boolean
		For Each lset As GLAccountSet In Me.AccountSets
			If String.Compare(lset.AccountSetName, accountSetName, True) = 0 Then
				Return System.IO.File.Exists(GetAccountSetFullFilePath(lset))
			End If
		Next
		Return False
	End Function

	''' <summary>
	''' Returns True only when the name is in the loaded list and its file is also on disk. A file
	''' that was never loaded reports False.
	''' </summary>
	Public Function DoesAccountSetExist(ByVal accountSetName As String) As Boolean
		Dim accsetExists As Boolean = False
		For Each lset As GLAccountSet In Me.AccountSets
			If String.Compare(lset.AccountSetName, accountSetName, True) = 0 Then
				accsetExists = DoesAccountSetExistOnFile(accountSetName)
			End If
		Next
		Return accsetExists
	End Function

	Public Sub SaveAccountSet(ByVal accountSet As GLAccountSet)
		' The file is written before the existence check, so a set already in the list is found on
		' disk and swapped in at the same index. For example, saving "Sales" while the list holds
		' "sales" replaces that entry instead of adding a second one.
		SaveAccountSetToFile(accountSet, GetAccountSetFullFilePath(accountSet))
		If DoesAccountSetExist(accountSet.AccountSetName) Then
			Dim accSet As GLAccountSet = GetAccountSet(accountSet.AccountSetName)
			mlstAccountSets(mlstAccountSets.IndexOf(accSet)) = accountSet
		Else
			mlstAccountSets.Add(accountSet)
		End If
	End Sub
	Public Sub DeleteAccountSet(ByVal accountSet As GLAccountSet)
		Dim accSet As GLAccountSet

		' The file is removed before the list lookup, so a name missing from the list makes
		' GetAccountSet throw after the file is already gone.
		System.IO.File.Delete(GetAccountSetFullFilePath(accountSet))

		accSet = GetAccountSet(accountSet.AccountSetName)
		mlstAccountSets.Remove(accSet)
	End Sub

	Public Sub RefreshAccountSets()
		LoadAccountSets()
	End Sub
	Public Function GetAccountSetsPath(ByVal workbook As Object) As String
		' The path comes from the workbook info built in the constructor; the workbook argument is
		' not read.
		Return IOUtilities.WrapPath(mobjBIWorkbookInfo.MetaDataPath) & "AccountSets\"
	End Function
End Class
