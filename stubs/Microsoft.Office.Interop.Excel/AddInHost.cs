// Stand-in for Excel: what add-ins reach beyond the workbook: the application's events, windows, menus, language
// and separators, formula evaluation of registered worksheet functions; sheet tables (list objects), selection and
// cell formatting calls. There is no screen: formatting calls are taken and not kept (values and formulas are).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.Excel
{
    public delegate void AppEvents_WorkbookOpenEventHandler(Workbook Wb);
    public delegate void AppEvents_WorkbookActivateEventHandler(Workbook Wb);
    public delegate void AppEvents_SheetActivateEventHandler(object Sh);
    public delegate void AppEvents_WorkbookBeforeCloseEventHandler(Workbook Wb, ref bool Cancel);
    public delegate void AppEvents_SheetCalculateEventHandler(object Sh);
    public delegate void AppEvents_WindowResizeEventHandler(Workbook Wb, Window Wn);
    public delegate void AppEvents_SheetBeforeRightClickEventHandler(object Sh, Range Target, ref bool Cancel);

    public partial class Application
    {
        public event AppEvents_WorkbookOpenEventHandler WorkbookOpen;
        public event AppEvents_WorkbookActivateEventHandler WorkbookActivate;
        public event AppEvents_SheetActivateEventHandler SheetActivate;
        public event AppEvents_WorkbookBeforeCloseEventHandler WorkbookBeforeClose;
        public event AppEvents_SheetCalculateEventHandler SheetCalculate;
        public event AppEvents_WindowResizeEventHandler WindowResize;
        public event AppEvents_SheetBeforeRightClickEventHandler SheetBeforeRightClick;

        internal void OnWorkbookOpen(Workbook wb) { if (EnableEvents) WorkbookOpen?.Invoke(wb); }
        internal void OnWorkbookActivate(Workbook wb) { if (EnableEvents) WorkbookActivate?.Invoke(wb); }
        internal void OnSheetActivate(Worksheet sh) { if (EnableEvents) SheetActivate?.Invoke(sh); }

        /// <summary>True when a handler cancels the close.</summary>
        internal bool OnWorkbookBeforeClose(Workbook wb)
        {
            bool cancel = false;
            if (EnableEvents) WorkbookBeforeClose?.Invoke(wb, ref cancel);
            return cancel;
        }

        /// <summary>Host side: the user right-clicks the range; false when a handler cancels Excel's own menu.</summary>
        public bool RightClick(Range target)
        {
            bool cancel = false;
            target.Select();
            if (EnableEvents) SheetBeforeRightClick?.Invoke(target.Worksheet, target, ref cancel);
            return !cancel;
        }

        /// <summary>Host side: the sheet's formulas were worked out again.</summary>
        public void Calculated(Worksheet sheet) { if (EnableEvents) SheetCalculate?.Invoke(sheet); }

        /// <summary>Host side: the workbook's window changed size.</summary>
        public void Resized(Workbook wb) { if (EnableEvents) WindowResize?.Invoke(wb, wb.Window); }

        public bool Interactive { get; set; } = true;
        /// <summary>
        /// Fixed here, where Excel reports the version that is installed.
        /// </summary>
        public string Version => "16.0";
        public Window ActiveWindow => ActiveWorkbook?.Window;

        /// <summary>The first cell of the active sheet's selection.</summary>
        public Range ActiveCell
        {
            get
            {
                var sheet = ActiveSheet;
                if (sheet == null) return null;
                var sel = sheet.Selection ?? sheet.Range("A1");
                // Always the selection's first cell here; in Excel the active cell can be any cell
                // inside the selection.
                return sheet.Range(sel.Address(false, false)).Cells[1];
            }
        }

        /// <summary>
        /// Only these three bars exist here, so looking up any other name throws, while Excel has
        /// many more built-in bars.
        /// </summary>
        public CommandBars CommandBars { get; } = new CommandBars("Worksheet Menu Bar", "Cell", "List Range Popup");

        /// <summary>The user interface and install languages: the ones of the culture the host runs in.</summary>
        public LanguageSettings LanguageSettings { get; } = new LanguageSettings();

        /// <summary>
        /// Only the decimal and list separators are answered here, from the current culture, and
        /// any other index throws; Excel answers many more indexes.
        /// </summary>
        public object International(object Index)
        {
            var culture = CultureInfo.CurrentCulture;
            switch ((XlApplicationInternational)Convert.ToInt32(Index))
            {
                case XlApplicationInternational.xlDecimalSeparator: return culture.NumberFormat.NumberDecimalSeparator;
                case XlApplicationInternational.xlListSeparator: return culture.TextInfo.ListSeparator;
                default: throw new ArgumentOutOfRangeException(nameof(Index));
            }
        }

        /// <summary>
        /// A formula as one cell would work it out: a number, "text", TRUE/FALSE, a cell reference, or a registered
        /// worksheet function (Macros) called with such arguments (nested calls allowed), and sums, differences,
        /// products and quotients of these. Other formulas fail as #NAME?.
        /// </summary>
        public object Evaluate(object Name)
        {
            // A formula outside this subset throws a COMException here, while Excel's Evaluate
            // returns an error value instead.
            var text = Convert.ToString(Name).Trim();
            return Formula.Evaluate(this, text.StartsWith("=") ? text.Substring(1) : text);
        }
    }

    public class LanguageSettings
    {
        /// <summary>
        /// Taken from the process's .NET cultures, where Office reports its own install and display
        /// language settings; every id but the UI one reads the installed culture.
        /// </summary>
        [System.Runtime.CompilerServices.IndexerName("LanguageID")]
        public MsoLanguageID this[MsoAppLanguageID Id] =>
            Language(Id == MsoAppLanguageID.msoLanguageIDUI ? CultureInfo.CurrentUICulture : CultureInfo.InstalledUICulture);

        // Excel always has a language: where the running culture is the invariant one (a C locale), en-US.
        private static MsoLanguageID Language(CultureInfo culture) => (MsoLanguageID)(culture.LCID == CultureInfo.InvariantCulture.LCID ? 1033 : culture.LCID);
    }

    internal static class Formula
    {
        private static readonly Regex Call = new Regex(@"^\s*([A-Za-z_][\w.]*)\s*\((.*)\)\s*$", RegexOptions.Singleline);
        private static readonly Regex Name = new Regex(@"([A-Za-z_][\w.]*)\s*\(");

        /// <summary>The formula (with its "=") calls a registered worksheet function.</summary>
        public static bool CallsRegistered(Application app, string formula) =>
            Name.Matches(formula).Cast<Match>().Any(m => app.Macros.ContainsKey(m.Groups[1].Value));

        /// <summary>Cell references without a sheet name are read on the given sheet (else the active one).</summary>
        public static object Evaluate(Application app, string text, Worksheet on = null)
        {
            text = text.Trim();
            if (text.Length >= 2 && text[0] == '"' && text[text.Length - 1] == '"') return text.Substring(1, text.Length - 2).Replace("\"\"", "\"");
            // Numbers are read in the current culture here, while Excel's Evaluate takes formulas
            // in English form, with a period as decimal mark.
            if (double.TryParse(text, NumberStyles.Float, CultureInfo.CurrentCulture, out var number)) return number;
            if (string.Equals(text, "TRUE", StringComparison.OrdinalIgnoreCase)) return true;
            if (string.Equals(text, "FALSE", StringComparison.OrdinalIgnoreCase)) return false;
            int at = LastOperator(text, "+-");
            if (at < 0) at = LastOperator(text, "*/");
            if (at > 0)
            {
                object left = Evaluate(app, text.Substring(0, at), on), right = Evaluate(app, text.Substring(at + 1), on);
                if (left is Enum || right is Enum) return left is Enum ? left : right; // an error value (an add-in's ExcelError) passes on
                double l = Number(left), r = Number(right);
                // Dividing by zero gives an infinite or NaN double here, where Excel gives
                // #DIV/0!.
                switch (text[at]) { case '+': return l + r; case '-': return l - r; case '*': return l * r; default: return l / r; }
            }
            var m = Call.Match(text);
            if (m.Success && app.Macros.TryGetValue(m.Groups[1].Value, out var function))
            {
                var parameters = function.Method.GetParameters();
                // Arguments are split on the culture's list separator; Excel's Evaluate uses
                // commas whatever the locale.
                var given = Split(m.Groups[2].Value, app.International(XlApplicationInternational.xlListSeparator).ToString()[0]);
                var args = new object[parameters.Length];
                for (int i = 0; i < parameters.Length; i++)
                {
                    var value = i < given.Count && given[i].Trim().Length > 0 ? Evaluate(app, given[i], on) : null;
                    var type = parameters[i].ParameterType;
                    args[i] = value == null ? (type == typeof(object) ? System.Reflection.Missing.Value : type.IsValueType ? Activator.CreateInstance(type) : null)
                            : type == typeof(object) || type.IsInstanceOfType(value) ? value : Convert.ChangeType(value, type, CultureInfo.CurrentCulture);
                }
                return function.DynamicInvoke(args);
            }
            if (Regex.IsMatch(text, @"^('[^']+'|[\w.]+!)?\$?[A-Za-z]{1,3}\$?\d+$"))
            {
                int bang = text.LastIndexOf('!');
                var sheet = bang < 0 ? on ?? app.ActiveSheet : (Worksheet)(on?.Parent ?? app.ActiveWorkbook).Sheets[text.Substring(0, bang).Trim('\'')];
                return sheet.Range(text.Substring(bang + 1)).Value;
            }
            throw new COMException("#NAME? " + text, unchecked((int)0x800A07E7));
        }

        /// <summary>Where the last of these operators stands outside quotes and brackets, not as a sign; -1 if none.</summary>
        private static int LastOperator(string text, string operators)
        {
            int depth = 0, last = -1;
            bool quoted = false;
            for (int i = 0; i < text.Length; i++)
            {
                char c = text[i];
                if (c == '"') quoted = !quoted;
                else if (!quoted && c == '(') depth++;
                else if (!quoted && c == ')') depth--;
                else if (!quoted && depth == 0 && operators.IndexOf(c) >= 0 && text.Substring(0, i).Trim().Length > 0
                         && "+-*/".IndexOf(text.Substring(0, i).TrimEnd().Last()) < 0) last = i;
            }
            return last;
        }

        /// <summary>A value as arithmetic takes it; text that is no number is #VALUE!.</summary>
        private static double Number(object value)
        {
            if (value is string s) return double.TryParse(s, NumberStyles.Float, CultureInfo.CurrentCulture, out var d) ? d : throw new COMException("#VALUE! " + s, unchecked((int)0x800A07DF));
            return value == null || value is System.Reflection.Missing ? 0 : Convert.ToDouble(value, CultureInfo.InvariantCulture);
        }

        /// <summary>The arguments at the top level, split on the list separator outside quotes and brackets.</summary>
        private static List<string> Split(string args, char separator)
        {
            var parts = new List<string>();
            int depth = 0, start = 0;
            bool quoted = false;
            for (int i = 0; i < args.Length; i++)
            {
                char c = args[i];
                if (c == '"') quoted = !quoted;
                else if (!quoted && c == '(') depth++;
                else if (!quoted && c == ')') depth--;
                else if (!quoted && depth == 0 && c == separator) { parts.Add(args.Substring(start, i - start)); start = i + 1; }
            }
            if (args.Trim().Length > 0) parts.Add(args.Substring(start));
            return parts;
        }
    }

    public partial class Workbook
    {
        private Window window;

        public Window Window => window ?? (window = new Window(this));
    }

    public partial class Worksheet
    {
        internal Range Selection;
        private ListObjects listObjects;
        private SheetNames names;

        private bool enableCalculation = true;

        /// <summary>Turned back on (the way add-ins force a sheet's recalculation), the sheet is calculated.</summary>
        public bool EnableCalculation
        {
            get => enableCalculation;
            set
            {
                bool forced = value && !enableCalculation;
                enableCalculation = value;
                if (forced) Calculate();
            }
        }

        /// <summary>
        /// The formulas that call a registered worksheet function get their values anew (a failing one #VALUE!, or the
        /// error it names); other formulas keep the values they hold. Then SheetCalculate is raised.
        /// </summary>
        public void Calculate()
        {
            // Only cells whose formula calls a registered function are worked out again; Excel
            // recalculates every formula on the sheet.
            foreach (var cell in Cells_.Values.Where(c => c.Formula != null && Formula.CallsRegistered(Application, c.Formula)).ToList())
            {
                try { cell.Value = Formula.Evaluate(Application, cell.Formula.Substring(1), this); }
                catch (COMException e) when (e.Message.StartsWith("#")) { cell.Value = e.Message.Split(' ')[0]; }
                catch (Exception) { cell.Value = "#VALUE!"; }
            }
            Application.Calculated(this);
        }

        public ListObjects ListObjects => listObjects ?? (listObjects = new ListObjects(this));
        public SheetNames Names => names ?? (names = new SheetNames(this));
        public Range Columns => new Range(this, 1, 1, MaxRows, MaxColumns).Columns;

        /// <summary>
        /// Replace is ignored: the sheet is only activated, where Excel with Replace false adds the
        /// sheet to the selected group.
        /// </summary>
        public void Select(object Replace = null) => Activate();
    }

    /// <summary>The names kept for one sheet (in the workbook's names as "Sheet!Name").</summary>
    public class SheetNames : IEnumerable
    {
        private readonly Worksheet sheet;

        internal SheetNames(Worksheet sheet) { this.sheet = sheet; }

        private string Prefix => Names.SheetPrefix(sheet.Name);
        private IEnumerable<Name> Own => sheet.Parent.Names.Items.Where(n => n.Name.StartsWith(Prefix, StringComparison.OrdinalIgnoreCase));

        public int Count => Own.Count();

        public Name this[object Index] => Index is string name
            ? Own.FirstOrDefault(n => string.Equals(n.Name, Prefix + name, StringComparison.OrdinalIgnoreCase)) ?? throw Workbook.Fail("No name " + name + " on " + sheet.Name)
            : Own.ElementAt(Convert.ToInt32(Index) - 1);

        public Name Add(object Name = null, object RefersTo = null, object Visible = null, object MacroType = null, object ShortcutKey = null,
            object Category = null, object NameLocal = null, object RefersToLocal = null, object CategoryLocal = null,
            object RefersToR1C1 = null, object RefersToR1C1Local = null) =>
            sheet.Parent.Names.Add(Prefix + Convert.ToString(Name), Arg.Given(RefersTo) ? RefersTo : RefersToR1C1, Visible);

        public IEnumerator GetEnumerator() => Own.ToArray().GetEnumerator();
    }

    public class ListObjects : IEnumerable
    {
        private readonly Worksheet sheet;
        private readonly List<ListObject> items = new List<ListObject>();

        internal ListObjects(Worksheet sheet) { this.sheet = sheet; }

        public int Count => items.Count;
        public ListObject this[object Index] => Index is string name
            ? items.Find(t => string.Equals(t.Name, name, StringComparison.OrdinalIgnoreCase)) ?? throw Workbook.Fail("No table " + name)
            : items[Convert.ToInt32(Index) - 1];

        /// <summary>A table over the range; its first row holds the headings (with xlNo, headings Column1... go above it).</summary>
        public ListObject Add(XlListObjectSourceType SourceType = XlListObjectSourceType.xlSrcRange, object Source = null, object LinkSource = null,
            XlYesNoGuess XlListObjectHasHeaders = XlYesNoGuess.xlGuess, object Destination = null, object TableStyleName = null)
        {
            var range = (Range)Source;
            // Only xlNo is acted on; xlGuess counts as having headings, where Excel decides for
            // itself whether the first row holds them.
            if (XlListObjectHasHeaders == XlYesNoGuess.xlNo)
            {
                for (int c = range.Column; c <= range.LastColumn; c++) sheet.Put(range.Row - 1, c, "Column" + (c - range.Column + 1));
                range = new Range(sheet, range.Row - 1, range.Column, range.LastRow, range.LastColumn);
            }
            // The number counts only this sheet's tables, so two sheets can both hold a Table1,
            // while Excel keeps table names unique in the workbook.
            var table = new ListObject(range, "Table" + (items.Count + 1));
            items.Add(table);
            return table;
        }

        public IEnumerator GetEnumerator() => items.ToArray().GetEnumerator();
    }

    public class ListObject
    {
        internal ListObject(Range range, string name)
        {
            Range = range;
            Name = name;
        }

        public string Name { get; set; }
        public Range Range { get; }
        public Range HeaderRowRange => Range.Rows[1];
        public ListRows ListRows => new ListRows(Range.LastRow - Range.Row);
        public ListColumns ListColumns => new ListColumns(this);
    }

    public class ListRows
    {
        internal ListRows(int count) { Count = count; }

        public int Count { get; }
    }

    public class ListColumns : IEnumerable
    {
        private readonly ListObject table;

        internal ListColumns(ListObject table) { this.table = table; }

        public int Count => table.Range.LastColumn - table.Range.Column + 1;
        public ListColumn this[object Index] => Index is string name
            ? this.Cast<ListColumn>().FirstOrDefault(c => string.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase)) ?? throw Workbook.Fail("No column " + name)
            : new ListColumn(table, Convert.ToInt32(Index));

        public IEnumerator GetEnumerator()
        {
            for (int i = 1; i <= Count; i++) yield return new ListColumn(table, i);
        }
    }

    public class ListColumn
    {
        private readonly ListObject table;

        internal ListColumn(ListObject table, int index)
        {
            this.table = table;
            Index = index;
        }

        public int Index { get; }
        public string Name => Convert.ToString(table.HeaderRowRange.Cells[Index].Value);
    }

    public partial class Range
    {
        public void ClearContents()
        {
            if (areas != null) { foreach (var area in areas) area.ClearContents(); return; }
            foreach (long key in sheet.Cells_.Keys.ToList())
            {
                int r = (int)(key >> 14), c = (int)(key & 0x3FFF) + 1;
                if (r >= Row && r <= LastRow && c >= Column && c <= LastColumn) sheet.Put(r, c, null);
            }
        }

        /// <summary>
        /// Does nothing, where Excel resets the range's formats.
        /// </summary>
        public void ClearFormats() { }

        public void Clear()
        {
            ClearContents();
            ClearFormats();
        }

        /// <summary>Writes the recordset's rows from its current one down, one field per column; returns the number of rows.</summary>
        public int CopyFromRecordset(object Data, object MaxRows = null, object MaxColumns = null)
        {
            dynamic rs = Data;
            int fields = rs.Fields.Count, rows = 0, maxRows = Arg.Given(MaxRows) ? Convert.ToInt32(MaxRows) : int.MaxValue;
            if (Arg.Given(MaxColumns)) fields = Math.Min(fields, Convert.ToInt32(MaxColumns));
            while (!rs.EOF && rows < maxRows)
            {
                for (int f = 0; f < fields; f++) sheet.Put(Row + rows, Column + f, (object)rs.Fields[f].Value);
                rows++;
                rs.MoveNext();
            }
            return rows;
        }

        /// <summary>
        /// These are kept on this Range object alone: another Range over the same cells reads the
        /// defaults again, unlike Excel, where formats belong to the cells.
        /// </summary>
        public object NumberFormat { get; set; } = "General";
        public object MergeCells { get; set; } = false;
        public Font Font { get; } = new Font();
        public Interior Interior { get; } = new Interior();
        /// <summary>
        /// Only returns true; no row or column size changes, unlike Excel.
        /// </summary>
        public object AutoFit() => true;
        public object BorderAround(object LineStyle = null, XlBorderWeight Weight = XlBorderWeight.xlThin, object ColorIndex = null, object Color = null) => true;
    }

    public class Font
    {
        public object Name { get; set; } = "Calibri";
        public object Size { get; set; } = 11.0;
        public object Color { get; set; } = 0;
        public object Bold { get; set; } = false;
        public object Italic { get; set; } = false;
    }

    public class Interior
    {
        public object Color { get; set; } = 16777215;
    }
}
