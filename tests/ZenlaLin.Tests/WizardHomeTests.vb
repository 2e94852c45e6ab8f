Imports System.IO
Imports Xunit
Imports Excel = Microsoft.Office.Interop.Excel
Imports XLBI = Evdavia.XLBI

''' <summary>
''' Where the layout wizard's home (WizardHomeMetro, WPF: not run here) goes on its screens' ButtonClicked(tag, args), through
''' the routing it calls (modWizard.WizardNextScreen), in the add-in started as ZenlaLinTests starts it.
''' </summary>
Public Class WizardHomeTests
    Private Shared ReadOnly App As Excel.Application = ZenlaLinTests.App

    <Fact>
    Public Sub ALayoutNamedByAScreenOpensTheDesignerAndMakesALayoutActiveUntilItIsLeft()
        Dim strLayout As String = Nothing
        Dim blnNew As Boolean
        ' the new layout name dialog's Next: its name after its mark, a new layout
        Assert.Equal(WizardScreen.ReportLayout, WizardNextScreen("ReportLayout", "╚╚╚Budget", strLayout, blnNew))
        Assert.Equal("Budget", strLayout)
        Assert.True(blnNew)
        Assert.True(Globals.ThisAddIn.ReportLayoutActive)
        ' the load screen's Edit: a layout of the workbook
        Assert.Equal(WizardScreen.ReportLayout, WizardNextScreen("ReportLayout", "Sales", strLayout, blnNew))
        Assert.Equal("Sales", strLayout)
        Assert.False(blnNew)
        ' the designer's Back
        Assert.Equal(WizardScreen.LoadLayouts, WizardNextScreen("LoadReport", "", strLayout, blnNew))
        Assert.False(Globals.ThisAddIn.ReportLayoutActive)
    End Sub

    <Fact>
    Public Sub TheNewNameDialogsBackClosesTheWizard()
        Dim strLayout As String = Nothing
        WizardNextScreen("ReportLayout", "Sales", strLayout, False)
        Assert.Equal(WizardScreen.Close, WizardNextScreen("CLOSE", "", strLayout, False))
        Assert.False(Globals.ThisAddIn.ReportLayoutActive)
    End Sub

    <Fact>
    Public Sub RunReportGeneratesTheLayoutThrough017BehindTheLicenceCheck()
        Dim strFile As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString & "-wizard.xlsx")
        Dim book = New Excel.Application().Workbooks.Add()
        book.CustomXMLParts.Add("<ColumnSet/>")
        book.Names.Add("ENG_BI_LBI", "=""0123456789""")
        book.Names.Add("ENG_BI_TL", "=""not a licence""")
        Call New XLBI.ReportDefinition With {.Name = "Sales"}.SaveToWorkbook(book)
        book.SaveAs(strFile)
        book.Close()
        App.Workbooks.Open(strFile)
        ' the designer's Generate (or the load screen's) on the workbook's layout
        Assert.Throws(Of XLBI.GenieWorkbookNotLicensedException)(Sub() WizardNextScreen("RunReport", "Sales", Nothing, False))
    End Sub
End Class
