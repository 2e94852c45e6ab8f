''' <summary>
''' Reads the key/value strings of a localisation table file.
''' </summary>
Friend Interface IStringResourceLoader
    Function GetStringsFromCSVResourceFile(ByVal resourceCSVFile As String) As List(Of KeyValuePair(Of String, String))
End Interface
