''' <summary>
''' The data type codes that AddParameter stores in CPlugParameter.DataType (the Visual Basic
''' variant type numbers).
''' </summary>
Public Enum enExcelGenieEvdaviaAddInParameterType
    enLong = 3
    enstring = 8
    enVariant = 12
End Enum
