/*
 * Checks report trees: account-code rules built from wildcards, OR, AND and TO ranges; saving and
 * managing trees as .tre files in a folder or inside an Excel workbook; and finding matching codes
 * in worksheet rows. SampleTree builds a root with two children, and the tree's rule is the
 * children's rules joined by OR. AssertSample checks a loaded tree against that shape, so the
 * storage tests prove that names, child order and rules survive a save and a load.
 */
using System;
using System.IO;
using System.Linq;
using Evdavia.NET.ReportingTrees;
using Evdavia.NET.ReportTreeInterfaces;
using Evdavia.XLBI;
using Xunit;
using Excel = Microsoft.Office.Interop.Excel;

public class ReportingTreeTests
{
    static ReportTreeEntity SampleTree()
    {
        var root = new ReportTreeEntity("1", "Company");
        // Child 2 carries the filter value C1, which the worksheet test applies through column B;
        // child 3's name contains a pipe that storage must keep.
        root.AddChild(new ReportTreeEntity("2", "Sales", "4???") { SimpleFilterValue = "C1" });
        root.AddChild(new ReportTreeEntity("3", "Costs | Overheads", "5000 TO 5999"));
        return root;
    }

    static void AssertSample(ReportTreeEntity tree, string name)
    {
        Assert.Equal(name, tree.Name);
        Assert.Equal(new[] { "Sales", "Costs | Overheads" }, tree.Children.Select(c => c.Name));
        // Children are keyed by id, so "3" is the second child.
        Assert.Equal("5000 TO 5999", ((ReportTreeEntity)tree.Children["3"]).BusinessRule);
        // The tree's rules are its children's rules joined by OR, in child order.
        Assert.Equal("4??? OR 5000 TO 5999", tree.BusinessRules());
    }

    [Theory]
    [InlineData("4???", "4100", true)]
    [InlineData("4???", "41000", false)]
    [InlineData("4???", "5100", false)]
    [InlineData("41*", "4100-10", true)]
    [InlineData("41*", "4200", false)]
    [InlineData("41_*", "41_10", true)]
    [InlineData("4*1*", "4*1*", true)]
    [InlineData("4*1*", "4010", false)]
    [InlineData("41* OR 5?00", "5200", true)]
    [InlineData("41* or 5?00", "5210", false)]
    [InlineData("4* AND ??00", "4100", true)]
    [InlineData("4* AND ??00", "4110", false)]
    [InlineData("1000 TO 1999", "1500", true)]
    [InlineData("1000 TO 1999", "2000", false)]
    [InlineData("1000 TO 1999", "150", false)]
    [InlineData("100-20 TO 199-29", "150-25-7", true)]
    [InlineData("100-20 TO 199-29", "150-30", false)]
    [InlineData("1? TO 1?", "1A", true)]
    public void MatchRulesOnAccountCodes(string rule, string code, bool matches)
    {
        // Each ? stands for exactly one character, so 41000 fails 4???. 150 fails 1000 TO 1999
        // even though it sorts between the two bounds as text.
        Assert.Equal(matches, new ReportTreeEntity("9", "Branch", rule).MatchRule.IsMatch(code));
    }

    [Fact]
    public void TreesInATreFolderAreSavedListedRenamedCopiedAndDeleted()
    {
        var folder = Path.Combine(Path.GetTempPath(), "trees-" + Guid.NewGuid());
        try
        {
            // SaveReportTree writes name.tre into this folder.
            var manager = new ReportTreeManager(folder);
            manager.SaveReportTree(SampleTree(), "Budget");
            Assert.True(File.Exists(Path.Combine(folder, "Budget.tre")));
            Assert.Equal(new[] { "Budget" }, manager.GetTreeList());
            // A tree loaded from the folder keeps its root name, Company, not the name Budget it
            // was saved under.
            AssertSample(manager.GetExistingReportingTree("Budget"), "Company");

            manager.RenameTree("Budget", "Plan");
            var copy = manager.CopyReportTree("Plan", "Copy");
            Assert.Equal("Copy", copy.Name);
            Assert.Equal(new[] { "Copy", "Plan" }, manager.GetTreeList().OrderBy(n => n));
            manager.DeleteTree("Plan");
            Assert.Equal(new[] { "Copy" }, manager.GetTreeList());
            // Loading a deleted tree returns null, while deleting it a second time throws.
            Assert.Null(manager.GetExistingReportingTree("Plan"));
            Assert.Throws<Exception>(() => manager.DeleteTree("Plan"));
        }
        finally
        {
            // Runs even after a failed assert; the recursive delete also removes the .tre files.
            Directory.Delete(folder, true);
        }
    }

    [Fact]
    public void TreesInAWorkbookAreSavedListedRenamedCopiedAndDeleted()
    {
        var file = Path.Combine(Path.GetTempPath(), "trees-" + Guid.NewGuid() + ".xlsx");
        var book = new Excel.Application().Workbooks.Add();
        // The trees are stored in the workbook itself, which is saved and reopened below to prove
        // they live in the file.
        var manager = new ReportTreeManager(book);
        manager.SaveReportTree(SampleTree(), "Budget");
        manager.SaveReportTree(SampleTree(), "Spare");
        manager.RenameTree("Budget", "Plan");
        manager.CopyReportTree("Plan", "Copy");
        manager.DeleteTree("Spare");
        Assert.Throws<Exception>(() => manager.DeleteTree("Spare"));
        book.SaveAs(file);
        book.Close();
        try
        {
            var reopened = new Excel.Application().Workbooks.Open(file);
            manager = new ReportTreeManager(reopened);
            Assert.Equal(new[] { "Copy", "Plan" }, manager.GetTreeList().OrderBy(n => n));
            // From a workbook, the loaded tree is named Plan, after the tree it was saved as,
            // where the folder test expects the root name Company.
            AssertSample(manager.GetExistingReportingTree("Plan"), "Plan");
        }
        finally
        {
            File.Delete(file);
        }
    }

    [Fact]
    public void FindWorksheetMatchesReadsTheCodeColumnAndTheFilterColumn()
    {
        var book = new Excel.Application().Workbooks.Add();
        var sheet = (Excel.Worksheet)book.Sheets[1];
        // The data starts in row 2. It includes a blank code, a C2 code that only the 5000 TO 5999
        // rule matches, and 6000, which matches no rule.
        string[,] rows = { { "4100", "C1" }, { "4200", "C2" }, { "5500", "C2" }, { null, "C1" }, { "6000", "C1" }, { "4300", "C1" } };
        for (int r = 0; r < rows.GetLength(0); r++)
        {
            sheet.Range("A" + (r + 2)).Value = rows[r, 0];
            sheet.Range("B" + (r + 2)).Value = rows[r, 1];
        }
        var info = new ReportTreeInfo(book) { ColumnToSimpleFilterForValue = "B1" };
        var tree = SampleTree();

        // Codes are read from column 1, rows 2 to 7. 4200 matches 4??? but is C2, so the C1 filter
        // of child 2 drops it; 5500 passes through child 3, which has no filter.
        Assert.Equal(new[] { "4100", "5500", "4300" }, MatchFinder.FindWorksheetMatches(sheet, 1, 2, 7, tree, info));
        // Child 2 on its own, given true, returns only the 4??? codes on C1 rows.
        Assert.Equal(new[] { "4100", "4300" }, MatchFinder.FindWorksheetMatches(sheet, 1, 2, 7, (ReportTreeEntity)tree.Children["2"], true, info));

        // The info here has no filter column, so 4200 comes back too; others returns column 2 of
        // each found row, in the same order.
        var found = MatchFinder.FindWorksheetMatches(sheet, 1, 2, 7, tree, new[] { 2 }, out var others, false, new ReportTreeInfo(book));
        Assert.Equal(new[] { "4100", "4200", "5500", "4300" }, found);
        Assert.Equal(new[] { "C1", "C2", "C2", "C1" }, others.Select(o => o[0]));
    }
}
