Imports System.Xml.Serialization

''' <summary>
''' The report layouts kept in a workbook, one custom XML part each, found by the ID
''' BASE_ID|name on the part's root element.
''' </summary>
Public Class ReportManager
    Private mobjWB As Object

    Public Sub New(workbook As Object)
        mobjWB = workbook
    End Sub

    Public Function GetReportNameList() As List(Of String)
        Dim lst As New List(Of String)
        For i As Integer = 1 To mobjWB.CustomXMLParts.Count
            Dim objPart As Object = mobjWB.CustomXMLParts(i)
            Dim strID As String = Nothing, strName As String = Nothing
            For j As Integer = 1 To objPart.DocumentElement.Attributes.Count
                Dim objAttribute As Object = objPart.DocumentElement.Attributes(j)
                If objAttribute.BaseName.ToString.ToUpper = "ID" Then strID = objAttribute.Text
                If objAttribute.BaseName.ToString.ToUpper = "NAME" Then strName = objAttribute.Text
            Next
            If strID IsNot Nothing AndAlso strName IsNot Nothing AndAlso strID.ToUpper.StartsWith(ReportDefinition.BASE_ID.ToUpper & "|") Then lst.Add(strName)
        Next
        Return lst
    End Function

    ''' <summary>
    ''' The stored report of that name, or Nothing.
    ''' </summary>
    Public Function GetExistingReport(reportName As String) As ReportDefinition
        Dim objPart As Object = GetCustomXMLPartForSerialisedXLBIObject(mobjWB, ReportDefinition.BASE_ID & "|" & reportName)
        If objPart Is Nothing Then Return Nothing
        Using objReader As New System.IO.StringReader(objPart.XML)
            Return CType(New XmlSerializer(GetType(ReportDefinition)).Deserialize(objReader), ReportDefinition)
        End Using
    End Function

    ''' <summary>
    ''' A new, empty report of that name; it is kept in the workbook once saved (SaveToWorkbook).
    ''' </summary>
    Public Function GetNewReport(reportName As String) As ReportDefinition
        Return New ReportDefinition With {.Name = reportName}
    End Function

    Public Function DoesReportExist(reportName As String) As Boolean
        Return GetReportNameList.Exists(Function(n) String.Equals(n, reportName, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' The stored report under a new name, saved by the caller; a name already taken, or a source
    ''' that is not there, is refused.
    ''' </summary>
    Public Function CopyReport(reportNameToCopyFrom As String, reportNameToCopyTo As String) As ReportDefinition
        If DoesReportExist(reportNameToCopyTo) Then Throw New Exception(reportNameToCopyTo & LangResource.GetResValue("DALBENO_REPORTMANAGER_COPYREPORT_ALREADY_EXISTS", " already exists"))
        If Not DoesReportExist(reportNameToCopyFrom) Then Throw New Exception(reportNameToCopyFrom & LangResource.GetResValue("DALBENO_REPORTMANAGER_COPYREPORT_DOESNT_EXIST", " doesn't exist"))
        Dim objCopy As ReportDefinition = GetExistingReport(reportNameToCopyFrom)
        objCopy.Name = reportNameToCopyTo
        Return objCopy
    End Function

    ''' <summary>
    ''' Takes the stored report out of the workbook; one that is not there is refused.
    ''' </summary>
    Public Sub DeleteReport(reportName As String)
        Dim objPart As Object = GetCustomXMLPartForSerialisedXLBIObject(mobjWB, ReportDefinition.BASE_ID & "|" & reportName)
        If objPart Is Nothing Then Throw New Exception(reportName & LangResource.GetResValue("DALBENO_REPORTMANAGER_DELETEREPORT_DOESNT_EXIST", " doesn't exist"))
        objPart.Delete()
    End Sub
End Class

<XmlRoot("report")>
Public Class ReportDefinition
    Public Const BASE_ID As String = "4f0bb768-fa3f-4984-abb0-cbba8db38d0e"

    <XmlAttribute("id")>
    Public Property ID As String
    <XmlAttribute("name")>
    Public Property Name As String
    <XmlArray("parameters"), XmlArrayItem("parameter")>
    Public Property Parameters As ReportParameter()
    <XmlArray("customgrouporder"), XmlArrayItem("item")>
    Public Property CustomGroupOrderItems As ReportGroupOrderItem() = {}
    <XmlArray("verticalgroupbycolumns"), XmlArrayItem("column")>
    Public Property VerticalGroupByColumns As ReportColumn() = {}
    <XmlElement("identifiercolumn")>
    Public Property IdentifierColumn As ReportColumn
    <XmlArray("identifiercolumns"), XmlArrayItem("column")>
    Public Property IdentifierColumns As ReportColumn() = {}
    <XmlElement("filter")>
    Public Property Filter As ReportFilter
    <XmlArray("leftcolumns"), XmlArrayItem("column")>
    Public Property LeftColumns As ReportColumn() = {}
    <XmlArray("measurecolumns"), XmlArrayItem("column")>
    Public Property MeasureColumns As ReportColumn() = {}
    <XmlElement("horizontalgroupbycolumn")>
    Public Property HorizontalGroupByColumn As ReportColumn
    <XmlArray("horizontalgroupbyvalues"), XmlArrayItem("value")>
    Public Property HorizontalGroupByValues As String()
    <XmlArray("horizontalgroupbydisplayvalues"), XmlArrayItem("value")>
    Public Property HorizontalGroupByDisplayValues As String()
    <XmlElement("pagefield")>
    Public Property PageField As ReportColumn
    <XmlAttribute("reportheading")>
    Public Property ReportHeading As String
    <XmlElement("reportheadingstyle")>
    Public Property ReportHeadingStyle As StyleInfo
    ''' <summary>
    ''' Text kept for above and below the report; the layout designer clears both on saving.
    ''' </summary>
    <XmlElement("headerregion")>
    Public Property HeaderRegion As String
    <XmlElement("footerregion")>
    Public Property FooterRegion As String
    <XmlAttribute("subtotalsatbottom")>
    Public Property SubtotalsAtBottom As Boolean
    <XmlAttribute("showdetailrows")>
    Public Property ShowDetailRows As Boolean
    <XmlAttribute("defaultmeasurecolsnumberformat")>
    Public Property DefaultMeasureColsNumberFormat As String
    <XmlElement("groupdatablockstyle")>
    Public Property GroupDataBlockStyle As New StyleInfo
    <XmlAttribute("reportingtreename")>
    Public Property ReportingTreeName As String

    ''' <summary>
    ''' Stores the report in the workbook under BASE_ID|Name, replacing the part kept for it.
    ''' </summary>
    Public Sub SaveToWorkbook(workbook As Object)
        ID = BASE_ID & "|" & Name
        Dim objWriter As New System.IO.StringWriter
        Call New XmlSerializer(GetType(ReportDefinition)).Serialize(objWriter, Me)
        Dim objPart As Object = GetCustomXMLPartForSerialisedXLBIObject(workbook, ID)
        If objPart IsNot Nothing Then objPart.Delete()
        workbook.CustomXMLParts.Add(objWriter.ToString)
    End Sub

    ''' <summary>
    ''' Takes on the stored report of that name (see ReportManager.GetExistingReport).
    ''' </summary>
    Public Sub LoadFromWorkbook(workbook As Object, reportName As String)
        Dim objStored As ReportDefinition = New ReportManager(workbook).GetExistingReport(reportName)
        If objStored Is Nothing Then Throw New Exception(String.Format(LangResource.GetResValue("ERR_REPORT_NOT_IN_WORKBOOK", "The report layout '{0}' is not in this workbook."), reportName))
        For Each objProperty In GetType(ReportDefinition).GetProperties()
            If objProperty.CanWrite Then objProperty.SetValue(Me, objProperty.GetValue(objStored))
        Next
    End Sub

    Public Sub AddCustomGroupOrderItem(item As ReportGroupOrderItem)
        CustomGroupOrderItems = Append(CustomGroupOrderItems, item)
    End Sub

    Public Sub AddIdentifierColumn(column As ReportColumn)
        IdentifierColumns = Append(IdentifierColumns, column)
    End Sub

    Public Sub AddLeftColumn(column As ReportColumn)
        LeftColumns = Append(LeftColumns, column)
    End Sub

    Public Sub AddMeasureColumn(column As ReportColumn)
        MeasureColumns = Append(MeasureColumns, column)
    End Sub

    ''' <summary>
    ''' The rows are grouped by the columns in the order added; the first names the row set.
    ''' </summary>
    Public Sub AddGroupByColumn(column As ReportColumn)
        VerticalGroupByColumns = Append(VerticalGroupByColumns, column)
    End Sub

    Private Shared Function Append(Of T)(items As T(), item As T) As T()
        Return If(items, {}).Concat({item}).ToArray
    End Function
End Class

''' <summary>
''' A column of a report layout: Name is the column set column it shows; Width "0" hides it.
''' </summary>
Public Class ReportColumn
    Public Enum ReportColumnType
        Dimension = 1
        Spacer = 2
        ' The layout designer's names for a column that is not a spacer: the renderer makes it a
        ' dimension among the left columns and a measure among the measure columns.
        Normal = Dimension
        Measure = Dimension
    End Enum

    <XmlAttribute("name")>
    Public Property Name As String
    <XmlAttribute("width")>
    Public Property Width As String = ""
    <XmlAttribute("type")>
    Public Property Type As ReportColumnType = ReportColumnType.Dimension
    <XmlAttribute("customnumberformat")>
    Public Property CustomNumberFormat As String
End Class

''' <summary>
''' The column and values a report is filtered on.
''' </summary>
Public Class ReportFilter
    <XmlAttribute("column")>
    Public Property FilterColumn As String
    <XmlArray("values"), XmlArrayItem("value")>
    Public Property FilterValues As ReportFilterValue() = {}

    Public Sub AddFilterValue(value As ReportFilterValue)
        FilterValues = If(FilterValues, {}).Concat({value}).ToArray
    End Sub
End Class

Public Class ReportFilterValue
    <XmlAttribute("value")>
    Public Property Value As String
End Class

Public Class ReportParameter
    <XmlAttribute("name")>
    Public Property Name As String
    <XmlArray("values"), XmlArrayItem("value")>
    Public Property Values As String()
    <XmlArray("displayvalues"), XmlArrayItem("value")>
    Public Property DisplayValues As String()
End Class

Public Class ReportGroupOrderItem
    Public Enum ReportGroupType
        normal = 1
        spacer = 2
    End Enum

    <XmlAttribute("id")>
    Public Property ID As String
    <XmlAttribute("type")>
    Public Property Type As ReportGroupType = ReportGroupType.normal
    <XmlAttribute("name")>
    Public Property Name As String
    <XmlAttribute("customnumberformat")>
    Public Property CustomNumberFormat As String
End Class

Public Class ColumnBase
    <XmlAttribute("name")>
    Public Property Name As String
    <XmlAttribute("aliasname")>
    Public Property AliasName As String
    <XmlAttribute("designdisplayname")>
    Public Property DesignDisplayName As String
    <XmlAttribute("designdisplaynamecalc")>
    Public Property DesignDisplayNameCalc As String
End Class

''' <summary>
''' The workbook holds no report tree info (callers rebuild it).
''' </summary>
Public Class NoXMLReportInfoException
    Inherits Exception
End Class
