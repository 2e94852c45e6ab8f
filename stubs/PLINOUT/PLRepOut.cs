// Stand-in for PLINOUT.PLRepOut, the product's COM server that reads and imports report export
// files (.al_). Only what 002 calls: the header of an export file and the import of its report into
// the repository metabase. The export file is read as its header: "Key=Value" lines, the keys as
// named in HeaderKeys; no compressed payload (templates, print definitions) is read or written.
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.IO;
using System.Runtime.InteropServices;
using ALDATA;

namespace PLINOUT
{
    [ComVisible(true)]
    [ProgId("PLINOUT.PLRepOut")]
    public class PLRepOut
    {
        /// <summary>The header fields in the order GetReportImportFileDetails returns them.</summary>
        public static readonly string[] HeaderKeys =
        {
            "ReportName", "Revision", "SourceContainer", "Company", "CreationDate", "TemplateName", "TemplateSize", "Checksum",
            "OriginalConnection", "OriginalConnectionType", "ExportLibVersion", "SystemType", "ReportType", "TargetConnection", "TargetFolder"
        };

        /// <summary>The repository metabase that ImportReport writes to.</summary>
        public string ConnectionString { get; set; }

        public bool SuppressProgressWindow { get; set; }

        /// <summary>The 15 header fields of the export file ("" where the file has none).</summary>
        public object[] GetReportImportFileDetails(string ImportFile, string ExpandPath)
        {
            Dictionary<string, string> header = ReadHeader(ImportFile);
            object[] result = new object[HeaderKeys.Length];
            for (int i = 0; i < HeaderKeys.Length; i++)
            {
                string v;
                result[i] = header.TryGetValue(HeaderKeys[i], out v) ? v : "";
            }
            return result;
        }

        /// <summary>
        /// Adds the file's report to the metabase: its source container on the given connection, and
        /// the report in the named folder (made when missing; the file's TargetFolder when none is named).
        /// </summary>
        public void ImportReport(long ConnectionID, string ExtractionPath, string NewTemplateName, string OverrideTemplateName, string ImportFile,
                                 string FolderName, bool NeedMetaData, string ExpandPath, int AlcDrillTemplateType, string RootPrintDefinitionName,
                                 bool CreatePrintDefinition)
        {
            Dictionary<string, string> header = ReadHeader(ImportFile);
            Func<string, string> h = k => header.ContainsKey(k) ? header[k] : "";
            string folder = string.IsNullOrEmpty(FolderName) ? h("TargetFolder") : FolderName;
            string template = NewTemplateName.Length > 0 ? NewTemplateName : (OverrideTemplateName.Length > 0 ? OverrideTemplateName : h("TemplateName"));
            int revision;
            int.TryParse(h("Revision"), out revision);

            CData data = new CData(ConnectionString);
            try
            {
                data.Connection.Open();
                object folderId = Scalar(data, "SELECT [id] FROM [folder] WHERE [name] = ?", folder);
                if (folderId == null)
                {
                    Scalar(data, "INSERT INTO [folder] ([name]) VALUES (?)", folder);
                    folderId = Scalar(data, "SELECT @@IDENTITY");
                }
                Scalar(data, "INSERT INTO [container] ([name], [connection_info_id]) VALUES (?, ?)", h("SourceContainer"), ConnectionID);
                object containerId = Scalar(data, "SELECT @@IDENTITY");
                Scalar(data, "INSERT INTO [report] ([name], [revision], [system_code], [report_type], [output_template], [folder_id]) VALUES (?, ?, ?, ?, ?, ?)",
                       h("ReportName"), revision, h("SystemType"), h("ReportType"), template, folderId);
                object reportId = Scalar(data, "SELECT @@IDENTITY");
                Scalar(data, "INSERT INTO [report_entity] ([report_id], [report_entity_type_id], [entity_id], [name]) VALUES (?, 1, ?, ?)",
                       reportId, containerId, h("SourceContainer"));
            }
            finally
            {
                data.DisConnect();
            }
        }

        private static object Scalar(CData data, string sql, params object[] values)
        {
            using (DbCommand cmd = data.Connection.CreateCommand())
            {
                cmd.CommandText = sql;
                foreach (object v in values)
                {
                    DbParameter p = cmd.CreateParameter();
                    p.Value = v;
                    cmd.Parameters.Add(p);
                }
                return cmd.ExecuteScalar();
            }
        }

        private static Dictionary<string, string> ReadHeader(string file)
        {
            if (!File.Exists(file)) throw new FileNotFoundException("The import file " + file + " does not exist.", file);
            Dictionary<string, string> header = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (string line in File.ReadAllLines(file))
            {
                int eq = line.IndexOf('=');
                if (eq > 0) header[line.Substring(0, eq).Trim()] = line.Substring(eq + 1).Trim();
            }
            return header;
        }
    }
}
