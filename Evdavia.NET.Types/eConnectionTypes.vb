''' <summary>
''' The type of an integrated database: the id of its row in the repository's connection_type
''' table, whose format gives the connection string. 0 means not set.
''' </summary>
Public Enum eConnectionTypes As Integer
    NotSet = 0
End Enum
