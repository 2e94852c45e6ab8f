Imports Microsoft.VisualBasic.FileIO

''' <summary>
''' Reads key,value pairs from a CSV resource file, one pair per line.
''' </summary>
Friend Class StringResourceLoader
    Implements IStringResourceLoader

    ''' <summary>
    ''' Splits one line on commas outside double quotes. Inside quotes, a doubled quote yields
    ''' one quote. A quote opens a field only when it is the field's first character.
    ''' </summary>
    Private Function GetCSVLineParts(ByVal csvLine As String) As List(Of String)
        Dim csvLineParts As New List(Of String)
        Dim currentPart As String = ""
        Dim openQuotes As Boolean = False

        If String.IsNullOrEmpty(csvLine) Then Return csvLineParts

        For charactercount As Integer = 0 To csvLine.Length - 1
            'if it is comma and not in open quotes,add current part as a completed line part
            If csvLine(charactercount) = "," AndAlso Not openQuotes Then
                csvLineParts.Add(currentPart)
                currentPart = ""
                openQuotes = False
                'Character is ", and it is  not in quotes. Begin a quote bracket
            ElseIf Not openQuotes AndAlso currentPart = "" AndAlso csvLine(charactercount) = Chr(34) Then
                openQuotes = True
                'if it is inside a bracket and it is quotes, check for escaped quotes
            ElseIf csvLine(charactercount) = Chr(34) AndAlso _
                openQuotes AndAlso charactercount + 1 < csvLine.Length AndAlso csvLine(charactercount + 1) = Chr(34) Then
                'found escaped quotes
                currentPart &= Chr(34)
                ' Skip the second quote of the escaped pair.
                charactercount = charactercount + 1
                Continue For
                'If we are in open quotes and we find a quote not escaped, close the quotes
            ElseIf csvLine(charactercount) = Chr(34) AndAlso _
                openQuotes AndAlso charactercount + 1 < csvLine.Length AndAlso Not csvLine(charactercount + 1) = Chr(34) Then
                '!!! not quotes, complete the bracket and set currentBracket to blank
                csvLineParts.Add(currentPart)
                currentPart = ""
                openQuotes = False
                'If quotes are escaped such that they are the last two characters of the line,
                'charactercount might become line.length which will fail the substring method
                If charactercount + 1 < csvLine.Length AndAlso csvLine(charactercount + 1) = "," Then
                    charactercount = charactercount + 1
                End If
            ElseIf csvLine(charactercount) = Chr(34) AndAlso _
                openQuotes AndAlso charactercount + 1 = csvLine.Length Then
                'close bracket at end of line
                csvLineParts.Add(currentPart)
                currentPart = ""
                openQuotes = False
            Else
                'append characters to current part
                currentPart &= csvLine(charactercount)
            End If

            ' Adds the last field when the line ends without a comma. An empty last field is
            ' dropped, so "KEY," yields one part and the line is skipped.
            If charactercount = csvLine.Length - 1 AndAlso Not currentPart = "" Then
                csvLineParts.Add(currentPart)
            End If

        Next
        Return csvLineParts
    End Function

    Public Function GetStringsFromCSVResourceFile(ByVal resourceCSVFile As String) As List(Of KeyValuePair(Of String, String)) Implements IStringResourceLoader.GetStringsFromCSVResourceFile
        Dim listKeyValuePairs As New List(Of KeyValuePair(Of String, String))
        ' A missing or empty file gives an empty list, which Load turns into an empty table.
        If IO.File.Exists(resourceCSVFile) Then
            Dim csvText As String = IO.File.ReadAllText(resourceCSVFile)
            If Not String.IsNullOrEmpty(csvText) Then
                ' Normalise CRLF so values don't keep a trailing carriage return. Because
                ' lines are split before parsing, a quoted value can't span lines.
                csvText = csvText.Replace(ControlChars.CrLf, ControlChars.Lf)
                Dim lines() As String = csvText.Split(New String() {ControlChars.Lf}, StringSplitOptions.None)
                For Each line As String In lines
                    Dim lineparts As List(Of String) = Me.GetCSVLineParts(line)
                    ' Blank lines and one-field lines are skipped. Columns after the value are
                    ' ignored.
                    If lineparts.Count >= 2 Then
                        listKeyValuePairs.Add(New KeyValuePair(Of String, String)(lineparts(0), lineparts(1)))
                    End If
                Next
            End If
        End If
        Return listKeyValuePairs
    End Function

End Class
