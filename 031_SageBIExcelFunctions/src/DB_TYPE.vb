''' <summary>
''' Database types as a workbook's SV_DBTYPE name gives them; SQL Server and Pervasive keep their metadata in
''' their own SQL and PVS folders.
''' </summary>
Friend Enum DB_TYPE
    DB_MSSQL = 5
    DB_XQPVS = 19
End Enum
