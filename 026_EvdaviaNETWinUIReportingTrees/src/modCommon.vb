' Helpers shared by the reporting-tree controls: a grid font half a point smaller than the one
' given, and warning or information message boxes whose default error caption comes from
' GetResValue.
Option Strict Off
Option Explicit On 
Imports VB6 = Microsoft.VisualBasic
Module modCommon

    Friend Function GetSmallerGridFont(ByVal font As System.Drawing.Font) As System.Drawing.Font
        ' The new font keeps the family but is always Regular and sized in points, so a bold
        ' 8.25pt font gives a regular 7.75pt font.
        Return New System.Drawing.Font(font.FontFamily, font.Size - 0.5, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
    End Function

    Public Sub ucErrorHandler(ByVal message As String)
        Windows.Forms.MessageBox.Show(message, GetResValue("WINUIREPTREE_ERRMSG_UNEXPECTEDERR", "An unexpected error has occurred"), System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning)
    End Sub

    Public Sub ucErrorHandler(ByVal header As String, ByVal message As String)
        Windows.Forms.MessageBox.Show(message, header, System.Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Warning)
    End Sub

    Public Sub ucAppInfo(ByVal header As String, ByVal message As String)
        Windows.Forms.MessageBox.Show(message, header, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
    End Sub

End Module
