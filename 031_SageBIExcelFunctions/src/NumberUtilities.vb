''' <summary>
''' Reports whether text parses as an Integer, discarding the parsed value.
''' </summary>
Friend Module NumberUtilities

    Friend Function IsInt(ByVal val As String) As Boolean
        Dim i As Integer
        Return Integer.TryParse(val, i)
    End Function

End Module
