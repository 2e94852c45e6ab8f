Imports System.Xml.Serialization

''' <summary>
''' Which worksheet columns the reporting trees work on (given as addresses such as "A1"), kept
''' in the workbook as one custom XML part with the ID BASE_ID.
''' </summary>
<XmlRoot("reporttreeinfo")>
Public Class ReportTreeInfo
    Public Const BASE_ID As String = "b3d06b0d-246c-41c1-a184-03330704bba3"
    Private mobjWB As Object

    <XmlAttribute("id")>
    Public Property ID As String = BASE_ID
    <XmlAttribute("columntoapplymatchruleto")>
    Public Property ColumnToApplyMatchRuleTo As String
    <XmlAttribute("columntosimplefilterforvalue")>
    Public Property ColumnToSimpleFilterForValue As String
    <XmlAttribute("columntodescribeaccount")>
    Public Property ColumnToDescribeAccount As String

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Loads the info stored in the workbook; the columns stay Nothing when it holds none.
    ''' </summary>
    Public Sub New(workbook As Object)
        mobjWB = workbook
        Dim objPart As Object = GetCustomXMLPartForSerialisedXLBIObject(workbook, BASE_ID)
        If objPart Is Nothing Then Return
        Dim objStored As ReportTreeInfo
        Using objReader As New System.IO.StringReader(objPart.XML)
            objStored = CType(New XmlSerializer(GetType(ReportTreeInfo)).Deserialize(objReader), ReportTreeInfo)
        End Using
        ColumnToApplyMatchRuleTo = objStored.ColumnToApplyMatchRuleTo
        ColumnToSimpleFilterForValue = objStored.ColumnToSimpleFilterForValue
        ColumnToDescribeAccount = objStored.ColumnToDescribeAccount
        OtherDisplayColumnsInDesignMode = objStored.OtherDisplayColumnsInDesignMode
    End Sub

    ''' <summary>
    ''' New info for the workbook from the add-in's defaults (not yet saved); the other columns
    ''' shown while designing go with it.
    ''' </summary>
    Public Sub New(workbook As Object, columnToApplyMatchRuleTo As String, columnToSimpleFilterForValue As String, otherDisplayColumnsInDesignMode As String(), columnToDescribeAccount As String)
        mobjWB = workbook
        Me.ColumnToApplyMatchRuleTo = columnToApplyMatchRuleTo
        Me.ColumnToSimpleFilterForValue = columnToSimpleFilterForValue
        Me.OtherDisplayColumnsInDesignMode = otherDisplayColumnsInDesignMode
        Me.ColumnToDescribeAccount = columnToDescribeAccount
    End Sub

    <XmlArray("otherdisplaycolumns"), XmlArrayItem("column")>
    Public Property OtherDisplayColumnsInDesignMode As String()

    ''' <summary>
    ''' Writes the info to the workbook it was loaded from, replacing what was stored.
    ''' </summary>
    Public Sub Save()
        Dim objWriter As New System.IO.StringWriter
        Call New XmlSerializer(GetType(ReportTreeInfo)).Serialize(objWriter, Me)
        Dim objPart As Object = GetCustomXMLPartForSerialisedXLBIObject(mobjWB, BASE_ID)
        If objPart IsNot Nothing Then objPart.Delete()
        mobjWB.CustomXMLParts.Add(objWriter.ToString)
    End Sub
End Class
