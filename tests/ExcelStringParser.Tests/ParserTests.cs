/*
 * Builds a workbook through Excel interop, with "Hello" in Sheet1!A1 and "x" and 5 in Data!B2 and
 * B4, and saves it to a temp .xlsx file. It then opens the file in a separate late-bound Excel
 * instance and runs the parser on each template. Each case covers one placeholder form, so Excel
 * must be installed.
 */
using System.IO;
using Evdavia.NET.ExcelStringParser;
using Microsoft.VisualBasic;
using Xunit;
using Excel = Microsoft.Office.Interop.Excel;

public class ParserTests
{
    [Theory]
    [InlineData("Dear [CELLVALUE(Sheet1!A1)],", "Dear Hello,")]
    [InlineData("Figures: [CELLVALUE(Data!B2:B4)]", "Figures: x; 5")]
    [InlineData("[CELLVALUE(Missing!A1)] end", "[Invalid Sheet Reference] end")]
    [InlineData("[CELLVALUE(ACTIVESHEET!A1)]", "[Invalid Sheet Reference]")]
    [InlineData("[CELLVALUE(Sheet1!ZZZZ1)]", "[MISSING RANGE <ZZZZ1>]")]
    public void SubstitutesCellValuesFromAWorkbookFile(string template, string expected)
    {
        var file = Path.Combine(Path.GetTempPath(), "parser-" + System.Guid.NewGuid() + ".xlsx");
        var maker = new Excel.Application();
        var book = maker.Workbooks.Add();
        ((Excel.Worksheet)book.Sheets[1]).Range("A1").Value = "Hello";
        var data = book.Sheets.Add(After: book.Sheets[1]);
        data.Name = "Data";
        data.Range("B2").Value = "x";
        data.Range("B4").Value = 5;
        book.SaveAs(file);
        book.Close();

        // A second instance is created from its ProgID and the workbook is passed as an object by
        // ref.
        object app = Interaction.CreateObject("Excel.Application");
        object wb = ((dynamic)app).Workbooks.Open(file);
        try
        {
            Assert.Equal(expected, new Parser().SubStituteExcelValues(template, ref wb));
        }
        finally
        {
            File.Delete(file);
        }
    }
}
