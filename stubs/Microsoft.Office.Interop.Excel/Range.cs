// Stand-in for Excel: a block of cells on a worksheet and the A1 addresses that name it.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

namespace Microsoft.Office.Interop.Excel
{
    public partial class Range : IEnumerable
    {
        private readonly Worksheet sheet;
        private char by; // 'c' for Columns, 'r' for Rows: what Item(n) and Count count

        internal Range(Worksheet sheet, int row, int column, int lastRow, int lastColumn)
        {
            this.sheet = sheet;
            Row = row;
            Column = column;
            LastRow = lastRow;
            LastColumn = lastColumn;
        }

        internal int LastRow { get; }
        internal int LastColumn { get; }
        public int Row { get; }
        public int Column { get; }
        public Worksheet Worksheet => sheet;
        public Worksheet Parent => sheet;
        public Application Application => sheet.Application;
        public int Count => by == 'c' ? LastColumn - Column + 1 : by == 'r' ? LastRow - Row + 1 : (LastRow - Row + 1) * (LastColumn - Column + 1);
        public Range Cells => by == 0 ? this : new Range(sheet, Row, Column, LastRow, LastColumn);
        public Range Columns => new Range(sheet, Row, Column, LastRow, LastColumn) { by = 'c' };
        public Range Rows => new Range(sheet, Row, Column, LastRow, LastColumn) { by = 'r' };
        public Range EntireColumn => new Range(sheet, 1, Column, Worksheet.MaxRows, LastColumn);
        public Range EntireRow => new Range(sheet, Row, 1, LastRow, Worksheet.MaxColumns);

        /// <summary>As a user's pick: makes the sheet active and raises the workbook's SheetSelectionChange.</summary>
        public void Select()
        {
            sheet.Activate();
            sheet.Selection = this;
            sheet.Parent.OnSheetSelectionChange(sheet, this);
        }

        /// <summary>Item(row, column) counts from this range's first cell; Item(n) counts its cells row by row (of Columns/Rows: the n-th column/row).</summary>
        public Range this[object RowIndex, object ColumnIndex = null]
        {
            get
            {
                int r, c;
                // A text index is read as an address on the whole sheet, not counted from this
                // range's first column or row as Excel does.
                if (by != 0 && !Arg.Given(ColumnIndex) && RowIndex is string rows) return RangeAddress.Parse(sheet, rows);
                if (by != 0 && !Arg.Given(ColumnIndex))
                {
                    int n = Convert.ToInt32(RowIndex) - 1;
                    return by == 'c' ? new Range(sheet, Row, Column + n, LastRow, Column + n) : new Range(sheet, Row + n, Column, Row + n, LastColumn);
                }
                if (Arg.Given(ColumnIndex))
                {
                    r = Row + Convert.ToInt32(RowIndex) - 1;
                    c = Column + (ColumnIndex is string letters ? RangeAddress.ColumnNumber(letters) : Convert.ToInt32(ColumnIndex)) - 1;
                }
                else
                {
                    int n = Convert.ToInt32(RowIndex) - 1, width = LastColumn - Column + 1;
                    r = Row + n / width;
                    c = Column + n % width;
                }
                return new Range(sheet, r, c, r, c);
            }
        }

        /// <summary>
        /// ReferenceStyle and RelativeTo are ignored, so the address is always in A1 style.
        /// </summary>
        public string Address(object RowAbsolute = null, object ColumnAbsolute = null, object ReferenceStyle = null, object External = null, object RelativeTo = null)
        {
            bool ra = !Arg.Given(RowAbsolute) || Convert.ToBoolean(RowAbsolute), ca = !Arg.Given(ColumnAbsolute) || Convert.ToBoolean(ColumnAbsolute);
            string one(int r, int c) => (ca ? "$" : "") + RangeAddress.ColumnLetters(c) + (ra ? "$" : "") + r;
            // Whole rows and whole columns as Excel writes them: $2:$3, $C:$C
            var a = Column == 1 && LastColumn == Worksheet.MaxColumns ? (ra ? "$" : "") + Row + ":" + (ra ? "$" : "") + LastRow
                  : Row == 1 && LastRow == Worksheet.MaxRows ? (ca ? "$" : "") + RangeAddress.ColumnLetters(Column) + ":" + (ca ? "$" : "") + RangeAddress.ColumnLetters(LastColumn)
                  : one(Row, Column) + (Row != LastRow || Column != LastColumn ? ":" + one(LastRow, LastColumn) : "");
            // The external form leaves the sheet name unquoted even when it holds spaces, where
            // Excel quotes it.
            return Arg.Given(External) && Convert.ToBoolean(External) ? "[" + sheet.Parent.Name + "]" + sheet.Name + "!" + a : a;
        }

        /// <summary>A single cell's value (null when empty), or a 1-based [rows, columns] array for a block.</summary>
        public object Value
        {
            // Formulas are not calculated here, so a formula cell reads as null, where Excel gives
            // its result.
            get => Read(c => c?.Value);
            set => Write(value);
        }

        /// <summary>Like Value, but a formula cell gives its formula text and an empty cell "".</summary>
        public object Formula
        {
            get => Read(c => c == null ? "" : c.Formula ?? (object)Convert.ToString(c.Value));
            set => Write(value);
        }

        private object Read(Func<Cell, object> pick)
        {
            if (Count == 1) return pick(sheet.Get(Row, Column));
            var a = Array.CreateInstance(typeof(object), new[] { LastRow - Row + 1, LastColumn - Column + 1 }, new[] { 1, 1 });
            for (int r = Row; r <= LastRow; r++)
                for (int c = Column; c <= LastColumn; c++)
                    a.SetValue(pick(sheet.Get(r, c)), r - Row + 1, c - Column + 1);
            return a;
        }

        /// <summary>map (row, column, value) gives what goes into the cell (FormulaR1C1 turns its formulas into A1 ones).</summary>
        private void Write(object value, Func<int, int, object, object> map = null)
        {
            if (areas != null) { foreach (var area in areas) area.Write(value, map); return; }
            var a = value as Array;
            if (a != null && a.Rank == 1 && Count == 1) { Put(Row, Column, a.GetValue(a.GetLowerBound(0)), map); return; }
            for (int r = Row; r <= LastRow; r++)
                for (int c = Column; c <= LastColumn; c++)
                {
                    if (a == null) Put(r, c, value, map);
                    else if (a.Rank == 2)
                    {
                        int i = a.GetLowerBound(0) + r - Row, j = a.GetLowerBound(1) + c - Column;
                        // Cells beyond the array's bounds are emptied here, where Excel fills them
                        // with #N/A.
                        Put(r, c, i <= a.GetUpperBound(0) && j <= a.GetUpperBound(1) ? a.GetValue(i, j) : null, map);
                    }
                    else
                    {
                        int j = a.GetLowerBound(0) + c - Column;
                        Put(r, c, j <= a.GetUpperBound(0) ? a.GetValue(j) : null, map);
                    }
                }
        }

        private void Put(int r, int c, object v, Func<int, int, object, object> map) => sheet.Put(r, c, map == null ? v : map(r, c, v));

        /// <summary>
        /// For Each over Columns or Rows still yields single cells here, where Excel yields each
        /// column or row.
        /// </summary>
        public IEnumerator GetEnumerator()
        {
            for (int r = Row; r <= LastRow; r++)
                for (int c = Column; c <= LastColumn; c++)
                    yield return new Range(sheet, r, c, r, c);
        }
    }

    /// <summary>Reads A1 addresses ("B2", "$A$1:$C$3", "A:A", "1:2", "Sheet1!A1", "'My sheet'!A1") and defined names.</summary>
    internal static class RangeAddress
    {
        private static readonly Regex Part = new Regex(@"^\$?([A-Za-z]{1,3})?\$?([0-9]{1,7})?$");

        public static Range Parse(Worksheet sheet, string address)
        {
            var text = (address ?? "").Trim();
            if (text.StartsWith("=")) text = text.Substring(1);
            if (text.IndexOf(',') > 0 && text.IndexOf('\'') < 0) return Range.Union(text.Split(',').Select(a => Parse(sheet, a)).ToList());
            int bang = text.LastIndexOf('!');
            if (bang > 0)
            {
                var name = text.Substring(0, bang).Trim('\'').Replace("''", "'");
                sheet = (Worksheet)sheet.Parent.Sheets[name];
                text = text.Substring(bang + 1);
            }
            var ends = text.Split(':');
            if (ends.Length <= 2 && TryCell(ends[0], out int r1, out int c1) && TryCell(ends[ends.Length - 1], out int r2, out int c2))
            {
                bool wholeColumns = r1 == 0 && r2 == 0, wholeRows = c1 == 0 && c2 == 0;
                if (ends.Length == 2 || (!wholeColumns && !wholeRows))
                {
                    if ((r1 == 0) != (r2 == 0) || (c1 == 0) != (c2 == 0)) throw Workbook.Fail("Bad range address " + address);
                    if (wholeColumns) { r1 = 1; r2 = Worksheet.MaxRows; }
                    if (wholeRows) { c1 = 1; c2 = Worksheet.MaxColumns; }
                    return new Range(sheet, Math.Min(r1, r2), Math.Min(c1, c2), Math.Max(r1, r2), Math.Max(c1, c2));
                }
            }
            if (bang < 0)
            {
                var defined = sheet.Parent.Names.Find(text, sheet);
                if (defined != null) return defined.RefersToRange;
            }
            throw Workbook.Fail("Bad range address " + address);
        }

        /// <summary>A cell part; a missing row or column gives 0.</summary>
        private static bool TryCell(string s, out int row, out int column)
        {
            row = column = 0;
            var m = Part.Match(s);
            if (!m.Success) return false;
            if (m.Groups[1].Success) column = ColumnNumber(m.Groups[1].Value);
            if (m.Groups[2].Success) row = int.Parse(m.Groups[2].Value);
            return (m.Groups[1].Success || m.Groups[2].Success) && column <= Worksheet.MaxColumns && row <= Worksheet.MaxRows && (!m.Groups[2].Success || row > 0);
        }

        public static int ColumnNumber(string letters)
        {
            int n = 0;
            foreach (char ch in letters.ToUpperInvariant()) n = n * 26 + (ch - 'A' + 1);
            return n;
        }

        public static string ColumnLetters(int column)
        {
            var s = "";
            for (; column > 0; column = (column - 1) / 26) s = (char)('A' + (column - 1) % 26) + s;
            return s;
        }
    }
}
