Imports System.Xml.Serialization

''' <summary>
''' The columns of the workbook's data sheet and its row rules, read from the workbook's ColumnSet
''' custom XML part (the one that ExistsInWorkbook finds); a workbook without one gives empty lists
''' and no virtual rows or cell changes.
''' </summary>
Partial Public Class ColumnSet
    <XmlArray("identifiercolumns"), XmlArrayItem("column")>
    Public Property IdentifierColumns As StaticColumn() = {}
    <XmlArray("datacolumns"), XmlArrayItem("column")>
    Public Property DataColumns As StaticColumn() = {}
    <XmlArray("commonreportvariables"), XmlArrayItem("variable")>
    Public Property CommonReportVariables As ReportVariable() = {}
    <XmlArray("virtualrows"), XmlArrayItem("row")>
    Public Property VirtualRows As VirtualRow()
    <XmlArray("modifycells"), XmlArrayItem("cell")>
    Public Property ModifyCells As ModifyCell()

    Public Sub New()
    End Sub

    ''' <summary>
    ''' sheetName is the data sheet the column names refer to (a workbook keeps one column set).
    ''' </summary>
    Public Sub New(ByVal workbook As Object, ByVal sheetName As String)
        mobjWB = workbook
        mstrSheetName = sheetName
        For i As Integer = 1 To workbook.CustomXMLParts.Count
            Dim objPart As Object = workbook.CustomXMLParts(i)
            If String.Compare(objPart.DocumentElement.BaseName, GetType(ColumnSet).Name, True) <> 0 Then Continue For
            Dim stored As ColumnSet
            Using objReader As New System.IO.StringReader(objPart.XML)
                stored = CType(New XmlSerializer(GetType(ColumnSet)).Deserialize(objReader), ColumnSet)
            End Using
            IdentifierColumns = stored.IdentifierColumns
            DataColumns = stored.DataColumns
            CommonReportVariables = stored.CommonReportVariables
            VirtualRows = stored.VirtualRows
            ModifyCells = stored.ModifyCells
            CalcColumns = stored.CalcColumns
            GlobalReportVariables = stored.GlobalReportVariables
            AccountNumberColumnName = stored.AccountNumberColumnName
            AccountDescColumnName = stored.AccountDescColumnName
            AccountAttributeColumnName = stored.AccountAttributeColumnName
            Exit For
        Next
    End Sub
End Class

''' <summary>
''' A row the layout adds to the data sheet: one row, or one for every distinct value of a column.
''' </summary>
Public Class VirtualRow
    <XmlAttribute("newrowforeverydistinctvalueincolumn")>
    Public Property NewRowForEveryDistinctValueInColumn As String
    <XmlArray("cells"), XmlArrayItem("cell")>
    Public Property Cells As VirtualCell() = {}
End Class

''' <summary>
''' One cell of a virtual row: a fixed Value, or a ValueCalc formula (without "=") for the data
''' columns whose names are Like ColumnName.
''' </summary>
Public Class VirtualCell
    <XmlAttribute("columnname")>
    Public Property ColumnName As String
    <XmlAttribute("value")>
    Public Property Value As String
    <XmlAttribute("valuecalc")>
    Public Property ValueCalc As String
End Class

''' <summary>
''' Sets the column UPDATEColumnName to the formula SETValue (without "=").
''' </summary>
Public Class ModifyCell
    <XmlAttribute("updatecolumnname")>
    Public Property UPDATEColumnName As String
    <XmlAttribute("setvalue")>
    Public Property SETValue As String
End Class

''' <summary>
''' A named calculation (an Excel formula without "=") that reports and row rules refer to by name.
''' </summary>
Public Class ReportVariable
    <XmlAttribute("name")>
    Public Property Name As String
    <XmlAttribute("calculation")>
    Public Property Calculation As String
End Class

Public Class Variable
    Public Property Name As String
    Public Property Calc As String
End Class

Public Class VariableEvaluator
    ''' <summary>
    ''' The variable's calculation with every other variable of the list that it names replaced
    ''' by that variable's own formula in brackets, nested variables included. sheetName is the sheet
    ''' the formula is for; the references in the calculations are written as they are stored.
    ''' </summary>
    Public Shared Function GetVariableExcelFormula(ByVal sheetName As String, ByVal variable As Variable, ByVal variables As List(Of Variable)) As String
        Dim strFormula As String = variable.Calc
        Dim others As List(Of Variable) = variables.Where(Function(v) v IsNot variable AndAlso v.Name <> variable.Name).ToList
        For Each v As Variable In others
            If strFormula.IndexOf(v.Name) <> -1 Then
                strFormula = Replace(strFormula, v.Name, "(" & GetVariableExcelFormula(sheetName, v, others) & ")")
            End If
        Next
        Return strFormula
    End Function
End Class
