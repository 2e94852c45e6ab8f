' Finds a workbook's custom XML part by the ID attribute on its root element, using late-bound
' workbook calls. Module-wide fields hold the current workbook and data sheet, and constructing
' ExcelBI sets them for other code to read.
Imports System.Xml
Imports System.Xml.Linq
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports Sage.BI.ExcelFunctions
Imports Sage.BI.ExcelFunctions.RDAtoRDBridge

Public Module modXLBI
    Public gBIWorkbook As Object
    Public gDataSheet As Object
    Public gStorageSheet As Object

    Public Function GetCustomXMLPartForSerialisedXLBIObject(ByVal workbook As Object, ByVal id As String) As Object
        Dim bFound As Boolean = False
        'Loop through custom XML parts until part with 
        'correct ID found
        Dim existingbidata As Object
        Dim xmlPart As Object = Nothing
        existingbidata = Nothing
        Dim n As Object
        ' The parts and attributes collections are 1-based. Exit For leaves only the attribute
        ' loop, so later parts are still scanned and the last matching part wins.
        For n = 1 To workbook.CustomXMLParts.Count
            xmlPart = workbook.CustomXMLParts(n)
            If xmlPart.DocumentElement.Attributes.Count > 0 Then
                Dim p As Object
                For p = 1 To xmlPart.DocumentElement.Attributes.Count
                    ' Both the attribute name and its value are compared in upper case, so
                    ' id="abc" matches "ABC".
                    If xmlPart.DocumentElement.Attributes(p).BaseName.ToString.ToUpper = "ID" Then
                        If xmlPart.DocumentElement.Attributes(p).Text.ToString.ToUpper = id.ToUpper Then
                            bFound = True
                            existingbidata = xmlPart
                            Exit For
                        End If
                    End If
                Next
            End If
        Next
        ' Nothing when no part has a matching ID.
        Return existingbidata
    End Function

End Module

''' <summary>
''' Binds the module's workbook and data sheet (gBIWorkbook, gDataSheet) to a workbook and the
''' sheet that holds its data.
''' </summary>
Public Class ExcelBI
    Public Sub New(ByVal workbook As Object, ByVal sheetName As String)
        gBIWorkbook = workbook
        ' Each new instance replaces the shared references.
        gDataSheet = workbook.Worksheets(sheetName)
    End Sub
End Class
