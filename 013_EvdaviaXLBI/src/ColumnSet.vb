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
End Class
