// Stand-in for Excel: copying cells (to a destination, or to the clipboard that the next Insert puts in), the selection
// that Range.Select makes, and the sheet's AutoFilter flag (no filter is kept).
using System;
using System.Collections.Generic;
using System.Linq;

namespace Microsoft.Office.Interop.Excel
{
    public partial class Application
    {
        internal Range CutCopyRange;

        /// <summary>1 while copied cells wait on the clipboard; setting False empties it.</summary>
        public object CutCopyMode
        {
            get => CutCopyRange == null ? (object)false : 1;
            set { if (!Convert.ToBoolean(value)) CutCopyRange = null; }
        }

        /// <summary>The range last selected on the active sheet.</summary>
        public object Selection => ActiveSheet?.Selection;
    }

    public partial class Worksheet
    {
        public bool AutoFilterMode { get; set; }
    }

    public partial class Range
    {
        /// <summary>Values and formula text go to the destination's first cell on; with none, onto the clipboard.</summary>
        public object Copy(object Destination = null)
        {
            if (Arg.Given(Destination)) Paste(Taken(), (Range)Destination);
            else Application.CutCopyRange = this;
            return true;
        }

        /// <summary>The filled cells, by their offset from the first cell.</summary>
        internal List<KeyValuePair<(int, int), Cell>> Taken()
        {
            var taken = new List<KeyValuePair<(int, int), Cell>>();
            for (int r = Row; r <= LastRow; r++)
                for (int c = Column; c <= LastColumn; c++)
                {
                    var cell = sheet.Get(r, c);
                    if (cell != null) taken.Add(new KeyValuePair<(int, int), Cell>((r - Row, c - Column), new Cell { Value = cell.Value, Formula = cell.Formula }));
                }
            return taken;
        }

        internal static void Paste(List<KeyValuePair<(int, int), Cell>> taken, Range target)
        {
            foreach (var kv in taken)
                target.sheet.Cells_[Worksheet.Key(target.Row + kv.Key.Item1, target.Column + kv.Key.Item2)] = kv.Value;
            target.sheet.Parent.Saved = false;
        }
    }
}
