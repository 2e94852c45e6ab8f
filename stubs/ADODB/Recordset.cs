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

        /// <summary>Never moved before the first row here, so only an empty recordset is at BOF.</summary>
        public bool BOF => Rows.Count == 0;

        public int RecordCount => Rows.Count;

        // CursorLocation and Open's cursor and lock types are objects: the code also sets them
        // late-bound with plain numbers, which COM would have coerced to the enums.
        public object CursorLocation { get; set; } = CursorLocationEnum.adUseServer;

        public int CacheSize { get; set; } = 1;

        public object ActiveConnection { get; set; }
        public object CursorType { get; set; } = CursorTypeEnum.adOpenStatic;
        public object LockType { get; set; } = LockTypeEnum.adLockReadOnly;

        /// <summary>
        /// With a Connection (given, else the recordset's own) and SQL text or a Command (on its own
        /// connection, its parameters bound to its ? marks), runs the query there and holds its
        /// fields and rows; with neither, opens the fields appended so far as an empty recordset to
        /// add rows to.
        /// </summary>
        public void Open(object Source = null, object ActiveConnection = null, object CursorType = null, object LockType = null, int Options = -1)
        {
            Rows.Clear();
            Position = 0;
            if (!(ActiveConnection is Connection)) ActiveConnection = this.ActiveConnection;
            Parameters parameters = null;
            if (Source is Command cmd)
            {
                if (cmd.ActiveConnection is Connection) ActiveConnection = cmd.ActiveConnection;
                Source = cmd.CommandText;
                parameters = cmd.Parameters;
            }
            if (Source is string && ActiveConnection is Connection)
                ((Connection)ActiveConnection).Fill(this, (string)Source, parameters);
        }

        /// <summary>Adds an empty row and makes it the current one.</summary>
        public void AddNew(object FieldList, object Values)
        {
            Rows.Add(new object[Fields.Count]);
            Position = Rows.Count - 1;
            if (FieldList != null && FieldList != Type.Missing)
                Update(FieldList, Values);
        }

        /// <summary>Writes the values into the named fields of the current row.</summary>
        public void Update(object Fields, object Values)
        {
            if (Fields == null || Fields == Type.Missing)
                return;
            object[] names = Fields as object[] ?? new[] { Fields };
            object[] values = Values as object[] ?? new[] { Values };
            for (int i = 0; i < names.Length; i++)
                this.Fields[names[i]].Value = values[i];
        }

        public void MoveFirst()
        {
            if (Rows.Count == 0) throw new InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.");
            Position = 0;
        }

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

        /// <summary>A field by position or by name (names ignore case).</summary>
        public Field this[object Index]
        {
            get
            {
                if (Index is string)
                {
                    foreach (Field f in Items)
                        if (string.Equals(f.Name, (string)Index, StringComparison.OrdinalIgnoreCase)) return f;
                    throw new IndexOutOfRangeException("Item cannot be found in the collection corresponding to the requested name or ordinal.");
                }
                return Items[Convert.ToInt32(Index)];
            }
        }

        /// <summary>Adds a field; a name already there is refused as ADO refuses it.</summary>
        public void Append(string Name, DataTypeEnum Type, int DefinedSize, FieldAttributeEnum Attrib, object FieldValue)
        {
            foreach (Field f in Items)
                if (string.Equals(f.Name, Name, StringComparison.OrdinalIgnoreCase))
                    throw new InvalidOperationException("The field " + Name + " already exists.");
            Items.Add(new Field(Owner, Items.Count) { Name = Name, Type = Type, DefinedSize = DefinedSize, Attributes = (int)Attrib });
        }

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

        public string Name { get; internal set; }
        public DataTypeEnum Type { get; internal set; }
        public int DefinedSize { get; internal set; }
        public int Attributes { get; set; }
        public byte Precision { get; set; }
        public byte NumericScale { get; set; }

        public object Value
        {
            get
            {
                if (_rs.EOF) throw new InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.");
                return _rs.Rows[_rs.Position][_ordinal];
            }
            set
            {
                if (_rs.EOF) throw new InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.");
                _rs.Rows[_rs.Position][_ordinal] = value;
            }
        }
    }
}
