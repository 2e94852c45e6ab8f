// Stand-in for Excel: pivot tables over a block of cells (page fields only: the field's name and "(All)" on the
// table's first row, no calculation), cutting and pasting rows, and cell comments.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Microsoft.Office.Interop.Excel
{
    public partial class Workbook
    {
        public PivotCaches PivotCaches => new PivotCaches();
        public bool ShowPivotTableFieldList { get; set; } = true;
    }

    public class PivotCaches
    {
        /// <summary>
        /// SourceType and Version are ignored, and SourceData must be a Range here, where Excel
        /// also takes a source address given as text.
        /// </summary>
        public PivotCache Create(object SourceType, object SourceData = null, object Version = null) => new PivotCache((Range)SourceData);
        public PivotCache Add(object SourceType, object SourceData = null) => Create(SourceType, SourceData);
    }

    public class PivotCache
    {
        internal PivotCache(Range source) { Source = source; }

        internal Range Source { get; }
        public bool RefreshOnFileOpen { get; set; }

        /// <summary>The table starts at the destination cell (a Range; an address in R1C1 text is not read here).</summary>
        public PivotTable CreatePivotTable(object TableDestination, object TableName = null, object ReadData = null, object DefaultVersion = null)
        {
            var at = TableDestination as Range ?? throw new NotSupportedException("The Excel stand-in places pivot tables at a Range.");
            var table = new PivotTable(this, at, Convert.ToString(TableName));
            at.Worksheet.PivotTableList.Add(table);
            return table;
        }
    }

    public class PivotTable
    {
        private readonly Range at;
        private readonly List<PivotField> fields;

        internal PivotTable(PivotCache cache, Range at, string name)
        {
            PivotCache = cache;
            this.at = at;
            Name = name;
            var s = cache.Source;
            fields = Enumerable.Range(s.Column, s.LastColumn - s.Column + 1)
                .Select(c => new PivotField(this, Convert.ToString(s.Worksheet.Get(s.Row, c)?.Value))).ToList();
        }

        public string Name { get; }
        public PivotCache PivotCache { get; }
        public bool SaveData { get; set; } = true;
        /// <summary>
        /// An unknown field name gives null here, where Excel raises an error.
        /// </summary>
        public object PivotFields(object Index) => Index is string n ? fields.Find(f => string.Equals(f.Name, n, StringComparison.OrdinalIgnoreCase)) : fields[Convert.ToInt32(Index) - 1];

        /// <summary>The page fields' rows (one each, then a blank row) and the (empty) body row below them.</summary>
        public Range TableRange2 => new Range(at.Worksheet, at.Row, at.Column, at.Row + Math.Max(1, PageFields.Count) + 1, at.Column + 1);

        private List<PivotField> PageFields => fields.Where(f => f.Page).ToList();

        internal void Layout()
        {
            var page = PageFields;
            for (int i = 0; i < page.Count; i++)
            {
                at.Worksheet.Put(at.Row + i, at.Column, page[i].Name);
                at.Worksheet.Put(at.Row + i, at.Column + 1, "(All)");
            }
        }
    }

    public class PivotField
    {
        private readonly PivotTable table;

        internal PivotField(PivotTable table, string name)
        {
            this.table = table;
            Name = name;
        }

        public string Name { get; }
        internal bool Page;
        public object Position { get; set; } = 1;

        public object Orientation
        {
            get => Page ? XlPivotFieldOrientation.xlPageField : (object)0;
            // Only the page orientation is kept: row, column and data orientations all read back
            // as 0 and put nothing on the sheet, unlike Excel.
            set { Page = Convert.ToInt32(value) == (int)XlPivotFieldOrientation.xlPageField; table.Layout(); }
        }

        /// <summary>All items show again ("(All)").</summary>
        public void ClearAllFilters() => table.Layout();
    }

    public partial class Worksheet
    {
        internal readonly List<PivotTable> PivotTableList = new List<PivotTable>();
        internal readonly Dictionary<long, Comment> Comments = new Dictionary<long, Comment>();

        public object PivotTables(object Index) => Index is string n
            ? PivotTableList.Find(p => string.Equals(p.Name, n, StringComparison.OrdinalIgnoreCase)) ?? throw Workbook.Fail("No pivot table " + n)
            : PivotTableList[Convert.ToInt32(Index) - 1];

        /// <summary>Puts the rows last cut (Range.Cut) at the first selected row; the cut rows are emptied.</summary>
        public void Paste(object Destination = null, object Link = null)
        {
            var cut = Application.CutRange ?? throw Workbook.Fail("Nothing to paste");
            var to = Destination as Range ?? Selection ?? throw Workbook.Fail("No place to paste");
            // Every stored cell in the cut rows moves, whatever its column, where Excel moves only
            // the cut block.
            var moved = cut.Worksheet.Cells_.Where(kv => (int)(kv.Key >> 14) >= cut.Row && (int)(kv.Key >> 14) <= cut.LastRow).ToList();
            foreach (var kv in moved) cut.Worksheet.Cells_.Remove(kv.Key);
            new Range(this, to.Row, cut.Column, to.Row + cut.LastRow - cut.Row, cut.LastColumn).ClearContents();
            foreach (var kv in moved) Put((int)(kv.Key >> 14) - cut.Row + to.Row, (int)(kv.Key & 0x3FFF) + 1, kv.Value.Formula ?? kv.Value.Value);
            Application.CutRange = null;
        }
    }

    public partial class Application
    {
        internal Range CutRange;
    }

    public partial class Range
    {
        /// <summary>
        /// Destination is ignored here; Excel moves the cells there at once.
        /// </summary>
        public object Cut(object Destination = null)
        {
            Application.CutRange = this;
            return true;
        }

        public Comment AddComment(object Text = null)
        {
            // An existing comment on the cell is replaced here, where Excel raises an error.
            var comment = sheet.Comments[Worksheet.Key(Row, Column)] = new Comment();
            if (Text != null) comment.Text(Text);
            return comment;
        }

        public Comment Comment => sheet.Comments.TryGetValue(Worksheet.Key(Row, Column), out var c) ? c : null;
    }

    public class Comment
    {
        private string text = "";

        public Shape Shape { get; } = new Shape();

        public string Text(object Text = null, object Start = null, object Overwrite = null)
        {
            if (Text != null) text = Convert.ToString(Text);
            return text;
        }
    }

    public class Shape
    {
        public TextFrame TextFrame { get; } = new TextFrame();
    }

    public class TextFrame
    {
        public Characters Characters(object Start = null, object Length = null) => new Characters();
    }

    public class Characters
    {
        public Font Font { get; } = new Font();
    }
}
