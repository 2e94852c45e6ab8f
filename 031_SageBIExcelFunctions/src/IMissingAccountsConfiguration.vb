''' <summary>
''' Gives the details of accounts that a report uses but the data does not hold; a reporting plug-in may carry its own.
''' </summary>
Public Interface IMissingAccountsConfiguration
    Function GetMissingAccountDetails(reportDB As Data.MemoryDB.Database, missingAccountKeys As List(Of UniqueAccountId)) As Data.MemoryDB.IResultSet
End Interface
