''' <summary>
''' A workbook's layout generator columns, kept (as a serialised ColumnSet) in one of its custom XML parts.
''' </summary>
Partial Public Class ColumnSet
    <System.Xml.Serialization.XmlArray("calccolumns"), System.Xml.Serialization.XmlArrayItem("column")>
    Public Property CalcColumns As CalcColumn() = {}
    <System.Xml.Serialization.XmlArray("globalreportvariables"), System.Xml.Serialization.XmlArrayItem("variable")>
    Public Property GlobalReportVariables As ReportVariable() = {}
    ''' <summary>
    ''' The names of the columns that hold a row's account number, its description and the account
    ''' attribute (dimension) value.
    ''' </summary>
    <System.Xml.Serialization.XmlAttribute("accountnumbercolumnname")>
    Public Property AccountNumberColumnName As String
    <System.Xml.Serialization.XmlAttribute("accountdesccolumnname")>
    Public Property AccountDescColumnName As String
    <System.Xml.Serialization.XmlAttribute("accountattributecolumnname")>
    Public Property AccountAttributeColumnName As String

    ''' <summary>
    ''' Whether the workbook holds a ColumnSet part.
    ''' </summary>
    Public Shared Function ExistsInWorkbook(ByVal workbook As Object) As Boolean
        For i As Integer = 1 To workbook.CustomXMLParts.Count
            Dim objRoot As Object = workbook.CustomXMLParts(i).DocumentElement
            If objRoot IsNot Nothing AndAlso String.Compare(objRoot.BaseName, GetType(ColumnSet).Name, True) = 0 Then Return True
        Next
        Return False
    End Function

    Private mobjWB As Object
    Private mstrSheetName As String
    Private mblnReportDesignMode As Boolean

    ''' <summary>
    ''' The layout designer works on the set: each column then carries the name the designer shows
    ''' (DesignDisplayName), where it has none its calculation's display name, alias or name.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore>
    Public Property ReportDesignMode As Boolean
        Get
            Return mblnReportDesignMode
        End Get
        Set(value As Boolean)
            mblnReportDesignMode = value
            For Each objColumn As ColumnBase In CalcOperands.Concat(IdentifierColumns)
                ShowForDesign(objColumn)
            Next
        End Set
    End Property

    ''' <summary>
    ''' The columns of the data sheet: the workbook's names that refer to a range on it.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore>
    Public ReadOnly Property RawColumns As List(Of RawColumn)
        Get
            Dim lst As New List(Of RawColumn)
            If mobjWB Is Nothing OrElse String.IsNullOrEmpty(mstrSheetName) Then Return lst
            For Each objName As Object In mobjWB.Names
                Dim strRefersTo As String = CStr(objName.RefersTo)
                If strRefersTo.StartsWith("=" & mstrSheetName & "!", StringComparison.OrdinalIgnoreCase) OrElse
                   strRefersTo.StartsWith("='" & mstrSheetName.Replace("'", "''") & "'!", StringComparison.OrdinalIgnoreCase) Then lst.Add(New RawColumn(mstrSheetName, objName.Name))
            Next
            Return lst
        End Get
    End Property

    Public Function GetNewDataColumn() As StaticColumn
        Return New StaticColumn
    End Function

    Public Function GetNewCalcColumn() As CalcColumn
        Return New CalcColumn
    End Function

    Public Sub AddDataColumn(column As StaticColumn)
        DataColumns = DataColumns.Concat({ShowForDesign(column)}).ToArray
    End Sub

    Public Sub AddIdentifierColumn(column As StaticColumn)
        IdentifierColumns = IdentifierColumns.Concat({ShowForDesign(column)}).ToArray
    End Sub

    Public Sub AddCalculatedColumn(column As CalcColumn)
        CalcColumns = CalcColumns.Concat({ShowForDesign(column)}).ToArray
    End Sub

    Public Sub DeleteCalcColumn(column As CalcColumn)
        CalcColumns = CalcColumns.Where(Function(c) c IsNot column).ToArray
    End Sub

    ''' <summary>
    ''' Checks a column calculation (e.g. "Sales-Cost"): see ColumnCalculationParser.Parse.
    ''' </summary>
    Public Function ParseCalculation(calculation As String, propertyUsed As ColumnCalculationParser.ColumnPropertyUsedInCalc) As ExpressionParser.ParseResult
        Return New ColumnCalculationParser(CalcOperands, propertyUsed).Parse(calculation)
    End Function

    ''' <summary>
    ''' The calculation's elements in order: each column it names (StaticColumn or CalcColumn), the
    ''' operators, brackets and numbers as text.
    ''' </summary>
    Public Function GetCalculationElements(calculation As String) As List(Of Object)
        Dim lst As New List(Of Object)
        For Each m As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(Replace(If(calculation, ""), " ", ""), "[-+*/()]|[^-+*/()]+")
            lst.Add(If(CObj(CalcOperands.FirstOrDefault(Function(c) c.Name = m.Value)), m.Value))
        Next
        Return lst
    End Function

    ''' <summary>
    ''' Stores the set in the workbook it was read from, in place of the part kept for it.
    ''' </summary>
    Public Sub Save()
        Dim objWriter As New System.IO.StringWriter
        Call New System.Xml.Serialization.XmlSerializer(GetType(ColumnSet)).Serialize(objWriter, Me)
        For i As Integer = mobjWB.CustomXMLParts.Count To 1 Step -1
            If String.Compare(mobjWB.CustomXMLParts(i).DocumentElement.BaseName, GetType(ColumnSet).Name, True) = 0 Then mobjWB.CustomXMLParts(i).Delete()
        Next
        mobjWB.CustomXMLParts.Add(objWriter.ToString)
    End Sub

    ''' <summary>
    ''' The columns a calculation can name, as the renderer finds them: data and calculated columns.
    ''' </summary>
    Private Function CalcOperands() As List(Of ColumnBase)
        Return DataColumns.Cast(Of ColumnBase).Concat(CalcColumns).ToList
    End Function

    Private Function ShowForDesign(Of T As ColumnBase)(column As T) As T
        If mblnReportDesignMode AndAlso String.IsNullOrEmpty(column.DesignDisplayName) Then
            column.DesignDisplayName = {column.DesignDisplayNameCalc, column.AliasName, column.Name}.FirstOrDefault(Function(s) Not String.IsNullOrEmpty(s))
        End If
        Return column
    End Function
End Class
