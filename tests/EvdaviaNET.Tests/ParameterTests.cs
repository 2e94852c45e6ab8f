/*
 * Builds metabase rows directly and checks Report.Parameters: their order, lookup and date flags,
 * defaults, and lookup rows read through the report's own connection. It also checks that a union
 * report takes its sub-report's parameters. The second test deletes single reports and a set of
 * union reports, checking the events raised and which containers, templates and ACL or schedule
 * rows remain.
 */
using System;
using System.IO;
using System.Linq;
using Evdavia.NET;
using Xunit;

namespace EvdaviaNET.Tests
{
    public class ParameterTests : SessionBase
    {
        [Fact]
        public void ParametersComeWithTheirLookupsAndAUnionTakesItsSubReports()
        {
            // The connection type fills %SERVER% and %CAT% from connection_info, pointing at this
            // same metabase, so the lookup SQL reads the tenant rows inserted here.
            Data.ExecTransaction("INSERT INTO folder (id, name) VALUES (1, 'Sales');" +
                "INSERT INTO tenant (id, code, name) VALUES (1, 'BETA', 'Beta'); INSERT INTO tenant (id, code, name) VALUES (2, 'ACME', 'Acme');" +
                "INSERT INTO connection_type (id, format) VALUES (1, 'Provider=Microsoft.Jet.OLEDB.4.0;Data Source=%SERVER%/%CAT%;');" +
                "INSERT INTO connection_info (id, connection_type_id, name, db_server, db_catalog) VALUES (1, 1, 'Local', '" + RepoPath + "', 'evdavia.svd');" +
                "INSERT INTO container (id, name, connection_info_id) VALUES (1, 'Items', 1);" +
                "INSERT INTO expression (id, container_id, name, data_type, lookup_sql) VALUES (1, 1, 'period', 3, 'SELECT code FROM tenant ORDER BY code');" +
                "INSERT INTO expression (id, container_id, name, data_type, is_date_lookup) VALUES (2, 1, 'date', 7, 1);" +
                "INSERT INTO report (id, name, folder_id, consolidator) VALUES (1, 'Margins', 1, 1);" +
                "INSERT INTO report (id, name, folder_id, consolidator) VALUES (2, 'Union', 1, 3);" +
                "INSERT INTO report_entity (report_id, report_entity_type_id, entity_id) VALUES (1, 1, 1);" +
                "INSERT INTO report_entity (report_id, report_entity_type_id, entity_id, name, sequence_id, default_value) VALUES (1, 4, 2, 'AsAt', 2, NULL);" +
                "INSERT INTO report_entity (report_id, report_entity_type_id, entity_id, name, sequence_id, default_value) VALUES (1, 4, 1, 'Period', 1, '2024');" +
                "INSERT INTO report_entity (report_id, report_entity_type_id, entity_id) VALUES (2, 9, 1);");
            Report[] reports = FolderNamed("Sales").Reports.Cast<Report>().ToArray();

            Parameter[] pars = reports[0].Parameters.Cast<Parameter>().ToArray();
            // Only entity type 4 rows are parameters, and they come in sequence_id order: Period
            // (1) before AsAt (2), though AsAt was inserted first.
            Assert.Equal(new[] { "Period", "AsAt" }, pars.Select(p => p.Name));
            Assert.True(pars[0].HasLookup);
            // Data type 3 comes from expression 1, the parameter's entity_id.
            Assert.Equal(3, pars[0].DataType);
            Assert.Equal("2024", pars[0].DefaultValue);
            Assert.Same(reports[0], pars[0].Report);
            // The lookup SQL orders by code, so ACME comes before BETA; each lookup row is an
            // object[] with the code first.
            Assert.Equal(new[] { "ACME", "BETA" }, pars[0].GetLookupData().Cast<object[]>().Select(r => r[0]));
            // Expression 2 has is_date_lookup = 1 and no lookup_sql, and its parameter's NULL
            // default reads back as null.
            Assert.True(pars[1].IsDateLookup);
            Assert.False(pars[1].HasLookup);
            Assert.Null(pars[1].DefaultValue);

            // Report 2 (consolidator 3) has a type 9 entity pointing at report 1 and shows report
            // 1's parameters.
            Assert.Equal(new[] { "Period", "AsAt" }, reports[1].Parameters.Cast<Parameter>().Select(p => p.Name));

            // Report id 99 has no row, so reading Parameters throws.
            Report missing = new Report { ID = "99", Parent = FolderNamed("Sales") };
            Assert.Equal("Error: Report does not exist in the metadata", Assert.Throws<Exception>(() => missing.Parameters).Message);
        }

        [Fact]
        public void DeletingAReportKeepsWhatOtherReportsStillUse()
        {
            string templates = Path.Combine(RepoPath, "Templates");
            Directory.CreateDirectory(templates);
            File.WriteAllText(Path.Combine(templates, "out.xlsx"), "");
            File.WriteAllText(Path.Combine(templates, "shared.xlsx"), "");
            // Report 1 alone uses container 1, out.xlsx and the ACL, ACE and schedule rows.
            // Reports 2 and 3 share container 2 and shared.xlsx, named in different case. Unions 4
            // and 6 both include report 3, and union 4 also includes report 5.
            Data.ExecTransaction("INSERT INTO container (id, name) VALUES (1, 'Own'); INSERT INTO container (id, name) VALUES (2, 'Common');" +
                "INSERT INTO expression (id, container_id) VALUES (1, 1);" +
                "INSERT INTO report (id, name, output_template) VALUES (1, 'A', 'out.xlsx');" +
                "INSERT INTO report (id, name, output_template) VALUES (2, 'B', 'shared.xlsx');" +
                "INSERT INTO report (id, name, output_template) VALUES (3, 'C', 'SHARED.XLSX');" +
                "INSERT INTO report_entity (report_id, report_entity_type_id, entity_id) VALUES (1, 1, 1);" +
                "INSERT INTO report_entity (report_id, report_entity_type_id, entity_id) VALUES (2, 1, 2);" +
                "INSERT INTO report_entity (report_id, report_entity_type_id, entity_id) VALUES (3, 1, 2);" +
                "INSERT INTO acl (id, object_type_id, object_id) VALUES (1, 6, 1); INSERT INTO ace (acl_id) VALUES (1);" +
                "INSERT INTO simple_schedule (report_id) VALUES (1);" +
                "INSERT INTO report (id, name, consolidator, system_code, report_type, revision) VALUES (4, 'U', 3, 'GL', 'R', 2);" +
                "INSERT INTO report (id, name, consolidator, system_code, report_type, revision) VALUES (6, 'V', 3, 'GL', 'R', 1);" +
                "INSERT INTO report (id, name) VALUES (5, 'Sub');" +
                "INSERT INTO report_entity (report_id, report_entity_type_id, entity_id) VALUES (5, 1, 2);" +
                "INSERT INTO report_entity (report_id, report_entity_type_id, entity_id) VALUES (4, 9, 5);" +
                "INSERT INTO report_entity (report_id, report_entity_type_id, entity_id) VALUES (4, 9, 3);" +
                "INSERT INTO report_entity (report_id, report_entity_type_id, entity_id) VALUES (6, 9, 3);");
            var events = new System.Collections.Generic.List<string>();
            Repository repo = Repo;
            repo.ReportDeleted += (id, name) => events.Add("report " + id + " " + name);
            repo.ContainerDeleted += (id, name) => events.Add("container of " + id + " " + name);
            repo.ReportTemplateDeleted += file => events.Add("template " + Path.GetFileName(file.Replace('\\', '/')));

            // Nothing else uses container 1 or out.xlsx, so report 1's container, template, ACL,
            // ACE and schedule rows all go; its events come as container, then template, then
            // report.
            repo.DeleteReport(1, true, false);
            // Report 3 still uses container 2 and SHARED.XLSX, so deleting report 2 raises only
            // the report event and keeps both.
            repo.DeleteReport(2, true);
            // Id 42 does not exist and adds no event.
            repo.DeleteReport(42);
            // Removes union U (revision 2) and its sub-report Sub, raising the event for Sub
            // first. It keeps C, which union V still includes, and V itself, whose revision is 1.
            repo.DeleteReports("GL", "R", 2);

            Assert.Equal(new[] { "container of 1 Own", "template out.xlsx", "report 1 A", "report 2 B", "report 5 Sub", "report 4 U" }, events);
            Assert.Equal(new[] { "C", "V" }, Names(repo.Reports));
            // The one container left is container 2, still used by C.
            Assert.Equal(1, Count("container"));
            Assert.Equal(0, Count("expression") + Count("acl") + Count("ace") + Count("simple_schedule"));
            Assert.Equal(new[] { "shared.xlsx" }, Directory.GetFiles(templates).Select(Path.GetFileName));
        }
    }
}
