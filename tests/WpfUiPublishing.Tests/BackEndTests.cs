/*
 * Tests the publishing back ends against a new Excel workbook and a temporary folder of empty
 * files. xUnit builds a new instance for each test, so each test gets its own folder and workbook,
 * and the folder is deleted afterwards. The tests cover listing row sets, listing tree and
 * instruction files, and saving which instructions are linked to which sheets.
 */
using System;
using System.IO;
using System.Linq;
using Evdavia.NET.Publishing;
using Evdavia.NET.WpfUi.Publishing;
using Evdavia.NET.WpfUi.Publishing.ManageDistDirectives;
using Evdavia.XLBI;
using Microsoft.Office.Interop.Excel;
using Xunit;

public class BackEndTests : IDisposable
{
    /// <summary>
    /// The trailing separator lets file names be appended by plain concatenation, as Files and the
    /// expected paths do.
    /// </summary>
    private readonly string dir = Path.Combine(Path.GetTempPath(), "wpfpub-" + Guid.NewGuid().ToString("N")) + Path.DirectorySeparatorChar;
    private readonly Workbook wb = new Application().Workbooks.Add();

    public BackEndTests() { Directory.CreateDirectory(dir); }

    public void Dispose() { Directory.Delete(dir, true); }

    /// <summary>
    /// The files are left empty because the loaders only look at names and extensions.
    /// </summary>
    private void Files(params string[] names) { foreach (var n in names) File.WriteAllText(dir + n, ""); }

    [Fact]
    public void Row_sets_of_the_workbook_are_listed_by_name()
    {
        var manager = new RowSetManager(wb);
        manager.GetNewRowSet("Income").SaveToWorkbook(wb);
        manager.GetNewRowSet("Costs").SaveToWorkbook(wb);
        var backEnd = new ManageRowSetsBackEnd();

        backEnd.LoadRowSets(wb);

        // Sorting descending makes the check independent of load order: Income then Costs.
        Assert.Equal(new[] { "Income", "Costs" }, backEnd.RowSets.Select(r => r.Name).OrderByDescending(n => n));
    }

    [Fact]
    public void Trees_and_instructions_are_the_files_of_their_folders()
    {
        // notes.txt has neither extension, so it must not show up in either list.
        Files("North.tre", "South.tre", "Monthly.rul", "notes.txt");
        var trees = new ManageTreesBackEnd();
        var directives = new ManageDistDirectivesBackEnd();

        trees.LoadTrees(wb, dir);
        directives.LoadDirectives(dir);

        // Names are listed without their extension.
        Assert.Equal(new[] { "North", "South" }, trees.Select(t => t.Name));
        Assert.Equal(dir + "South.tre", trees[1].TreePath);
        Assert.Equal("Monthly", Assert.Single(directives.DistDirectives).Name);
        Assert.Equal(dir + "Monthly.rul", directives.DistDirectives[0].DirPath);
    }

    [Fact]
    public void Instructions_put_in_use_are_linked_to_every_sheet_and_the_rest_unlinked_on_save()
    {
        // With the default Sheet1, the workbook now has two sheets.
        wb.Sheets.Add(After: wb.ActiveSheet).Name = "Costs";
        Files("Monthly.rul", "Weekly.rul");
        var info = new WorkbookPublishingInfo(wb);
        info.PublishingDirectiveLinks.Add(new WorksheetPublishingDirectiveLink { SheetName = "Costs", PublishingDirectiveName = "Monthly" });
        info.PublishingDirectiveLinks.Add(new WorksheetPublishingDirectiveLink { SheetName = "Costs", PublishingDirectiveName = "Gone" });
        info.Save();
        var backEnd = new SetupPublishingBackEnd();
        int cleared = 0;
        // Each raise of ClearCheckboxes is counted.
        backEnd.ClearCheckboxes += (s, e) => cleared++;

        backEnd.LoadDirectives(wb, dir);
        backEnd.LoadWorksheets(wb);
        // Only Monthly has both a file and a link, so it alone is in use, and Weekly is the only
        // one left available.
        Assert.Equal("Monthly", Assert.Single(backEnd.DirectivesInUse).Name);
        var weekly = Assert.Single(backEnd.Directives);

        // Moved over as the screen does: Weekly in use (all sheets), Monthly back to the available list.
        backEnd.Directives.Remove(weekly);
        backEnd.DirectivesInUse.Add(weekly);
        backEnd.LoadWorksheetsVisually(wb, weekly, false);
        backEnd.LoadWorksheetsVisually(wb, backEnd.DirectivesInUse[0], false);
        // Each of the two calls with false raised the event once.
        Assert.Equal(2, cleared);
        Assert.Equal(new[] { "Costs" }, backEnd.DirectivesInUse[0].Worksheets);
        backEnd.Directives.Add(backEnd.DirectivesInUse[0]);
        backEnd.DirectivesInUse.RemoveAt(0);
        backEnd.Save(wb);

        var links = new WorkbookPublishingInfo(wb).PublishingDirectiveLinks.Select(l => l.PublishingDirectiveName + ":" + l.SheetName);
        // Weekly is now on both sheets and Monthly is gone. Sorting removes any dependence on link
        // order.
        Assert.Equal(new[] { "Gone:Costs", "Weekly:Costs", "Weekly:Sheet1" }, links.OrderBy(l => l));
    }
}
