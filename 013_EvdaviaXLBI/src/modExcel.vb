Imports System.Runtime.InteropServices

Public Module modExcel
    <DllImport("user32.dll")>
    Private Function GetWindowThreadProcessId(hWnd As IntPtr, ByRef lpdwProcessId As Integer) As Integer
    End Function

    ''' <summary>
    ''' The ID of the process that owns the Excel application's main window.
    ''' </summary>
    Public Function GetExcelProcessID(excelApp As Object) As Integer
        Dim intProcessID As Integer
        GetWindowThreadProcessId(New IntPtr(CLng(excelApp.Hwnd)), intProcessID)
        Return intProcessID
    End Function

    ' XlCalculation.xlCalculationAutomatic
    Public Const xlAutomatic As Integer = -4105

    ''' <summary>
    ''' The column letters of a 1-based column number: 1 is A, 27 is AA.
    ''' </summary>
    Public Function GetXLCol(ByVal col As Integer) As String
        Dim strLetters As String = ""
        Do While col > 0
            strLetters = Chr(Asc("A") + (col - 1) Mod 26) & strLetters
            col = (col - 1) \ 26
        Loop
        Return strLetters
    End Function

    Public Function DoesSheetExist(ByVal workbook As Object, ByVal sheetName As String, ByVal caseSensitive As Boolean) As Boolean
        For Each objSheet As Object In workbook.Worksheets
            If String.Compare(CStr(objSheet.Name), sheetName, Not caseSensitive) = 0 Then Return True
        Next
        Return False
    End Function
End Module
