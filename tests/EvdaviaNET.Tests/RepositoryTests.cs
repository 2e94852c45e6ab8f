/*
 * SessionBase gives each test instance its own temp folder with an empty data file, runs the
 * schema script on it through Data, and opens an Application on the bin folder. Tests then insert
 * rows with Data and check what Repo and its folders, reports, users, tenants and connections
 * report back. xUnit builds a new instance for each test, so each test gets a fresh folder and
 * schema. TestLicensor.RepositoryPath is static, so it always names the folder of the session
 * built most recently. Dispose disconnects before it deletes the folder.
 */
using System;
using System.IO;
using System.Linq;
using ALDATA;
using Evdavia.NET;
using Evdavia.NET.Interfaces;
using Evdavia.NET.Types;
using Xunit;

namespace EvdaviaNET.Tests
{
    /// <summary>
    /// A session on a new metabase (made from the script) in a folder of its own, named by the test
    /// licensor that the SDK loads through LOAD.INI in the core path (the test's bin folder).
    /// </summary>
    public abstract class SessionBase : IDisposable
    {
        /// <summary>
        /// The folder of the test assembly: LOAD.INI is written here, Metabase.sql is read from
        /// here, and App.CorePath points here.
        /// </summary>
        protected static readonly string BinPath = Path.GetDirectoryName(typeof(TestLicensor).Assembly.Location);
        /// <summary>
        /// A new GUID in "N" form (32 hex digits, no dashes) gives each instance a folder of its
        /// own under the temp path.
        /// </summary>
        protected readonly string RepoPath = Path.Combine(Path.GetTempPath(), "evnet_" + Guid.NewGuid().ToString("N"));
        protected readonly CData Data;
        protected readonly Application App;

        protected SessionBase()
        {
            Directory.CreateDirectory(RepoPath);
            // The shared bin folder gets this file again on each construction; it names this test
            // assembly and TestLicensor as the loader, with CRLF line ends.
            File.WriteAllText(Path.Combine(BinPath, "LOAD.INI"), "[Main]\r\nLoader=EvdaviaNET.Tests.dll\r\nLoaderClass=EvdaviaNET.Tests.TestLicensor\r\n");
            // Set before the Application below is created, so the licensor's Path already names
            // this session's folder.
            TestLicensor.RepositoryPath = RepoPath;
            File.WriteAllBytes(Path.Combine(RepoPath, "evdavia.svd"), new byte[0]);
            // The Jet OLE DB 4.0 provider opens the .svd file in this session's folder.
            Data = new CData("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + Path.Combine(RepoPath, "evdavia.svd") + ";");
            // The whole schema script runs in one ExecTransaction call, so every test starts on
            // the same empty tables.
            Data.ExecTransaction(File.ReadAllText(Path.Combine(BinPath, "Metabase.sql")));
            App = new Application();
            App.CorePath = BinPath;
        }

        /// <summary>
        /// Each access reads App.Repositories again and takes index 0; the tests expect exactly one
        /// repository.
        /// </summary>
        protected Repository Repo { get { return (Repository)App.Repositories[0]; } }

        /// <summary>
        /// Single throws when no folder, or more than one, has that name.
        /// </summary>
        protected Folder FolderNamed(string name) { return Repo.Folders.Cast<Folder>().Single(f => f.Name == name); }

        /// <summary>
        /// Keeps the collection's own order, so the assertions also check how the SDK sorts its
        /// lists.
        /// </summary>
        protected static string[] Names(System.Collections.IEnumerable objects) { return objects.Cast<IEvdaviaObject>().Select(o => o.Name).ToArray(); }

        /// <summary>
        /// COUNT(*) comes back as an object; Convert.ToInt32 accepts whichever numeric type the
        /// provider returns.
        /// </summary>
        protected int Count(string table) { return Convert.ToInt32(Data.ExecuteScalar("SELECT COUNT(*) FROM " + table)); }

        public void Dispose()
        {
            // The connection is closed first so the data file is no longer open when the folder is
            // deleted.
            Data.DisConnect();
            // Only IOException is swallowed: the folder then stays behind and the test still
            // passes; other exceptions still propagate.
            try { Directory.Delete(RepoPath, true); } catch (IOException) { }
        }
    }

    public class RepositoryTests : SessionBase
    {
        [Fact]
        public void BrowsesFoldersAndReportsByKind()
        {
            // Folder 'Empty' gets no reports; Draft is unpublished, Load is flagged ETL and Cube
            // is flagged cube.
            Data.ExecTransaction("INSERT INTO folder (id, name) VALUES (1, 'Sales'); INSERT INTO folder (id, name) VALUES (2, 'Stock'); INSERT INTO folder (id, name) VALUES (3, 'Empty');" +
                "INSERT INTO report (id, name, folder_id, published, description, system_code, report_type, revision) VALUES (1, 'Margins', 1, 1, 'By item', 'GL', 'R', 2);" +
                "INSERT INTO report (id, name, folder_id) VALUES (2, 'Draft', 1);" +
                "INSERT INTO report (id, name, folder_id, published, is_etl) VALUES (3, 'Load', 2, 1, 1);" +
                "INSERT INTO report (id, name, folder_id, published, is_cube) VALUES (4, 'Cube', 2, 1, 1);");

            Assert.Single(App.Repositories);
            Assert.Same(App, Repo.Application);
            // Folders sort by name, not by id: ids 1, 2, 3 are Sales, Stock, Empty, but the list
            // reads Empty, Sales, Stock.
            Assert.Equal(new[] { "Empty", "Sales", "Stock" }, Names(Repo.Folders));
            Assert.Equal(new[] { "Draft", "Margins" }, Names(FolderNamed("Sales").Reports));
            Assert.Equal(new[] { "Margins" }, Names(FolderNamed("Sales").PublishedReports));
            // In Stock the published cube is listed among the published reports, while the
            // published ETL is not.
            Assert.Equal(new[] { "Cube" }, Names(FolderNamed("Stock").PublishedReports));
            Assert.Equal(new[] { "Load" }, Names(FolderNamed("Stock").PublishedETLs));
            Assert.Equal(new[] { "Cube" }, Names(Repo.CubeReports));
            // Repo.Reports spans every folder and every kind, published or not, sorted by name.
            Assert.Equal(new[] { "Cube", "Draft", "Load", "Margins" }, Names(Repo.Reports));
            Assert.Equal(new[] { "Load" }, Names(Repo.ETLs));

            // Only Margins has system code GL and type R, so Single succeeds.
            Report margins = (Report)Repo.ReportsByType("GL", "R").Single();
            Assert.Equal("1", margins.ID);
            Assert.Equal("By item", margins.Description);
            Assert.Equal(2, margins.Revision);
            // A report reached through ReportsByType has no Folder, while one taken from a
            // folder's list carries that folder.
            Assert.Null(margins.Folder);
            Assert.Equal("Sales", ((Report)FolderNamed("Sales").PublishedReports[0]).Folder.Name);
            Assert.Same(App, ((Report)FolderNamed("Sales").PublishedReports[0]).Application);
        }

        [Fact]
        public void SessionVariablesAreOnePerNameAndANewApplicationClearsTheSession()
        {
            App.AddSessionVariable("COMPANY", "1");
            // The second call with true replaces the value, so the name still maps to one
            // variable.
            App.AddSessionVariable("COMPANY", "2", true);
            Assert.Equal("2", App.SessionVariables["COMPANY"].Value);
            Repo.TenantCode = "ACME";

            // Merely constructing another Application clears the session seen through App:
            // SessionVariables becomes null and TenantCode becomes "".
            new Application();
            Assert.Null(App.SessionVariables);
            Assert.Equal("", Repo.TenantCode);
        }

        [Fact]
        public void SecurityAndUsersComeFromTheMetabase()
        {
            Assert.False(Repo.IsSecurityOn());
            // A master row with security_on = 1 turns security on; tenant_id 0 marks a user with
            // no tenant, who matches the empty tenant code.
            Data.ExecTransaction("INSERT INTO master (security_on) VALUES (1);" +
                "INSERT INTO tenant (id, code, name) VALUES (1, 'ACME', 'Acme');" +
                "INSERT INTO sec_user (name, role_name, password, tenant_id) VALUES ('ann', 'Users', 'pw', 0);" +
                "INSERT INTO sec_user (name, role_name, password, tenant_id) VALUES ('bob', 'Users', 'secret', 1);");
            Assert.True(Repo.IsSecurityOn());

            string msg = null;
            // On success the message is set to "", not left null.
            Assert.True(Repo.CheckUserExists("", "ann", "pw", ref msg));
            Assert.Equal("", msg);
            Assert.True(Repo.CheckUserExists("ACME", "bob", "secret", ref msg));
            Assert.False(Repo.CheckUserExists("", "ann", "x", ref msg));
            Assert.Equal("The password of the user [ann] is not correct.", msg);
            // That user exists only under tenant 0, so under ACME it is reported as missing rather
            // than as a wrong password.
            Assert.False(Repo.CheckUserExists("ACME", "ann", "pw", ref msg));
            Assert.Equal("The user [ann] does not exist.", msg);
            // An unknown tenant is reported even though user and password would match under tenant
            // 1.
            Assert.False(Repo.CheckUserExists("NONE", "bob", "secret", ref msg));
            Assert.Equal("The tenant [NONE] does not exist.", msg);

            Repo.Logon("ann", "pw");
            Assert.Equal("ann", Repo.User);
        }

        [Fact]
        public void TenantsAndConnectionsAreListed()
        {
            // Only tenant 2 gets a cached connection row, and only connection 1 is flagged
            // automatic.
            Data.ExecTransaction("INSERT INTO tenant (id, code, name) VALUES (1, 'ACME', 'Acme'); INSERT INTO tenant (id, code, name) VALUES (2, 'BETA', 'Beta');" +
                "INSERT INTO tenant_conn_cache (tenant_id, conn_type_id, db_server, db_catalog) VALUES (2, 5, 'srv', 'beta_db');" +
                "INSERT INTO connection_info (id, connection_type_id, name, db_server, is_auto) VALUES (1, 5, 'Local', 'srv', 1);" +
                "INSERT INTO connection_info (id, connection_type_id, name) VALUES (2, 5, 'Other');");
            Repo.TenantCode = "ACME";

            Tenant[] tenants = Repo.Tenants.Cast<Tenant>().ToArray();
            Assert.Equal(new[] { "ACME", "BETA" }, tenants.Select(t => t.Code));
            // A tenant with no cache row has a null DBConnection.
            Assert.Null(tenants[0].DBConnection);
            TenantDBConnection conn = (TenantDBConnection)tenants[1].DBConnection;
            Assert.Equal("beta_db", conn.DBCatalog);
            Assert.Equal((eConnectionTypes)5, conn.DBConnType);
            // Changing a Tenant object's Code leaves Repo.TenantCode as it was.
            tenants[1].Code = "B2";
            Assert.Equal("ACME", Repo.TenantCode);

            Assert.Equal(new[] { "Local", "Other" }, Names(Repo.Connections()));
            Connection local = (Connection)Repo.Connections("Local").Single();
            Assert.True(local.IsAutoConnection);
            Assert.Equal("srv", local.Server);
            // Both connections have type 5 and only "Other" comes back, so the integer picks out
            // connection 2 rather than matching the type.
            Assert.Equal(new[] { "Other" }, Names(Repo.Connections(2)));
        }
    }
}
