/*
 * Builds a Report from the metabase's report, report_entity, expression, container and connection
 * tables, passing the report id to each query as a parameter. GetReport reads the report row, then
 * either loads its sub-reports by calling itself for each listed id or builds its data connection
 * string. In both cases it adds the report's parameters in sequence order. Report and
 * ReportParameter only hold the values read.
 */
using System;
using System.Collections.Generic;
using q = Evdavia.NET.InternalObjects.MetabaseQuery;

namespace Evdavia.NET.Metadata
{
    /// <summary>A report definition read from the metabase: its parameters, sub-reports and data connection.</summary>
    public class Metadata
    {
        /// <summary>
        /// A consolidator value equal to this marks a union report, which gets sub-reports instead
        /// of a data connection.
        /// </summary>
        private const int UNION_REP = 3;
        private readonly string _conn;

        /// <summary>The tenant code is the session's; a report's connection details are the repository's own.</summary>
        public Metadata(string connectionString, string tenantCode)
        {
            _conn = connectionString;
        }

        public Report GetReport(int reportID)
        {
            List<object[]> rows = q.Rows(_conn, "SELECT [id], [name], [consolidator] FROM [report] WHERE [id] = ?", reportID);
            // An unknown id throws with the resource message rather than returning null. A union
            // report that lists a missing sub-report throws the same way from the nested call.
            if (rows.Count == 0) throw new Exception(Properties.Resources.REP_NOT_EXIST);

            Report rep = new Report();
            rep.ID = (int)q.Lng(rows[0][0]);
            rep.Name = q.Str(rows[0][1]);
            rep.IsUnionReport = q.Lng(rows[0][2]) == UNION_REP;
            if (rep.IsUnionReport)
            {
                // Sub-reports keep their sequence order, and each is a full GetReport call. A
                // sub-report that is itself a union report therefore loads its own sub-reports
                // recursively. A union report's DataConnectionString stays null.
                foreach (object[] r in q.Rows(_conn, "SELECT [entity_id] FROM [report_entity] WHERE [report_entity_type_id] = 9 AND [report_id] = ? ORDER BY [sequence_id]", reportID))
                    rep.SubReports.Add(GetReport((int)q.Lng(r[0])));
            }
            else
            {
                rep.DataConnectionString = DataConnectionString(reportID);
            }

            // The LEFT JOIN keeps a parameter whose entity has no expression row. Its data type
            // then reads as 0 and its lookup SQL as "", so HasLookup is false.
            foreach (object[] r in q.Rows(_conn,
                "SELECT [report_entity].[id], [report_entity].[name], [report_entity].[default_value], [expression].[data_type], " +
                "[expression].[lookup_sql], [expression].[is_date_lookup] FROM [report_entity] LEFT JOIN [expression] ON [report_entity].[entity_id] = [expression].[id] " +
                "WHERE [report_entity].[report_id] = ? AND [report_entity].[report_entity_type_id] = 4 ORDER BY [report_entity].[sequence_id]", reportID))
            {
                ReportParameter p = new ReportParameter();
                p.ID = q.Lng(r[0]);
                p.Name = q.Str(r[1]);
                // The default stays null for DBNull and is otherwise kept as the raw database
                // object, unconverted.
                p.DefaultValue = r[2] is DBNull ? null : r[2];
                p.FieldADODBDataType = q.Lng(r[3]);
                p.LookupSQL = q.Str(r[4]);
                p.HasLookup = p.LookupSQL.Length > 0;
                p.IsDateLookup = q.Bool(r[5]);
                rep.Parameters.Add(p);
            }
            return rep;
        }

        /// <summary>
        /// The connection string of the report's source container: its connection type's format with
        /// %SERVER%, %CAT%, %UID% and %PWD% filled from the connection; "" when the report has none.
        /// </summary>
        private string DataConnectionString(int reportID)
        {
            List<object[]> rows = q.Rows(_conn,
                "SELECT [connection_type].[format], [connection_info].[db_server], [connection_info].[db_catalog], [connection_info].[db_uid], [connection_info].[db_pswd] " +
                "FROM (([report_entity] INNER JOIN [container] ON [report_entity].[entity_id] = [container].[id]) " +
                "INNER JOIN [connection_info] ON [container].[connection_info_id] = [connection_info].[id]) " +
                "INNER JOIN [connection_type] ON [connection_info].[connection_type_id] = [connection_type].[id] " +
                "WHERE [report_entity].[report_entity_type_id] = 1 AND [report_entity].[report_id] = ?", reportID);
            // Only the first matching container row is used.
            if (rows.Count == 0) return "";
            // Example: the format "Server=%SERVER%;Database=%CAT%" with server S1 and catalog C1
            // gives "Server=S1;Database=C1". A NULL column replaces its token with "".
            return q.Str(rows[0][0]).Replace("%SERVER%", q.Str(rows[0][1])).Replace("%CAT%", q.Str(rows[0][2]))
                                    .Replace("%UID%", q.Str(rows[0][3])).Replace("%PWD%", q.Str(rows[0][4]));
        }
    }

    public class Report
    {
        public int ID { get; set; }
        public string Name { get; set; }
        public bool IsUnionReport { get; set; }
        public string DataConnectionString { get; set; }
        public List<Report> SubReports { get; } = new List<Report>();
        public List<ReportParameter> Parameters { get; } = new List<ReportParameter>();
    }

    public class ReportParameter
    {
        public long ID { get; set; }
        public string Name { get; set; }
        public long FieldADODBDataType { get; set; }
        public object DefaultValue { get; set; }
        public bool IsDateLookup { get; set; }
        public bool HasLookup { get; set; }
        public string LookupSQL { get; set; }
    }
}
