''' <summary>
''' Converts values to strings and splits comma-separated text, where a doubled comma stands for a
''' literal comma. GetCSVStringAsListOfValues finds single commas with GetSubStringPositions and
''' drops those belonging to a doubled pair. It cuts the text at the remaining commas and caches
''' each result in a module-level dictionary keyed by the input. GetCSVStringAsObjectArray copies
''' that list into an Object array for Excel.
''' </summary>
Friend Module StringUtilities

    ''' <summary>
    ''' Returns an Object holding a String, with Nothing mapped to an empty string.
    ''' </summary>
    Friend Function SafeValToString(ByVal val As Object) As Object
        If val Is Nothing Then
            Return ""
        Else
            Return val.ToString
        End If
    End Function

    Friend Function SafeValToStringUpper(ByVal val As Object) As Object
        If val Is Nothing Then
            Return ""
        Else
            Return val.ToString.ToUpper
        End If
    End Function

    ''' <summary>
    ''' Returns the start index of each non-overlapping match by resuming the search just past the
    ''' previous match, so ",," in ",,," yields only [0]. If either string is null or empty, it
    ''' returns an empty list.
    ''' </summary>
    Private Function GetSubStringPositions(ByVal searchFor As String, ByVal searchIn As String) As List(Of Integer)

        Dim substringPositions As New List(Of Integer)
        Dim l As Integer = 0
        If String.IsNullOrEmpty(searchIn) OrElse String.IsNullOrEmpty(searchFor) Then Return substringPositions
        l = searchIn.Length
        Dim startPosition As Integer = 0
        Do
            startPosition = searchIn.IndexOf(searchFor, startPosition)
            If startPosition >= 0 Then
                substringPositions.Add(startPosition)
                startPosition = startPosition + searchFor.Length
                If startPosition > l Then Exit Do
            Else
                Exit Do
            End If
        Loop
        Return substringPositions

    End Function

    ''' <summary>
    ''' Lives as long as the module and is never cleared here; callers receive the cached list
    ''' itself, so any change they make to it persists for later calls.
    ''' </summary>
    Private CSVDictionary As Dictionary(Of String, List(Of String))
    Friend Function GetCSVStringAsListOfValues(ByVal csvString As String) As List(Of String)

        'If we're asking for the list of values then use the cache, if it's not there already
        'add it, return it as an object array (which is how this goes back into Excel)
        Dim values As List(Of String) = Nothing
        If CSVDictionary Is Nothing Then CSVDictionary = New Dictionary(Of String, List(Of String))
        ' A null key is never looked up or stored. Null and empty inputs return a fresh [""]
        ' before reaching the Add below, so they are not cached.
        If csvString IsNot Nothing AndAlso CSVDictionary.TryGetValue(csvString, values) Then
            Return values
        End If

        Dim extraCommaPositions As New List(Of Integer)
        Dim commaPositions As New List(Of Integer)

        Dim l As Integer = 0
        Dim previous As Integer = 0
        Dim s As String

        values = New List(Of String)
        If String.IsNullOrEmpty(csvString) Then
            values.Add("")
            Return values
        End If

        l = csvString.Length
        extraCommaPositions = GetSubStringPositions(",,", csvString)
        commaPositions = GetSubStringPositions(",", csvString)

        'Code expects the extraCommaPositions to be less than or equal to commaPositions
        Dim modificationOccurred As Boolean
        'Remove any EXTRA comma positions that extends an existing CSV COMMA Delimiter into CSV EMPTY value delimiter
        Do
            modificationOccurred = False
            ' After a removal the scan restarts from the beginning, because RemoveAt shifts later
            ' indices while the For bound stays fixed. Example "a,b,,c": pairs [3], commas
            ' [1,3,4]; 3 and 4 are removed, leaving [1].
            For i As Integer = 0 To commaPositions.Count - 1
                For j As Integer = 0 To extraCommaPositions.Count - 1
                    If commaPositions(i) >= extraCommaPositions(j) AndAlso commaPositions(i) <= extraCommaPositions(j) + ",,".Length - 1 Then
                        commaPositions.RemoveAt(i)
                        modificationOccurred = True
                        Exit For
                    End If
                Next
                If modificationOccurred Then Exit For
            Next
            If Not modificationOccurred Then Exit Do
        Loop

        s = ""
        If commaPositions.Count = 0 Then
            'Handle single empty value. It has special handling but the code is identical to pulling data off csvString....just do the replace directly
            s = csvString.Replace(",,", ",")
            values.Add(s)
        Else
            previous = 0
            For j As Integer = 0 To commaPositions.Count - 1

                ' A comma at index 0 yields an empty leading value, which the filter below later
                ' drops.
                If commaPositions(j) = 0 Then
                    s = ""
                    previous = ",".Length
                Else
                    s = csvString.Substring(previous, commaPositions(j) - previous)
                    previous = commaPositions(j) + ",".Length
                End If

                s = s.Replace(",,", ",")

                values.Add(s)

                'value after last comma
                If j = commaPositions.Count - 1 Then
                    ' A delimiter in the final position means the trailing value is empty.
                    ' Otherwise, in "a,b,,c" the tail "b,,c" becomes "b,c", giving ["a","b,c"].
                    If commaPositions(j) = l - ",".Length Then
                        s = ""
                    Else
                        s = csvString.Substring(commaPositions(j) + ",".Length)
                    End If
                    s = s.Replace(",,", ",")
                    values.Add(s)
                End If

            Next
        End If
        ' When there is more than one value, empty entries are dropped, so ",b" gives ["b"]. If
        ' every entry was empty, a single "" is kept so the list is never empty.
        If values.Count > 1 Then
            Dim newList As New List(Of String)
            For Each singleString As String In values
                If Not String.IsNullOrEmpty(singleString) Then newList.Add(singleString)
            Next
            values = newList
            If values.Count = 0 Then values.Add("")
        End If
        CSVDictionary.Add(csvString, values)

        Return values

    End Function

    Friend Function GetCSVStringAsObjectArray(ByVal csvString As String) As Object()
        ' ToArray gives the caller a new array, so changes to it do not reach the cached list.
        Return (From x As String In GetCSVStringAsListOfValues(csvString) Select CObj(x)).ToArray
    End Function

End Module
