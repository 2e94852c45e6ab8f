Imports System.IO
Imports Xunit

Public Class FmMainTests

    ''' <summary>The form's own load lists this machine's Excel processes; a copy of a program named EXCEL.EXE is then found by Refresh.</summary>
    <Fact>
    Public Sub LoadAndRefreshListExcelProcesses()
        Dim form As New ExcelInstanceManager.fmMain()
        form.Show()
        Try
            Assert.Equal(0, form.ExcelCount)
            Assert.Equal("Count: 0", form.lblCount.Text)
            Assert.False(form.btnEndProcess.Enabled)

            Dim dir As String = Path.Combine(Path.GetTempPath(), "xl" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(dir)
            Dim fake As String = Path.Combine(dir, "EXCEL.EXE")
            File.Copy("/bin/sleep", fake)
            Dim chmod As Process = Process.Start("chmod", "+x " & fake)
            chmod.WaitForExit()
            Dim excel As Process = Process.Start(fake, "30")
            Try
                ' Two copies, so the single-instance attach (which needs a running Excel) is not tried.
                Dim excel2 As Process = Process.Start(fake, "30")
                Try
                    Threading.Thread.Sleep(300)
                    form.btnRefresh.PerformClick()
                    Assert.Equal(2, form.ExcelCount)
                    Assert.Equal("Count: 2", form.lblCount.Text)
                    Assert.True(form.btnEndProcess.Enabled)
                    Assert.Contains(form.ExcelProcesses, Function(p) p.Id = excel.Id)
                Finally
                    excel2.Kill()
                End Try
            Finally
                excel.Kill()
            End Try
        Finally
            form.Close()
        End Try
    End Sub
End Class
