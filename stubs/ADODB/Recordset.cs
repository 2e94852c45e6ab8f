// Stands in for ADODB (ActiveX Data Objects, COM): a Recordset over rows held in memory.
using System;
using System.Collections;
using System.Collections.Generic;

namespace ADODB
{
    public class Recordset
    {
        internal readonly List<object[]> Rows = new List<object[]>();
        internal int Position;

        public Recordset()
        {
            Fields = new Fields(this);
        }

        public Fields Fields { get; }

        public bool EOF => Position >= Rows.Count;

        public void MoveNext()
        {
            if (EOF) throw new InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.");
            Position++;
        }
    }

    public class Fields : IEnumerable
    {
        internal readonly List<Field> Items = new List<Field>();
        internal readonly Recordset Owner;

        internal Fields(Recordset owner)
        {
            Owner = owner;
        }

        public int Count => Items.Count;

        public IEnumerator GetEnumerator() => Items.GetEnumerator();
    }

    public class Field
    {
        private readonly Recordset _rs;
        private readonly int _ordinal;

        internal Field(Recordset rs, int ordinal)
        {
            _rs = rs;
            _ordinal = ordinal;
        }

        public object Value
        {
            get
            {
                if (_rs.EOF) throw new InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.");
                return _rs.Rows[_rs.Position][_ordinal];
            }
        }
    }
}
