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
    Public Property CustomGroupOrderItems As ReportGroupOrderItem()
    <XmlArray("verticalgroupbycolumns"), XmlArrayItem("column")>
    Public Property VerticalGroupByColumns As ColumnBase()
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
        Dim lst As New List(Of ReportGroupOrderItem)
        If CustomGroupOrderItems IsNot Nothing Then lst.AddRange(CustomGroupOrderItems)
        lst.Add(item)
        CustomGroupOrderItems = lst.ToArray
    End Sub
End Class

''' <summary>
''' A column of a report layout: Name is the column set column it shows; Width "0" hides it.
''' </summary>
Public Class ReportColumn
    Public Enum ReportColumnType
        Dimension = 1
        Spacer = 2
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
