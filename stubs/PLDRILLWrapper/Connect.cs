// Stand-in for PLDRILLWrapper.Connect, the product's own drill-down program (a COM server), which is
// not rebuilt here. It takes the language and the workbook and says what it was asked to drill: each
// drill appends one line to the file named by STUB_LOG, else PLDRILLWrapper.log beside this assembly:
// language, workbook, the active cell's sheet, address and formula (tab-separated).
using System;
using System.IO;
using System.Runtime.InteropServices;
using Microsoft.Office.Interop.Excel;

namespace PLDRILLWrapper
{
    [ComVisible(true)]
    [ProgId("PLDRILLWrapper.Connect")]
    public class Connect
    {
        private string _language = "";

        public void Init_Class(string Language) => _language = Language;

        public void ReportTools_Drill(object Workbook)
        {
            var book = (Workbook)Workbook;
            Range cell = book.Application.ActiveCell;
            string log = Environment.GetEnvironmentVariable("STUB_LOG") ?? Path.Combine(Path.GetDirectoryName(typeof(Connect).Assembly.Location), "PLDRILLWrapper.log");
            File.AppendAllText(log, string.Join("\t", _language, book.Name, cell.Worksheet.Name, cell.Address(false, false), Convert.ToString(cell.Formula)) + Environment.NewLine);
        }
    }
}
