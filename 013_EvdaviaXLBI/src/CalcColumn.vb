Imports System.Xml.Serialization

''' <summary>
''' A column of the column set worked out from other columns: Calculation names them (e.g.
''' "Sales-Cost" or "Margin/Sales*100").
''' </summary>
<XmlRoot("calccolumn")>
Public Class CalcColumn
    Inherits ColumnBase

    <XmlAttribute("calculation")>
    Public Property Calculation As String = ""
    <XmlAttribute("customdefaultnumberformat")>
    Public Property CustomDefaultNumberFormat As String = ""
    ''' <summary>
    ''' A variance (e.g. budget less actual) keeps its sign where the row's sign is switched.
    ''' </summary>
    <XmlAttribute("isvariance")>
    Public Property IsVariance As Boolean
    <XmlAttribute("handledivbyzero")>
    Public Property HandleDivByZero As Boolean
End Class

''' <summary>
''' Finds the columns that a column calculation uses: its operands (the text between the operators
''' + - * / and brackets, quoted strings left out) are column names, and a calc column among them
''' counts through its own calculation.
''' </summary>
Public Class ColumnCalculationParser
    Public Enum ColumnPropertyUsedInCalc
        calculation
        ReportDefinitionCalcPlaceHolder
        IsVariance
    End Enum

    Private ReadOnly mlstColumns As List(Of ColumnBase)

    ''' <summary>
    ''' The calculations name columns by Name whichever property the caller reads them from.
    ''' </summary>
    Public Sub New(columns As List(Of ColumnBase), propertyUsed As ColumnPropertyUsedInCalc)
        mlstColumns = columns
    End Sub

    ''' <summary>
    ''' The data (static) columns the calculation reaches, each once, in the order first met.
    ''' </summary>
    Public Function GetAllDataColumnsForCalc(calc As String) As List(Of StaticColumn)
        Dim lst As New List(Of StaticColumn)
        AddDataColumns(calc, lst, New List(Of CalcColumn))
        Return lst
    End Function

    Private Sub AddDataColumns(calc As String, lst As List(Of StaticColumn), visited As List(Of CalcColumn))
        For Each strOperand In Operands(calc)
            Dim objColumn As ColumnBase = mlstColumns.FirstOrDefault(Function(c) c.Name = strOperand)
            If TypeOf objColumn Is StaticColumn Then
                If Not lst.Contains(objColumn) Then lst.Add(objColumn)
            ElseIf TypeOf objColumn Is CalcColumn AndAlso Not visited.Contains(objColumn) Then
                visited.Add(objColumn)
                AddDataColumns(CType(objColumn, CalcColumn).Calculation, lst, visited)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Checks the calculation: the names of the given columns, numbers, + - * / and brackets.
    ''' </summary>
    Public Function Parse(calc As String) As ExpressionParser.ParseResult
        Dim strMarked As String = System.Text.RegularExpressions.Regex.Replace(If(calc, ""), "[^-\s+*/()]+", Function(m) If(Char.IsDigit(m.Value(0)) OrElse m.Value(0) = "."c, m.Value, "@" & m.Value & "@"))
        Dim lstOperands As List(Of String) = mlstColumns.Select(Function(c) "@" & c.Name & "@").ToList
        Return New ExpressionParser(New List(Of String) From {"+", "-", "*", "/"}, lstOperands, New List(Of Char) From {"@"c}).Parse(strMarked)
    End Function

    Private Shared Function Operands(calc As String) As List(Of String)
        Dim strText As String = System.Text.RegularExpressions.Regex.Replace(If(calc, ""), """([^""]|"""")*""", "|")
        Return (From s In strText.Split("+"c, "-"c, "*"c, "/"c, "("c, ")"c, ","c, "|"c) Where s.Trim <> "" Select s.Trim).ToList
    End Function
End Class
