/*
 * Maps one table row to an object of a derived class. The derived constructor's mapping calls
 * record field and property pairs, and every SQL statement and every read is built from that list
 * with the key field first. GetByID and GetListOf run a SELECT and copy each row into properties
 * through reflection. Save writes the properties back, and chooses INSERT or UPDATE by whether the
 * object was loaded or saved before. Values always travel as command parameters, and AddParameter
 * picks their marks: named marks for SQL Server commands and positional ones for other providers.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data.Common;
using System.Data.SqlClient;
using System.Reflection;

namespace ALDATA
{
    /// <summary>
    /// A row of one table held as an object: each mapped field is read into and saved from a
    /// property of the derived class, found by name.
    /// </summary>
    public abstract class CDataEntity
    {
        private readonly string _tableName;
        private readonly string _keyField;
        private readonly string _keyProperty;
        private readonly bool _autoNumberKey;
        private readonly CData _data;
        /// <summary>
        /// The order of entries fixes the column order in SELECT, INSERT and UPDATE, and Load
        /// relies on that order: column i+1 of a row is map i.
        /// </summary>
        private readonly List<Map> _maps = new List<Map>();
        /// <summary>
        /// False for a new object. Load and a completed Save set it, nothing clears it, and Save
        /// reads it to choose between UPDATE and INSERT.
        /// </summary>
        private bool _stored;

        private class Map
        {
            public string Field, Property;
            public CData.SQLFormatEnum Format;
        }

        /// <param name="autoNumberKey">True where the database numbers the key field of new rows.</param>
        protected CDataEntity(string tableName, string keyField, string keyProperty, string connectionString, bool autoNumberKey)
        {
            _tableName = tableName;
            _keyField = keyField;
            _keyProperty = keyProperty;
            _autoNumberKey = autoNumberKey;
            _data = new CData(connectionString);
            // These calls run inside the base constructor, before the derived constructor body, so
            // mappings can rely on the derived class's field initializers but not on anything that
            // body sets.
            SetFieldPropertyMappings();
            SetForeignObjectExposers();
            SetChildObjectExposers();
        }

        public int ID { get; set; }

        public object MasterRelation { get; protected set; }

        protected abstract void SetFieldPropertyMappings();
        protected virtual void SetForeignObjectExposers() { }
        protected virtual void SetChildObjectExposers() { }
        public abstract object GetNewInstance();
        public virtual void AddChild(object obj) { }

        public virtual object SetMasterRelationShip(object masterRelation)
        {
            MasterRelation = masterRelation;
            return null;
        }

        protected void AddFieldPropertyMap(string fieldName, string propertyName, CData.SQLFormatEnum format)
        {
            _maps.Add(new Map { Field = fieldName, Property = propertyName, Format = format });
        }

        public CDataEntityFilter GetNewFilter()
        {
            return new CDataEntityFilter(this);
        }

        /// <summary>The table field behind a property name (the key or a mapped property).</summary>
        internal string FieldOf(string propertyName)
        {
            // The key property is checked first, so a mapped property with the same name never
            // wins; both comparisons ignore case.
            if (string.Equals(propertyName, _keyProperty, StringComparison.OrdinalIgnoreCase)) return _keyField;
            foreach (Map m in _maps)
                if (string.Equals(m.Property, propertyName, StringComparison.OrdinalIgnoreCase)) return m.Field;
            // A name that matches neither the key nor a map throws here, which surfaces while a
            // filter's ToWhere builds its text.
            throw new ArgumentException("No field is mapped to property " + propertyName + " of " + GetType().Name);
        }

        /// <summary>Every row that the filter matches, each as a new instance.</summary>
        public ArrayList GetListOf(CDataEntityFilter filter)
        {
            // Created with empty text because the filter adds its parameters to this command
            // before the full text is known.
            DbCommand cmd = _data.NewCommand("");
            cmd.CommandText = SelectSql() + filter.ToWhere(cmd);
            var list = new ArrayList();
            // An empty result gives an empty list, and a filter with no expressions adds no WHERE,
            // so every row comes back.
            foreach (object[] row in _data.GetDataArrayList(cmd))
            {
                // GetNewInstance must return a CDataEntity, or this cast throws
                // InvalidCastException.
                var obj = (CDataEntity)GetNewInstance();
                obj.Load(row);
                list.Add(obj);
            }
            return list;
        }

        /// <summary>Loads the row with this key; false where there is none.</summary>
        public bool GetByID(object id)
        {
            DbCommand cmd = _data.NewCommand("");
            cmd.CommandText = SelectSql() + " WHERE " + Name(_keyField) + " = " + AddParameter(cmd, id);
            ArrayList rows = _data.GetDataArrayList(cmd);
            // Only the first row is used. With no row, the properties and _stored are left as they
            // were.
            if (rows.Count == 0) return false;
            Load((object[])rows[0]);
            return true;
        }

        /// <summary>Inserts a new row or updates the one this object was read from.</summary>
        public void Save()
        {
            DbCommand cmd = _data.NewCommand("");
            var fields = new List<string>();
            var marks = new List<string>();
            // A new row with a caller-supplied key puts the key first in both lists; an
            // auto-numbered key is left for the database to fill.
            if (!_stored && !_autoNumberKey)
            {
                fields.Add(Name(_keyField));
                marks.Add(AddParameter(cmd, KeyValue));
            }
            foreach (Map m in _maps)
            {
                fields.Add(Name(m.Field));
                marks.Add(AddParameter(cmd, ValueOf(m)));
            }
            if (_stored)
            {
                var sets = new List<string>();
                for (int i = 0; i < fields.Count; i++) sets.Add(fields[i] + " = " + marks[i]);
                // Fields and marks were paired by index, and the key parameter is added last to
                // match its place at the end of the text. With two maps on SQL Server this gives
                // SET [A] = @p1, [B] = @p2 WHERE [Id] = @p3.
                cmd.CommandText = "UPDATE " + Name(_tableName) + " SET " + string.Join(", ", sets) + " WHERE " + Name(_keyField) + " = " + AddParameter(cmd, KeyValue);
            }
            else
                cmd.CommandText = "INSERT INTO " + Name(_tableName) + " (" + string.Join(", ", fields) + ") VALUES (" + string.Join(", ", marks) + ")";

            // One open connection, so that @@IDENTITY gives the number of this insert.
            DbConnection conn = _data.Connection;
            // The try/finally closes the connection again even when the statement throws.
            conn.Open();
            try
            {
                using (cmd) cmd.ExecuteNonQuery();
                // Only a first insert into an auto-numbered table reads the new key back. The
                // number is converted to int, and SetProperty then changes it to the key
                // property's type if that differs.
                if (!_stored && _autoNumberKey)
                    using (DbCommand idCmd = _data.NewCommand("SELECT @@IDENTITY"))
                        KeyValue = Convert.ToInt32(idCmd.ExecuteScalar());
            }
            finally
            {
                conn.Close();
            }
            // Reached only when nothing threw, so a failed first save leaves the object treated as
            // new, and the next Save tries an INSERT again.
            _stored = true;
        }

        private string SelectSql()
        {
            var fields = new List<string> { Name(_keyField) };
            foreach (Map m in _maps) fields.Add(Name(m.Field));
            return "SELECT " + string.Join(", ", fields) + " FROM " + Name(_tableName);
        }

        private void Load(object[] row)
        {
            // Column 0 is always the key, as SelectSql lists it first.
            KeyValue = row[0];
            for (int i = 0; i < _maps.Count; i++) SetProperty(_maps[i].Property, row[i + 1]);
            _stored = true;
        }

        private object KeyValue
        {
            // Both accessors find the property by name each time. Where no public instance
            // property has that name, Property gives null and this call throws
            // NullReferenceException.
            get { return Property(_keyProperty).GetValue(this, null); }
            set { SetProperty(_keyProperty, value); }
        }

        private object ValueOf(Map m)
        {
            object v = Property(m.Property).GetValue(this, null);
            if (v == null) return DBNull.Value;
            // Text-format maps send the value in its string form, so an int 42 goes as "42". Other
            // formats send the property's value as it is.
            return m.Format == CData.SQLFormatEnum.text ? Convert.ToString(v) : v;
        }

        private void SetProperty(string name, object value)
        {
            PropertyInfo p = Property(name);
            if (value is DBNull) value = null;
            // A value of another type goes through Convert.ChangeType, so a decimal 3 from a
            // column becomes the int 3 for an int property. A value that cannot convert throws
            // there, and properties typed object take the value unchanged.
            if (value != null && p.PropertyType != typeof(object) && !p.PropertyType.IsInstanceOfType(value))
                value = Convert.ChangeType(value, p.PropertyType);
            p.SetValue(this, value, null);
        }

        private PropertyInfo Property(string name)
        {
            // Matching ignores case and looks only at public instance properties.
            return GetType().GetProperty(name, BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase);
        }

        private static string Name(string name)
        {
            // Order Date becomes [Order Date], so names with spaces work in the SQL.
            return "[" + name + "]";
        }

        /// <summary>Adds a parameter and gives the mark that stands for it in the SQL.</summary>
        internal static string AddParameter(DbCommand cmd, object value)
        {
            DbParameter p = cmd.CreateParameter();
            p.Value = value ?? DBNull.Value;
            cmd.Parameters.Add(p);
            // Other providers get positional ? marks, so parameters must be added in the same
            // order as their marks appear in the text, as every caller here does.
            if (!(cmd is SqlCommand)) return "?";
            // Numbered from the count after adding, so a command's first parameter is @p1 and the
            // next @p2.
            p.ParameterName = "@p" + cmd.Parameters.Count;
            return p.ParameterName;
        }
    }
}
