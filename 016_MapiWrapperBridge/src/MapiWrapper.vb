''' <summary>
''' Both classes hand their work to COM objects that are created by ProgID and called late-bound.
''' SendEmail joins the attachment paths with semicolons into one argument. GetMapiRecipients sets
''' MapiConnected before it asks for the recipients of a window handle, then splits the
''' semicolon-separated reply. Each method drops its COM reference in Finally.
''' </summary>
Public Class Helper
    Public Sub SendEmail(ByVal mailFrom As String, ByVal mailTo As String, ByVal cc As String, ByVal bcc As String, ByVal subject As String, ByVal body As String, ByVal attachments() As String, ByVal attachByVal As Boolean, ByVal MAPIProfileName As String)

        Dim MyContainer = DirectCast(CreateObject("MapiWrapperWrapper.Helper"), Object)
        Try
            MyContainer.SendEmail(mailFrom, mailTo, cc, bcc, subject, body, Join(attachments, ";"), attachByVal, MAPIProfileName)
        Finally
            MyContainer = Nothing
        End Try
    End Sub


End Class

Public Class MapiWrap
    Public Function GetMapiRecipients(ByVal FormHandle As IntPtr) As List(Of String)
        Dim strSplit() As String
        Dim DataString As String
        Dim lcv As Integer
        Dim hWnd As Integer = FormHandle.ToInt32

        Dim MyContainer = DirectCast(CreateObject("MapiWrapperWrapper.MapiWrapper"), Object)
        Try
            MyContainer.MapiConnected = True
            DataString = MyContainer.GetMapiRecipients(hWnd)
            strSplit = DataString.Split(";")
            Dim _return As New List(Of String)
            ' The loop skips the last split segment. For example, "a;b;" splits into {"a","b",""}
            ' and yields a and b, while an empty reply yields an empty list.
            For lcv = 0 To strSplit.Length - 2
                _return.Add(strSplit(lcv))
            Next
            Return _return
        Finally
            MyContainer = Nothing
        End Try


    End Function
End Class
