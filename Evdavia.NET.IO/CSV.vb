Imports Microsoft.VisualBasic.FileIO

''' <summary>
''' Reads a comma-separated file (fields may be quoted, with "" for a quote inside) into a
''' zero-based (row, column) array of strings. Rows shorter than the longest row are padded
''' with empty strings; blank lines are skipped.
''' </summary>
Public Class CSV
    Public Function ToArray(ByVal FileName As String) As String(,)
        Dim rows As New List(Of String())
        Using parser As New TextFieldParser(FileName, System.Text.Encoding.UTF8)
            parser.TextFieldType = FieldType.Delimited
            parser.SetDelimiters(",")
            parser.HasFieldsEnclosedInQuotes = True
            parser.TrimWhiteSpace = False
            While Not parser.EndOfData
                rows.Add(parser.ReadFields())
            End While
        End Using
        Dim width As Integer = If(rows.Count = 0, 0, rows.Max(Function(r) r.Length))
        Dim result(rows.Count - 1, width - 1) As String
        For r As Integer = 0 To rows.Count - 1
            For c As Integer = 0 To width - 1
                result(r, c) = If(c < rows(r).Length, rows(r)(c), "")
            Next
        Next
        Return result
    End Function
End Class
