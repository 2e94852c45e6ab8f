// Stand-in for Excel: a workbook's defined names. A name kept for one sheet is called "Sheet!Name", as Excel shows it.
using System;
using System.Collections;
using System.Collections.Generic;

namespace Microsoft.Office.Interop.Excel
{
    public class Names : IEnumerable
    {
        private readonly Workbook wb;
        internal readonly List<Name> Items = new List<Name>();

        internal Names(Workbook wb) { this.wb = wb; }

        public int Count => Items.Count;
        public Workbook Parent => wb;

        /// <summary>By 1-based position or by name (any case); Item as the method that reflection callers invoke.</summary>
        public Name Item(object Index) => this[Index];

        [System.Runtime.CompilerServices.IndexerName("_Default")]
        public Name this[object Index] => Index is string name
            ? Items.Find(n => string.Equals(n.Name, name, StringComparison.OrdinalIgnoreCase)) ?? throw Workbook.Fail("No name " + name)
            : Items[Convert.ToInt32(Index) - 1];

        /// <summary>RefersTo is a Range, a formula starting with "=", or a constant (kept as text). Adding an existing name replaces it.</summary>
        public Name Add(object Name = null, object RefersTo = null, object Visible = null)
        {
            string refersTo;
            if (RefersTo is Range r) refersTo = "=" + SheetPrefix(r.Worksheet.Name) + r.Address();
            else
            {
                refersTo = Convert.ToString(RefersTo);
                if (!refersTo.StartsWith("=")) refersTo = "=\"" + refersTo.Replace("\"", "\"\"") + "\"";
            }
            var name = Convert.ToString(Name);
            Items.RemoveAll(n => string.Equals(n.Name, name, StringComparison.OrdinalIgnoreCase));
            var item = new NameClass(this, name) { RefersTo = refersTo, Visible = !Arg.Given(Visible) || Convert.ToBoolean(Visible) };
            Items.Add(item);
            wb.Saved = false;
            return item;
        }

        /// <summary>The sheet's own name first, then the workbook's.</summary>
        internal Name Find(string name, Worksheet sheet) =>
            Items.Find(n => string.Equals(n.Name, SheetPrefix(sheet.Name) + name, StringComparison.OrdinalIgnoreCase))
            ?? Items.Find(n => string.Equals(n.Name, name, StringComparison.OrdinalIgnoreCase));

        internal static string SheetPrefix(string sheet) =>
            (sheet.IndexOfAny(" '-+()!&,;".ToCharArray()) >= 0 ? "'" + sheet.Replace("'", "''") + "'" : sheet) + "!";

        public IEnumerator GetEnumerator() => Items.ToArray().GetEnumerator();
    }

    public interface Name
    {
        string Name { get; set; }
        string RefersTo { get; set; }
        object Value { get; set; }
        bool Visible { get; set; }
        Range RefersToRange { get; }
        void Delete();
    }

    public class NameClass : Name
    {
        private readonly Names owner;

        internal NameClass(Names owner, string name)
        {
            this.owner = owner;
            Name = name;
        }

        public string Name { get; set; }
        public string RefersTo { get; set; }
        public object Value { get => RefersTo; set => RefersTo = Convert.ToString(value); }
        public bool Visible { get; set; }
        public Workbook Parent => owner.Parent;

        /// <summary>The cells the name points at; fails when it holds a constant or formula.</summary>
        public Range RefersToRange
        {
            get
            {
                int bang = RefersTo.LastIndexOf('!');
                if (bang < 0) throw Workbook.Fail(Name + " does not refer to a range");
                var sheet = (Worksheet)Parent.Sheets[RefersTo.Substring(1, bang - 1).Trim('\'').Replace("''", "'")];
                return RangeAddress.Parse(sheet, RefersTo.Substring(bang + 1));
            }
        }

        public void Delete() => owner.Items.Remove(this);
    }
}
