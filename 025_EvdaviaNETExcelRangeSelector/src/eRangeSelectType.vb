''' <summary>
''' Kinds of range a pick resolves to: block, whole column, whole row or single cell.
''' </summary>
Public Enum eRangeSelectType As Integer
    eBlock = 1
    eColumn = 2
    eRow = 3
    eCell = 4
End Enum
