// Stand-in for Excel: a workbook's sheets and a worksheet holding cell values and formula text.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Microsoft.Office.Interop.Excel
{
    public class Sheets : IEnumerable
    {
        private readonly Workbook wb;
        private readonly List<Worksheet> items;

        internal Sheets(Workbook wb, List<Worksheet> items)
        {
            this.wb = wb;
            this.items = items;
        }

        public int Count => items.Count;
        public Workbook Parent => wb;
        public Application Application => wb.Application;

        /// <summary>By 1-based position or name gives a sheet; by an array of names or positions gives those sheets.</summary>
        public object this[object Index]
        {
            get
            {
                if (Index is Array many) return new Sheets(wb, many.Cast<object>().Select(One).ToList());
                return One(Index);
            }
        }

        private Worksheet One(object index)
        {
            if (index is string name)
                return items.Find(s => string.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase)) ?? throw Workbook.Fail("No sheet named " + name);
            int i = Convert.ToInt32(index);
            if (i < 1 || i > items.Count) throw Workbook.Fail("No sheet " + i);
            return items[i - 1];
        }

        public Worksheet Add(object Before = null, object After = null, object Count = null, object Type = null)
        {
            int n = wb.SheetList.Count + 1;
            while (wb.SheetList.Any(s => string.Equals(s.Name, "Sheet" + n, StringComparison.OrdinalIgnoreCase))) n++;
            // Count and Type are ignored, so each call adds one worksheet, where Excel adds Count
            // sheets.
            int at = Arg.Given(Before) ? wb.SheetList.IndexOf((Worksheet)Before)
                   : Arg.Given(After) ? wb.SheetList.IndexOf((Worksheet)After) + 1 : wb.SheetList.Count;
            var ws = wb.NewSheet("Sheet" + n, at);
            ws.Activate();
            return ws;
        }

        /// <summary>With no place given, copies these sheets into a new workbook that becomes the active one.</summary>
        public void Copy(object Before = null, object After = null)
        {
            if (Arg.Given(Before) || Arg.Given(After)) throw new NotSupportedException("The Excel stand-in copies sheets into a new workbook only.");
            var app = wb.Application;
            var copy = new Workbook(app, "Book" + ++app.BookCounter);
            foreach (var ws in items)
            {
                var c = copy.NewSheet(ws.Name, copy.SheetList.Count);
                c.CodeName = ws.CodeName;
                // Only values, formulas and the code name are copied; comments and pivot tables
                // stay behind, which Excel copies with the sheet.
                foreach (var kv in ws.Cells_) c.Cells_[kv.Key] = new Cell { Value = kv.Value.Value, Formula = kv.Value.Formula };
            }
            foreach (Name n in wb.Names)
                copy.Names.Add(n.Name, n.RefersTo, n.Visible);
            app.Workbooks.Adopt(copy);
            copy.Saved = false;
        }

        public IEnumerator GetEnumerator() => items.ToList().GetEnumerator();
    }

    internal class Cell
    {
        public object Value;
        public string Formula;
    }

    /// <summary>Range(cell[, cell]) as a late-bound caller passes it through reflection (a parameterised property in Excel).</summary>
    public abstract class WorksheetLateBoundRange
    {
        [System.Runtime.CompilerServices.IndexerName("Range")]
        public Range this[object Cell1] => ((Worksheet)this).Range(Cell1);

        [System.Runtime.CompilerServices.IndexerName("Range")]
        public Range this[object Cell1, object Cell2] => ((Worksheet)this).Range(Cell1, Cell2);
    }

    /// <summary>Cells(row, column) as a late-bound caller passes it through reflection.</summary>
    public abstract class WorksheetLateBound : WorksheetLateBoundRange
    {
        [System.Runtime.CompilerServices.IndexerName("Cells")]
        public new Range this[object RowIndex, object ColumnIndex] => ((Worksheet)this).Cells[RowIndex, ColumnIndex];
    }

    public partial class Worksheet : WorksheetLateBound
    {
        public const int MaxRows = 1048576, MaxColumns = 16384;
        internal readonly Dictionary<long, Cell> Cells_ = new Dictionary<long, Cell>();

        internal Worksheet(Workbook parent, string name)
        {
            Parent = parent;
            Name = name;
            CodeName = name;
        }

        public Workbook Parent { get; }
        public Application Application => Parent.Application;
        public string Name { get; set; }
        public string CodeName { get; internal set; }
        public int Index => Parent.SheetList.IndexOf(this) + 1;
        public XlSheetVisibility Visible { get; set; } = XlSheetVisibility.xlSheetVisible;

        public Range Range(object Cell1, object Cell2 = null)
        {
            var first = Cell1 as Range ?? RangeAddress.Parse(this, Convert.ToString(Cell1));
            if (!Arg.Given(Cell2)) return first;
            var last = Cell2 as Range ?? RangeAddress.Parse(this, Convert.ToString(Cell2));
            return new Range(this, Math.Min(first.Row, last.Row), Math.Min(first.Column, last.Column),
                             Math.Max(first.LastRow, last.LastRow), Math.Max(first.LastColumn, last.LastColumn));
        }

        public Range Cells => new Range(this, 1, 1, MaxRows, MaxColumns);

        /// <summary>The smallest block holding every filled cell; A1 on an empty sheet.</summary>
        public Range UsedRange
        {
            get
            {
                // Only cells with values or formulas count, where Excel's UsedRange also covers
                // cells that are only formatted.
                if (Cells_.Count == 0) return new Range(this, 1, 1, 1, 1);
                var rows = Cells_.Keys.Select(k => (int)(k >> 14)).ToList();
                var cols = Cells_.Keys.Select(k => (int)(k & 0x3FFF) + 1).ToList();
                return new Range(this, rows.Min(), cols.Min(), rows.Max(), cols.Max());
            }
        }

        public void Activate()
        {
            bool changed = Parent.ActiveSheet != this;
            Parent.ActiveSheet = this;
            Parent.Activate();
            if (changed) Application.OnSheetActivate(this);
        }

        /// <summary>With no place given, copies this sheet into a new workbook that becomes the active one.</summary>
        public void Copy(object Before = null, object After = null) => new Sheets(Parent, new List<Worksheet> { this }).Copy(Before, After);

        public void ExportAsFixedFormat(XlFixedFormatType Type, object Filename = null, object Quality = null, object IncludeDocProperties = null,
            object IgnorePrintAreas = null, object From = null, object To = null, object OpenAfterPublish = null, object FixedFormatExtClassPtr = null)
        {
            // Only Filename is read; Quality, From, To and OpenAfterPublish are ignored here.
            if (Type != XlFixedFormatType.xlTypePDF) throw new NotSupportedException("The Excel stand-in exports PDF only.");
            Exports.WritePdf(new[] { this }, System.IO.Path.GetFullPath(Convert.ToString(Filename)));
        }

        internal static long Key(int row, int column) => ((long)row << 14) | (uint)(column - 1);

        internal Cell Get(int row, int column) => Cells_.TryGetValue(Key(row, column), out var c) ? c : null;

        /// <summary>As Excel takes a typed entry: text starting with "=" is a formula, nothing empties the cell, numbers are kept as Double.</summary>
        internal void Put(int row, int column, object value)
        {
            var key = Key(row, column);
            if (value == null || value is DBNull || (value is string e && e.Length == 0)) Cells_.Remove(key);
            else if (value is string s && s.StartsWith("=")) Cells_[key] = new Cell { Formula = s };
            else if (value is string t && t.StartsWith("'")) Cells_[key] = new Cell { Value = t.Substring(1) }; // the apostrophe only marks text
            else Cells_[key] = new Cell { Value = Normalise(value) };
            Parent.Saved = false;
        }

        private static object Normalise(object v)
        {
            switch (v)
            {
                // Text such as "12" stays text here, where Excel reads a string given to Value as
                // if typed and stores a number.
                case string _: case bool _: case DateTime _: case double _: return v;
                case IConvertible c when !(v is char): return c.ToDouble(System.Globalization.CultureInfo.InvariantCulture);
                default: return Convert.ToString(v);
            }
        }
    }
}
