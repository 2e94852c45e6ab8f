// Stand-in for Excel: the open workbooks and a workbook, read from and saved to real files.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.Excel
{
    public delegate void WorkbookEvents_SheetSelectionChangeEventHandler(object Sh, Range Target);

    public class Workbooks : IEnumerable
    {
        private readonly Application app;
        internal readonly List<Workbook> List = new List<Workbook>();

        internal Workbooks(Application app) { this.app = app; }

        public int Count => List.Count;
        public Application Application => app;

        /// <summary>By 1-based position or by workbook name.</summary>
        public Workbook this[object Index] => Index is string name
            ? List.Find(w => string.Equals(w.Name, name, StringComparison.OrdinalIgnoreCase)) ?? throw Workbook.Fail("No workbook named " + name)
            : List[Convert.ToInt32(Index) - 1];

        public Workbook Add(object Template = null)
        {
            var wb = new Workbook(app, "Book" + ++app.BookCounter);
            // A blank workbook gets a single sheet here, where Excel gives it SheetsInNewWorkbook
            // sheets.
            if (Arg.Given(Template) && Template is string file) XlsxFile.Load(wb, file);
            else wb.Sheets.Add();
            return Adopt(wb);
        }

        public Workbook Open(string Filename, object UpdateLinks = null, object ReadOnly = null, object Format = null,
            object Password = null, object WriteResPassword = null, object IgnoreReadOnlyRecommended = null,
            object Origin = null, object Delimiter = null, object Editable = null, object Notify = null,
            object Converter = null, object AddToMru = null, object Local = null, object CorruptLoad = null)
        {
            // Every argument but Filename is ignored, so ReadOnly, Format and the passwords have
            // no effect here.
            var full = System.IO.Path.GetFullPath(Filename);
            var open = List.Find(w => string.Equals(w.FullName, full, StringComparison.OrdinalIgnoreCase));
            if (open != null) return open;
            if (!File.Exists(full)) throw Workbook.Fail("'" + Filename + "' could not be found.");
            var wb = new Workbook(app, System.IO.Path.GetFileName(full)) { FilePath = full };
            XlsxFile.Load(wb, full);
            // A file that is not .xlsm is marked xlOpenXMLWorkbook, even an .xls one, which Excel
            // reports as xlExcel8.
            wb.FileFormat = full.EndsWith(".xlsm", StringComparison.OrdinalIgnoreCase) ? XlFileFormat.xlOpenXMLWorkbookMacroEnabled : XlFileFormat.xlOpenXMLWorkbook;
            Adopt(wb);
            app.OnWorkbookOpen(wb);
            return wb;
        }

        internal Workbook Adopt(Workbook wb)
        {
            List.Add(wb);
            wb.Saved = true;
            wb.Activate();
            return wb;
        }

        public void Close()
        {
            foreach (var wb in List.ToArray()) wb.Close();
        }

        public IEnumerator GetEnumerator() => List.GetEnumerator();
    }

    /// <summary>Worksheets(index) as a late-bound caller passes it through reflection (Excel hands the index to the collection).</summary>
    public abstract class WorkbookLateBound
    {
        [System.Runtime.CompilerServices.IndexerName("Worksheets")]
        public object this[object Index] => ((Workbook)this).Worksheets[Index];
    }

    public partial class Workbook : WorkbookLateBound
    {
        internal readonly List<Worksheet> SheetList = new List<Worksheet>();
        internal string FilePath;
        /// <summary>The author and creation time (W3CDTF) of the file's core properties, kept when it is saved again.</summary>
        internal string Creator, Created;
        private Worksheet active;

        internal Workbook(Application app, string name)
        {
            Application = app;
            Name = name;
            Sheets = new Sheets(this, SheetList);
            Names = new Names(this);
            PublishObjects = new PublishObjects(this);
        }

        public Application Application { get; }
        public Application Parent => Application;
        public string Name { get; private set; }
        public string FullName => FilePath ?? Name;
        public string Path => FilePath == null ? "" : System.IO.Path.GetDirectoryName(FilePath);
        public Sheets Sheets { get; }
        public Sheets Worksheets => Sheets;
        public Names Names { get; }
        public DocumentProperties CustomDocumentProperties { get; } = new DocumentProperties();
        public CustomXMLParts CustomXMLParts { get; } = new CustomXMLParts();
        public PublishObjects PublishObjects { get; }
        public XlFileFormat FileFormat { get; internal set; } = XlFileFormat.xlOpenXMLWorkbook;
        public bool Saved { get; set; }

        /// <summary>Raised when a range on one of the workbook's sheets is selected (Range.Select), unless EnableEvents is off.</summary>
        public event WorkbookEvents_SheetSelectionChangeEventHandler SheetSelectionChange;

        internal void OnSheetSelectionChange(Worksheet sh, Range target)
        {
            if (Application.EnableEvents) SheetSelectionChange?.Invoke(sh, target);
        }

        public Worksheet ActiveSheet
        {
            get => active != null && SheetList.Contains(active) ? active : SheetList.Count > 0 ? SheetList[0] : null;
            internal set => active = value;
        }

        public void Activate()
        {
            bool changed = Application.ActiveWorkbook != this;
            Application.ActiveWorkbook = this;
            if (changed) Application.OnWorkbookActivate(this);
        }

        public void Save() => SaveAs(FilePath ?? System.IO.Path.GetFullPath(Name + ".xlsx"), FileFormat);

        public void SaveAs(object Filename = null, object FileFormat = null, object Password = null, object WriteResPassword = null,
            object ReadOnlyRecommended = null, object CreateBackup = null, object AccessMode = null, object ConflictResolution = null,
            object AddToMru = null, object TextCodepage = null, object TextVisualLayout = null, object Local = null)
        {
            // Only Filename and FileFormat are read; passwords, AccessMode and ConflictResolution
            // have no effect here.
            var file = System.IO.Path.GetFullPath(Arg.Given(Filename) ? Convert.ToString(Filename) : FullName);
            var format = Arg.Given(FileFormat) ? (XlFileFormat)Convert.ToInt32(FileFormat) : FormatOf(file);
            Exports.Write(this, file, format);
            FilePath = file;
            Name = System.IO.Path.GetFileName(file);
            this.FileFormat = format;
            Saved = true;
        }

        public void Close(object SaveChanges = null, object Filename = null, object RouteWorkbook = null)
        {
            if (Application.OnWorkbookBeforeClose(this)) return;
            // Without SaveChanges the changes are dropped with no prompt, where Excel asks about
            // an unsaved workbook while DisplayAlerts is on.
            if (Arg.Given(SaveChanges) && Convert.ToBoolean(SaveChanges))
            {
                if (Arg.Given(Filename)) SaveAs(Filename); else Save();
            }
            var books = Application.Workbooks.List;
            books.Remove(this);
            if (Application.ActiveWorkbook == this) Application.ActiveWorkbook = books.Count > 0 ? books[books.Count - 1] : null;
        }

        internal Worksheet NewSheet(string name, int position)
        {
            var ws = new Worksheet(this, name);
            SheetList.Insert(position, ws);
            Saved = false;
            return ws;
        }

        internal static XlFileFormat FormatOf(string file)
        {
            switch (System.IO.Path.GetExtension(file).ToLowerInvariant())
            {
                case ".xls": return XlFileFormat.xlExcel8;
                case ".htm": case ".html": return XlFileFormat.xlHtml;
                case ".mht": case ".mhtml": return XlFileFormat.xlWebArchive;
                case ".xlsm": return XlFileFormat.xlOpenXMLWorkbookMacroEnabled;
                default: return XlFileFormat.xlOpenXMLWorkbook;
            }
        }

        /// <summary>Excel's error for a call that fails (0x800A03EC).</summary>
        internal static COMException Fail(string message) => new COMException(message, unchecked((int)0x800A03EC));
    }
}
