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
End Module
