// Stand-in for Excel: a sheet's row and column layout (rows inserted and deleted, row heights, column widths,
// row outline groups), ranges of several areas ("C5,E5"), formulas given in R1C1 style, alignment and borders
// (taken and not kept), the frozen panes flag, the status bar and Goto.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;

namespace Microsoft.Office.Interop.Excel
{
    public partial class Worksheet
    {
        internal readonly Dictionary<int, double> RowHeights = new Dictionary<int, double>();
        internal readonly Dictionary<int, double> ColumnWidths = new Dictionary<int, double>();
        internal readonly Dictionary<int, int> RowLevels = new Dictionary<int, int>();
        private Outline outline;

        public Range Rows => new Range(this, 1, 1, MaxRows, MaxColumns).Rows;
        public Outline Outline => outline ?? (outline = new Outline());

        /// <summary>Moves the rows from row on by count rows; when count is negative the rows moved over are gone.</summary>
        internal void ShiftRows(int row, int count)
        {
            int first = Math.Min(row, row + count);
            var cells = Cells_.Where(kv => (int)(kv.Key >> 14) >= first).ToList();
            foreach (var kv in cells) Cells_.Remove(kv.Key);
            foreach (var kv in cells)
            {
                int r = (int)(kv.Key >> 14);
                if (r >= row && r + count <= MaxRows) Cells_[Key(r + count, (int)(kv.Key & 0x3FFF) + 1)] = kv.Value;
            }
            Shift(RowHeights, row, count);
            Shift(RowLevels, row, count);
            Parent.Saved = false;
        }

        private static void Shift<T>(Dictionary<int, T> byRow, int row, int count)
        {
            var moved = byRow.Where(kv => kv.Key >= Math.Min(row, row + count)).ToList();
            foreach (var kv in moved) byRow.Remove(kv.Key);
            foreach (var kv in moved) if (kv.Key >= row) byRow[kv.Key + count] = kv.Value;
        }
    }

    /// <summary>How the outline shows; there is no screen, so the levels shown are not kept.</summary>
    public class Outline
    {
        public object AutomaticStyles { get; set; } = true;
        public object SummaryRow { get; set; } = 1;
        public object SummaryColumn { get; set; } = -4152;
        public object ShowLevels(object RowLevels = null, object ColumnLevels = null) => true;
    }

    public partial class Range
    {
        private List<Range> areas;

        internal static Range Union(List<Range> parts) =>
            new Range(parts[0].sheet, parts[0].Row, parts[0].Column, parts[0].LastRow, parts[0].LastColumn) { areas = parts };

        private bool WholeRows => Column == 1 && LastColumn == Worksheet.MaxColumns;

        public object RowHeight
        {
            get => sheet.RowHeights.TryGetValue(Row, out var h) ? h : 15.0;
            set { for (int r = Row; r <= LastRow; r++) sheet.RowHeights[r] = Convert.ToDouble(value); }
        }

        public object ColumnWidth
        {
            get => sheet.ColumnWidths.TryGetValue(Column, out var w) ? w : 8.43;
            set { for (int c = Column; c <= LastColumn; c++) sheet.ColumnWidths[c] = Convert.ToDouble(value); }
        }

        /// <summary>1 for rows in no group, one more for each group around them.</summary>
        public object OutlineLevel => sheet.RowLevels.TryGetValue(Row, out var l) ? l : 1;

        /// <summary>Puts the rows into one more outline group (up to Excel's 8 levels).</summary>
        public object Group(object Start = null, object End = null, object By = null, object Periods = null)
        {
            for (int r = Row; r <= LastRow; r++) sheet.RowLevels[r] = Math.Min(8, Convert.ToInt32(OutlineLevelOf(r)) + 1);
            return true;
        }

        private int OutlineLevelOf(int r) => sheet.RowLevels.TryGetValue(r, out var l) ? l : 1;

        /// <summary>Whole rows only: rows go in above these, which move down (formats are not kept); they are empty, or
        /// hold the cells copied to the clipboard, which is then emptied.</summary>
        public object Insert(object Shift = null, object CopyOrigin = null)
        {
            if (!WholeRows) throw new NotSupportedException("The Excel stand-in inserts whole rows only.");
            var copied = Application.CutCopyRange?.Taken();
            sheet.ShiftRows(Row, LastRow - Row + 1);
            if (copied != null) Paste(copied, this);
            Application.CutCopyRange = null;
            return true;
        }

        /// <summary>Whole rows only: the rows below move up.</summary>
        public object Delete(object Shift = null)
        {
            if (!WholeRows) throw new NotSupportedException("The Excel stand-in deletes whole rows only.");
            sheet.ShiftRows(LastRow + 1, -(LastRow - Row + 1));
            return true;
        }

        /// <summary>A formula (or a block of them) in R1C1 style, kept as the A1 formula of each cell.</summary>
        public object FormulaR1C1
        {
            set => Write(value, (r, c, v) => v is string s && s.StartsWith("=") ? R1C1.ToA1(s, r, c) : v);
        }

        public object HorizontalAlignment { get; set; } = 1;
        public object VerticalAlignment { get; set; } = -4107;
        public Borders Borders { get; } = new Borders();
    }

    public class Borders
    {
        private readonly Dictionary<int, Border> items = new Dictionary<int, Border>();

        public Border this[object Index] => items.TryGetValue(Convert.ToInt32(Index), out var b) ? b : items[Convert.ToInt32(Index)] = new Border();
    }

    public class Border
    {
        public object LineStyle { get; set; } = -4142;
        public object Weight { get; set; } = 2;
        public object Color { get; set; } = 0;
    }

    /// <summary>R1C1 references (R2C3, R[-1]C, RC[2], R5C[0]) in a formula as A1 ones seen from the cell at row, column.</summary>
    internal static class R1C1
    {
        private static readonly Regex Reference = new Regex(@"(?<![A-Za-z0-9_.$])R(\[[-+]?\d+\]|\d+)?C(\[[-+]?\d+\]|\d+)?(?![A-Za-z0-9_(\[])");

        public static string ToA1(string formula, int row, int column)
        {
            var parts = formula.Split('"');
            for (int i = 0; i < parts.Length; i += 2)
                parts[i] = Reference.Replace(parts[i], m =>
                    Part(m.Groups[2].Value, column, RangeAddress.ColumnLetters) + Part(m.Groups[1].Value, row, n => n.ToString()));
            return string.Join("\"", parts);
        }

        private static string Part(string text, int from, Func<int, string> write) =>
            text.Length == 0 ? write(from) : text.StartsWith("[") ? write(from + int.Parse(text.Trim('[', ']'))) : "$" + write(int.Parse(text));
    }

    public partial class Window
    {
        public bool FreezePanes { get; set; }
    }

    public partial class Application
    {
        /// <summary>Host side: a cell is being typed in; Excel then refuses Goto.</summary>
        public bool CellEditMode { get; set; }

        public object StatusBar { get; set; } = false;

        public void Goto(object Reference = null, object Scroll = null)
        {
            if (CellEditMode) throw new COMException("Goto method of Application class failed", unchecked((int)0x800A03EC));
            var text = Convert.ToString(Reference);
            if (ActiveSheet == null || text.Contains("#")) throw new COMException("Reference isn't valid.", unchecked((int)0x800A03EC));
            ActiveSheet.Range(text).Select();
        }
    }
}
