using System;
using System.Collections.Generic;
using System.Data;

namespace FENVELIN
{
    /// <summary>ALDATA.CData with the schema listing that the worker database needs.</summary>
    public class CData : ALDATA.CData
    {
        public CData(string connStr) : base(connStr) { }

        /// <summary>The names of the database's own tables, without views and system tables.</summary>
        public string[] GetSchema_Tables()
        {
            var names = new List<string>();
            foreach (DataRow row in GetTables().Rows)
            {
                string type = Convert.ToString(row["TABLE_TYPE"]);
                if (type == "TABLE" || type == "BASE TABLE") names.Add(Convert.ToString(row["TABLE_NAME"]));
            }
            return names.ToArray();
        }
    }
}
