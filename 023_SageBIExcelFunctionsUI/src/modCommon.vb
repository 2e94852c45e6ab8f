' Shared helpers for Windows Forms code: path normalizing, font deriving, warning and information
' message boxes with localized captions, and bitmap-to-icon conversion; none keep state.
Option Strict On
Imports System.IO


Module modCommon

    Public Function WrapPath(ByVal path As String) As String

        'check if nothing is given
        If String.IsNullOrEmpty(path) Then Return path

        'set return value to original string
        Dim sTempResult As String = path

        'check for missing end backslash
        If Not sTempResult.EndsWith("\") Then
            ' Appends one backslash so callers can concatenate a file name; "C:\Data" becomes
            ' "C:\Data\", while "C:\Data\" comes back unchanged.
            sTempResult += "\"
        End If

        'return the compiled string
        Return sTempResult

    End Function

    Public Function GetSmallerGridFont(ByVal font As Drawing.Font) As Drawing.Font
        ' Keeps the family but drops 0.5 point and any bold or italic; a 9pt bold font yields
        ' 8.5pt regular.
        Return New Drawing.Font(font.FontFamily, CSng(font.Size - 0.5), FontStyle.Regular, GraphicsUnit.Point)
    End Function
    Public Sub ucErrorHandler(ByVal message As String)
        Try
            ' IO and access failures while writing are swallowed so the message box below still
            ' appears.
            System.IO.File.AppendAllText("c:\debug_rtui.txt", message & vbNewLine)
        Catch ex As IOException
        Catch ex As UnauthorizedAccessException
        End Try
        MessageBox.Show(message, GetResValue("WINUIREPTREE_ERRMSG_UNEXPECTEDERR", "An unexpected error has occurred"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub
    Public Sub ucErrorHandler(ByVal header As String, ByVal message As String)
        MessageBox.Show(message, header, MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub

    Public Sub ucAppInfo(ByVal header As String, ByVal message As String)
        MessageBox.Show(message, header, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Public Sub AssignBitmapToFormIcon(ByVal bmp As Bitmap, ByRef theForm As Form)
        Dim newIcon As Icon = Icon.FromHandle(bmp.GetHicon())
        theForm.Icon = newIcon
        newIcon.Dispose()
        newIcon = Nothing
    End Sub
End Module
