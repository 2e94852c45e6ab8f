''' <summary>
''' Marks the class of a reporting plug-in (X.dll beside X.rdaconfig) that configures its reporting trees.
''' </summary>
Public Interface IReportingTreeConfiguration
End Interface
