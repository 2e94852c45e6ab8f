// Stand-in for Excel: reads and writes a workbook as a real .xlsx/.xlsm file through DocumentFormat.OpenXml:
// cell values, formula text (with the value last saved), sheets, defined names, custom document properties and custom XML parts;
// saved with Excel's relationship ids and core properties part.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.CustomProperties;
using DocumentFormat.OpenXml.CustomXmlDataProperties;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.VariantTypes;
using Microsoft.Office.Core;
using X = DocumentFormat.OpenXml.Spreadsheet;

namespace Microsoft.Office.Interop.Excel
{
    internal static class XlsxFile
    {
        private const string CustomPropertiesFormat = "{D5CDD505-2E9C-101B-9397-08002B2CF9AE}";
        private static readonly CultureInfo Inv = CultureInfo.InvariantCulture;

        public static void Load(Workbook wb, string file)
        {
            using (var doc = SpreadsheetDocument.Open(file, false))
            {
                var part = doc.WorkbookPart;
                var strings = part.SharedStringTablePart?.SharedStringTable.Elements<X.SharedStringItem>().Select(i => i.InnerText).ToList() ?? new List<string>();
                var formats = part.WorkbookStylesPart?.Stylesheet?.CellFormats?.Elements<X.CellFormat>().Select(f => f.NumberFormatId?.Value ?? 0).ToList() ?? new List<uint>();
                foreach (var s in part.Workbook.Sheets.Elements<X.Sheet>())
                {
                    if (!(part.GetPartById(s.Id) is WorksheetPart wsPart)) continue;
                    var ws = wb.NewSheet(s.Name, wb.SheetList.Count);
                    ws.CodeName = wsPart.Worksheet.SheetProperties?.CodeName?.Value ?? ws.Name;
                    foreach (var c in wsPart.Worksheet.Descendants<X.Cell>())
                    {
                        var at = RangeAddress.Parse(ws, c.CellReference);
                        var cell = new Cell { Value = ValueOf(c, strings, formats) };
                        // A cell that follows a shared formula stores only a reference to it, with
                        // empty text, so here it keeps just its saved value, unlike Excel, which
                        // gives every such cell its own formula.
                        if (!string.IsNullOrEmpty(c.CellFormula?.Text)) cell.Formula = "=" + c.CellFormula.Text;
                        if (cell.Value != null || cell.Formula != null) ws.Cells_[Worksheet.Key(at.Row, at.Column)] = cell;
                    }
                }
                var sheetNames = wb.SheetList.Select(w => w.Name).ToList();
                foreach (var d in part.Workbook.DefinedNames?.Elements<X.DefinedName>() ?? Enumerable.Empty<X.DefinedName>())
                {
                    var name = d.LocalSheetId == null ? d.Name.Value : Names.SheetPrefix(sheetNames[(int)d.LocalSheetId.Value]) + d.Name.Value;
                    wb.Names.Add(name, "=" + d.Text, !(d.Hidden?.Value ?? false));
                }
                foreach (var p in doc.CustomFilePropertiesPart?.Properties.Elements<CustomDocumentProperty>() ?? Enumerable.Empty<CustomDocumentProperty>())
                {
                    var v = p.FirstChild;
                    var kind = v is VTInt32 ? MsoDocProperties.msoPropertyTypeNumber : v is VTDouble ? MsoDocProperties.msoPropertyTypeFloat
                             : v is VTBool ? MsoDocProperties.msoPropertyTypeBoolean : v is VTFileTime ? MsoDocProperties.msoPropertyTypeDate : MsoDocProperties.msoPropertyTypeString;
                    object value = kind == MsoDocProperties.msoPropertyTypeDate ? DateTime.Parse(v.InnerText, Inv, DateTimeStyles.RoundtripKind)
                                 : kind == MsoDocProperties.msoPropertyTypeBoolean ? (object)(v.InnerText == "true" || v.InnerText == "1") : v?.InnerText.Replace("_x000D_", "\r");
                    wb.CustomDocumentProperties.Add(p.Name, false, kind, kind == MsoDocProperties.msoPropertyTypeFloat ? double.Parse(v.InnerText, Inv) : value);
                }
                foreach (var x in part.CustomXmlParts)
                    using (var r = new StreamReader(x.GetStream()))
                        wb.CustomXMLParts.Keep(r.ReadToEnd(), x.CustomXmlPropertiesPart?.DataStoreItem?.ItemId?.Value ?? "{" + Guid.NewGuid().ToString().ToUpper() + "}");
                wb.Creator = doc.PackageProperties.Creator;
                wb.Created = doc.PackageProperties.Created?.ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ssZ", Inv);
            }
            wb.Saved = true;
        }

        private static object ValueOf(X.Cell c, List<string> strings, List<uint> formats)
        {
            var text = c.CellValue?.Text;
            var type = c.DataType?.Value;
            if (type == X.CellValues.InlineString) return c.InlineString?.InnerText;
            if (text == null) return null;
            if (type == X.CellValues.SharedString) return strings[int.Parse(text, Inv)];
            if (type == X.CellValues.Boolean) return text == "1";
            if (type == X.CellValues.String || type == X.CellValues.Error) return text;
            var number = double.Parse(text, NumberStyles.Float, Inv);
            var style = (int)(c.StyleIndex?.Value ?? 0);
            var fmt = style < formats.Count ? formats[style] : 0;
            // Only the built-in date formats 14 to 22 and 45 to 47 give a DateTime here, so a
            // number under a custom date format comes back as a double, unlike Excel, which treats
            // it as a date.
            return (fmt >= 14 && fmt <= 22) || (fmt >= 45 && fmt <= 47) ? DateTime.FromOADate(number) : (object)number;
        }

        public static void Save(Workbook wb, string file, bool macroEnabled)
        {
            // macroEnabled only sets the package type, so no VBA project is written, unlike Excel,
            // which saves the workbook's macros in an .xlsm.
            using (var doc = SpreadsheetDocument.Create(file, macroEnabled ? SpreadsheetDocumentType.MacroEnabledWorkbook : SpreadsheetDocumentType.Workbook))
            {
                // Parts get Excel's relationship ids: the workbook rId1, the core properties rId2; in the workbook
                // the sheets rId1..rIdN in order (as readers take a sheet's position from its id), then the others.
                var part = doc.AddWorkbookPart();
                doc.ChangeIdOfPart(part, "rId1");
                part.Workbook = new X.Workbook();
                int rel = wb.SheetList.Count;
                var styles = part.AddNewPart<WorkbookStylesPart>("rId" + ++rel);
                // Only a default cell format and a date format (index 1, number format 14) are
                // written, so any fonts, fills, borders or other number formats the workbook had
                // are lost, unlike Excel, which keeps them.
                styles.Stylesheet = new X.Stylesheet(
                    new X.Fonts(new X.Font()) { Count = 1 },
                    new X.Fills(new X.Fill(new X.PatternFill { PatternType = X.PatternValues.None }), new X.Fill(new X.PatternFill { PatternType = X.PatternValues.Gray125 })) { Count = 2 },
                    new X.Borders(new X.Border()) { Count = 1 },
                    new X.CellStyleFormats(new X.CellFormat()) { Count = 1 },
                    new X.CellFormats(new X.CellFormat(), new X.CellFormat { NumberFormatId = 14, ApplyNumberFormat = true }) { Count = 2 });
                var sheets = part.Workbook.AppendChild(new X.Sheets());
                uint id = 1;
                foreach (var ws in wb.SheetList)
                {
                    var wsPart = part.AddNewPart<WorksheetPart>("rId" + id);
                    var data = new X.SheetData();
                    foreach (var row in ws.Cells_.OrderBy(k => k.Key).GroupBy(k => (uint)(k.Key >> 14)))
                        data.AppendChild(new X.Row(row.Select(k => ToXml(k.Key, k.Value))) { RowIndex = row.Key });
                    wsPart.Worksheet = new X.Worksheet(new X.SheetProperties { CodeName = ws.CodeName }, data);
                    sheets.AppendChild(new X.Sheet { Name = ws.Name, SheetId = id++, Id = part.GetIdOfPart(wsPart) });
                }
                if (wb.Names.Count > 0)
                {
                    var names = part.Workbook.AppendChild(new X.DefinedNames());
                    foreach (Name n in wb.Names)
                    {
                        var d = new X.DefinedName(n.RefersTo.Substring(1)) { Name = n.Name, Hidden = n.Visible ? null : (BooleanValue)true };
                        int bang = n.Name.LastIndexOf('!');
                        if (bang > 0)
                        {
                            d.Name = n.Name.Substring(bang + 1);
                            d.LocalSheetId = (uint)wb.SheetList.FindIndex(s => Names.SheetPrefix(s.Name) == n.Name.Substring(0, bang + 1));
                        }
                        names.AppendChild(d);
                    }
                }
                WriteCoreProperties(doc, wb);
                if (wb.CustomDocumentProperties.Count > 0)
                {
                    var props = doc.AddCustomFilePropertiesPart();
                    doc.ChangeIdOfPart(props, "rId3");
                    props.Properties = new Properties();
                    int pid = 2;
                    foreach (DocumentProperty p in wb.CustomDocumentProperties)
                        props.Properties.AppendChild(new CustomDocumentProperty(ToVariant(p)) { FormatId = CustomPropertiesFormat, PropertyId = pid++, Name = p.Name });
                }
                foreach (CustomXMLPart x in wb.CustomXMLParts)
                {
                    var xPart = part.AddCustomXmlPart(CustomXmlPartType.CustomXml, "rId" + ++rel);
                    using (var w = new StreamWriter(xPart.GetStream(FileMode.Create))) w.Write(x.XML);
                    xPart.AddNewPart<CustomXmlPropertiesPart>("rId1").DataStoreItem = new DataStoreItem { ItemId = x.Id };
                }
            }
        }

        /// <summary>The core properties part (docProps/core.xml) as Excel writes it: the author and creation time the file has (else the
        /// user and now), the user as last saver, modified now.</summary>
        private static void WriteCoreProperties(SpreadsheetDocument doc, Workbook wb)
        {
            var core = doc.AddCoreFilePropertiesPart();
            doc.ChangeIdOfPart(core, "rId2");
            string now = DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ", Inv), user = System.Security.SecurityElement.Escape(Environment.UserName);
            wb.Creator = wb.Creator ?? Environment.UserName;
            wb.Created = wb.Created ?? now;
            using (var w = new StreamWriter(core.GetStream(FileMode.Create)))
                w.Write("<?xml version=\"1.0\" encoding=\"UTF-8\" standalone=\"yes\"?>\r\n<cp:coreProperties xmlns:cp=\"http://schemas.openxmlformats.org/package/2006/metadata/core-properties\" "
                    + "xmlns:dc=\"http://purl.org/dc/elements/1.1/\" xmlns:dcterms=\"http://purl.org/dc/terms/\" xmlns:dcmitype=\"http://purl.org/dc/dcmitype/\" "
                    + "xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\"><dc:creator>" + System.Security.SecurityElement.Escape(wb.Creator) + "</dc:creator><cp:lastModifiedBy>" + user + "</cp:lastModifiedBy>"
                    + "<dcterms:created xsi:type=\"dcterms:W3CDTF\">" + wb.Created + "</dcterms:created><dcterms:modified xsi:type=\"dcterms:W3CDTF\">" + now + "</dcterms:modified></cp:coreProperties>");
        }

        private static X.Cell ToXml(long key, Cell cell)
        {
            var c = new X.Cell { CellReference = RangeAddress.ColumnLetters((int)(key & 0x3FFF) + 1) + (key >> 14) };
            if (cell.Formula != null) c.CellFormula = new X.CellFormula(cell.Formula.Substring(1));
            switch (cell.Value)
            {
                case null: break;
                case string s when cell.Formula != null: c.DataType = X.CellValues.String; c.CellValue = new X.CellValue(s); break;
                case string s: c.DataType = X.CellValues.InlineString; c.InlineString = new X.InlineString(new X.Text(s) { Space = SpaceProcessingModeValues.Preserve }); break;
                case bool b: c.DataType = X.CellValues.Boolean; c.CellValue = new X.CellValue(b ? "1" : "0"); break;
                case DateTime d: c.StyleIndex = 1; c.CellValue = new X.CellValue(d.ToOADate().ToString("R", Inv)); break;
                default: c.CellValue = new X.CellValue(Convert.ToDouble(cell.Value).ToString("R", Inv)); break;
            }
            return c;
        }

        private static OpenXmlElement ToVariant(DocumentProperty p)
        {
            switch (p.Type)
            {
                case MsoDocProperties.msoPropertyTypeNumber: return new VTInt32(Convert.ToString(p.Value, Inv));
                case MsoDocProperties.msoPropertyTypeFloat: return new VTDouble(Convert.ToDouble(p.Value).ToString("R", Inv));
                case MsoDocProperties.msoPropertyTypeBoolean: return new VTBool((bool)p.Value ? "true" : "false");
                case MsoDocProperties.msoPropertyTypeDate: return new VTFileTime(((DateTime)p.Value).ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ssZ", Inv));
                default: return new VTLPWSTR(Convert.ToString(p.Value).Replace("\r", "_x000D_")); // a carriage return as Excel keeps it (XML drops it)
            }
        }
    }
}
