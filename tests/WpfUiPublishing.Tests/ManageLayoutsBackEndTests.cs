/*
 * Tests the layout list back end over a fresh workbook. The constructor saves two layouts, Profit
 * (with one group-by and one measure column) and Balance, then loads the list. The tests then
 * copy, refuse a duplicate name, and delete layouts.
 */
using System;
using System.Linq;
using Evdavia.NET.WpfUi.Publishing;
using Evdavia.XLBI;
using Microsoft.Office.Interop.Excel;
using Xunit;

/// <summary>The back end of the layout list that 010's load screen (WizardLoadMetro) hosts.</summary>
public class ManageLayoutsBackEndTests
{
    private readonly Workbook wb = new Application().Workbooks.Add();
    private readonly ManageLayoutsBackEnd backEnd = new ManageLayoutsBackEnd();

    public ManageLayoutsBackEndTests()
    {
        // layouts as the designer's engine saves them (013's ReportManager, one custom XML part each)
        var manager = new ReportManager(wb);
        var profit = manager.GetNewReport("Profit");
        profit.AddGroupByColumn(new ReportColumn { Name = "Income" });
        profit.AddMeasureColumn(new ReportColumn { Name = "Actual" });
        profit.SaveToWorkbook(wb);
        manager.GetNewReport("Balance").SaveToWorkbook(wb);
        // Loading comes after both saves, so the list starts with both layouts.
        backEnd.LoadLayouts(wb);
    }

    /// <summary>
    /// Returns the names in the order the back end lists them.
    /// </summary>
    private string[] Listed() { return backEnd.Layouts.Select(l => l.Name).ToArray(); }

    [Fact]
    public void A_layout_is_copied_with_its_columns_and_listed()
    {
        Assert.Equal(new[] { "Profit", "Balance" }, Listed());

        backEnd.CopyLayout("Profit", "Copy of Profit");

        Assert.Equal(new[] { "Profit", "Balance", "Copy of Profit" }, Listed());
        var copy = new ReportManager(wb).GetExistingReport("Copy of Profit");
        // The column added with AddGroupByColumn is read back from VerticalGroupByColumns.
        Assert.Equal("Income", copy.VerticalGroupByColumns.Single().Name);
        Assert.Equal("Actual", copy.MeasureColumns.Single().Name);
    }

    [Fact]
    public void A_taken_name_is_refused_in_any_case()
    {
        Assert.True(backEnd.LayoutNameExists("PROFIT"));
        Assert.False(backEnd.LayoutNameExists("Profit 2"));
        // "profit" differs from Profit only in case. Assert.Throws requires exactly Exception, not
        // a subclass.
        Assert.Throws<Exception>(() => backEnd.CopyLayout("Balance", "profit"));
        // The refused copy leaves the list unchanged.
        Assert.Equal(new[] { "Profit", "Balance" }, Listed());
    }

    [Fact]
    public void A_deleted_layout_leaves_the_workbook_and_the_list()
    {
        backEnd.DeleteLayout("Profit");

        Assert.Equal(new[] { "Balance" }, Listed());
        // The removal reaches the saved workbook, not just the list.
        Assert.Equal(new[] { "Balance" }, new ReportManager(wb).GetReportNameList());
        Assert.Throws<Exception>(() => backEnd.DeleteLayout("Profit"));
    }
}
