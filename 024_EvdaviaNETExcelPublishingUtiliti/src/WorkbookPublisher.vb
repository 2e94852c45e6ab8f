' Exports Excel worksheets, passed as late-bound objects, as byte arrays in HTML, PDF, web
' archive, XLS or XLSX form. Each export copies the sheet or sheets into a new workbook, which
' Excel makes the active one. It can turn formulas into values, saves or publishes the copy to a
' uniquely named temp file, and closes the copy unsaved. It then reads the file into memory and
' deletes it. The PDF and multi-sheet paths switch Excel to manual calculation and restore the
' previous mode afterwards.
Imports System.IO

Public Class WorkbookPublisher
    ''' <summary>
    ''' Numeric Excel enumeration values passed to the late-bound calls; GetWorkbookStream compares
    ''' fileFormat against two of them to pick the file extension.
    ''' </summary>
    Private Const xlSourceSheet As Long = 1
    Private Const xlHtmlStatic As Long = 0
    Private Const xlTypePDF As Long = 0
    Private Const xlQualityStandard As Long = 0
    Private Const xlOpenXMLWorkbook As Long = 51
    Private Const xlExcel8 As Long = 56
    Private Const xlHTML As Long = 44
    Private Const xlWebArchive As Integer = 45

    Public Const xlCalculationManual = -4135
    Public Const xlCalculationAutomatic = -4105
    Public Const xlCalculationSemiautomatic = 2

    ''' <summary>
    ''' Read by GetHTMLStream and GetWorkbookStream only, so PDF exports always keep their formulas.
    ''' </summary>
    Public Shared Property ChangeFormulaeToValues As Boolean = True


    ''' <summary>
    ''' Assigning the used range's Value to its Formula replaces every formula with its current
    ''' result. On Error Resume Next makes any failure leave the sheet unchanged without raising.
    ''' </summary>
    Private Shared Sub DoChangeFormulaeToValues(workSheet As Object)
        On Error Resume Next
        Dim uRange = workSheet.UsedRange()
        If (uRange Is Nothing) Then Exit Sub
        uRange.Formula = uRange.Value
    End Sub

    Private Shared ConvertDelegate As Func(Of String, Boolean)

    Private Shared Sub RemoveVBACodeFromSheet(workSheet As Object) 'excel object
        Try
            Dim name As String = workSheet.CodeName ' cannot refer directly in VB.net because of enum clash

            With workSheet.Parent.VBProject.VBComponents(name).CodeModule
                .DeleteLines(1, .CountOfLines)
            End With
        Catch ex As Exception

        End Try
    End Sub

    Public Shared Function GetHTMLStream(workSheet As Object) As Byte() 'excel object
        ' Copy with no destination places the sheet in a new workbook that becomes the active
        ' workbook, which the next line relies on.
        workSheet.Copy()

        Dim theWB = workSheet.Application.ActiveWorkBook
        If WorkbookPublisher.ChangeFormulaeToValues Then DoChangeFormulaeToValues(theWB.ActiveSheet)

        Dim FileName As String = Path.GetTempPath() + Guid.NewGuid().ToString() + ".html"

        Try
            ' The copy holds only this sheet, so Worksheets(1) is it; Publish(True) replaces any
            ' file already at the path.
            theWB.PublishObjects.Add(xlSourceSheet, FileName, theWB.Worksheets(1).Name, "", xlHtmlStatic, "", "").Publish(True)
        Finally
            ' Marking the copy saved and closing without changes discards it without a prompt,
            ' even when publishing throws.
            theWB.Saved = True
            theWB.Close(SaveChanges:=False)
        End Try

        Dim memoryStream = New System.IO.MemoryStream(File.ReadAllBytes(FileName))
        File.Delete(FileName)
        Return memoryStream.ToArray()
    End Function

    Public Shared Function GetMHTStream(workSheets As List(Of Object)) As Byte()
        ' xlWebArchive saves a single-file web archive, given the .mht extension.
        Return GetWorkbookStream(workSheets, (xlWebArchive))
    End Function

    Public Shared Function GetPDFStream(workSheet As Object) As Byte()
        ' Restored in the outer Finally whether the export succeeds or throws.
        Dim originalWorkBookCalculation As Integer = workSheet.Application.Calculation()

        ' Manual mode stops Excel recalculating while the sheet is copied and exported.
        workSheet.Application.Calculation = xlCalculationManual

        Try
            workSheet.Copy()

            Dim theWB = workSheet.Application.ActiveWorkBook

            Dim FileName As String = Path.GetTempPath() + Guid.NewGuid().ToString() + ".pdf"

            Try
                ' IgnorePrintAreas False makes any print area set on the sheet limit what is
                ' exported.
                theWB.Worksheets(1).ExportAsFixedFormat(Type:=xlTypePDF,
                                                        Filename:=FileName,
                                                        Quality:=xlQualityStandard,
                                                        IncludeDocProperties:=True,
                                                        IgnorePrintAreas:=False,
                                                        OpenAfterPublish:=False)
            Finally
                theWB.Saved = True
                theWB.Close(SaveChanges:=False)
            End Try

            Dim memoryStream = New System.IO.MemoryStream(File.ReadAllBytes(FileName))
            File.Delete(FileName)
            Return memoryStream.ToArray()
        Catch ex As Exception

            Throw
        Finally
            workSheet.Application.Calculation = originalWorkBookCalculation
        End Try

    End Function

    ''' <summary>
    ''' Requires a non-empty list whose sheets all belong to the first sheet's workbook, since they
    ''' are looked up by name there. An empty list throws before any Excel setting changes. The
    ''' result is a Byte array returned as Object.
    ''' </summary>
    Private Shared Function GetWorkbookStream(workSheets As List(Of Object), fileFormat As Long) 'object at the moment
        Dim firstWorkSheet = workSheets(0)

        Dim originalDisplayAlerts As Boolean = firstWorkSheet.Application.DisplayAlerts
        Dim originalWorkBookCalculation As Integer = firstWorkSheet.Application.Calculation()

        Try

            firstWorkSheet.Application.Calculation = xlCalculationManual

            Dim wb = firstWorkSheet.Parent

            Dim worksheetNames As List(Of String) = New List(Of String)
            For Each worksheet In workSheets
                worksheetNames.Add(worksheet.Name)
            Next

            '////////////////////////////////////////////////
            'if we don't do this, and have VBA code in the sheet
            'then removing the _filtered_ properties won't 
            'work for some reason, even if the code actually
            'does a ws.visible ... code to the project is stored in a .bas
            'file with the same name as the sheet
            Try
                Try
                    ' Events are turned off only around the copy; failure to change the setting is
                    ' ignored.
                    wb.Application.EnableEvents = False
                Catch ex As Exception

                End Try

                ' Copying the array of names moves all listed sheets together into one new active
                ' workbook.
                wb.Sheets(worksheetNames.ToArray()).Copy()
            Catch ex As Exception
                Throw ex
            Finally
                Try
                    ' Always sets events back to True, not to the value held before.
                    wb.Application.EnableEvents = True
                Catch ex As Exception
                End Try
            End Try
            '////////////////////////////////////////////////

            Dim theWB = firstWorkSheet.Application.ActiveWorkBook

            If WorkbookPublisher.ChangeFormulaeToValues Then
                For Each sheet In theWB.Sheets
                    DoChangeFormulaeToValues(sheet)
                Next
            End If

            ' Example: GetXLSStream passes 56, which matches neither 51 nor 45, so the file gets
            ' ".xls".
            Dim FileName As String = Path.GetTempPath() + Guid.NewGuid().ToString() + If(fileFormat = xlOpenXMLWorkbook, ".xlsx", If(fileFormat = xlWebArchive, ".mht", ".xls"))

            ' Suppresses SaveAs prompts; restored after the save and again in the outer Finally if
            ' SaveAs throws.
            wb.Application.DisplayAlerts = False

            Try
                theWB.SaveAs(FileName:=FileName, fileFormat:=fileFormat)
                wb.Application.DisplayAlerts = originalDisplayAlerts
            Finally
                theWB.Saved = True
                theWB.Close(SaveChanges:=False)
            End Try

            Dim memoryStream = New System.IO.MemoryStream(File.ReadAllBytes(FileName))
            File.Delete(FileName)
            Return memoryStream.ToArray()
        Catch ex As Exception
            Throw ex
        Finally
            firstWorkSheet.Application.DisplayAlerts = originalDisplayAlerts
            ' Puts back the calculation mode read before the copy.
            firstWorkSheet.Application.Calculation = originalWorkBookCalculation
        End Try
    End Function

    Public Shared Function GetXLSStream(workSheets As List(Of Object)) As Byte() 'excel object
        Return GetWorkbookStream(workSheets, (xlExcel8))
    End Function

    Public Shared Function GetXLSXStream(workSheets As List(Of Object)) As Byte() 'excel object
        Return GetWorkbookStream(workSheets, (xlOpenXMLWorkbook))
    End Function

End Class
