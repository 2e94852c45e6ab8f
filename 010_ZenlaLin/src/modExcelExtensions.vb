''' <summary>
''' Supports workbook named ranges by testing whether a name exists through a late-bound read, and
''' by trimming a name's stored text to its inner content.
''' </summary>
Module modExcelExtensions


    Public Function DoesNameExist(Name As String, ByRef TheBook As Object, Optional ThrowError As Boolean = False) As Boolean
        Dim GRange As String

        Try
            ' An unknown name makes this read throw, and the Catch turns that into False.
            GRange = TheBook.Names(Name).Value
            Return True
        Catch ex As Exception
            If ThrowError Then Throw New Exception(GetResValue("THE_NAMED_RANGE_MODEXTENSIONS_DOESNAMEEXIST", "The named range [") & Name & GetResValue("ALREADY_EXISTS_MODEXCELENTENSIONS_DOESNAMEEXIST", "] already exists."))
            Return False
        End Try
    End Function

    Public Function NamedRangeToString(NameRange As String) As String
        ' For ="abc", the first "=" goes, then Mid drops the leading quote and Left drops the last
        ' character, giving abc.
        NameRange = Replace(NameRange, "=", "", 1, 1)
        NameRange = Mid(NameRange, 2)
        NameRange = Left(NameRange, Len(NameRange) - 1)
        Return NameRange
    End Function

End Module
