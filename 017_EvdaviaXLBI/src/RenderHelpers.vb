Imports System.Text.RegularExpressions

''' <summary>
''' Joins cell addresses into comma-separated batches that stay within the 255 characters Excel
''' takes in one Range address.
''' </summary>
Public Class ExcelSafeRangeBatcher
    Private Const MAX_ADDRESS_LENGTH As Integer = 255
    Public ReadOnly Property RangeBatchesList As New List(Of String)

    Public Sub AddRange(address As String)
        Dim intLast As Integer = RangeBatchesList.Count - 1
        If intLast >= 0 AndAlso RangeBatchesList(intLast).Length + 1 + address.Length <= MAX_ADDRESS_LENGTH Then
            RangeBatchesList(intLast) &= "," & address
        Else
            RangeBatchesList.Add(address)
        End If
    End Sub
End Class

''' <summary>
''' The host's decimal point and the separator that joins range addresses, as the renderer reads
''' them from Excel.
''' </summary>
Public Class LanguageSpecifics
    Private Shared mstrDecimalPoint As String = Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
    Private Shared mstrRangeSeparator As String = ","

    Public Shared Function GetDecimalPoint() As String
        Return mstrDecimalPoint
    End Function

    Public Shared Sub SetDecimalPoint(decimalPoint As String)
        mstrDecimalPoint = decimalPoint
    End Sub

    Public Shared Function GetRangeSeparator() As String
        Return mstrRangeSeparator
    End Function

    Public Shared Sub SetRangeSeparator(separator As String)
        mstrRangeSeparator = separator
    End Sub
End Class

''' <summary>
''' An expression whose operands are the text between the operators + - * /, brackets, commas
''' and spaces.
''' </summary>
Public Class ExpressionProcessor
    Private ReadOnly mstrExpression As String

    Public Sub New(expression As String)
        mstrExpression = expression
    End Sub

    ''' <summary>The expression with each operand equal to operand replaced by value.</summary>
    Public Function ReplaceOperandWithValue(operand As String, value As Object) As String
        Dim arrParts() As String = Regex.Split(If(mstrExpression, ""), "([-+*/(), ])")
        For i As Integer = 0 To arrParts.Length - 1
            If arrParts(i) = operand Then arrParts(i) = CStr(value)
        Next
        Return String.Join("", arrParts)
    End Function
End Class

''' <summary>
''' Sets the quoted strings of an expression aside (each becomes a token) so that their text is not
''' taken for names or operators, and puts them back.
''' </summary>
Public Class StringTokenizer
    Private Const TOKEN_FORMAT As String = "~STRINGTOKEN{0}~"
    Private ReadOnly mlstLiterals As New List(Of String)

    ''' <summary>quote opens and closes a string; escapedQuote inside one stands for a quote.</summary>
    Public Sub New(expression As String, quote As String, escapedQuote As String)
        Dim sb As New System.Text.StringBuilder
        Dim i As Integer = 0
        expression = If(expression, "")
        Do While i < expression.Length
            If String.CompareOrdinal(expression, i, quote, 0, quote.Length) = 0 Then
                Dim j As Integer = i + quote.Length
                Do While j < expression.Length
                    If String.CompareOrdinal(expression, j, escapedQuote, 0, escapedQuote.Length) = 0 Then
                        j += escapedQuote.Length
                    ElseIf String.CompareOrdinal(expression, j, quote, 0, quote.Length) = 0 Then
                        j += quote.Length
                        Exit Do
                    Else
                        j += 1
                    End If
                Loop
                sb.AppendFormat(TOKEN_FORMAT, mlstLiterals.Count)
                mlstLiterals.Add(expression.Substring(i, Math.Min(j, expression.Length) - i))
                i = j
            Else
                sb.Append(expression(i))
                i += 1
            End If
        Loop
        ExpressionTokenized = sb.ToString
    End Sub

    Public ReadOnly Property ExpressionTokenized As String

    Public Function GetUntokenizedExpressionFromExpressionUsingCurrentTokens(expression As String) As String
        For i As Integer = 0 To mlstLiterals.Count - 1
            expression = expression.Replace(String.Format(TOKEN_FORMAT, i), mlstLiterals(i))
        Next
        Return expression
    End Function
End Class

Public Class WorkbookInspector
    ''' <summary>
    ''' Reports are rendered beside the workbook's first sheet, which must be a worksheet.
    ''' </summary>
    Public Shared Sub AssertWorkbookFirstSheetValid(workbook As Object)
        If workbook.Sheets.Count = 0 OrElse TypeName(workbook.Sheets(1)) <> "Worksheet" Then
            Throw New Exception(LangResource.GetResValue("ERR_WORKBOOK_FIRST_SHEET_NOT_WORKSHEET", "The first sheet of this workbook must be a worksheet."))
        End If
    End Sub

    ''' <summary>
    ''' The layout generator's master data (its column set) is in the workbook.
    ''' </summary>
    Public Shared Function DoesGenieMasterDataExist(workbook As Object) As Boolean
        Return ColumnSet.ExistsInWorkbook(workbook)
    End Function

    ''' <summary>
    ''' The sheet is a layout's report sheet (named, as the renderer names it, after the layout).
    ''' </summary>
    Public Shared Function WasWorksheetGeneratedByGenie(workbook As Object, sheetName As String) As Boolean
        Return New ReportManager(workbook).GetReportNameList.Exists(Function(n) String.Equals(Left(n, 31), sheetName, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Takes the workbook's licence names away, so that a copy does not carry the licence on.
    ''' </summary>
    Public Shared Sub UnlicenseWorkbook(workbook As Object)
        For Each strName As String In {"ENG_BI_LBI", "ENG_BI_TLA2", "ENG_BI_TLA", "ENG_BI_TL"}
            Try
                workbook.Names(strName).Delete()
            Catch ex As Exception
                ' The workbook did not have that name.
            End Try
        Next
    End Sub
End Class

Public Module modRendering
    Private Const PIVOTTABLE_ALLWORD_MULTILANGUAGE_NAMED_RANGE As String = "XLGENIE_GLOBAL_PIVOT_ALLWORD"

    ''' <summary>
    ''' Excel refuses Goto while a cell is being edited.
    ''' </summary>
    Public Function IsExcelInEditMode(excelApp As Object) As Boolean
        Try
            excelApp.Goto("###")
        Catch ex As Exception
            Return ex.Message.StartsWith("Goto method")
        End Try
        Return False
    End Function

    ''' <summary>Inserts count rows above the rows given, formatted like the rows below them.</summary>
    Public Sub InsertMultipleRows(rows As Object, count As Long)
        InsertRows(rows, count, 1) ' xlFormatFromRightOrBelow
    End Sub

    Public Sub InsertMultipleRowsWithFormatCopiedFromAbove(rows As Object, count As Long)
        InsertRows(rows, count, 0) ' xlFormatFromLeftOrAbove
    End Sub

    Private Sub InsertRows(rows As Object, count As Long, copyOrigin As Integer)
        If count <= 0 Then Exit Sub
        Dim lngRow As Long = rows.Row
        rows.Worksheet.Rows(lngRow & ":" & (lngRow + count - 1)).Insert(Shift:=-4121, CopyOrigin:=copyOrigin) ' xlShiftDown
    End Sub

    ''' <summary>
    ''' Keeps the pivot table's word for "all items" (it is in the language of Excel) in a hidden
    ''' workbook name.
    ''' </summary>
    Public Sub SetPivotTableAllWord(workbook As Object, allWord As String)
        workbook.Names.Add(Name:=PIVOTTABLE_ALLWORD_MULTILANGUAGE_NAMED_RANGE, RefersTo:="=""" & allWord.Replace("""", """""") & """", Visible:=False)
    End Sub

    ''' <summary>
    ''' Applies a StyleInfo to a range: font entries (name, size, fontstyle), text Color and BackColor
    ''' ("#RRGGBB"), alignment, number Format, Width and border entries ("TOPWEIGHT:THICK",
    ''' "LEFTLINECOLOR:#FFFFFF"; later entries win).
    ''' </summary>
    Public Sub RenderDisplayStyle(workbook As Object, range As Object, style As StyleInfo)
        If style Is Nothing Then Exit Sub
        For Each kv In Entries(style.Font)
            Select Case kv.Key
                Case "NAME" : range.Font.Name = kv.Value
                Case "SIZE" : range.Font.Size = Val(kv.Value)
                Case "FONTSTYLE"
                    range.Font.Bold = kv.Value.ToUpper.Contains("BOLD")
                    range.Font.Italic = kv.Value.ToUpper.Contains("ITALIC")
            End Select
        Next
        If Not String.IsNullOrEmpty(style.Color) Then range.Font.Color = ExcelColor(style.Color)
        If Not String.IsNullOrEmpty(style.BackColor) Then range.Interior.Color = ExcelColor(style.BackColor)
        Select Case If(style.HAlign, "").ToUpper
            Case "LEFT" : range.HorizontalAlignment = -4131
            Case "CENTER", "CENTRE" : range.HorizontalAlignment = -4108
            Case "RIGHT" : range.HorizontalAlignment = -4152
        End Select
        Select Case If(style.VAlign, "").ToUpper
            Case "TOP" : range.VerticalAlignment = -4160
            Case "CENTER", "CENTRE" : range.VerticalAlignment = -4108
            Case "BOTTOM" : range.VerticalAlignment = -4107
        End Select
        If Not String.IsNullOrEmpty(style.Format) Then range.NumberFormat = style.Format
        If IsNumeric(style.Width) Then range.ColumnWidth = CDbl(style.Width)
        Dim arrEdges() As String = {"LEFT", "TOP", "BOTTOM", "RIGHT"} ' xlEdgeLeft = 7 .. xlEdgeRight = 10
        For Each kv In Entries(style.Border)
            For i As Integer = 0 To arrEdges.Length - 1
                If kv.Key = arrEdges(i) & "WEIGHT" Then
                    Select Case kv.Value.ToUpper
                        Case "NONE" : range.Borders(7 + i).LineStyle = -4142
                        Case "THIN" : range.Borders(7 + i).Weight = 2
                        Case "MEDIUM" : range.Borders(7 + i).Weight = -4138
                        Case "THICK" : range.Borders(7 + i).Weight = 4
                    End Select
                ElseIf kv.Key = arrEdges(i) & "LINECOLOR" Then
                    range.Borders(7 + i).Color = ExcelColor(kv.Value)
                End If
            Next
        Next
    End Sub

    Private Function Entries(text As String) As List(Of KeyValuePair(Of String, String))
        Dim lst As New List(Of KeyValuePair(Of String, String))
        For Each strEntry In If(text, "").Split(";"c)
            Dim intColon As Integer = strEntry.IndexOf(":"c)
            If intColon > 0 Then lst.Add(New KeyValuePair(Of String, String)(strEntry.Substring(0, intColon).Trim.ToUpper, strEntry.Substring(intColon + 1).Trim))
        Next
        Return lst
    End Function

    ''' <summary>"#RRGGBB" as Excel's colour number (red in the low byte).</summary>
    Private Function ExcelColor(hex As String) As Integer
        Dim intRGB As Integer = Convert.ToInt32(hex.Trim.TrimStart("#"c), 16)
        Return ((intRGB And &HFF) << 16) Or (intRGB And &HFF00) Or ((intRGB >> 16) And &HFF)
    End Function
End Module
