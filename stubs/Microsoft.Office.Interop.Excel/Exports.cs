// Stand-in for Excel: saving in other formats (each the plainest working file of its kind) and publishing a sheet as HTML.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using NPOI.HSSF.UserModel;

namespace Microsoft.Office.Interop.Excel
{
    internal static class Exports
    {
        public static void Write(Workbook wb, string file, XlFileFormat format)
        {
            switch (format)
            {
                case XlFileFormat.xlOpenXMLWorkbook: XlsxFile.Save(wb, file, false); break;
                case XlFileFormat.xlOpenXMLWorkbookMacroEnabled: XlsxFile.Save(wb, file, true); break;
                case XlFileFormat.xlExcel8: case XlFileFormat.xlWorkbookNormal: WriteXls(wb, file); break;
                case XlFileFormat.xlHtml: File.WriteAllText(file, Html(wb.SheetList, wb.Name), Encoding.UTF8); break;
                case XlFileFormat.xlWebArchive: File.WriteAllText(file, Mht(Html(wb.SheetList, wb.Name), Path.GetFileNameWithoutExtension(file)), Encoding.ASCII); break;
                // Formats such as the templates, xlOpenXMLAddIn and xlExcel12 throw here, where
                // Excel's SaveAs writes them.
                default: throw new NotSupportedException("The Excel stand-in does not save format " + format);
            }
        }

        /// <summary>What a cell shows: numbers and dates in the current culture, TRUE/FALSE, text as it is.</summary>
        public static string Text(Cell c)
        {
            // No number format is applied: dates always take the culture's short date and other
            // values plain ToString, where Excel shows each cell through its own number format.
            switch (c?.Value)
            {
                case null: return "";
                case bool b: return b ? "TRUE" : "FALSE";
                case DateTime d: return d.ToString("d", CultureInfo.CurrentCulture);
                case IFormattable f: return f.ToString(null, CultureInfo.CurrentCulture);
                default: return c.Value.ToString();
            }
        }

        private static IEnumerable<string[]> Rows(Worksheet ws)
        {
            if (ws.Cells_.Count == 0) yield break;
            var used = ws.UsedRange;
            for (int r = used.Row; r <= used.LastRow; r++)
                yield return Enumerable.Range(used.Column, used.LastColumn - used.Column + 1).Select(c => Text(ws.Get(r, c))).ToArray();
        }

        public static string Html(IEnumerable<Worksheet> sheets, string title)
        {
            var sb = new StringBuilder("<html>\r\n<head>\r\n<meta http-equiv=\"Content-Type\" content=\"text/html; charset=utf-8\">\r\n<title>")
                .Append(WebUtility.HtmlEncode(title)).Append("</title>\r\n</head>\r\n<body>\r\n");
            foreach (var ws in sheets)
            {
                sb.Append("<table border=\"1\" cellspacing=\"0\" summary=\"").Append(WebUtility.HtmlEncode(ws.Name)).Append("\">\r\n");
                foreach (var row in Rows(ws))
                    sb.Append("<tr>").Append(string.Concat(row.Select(t => "<td>" + WebUtility.HtmlEncode(t) + "</td>"))).Append("</tr>\r\n");
                sb.Append("</table>\r\n");
            }
            return sb.Append("</body>\r\n</html>\r\n").ToString();
        }

        /// <summary>A web archive: one MIME multipart/related message holding the HTML page.</summary>
        public static string Mht(string html, string name)
        {
            const string boundary = "----=_NextPart_StandIn";
            var body = Convert.ToBase64String(Encoding.UTF8.GetBytes(html), Base64FormattingOptions.InsertLineBreaks);
            return "MIME-Version: 1.0\r\nContent-Type: multipart/related; boundary=\"" + boundary + "\"; type=\"text/html\"\r\n\r\n--" + boundary +
                   "\r\nContent-Location: file:///" + Uri.EscapeDataString(name) + ".htm\r\nContent-Transfer-Encoding: base64\r\nContent-Type: text/html; charset=\"utf-8\"\r\n\r\n" +
                   body + "\r\n\r\n--" + boundary + "--\r\n";
        }

        /// <summary>A PDF 1.4 file of A4 pages listing each sheet's rows in Helvetica.</summary>
        public static void WritePdf(IEnumerable<Worksheet> sheets, string file)
        {
            const int perPage = 64;
            var lines = sheets.SelectMany(ws => Rows(ws).Select(r => string.Join("    ", r))).ToList();
            var pages = Enumerable.Range(0, Math.Max(1, (lines.Count + perPage - 1) / perPage)).Select(p => lines.Skip(p * perPage).Take(perPage)).ToList();
            var objects = new List<string>
            {
                "<< /Type /Catalog /Pages 2 0 R >>",
                "<< /Type /Pages /Kids [" + string.Join(" ", pages.Select((p, i) => (4 + 2 * i) + " 0 R")) + "] /Count " + pages.Count + " >>",
                "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>"
            };
            for (int i = 0; i < pages.Count; i++)
            {
                // Excel prints the cells as laid out on the sheet; here each row is one line of
                // text, cells parted by four spaces, 64 lines to a page, and characters above
                // U+00FF become '?'.
                var content = "BT /F1 9 Tf 12 TL 36 806 Td\n" + string.Concat(pages[i].Select(l => "(" + l.Replace("\\", "\\\\").Replace("(", "\\(").Replace(")", "\\)") + ") Tj T*\n")) + "ET";
                objects.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 3 0 R >> >> /Contents " + (5 + 2 * i) + " 0 R >>");
                objects.Add("<< /Length " + content.Length + " >>\nstream\n" + content + "\nendstream");
            }
            var pdf = new StringBuilder("%PDF-1.4\n");
            var offsets = new List<int>();
            for (int i = 0; i < objects.Count; i++)
            {
                offsets.Add(pdf.Length);
                pdf.Append(i + 1).Append(" 0 obj\n").Append(objects[i]).Append("\nendobj\n");
            }
            int xref = pdf.Length;
            pdf.Append("xref\n0 ").Append(objects.Count + 1).Append("\n0000000000 65535 f \n");
            foreach (var o in offsets) pdf.Append(o.ToString("D10")).Append(" 00000 n \n");
            pdf.Append("trailer\n<< /Size ").Append(objects.Count + 1).Append(" /Root 1 0 R >>\nstartxref\n").Append(xref).Append("\n%%EOF\n");
            File.WriteAllBytes(file, Encoding.GetEncoding(28591).GetBytes(new string(pdf.ToString().Select(ch => ch > 255 ? '?' : ch).ToArray())));
        }

        /// <summary>An Excel 97-2003 (.xls) file through NPOI: sheets, values and the formulas NPOI can read (else their last value).</summary>
        private static void WriteXls(Workbook wb, string file)
        {
            var book = new HSSFWorkbook();
            var dateStyle = book.CreateCellStyle();
            dateStyle.DataFormat = HSSFDataFormat.GetBuiltinFormat("m/d/yy");
            foreach (var ws in wb.SheetList) book.CreateSheet(ws.Name);
            foreach (var ws in wb.SheetList)
            {
                var sheet = book.GetSheet(ws.Name);
                foreach (var kv in ws.Cells_)
                {
                    int r = (int)(kv.Key >> 14), c = (int)(kv.Key & 0x3FFF);
                    var cell = (sheet.GetRow(r - 1) ?? sheet.CreateRow(r - 1)).CreateCell(c);
                    if (kv.Value.Formula != null)
                        try { cell.SetCellFormula(kv.Value.Formula.Substring(1)); continue; } catch (Exception) { }
                    switch (kv.Value.Value)
                    {
                        case null: break;
                        case string s: cell.SetCellValue(s); break;
                        case bool b: cell.SetCellValue(b); break;
                        case DateTime d: cell.SetCellValue(d); cell.CellStyle = dateStyle; break;
                        default: cell.SetCellValue(Convert.ToDouble(kv.Value.Value)); break;
                    }
                }
            }
            using (var fs = File.Create(file)) book.Write(fs);
        }
    }

    public class PublishObjects
    {
        private readonly Workbook wb;
        internal PublishObjects(Workbook wb) { this.wb = wb; }

        public PublishObject Add(XlSourceType SourceType, string Filename, object Sheet = null, object Source = null, object HtmlType = null, object DivID = null, object Title = null) =>
            new PublishObject(wb, SourceType, Filename, Arg.Given(Sheet) ? Convert.ToString(Sheet) : null, Arg.Given(Title) ? Convert.ToString(Title) : "");
    }

    public class PublishObject
    {
        private readonly Workbook wb;
        private readonly XlSourceType source;
        private readonly string sheet, title;

        internal PublishObject(Workbook wb, XlSourceType source, string filename, string sheet, string title)
        {
            this.wb = wb;
            this.source = source;
            Filename = filename;
            this.sheet = sheet;
            this.title = title;
        }

        public string Filename { get; set; }

        /// <summary>Writes the sheet (or, for a workbook source, every sheet) as a static HTML page.</summary>
        public void Publish(object Create = null)
        {
            // A range or print-area source publishes the whole sheet, and the file is overwritten
            // whatever Create says, where Excel keeps to the given range or print area and, with
            // Create false, adds to an existing file.
            var sheets = source == XlSourceType.xlSourceWorkbook ? wb.SheetList : new List<Worksheet> { (Worksheet)wb.Sheets[sheet] };
            File.WriteAllText(Filename, Exports.Html(sheets, title.Length > 0 ? title : wb.Name), Encoding.UTF8);
        }
    }
}
