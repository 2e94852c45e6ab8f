Imports Sage.BI.ExcelFunctions.UI
Imports Xunit

Public Class ResourceDefaultsTests

    ' 023's texts come from 031's string table; those it lacks take 023's defaults (the tree manager's title here).
    <Fact>
    Public Sub TextsTheStringTableLacksTakeTheirDefaults()
        Assert.Equal("Manage Reporting Trees", GetResValue("MANAGE_REPORTING_TREES_FRMMANAGEREPORTINGTREES", "Manage Reporting Trees"))
        Assert.Equal("The drilldown report %1 required to perform the drilldown doesn't exist", GetResValue("ERR_DRILL_COULDNT_LOCATE_DRILLDOWN_REPORT", ""))
    End Sub
End Class
