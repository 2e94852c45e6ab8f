Imports System.IO
Imports System.Windows.Forms
Imports ExcelGenieEvdaviaAddin
Imports Xunit
Imports Excel = Microsoft.Office.Interop.Excel

' The plug-in protocol as a host reads it, and the small jobs it offers.
Public Class PluginTests

    ' The host lists the functions, their parameters and the order it must pass them in.
    <Fact>
    Public Sub UserProcsDescribeTheFunctions()
        Dim plugin As New Custom()
        Assert.Equal(4, plugin.UserProcCount)
        Assert.Equal({"Sample1", "Sample2", "FinaliseRETINC", "MapAccountCategories"},
                     Enumerable.Range(1, 4).Select(Function(i) plugin.UserProc(i).Name).ToArray())
        Dim map = plugin.UserProc("MapAccountCategories")
        Assert.Equal(3, map.ParameterCount)
        Assert.Equal({"GroupFromColumn", "GroupIntoColumn", "DisplayOnlyIfMappingsNeeded"},
                     Enumerable.Range(1, 3).Select(Function(i) map.Parameter(i).Name).ToArray())
        Assert.Equal(CInt(enExcelGenieEvdaviaAddInParameterType.enLong), map.Parameter(3).DataType)
        Assert.Equal("1", map.Parameter(3).Default)
        Assert.Equal(0, plugin.UserProc("FinaliseRETINC").ParameterCount)
        Dim ex = Assert.Throws(Of Exception)(Function() plugin.UserProc("Missing"))
        Assert.Equal("The Add In Function Missing was not found.", ex.Message)
        ' a second function of the same name is refused by the keyed list
        Assert.ThrowsAny(Of Exception)(Sub() plugin.AddUserProcs(plugin.UserProc(1)))
    End Sub

    ' The handshake is a licence check: a wrong key gets no answer key.
    <Theory>
    <InlineData("")>
    <InlineData("wrong key")>
    Public Sub AWrongKeyIsRefused(ByVal key As String)
        Assert.Equal("", New Custom().AuthoriseCall(key))
    End Sub

    <Theory>
    <InlineData(0, "")>
    <InlineData(1, "A")>
    <InlineData(26, "Z")>
    <InlineData(27, "AA")>
    <InlineData(52, "AZ")>
    <InlineData(677, "ZA")>
    <InlineData(702, "ZZ")>
    <InlineData(703, "AAA")>
    <InlineData(16384, "XFD")>
    Public Sub GetXLColNamesTheColumn(ByVal col As Integer, ByVal letters As String)
        Assert.Equal(letters, New Custom().GetXLCol(col))
    End Sub

    <Fact>
    Public Sub GetXLColRefusesColumnsPastExcels()
        Dim ex = Assert.Throws(Of Exception)(Function() New Custom().GetXLCol(16385))
        Assert.Equal("Can't handle this many columns in Excel : 16385", ex.Message)
    End Sub

    <Fact>
    Public Sub DoesNameExistLooksUpTheWorkbooksNames()
        Dim wb As Object = New Excel.Application().Workbooks.Add()
        wb.Names.Add("ENG_BI_CORE_LOCATION", "=""C:\BI""")
        Dim plugin As New Custom()
        Assert.True(plugin.DoesNameExist("eng_bi_core_location", wb))
        Assert.False(plugin.DoesNameExist("Nowhere", wb))
        Dim ex = Assert.ThrowsAny(Of Exception)(Function() plugin.DoesNameExist("Nowhere", wb, True))
        Assert.Equal("The named range [Nowhere] already exists.", ex.Message)
    End Sub

    ' The samples greet with the workbook's name (the message box, captioned as in the source, is closed as soon as it shows); a failure comes
    ' back as its message.
    <Fact>
    Public Sub SamplesShowTheWorkbookName()
        Dim wb As Object = New Excel.Application().Workbooks.Add()
        Dim shown As New List(Of String)
        Dim closer As EventHandler = Sub(s, e)
                                         For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                             shown.Add(f.Text)
                                             f.Close()
                                         Next
                                     End Sub
        AddHandler Application.Idle, closer
        Try
            Dim plugin As New Custom()
            Assert.Equal("", plugin.Sample1(wb, Nothing))
            Assert.Equal("", plugin.Sample2(wb, Nothing, "Sheet1"))
        Finally
            RemoveHandler Application.Idle, closer
        End Try
        Assert.Equal({"In Sample1 Method", "In Sample1 Method"}, shown.ToArray())
        Assert.NotEqual("", New Custom().Sample1(Nothing, Nothing))
    End Sub
End Class
