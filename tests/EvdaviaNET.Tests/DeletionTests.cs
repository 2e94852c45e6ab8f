/*
 * Checks that Repo.DeleteReport works on the metabase of whatever repository
 * TestLicensor.RepositoryPath names at the moment of the call. Two metabases hold the same rows,
 * and each loses only the report deleted while it was current, along with that report's
 * tenant_access row.
 */
using System;
using System.IO;
using ALDATA;
using Xunit;

namespace EvdaviaNET.Tests
{
    public class DeletionTests : SessionBase
    {
        /// <summary>
        /// Reports 1 and 2 each get a tenant_access row for tenant 5 with object type 6, and
        /// object_id equal to the report id.
        /// </summary>
        const string Reports = "INSERT INTO report (id, name) VALUES (1, 'One'); INSERT INTO report (id, name) VALUES (2, 'Two');" +
            "INSERT INTO tenant_access (tenant_id, object_id, object_type_id) VALUES (5, 1, 6); INSERT INTO tenant_access (tenant_id, object_id, object_type_id) VALUES (5, 2, 6);";

        [Fact]
        public void EachRepositoryDeletesItsOwnReportAndItsTenantAccess()
        {
            Data.ExecTransaction(Reports);
            string other = RepoPath + "_b";
            Directory.CreateDirectory(other);
            File.WriteAllBytes(Path.Combine(other, "evdavia.svd"), new byte[0]);
            CData dataB = new CData("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + Path.Combine(other, "evdavia.svd") + ";");
            try
            {
                // The second metabase is built and filled with the same rows in a single
                // transaction.
                dataB.ExecTransaction(File.ReadAllText(Path.Combine(BinPath, "Metabase.sql")) + Reports);

                Repo.DeleteReport(1);
                TestLicensor.RepositoryPath = other;
                Repo.DeleteReport(2);

                Assert.Equal("Two", Data.ExecuteScalar("SELECT name FROM report"));
                Assert.Equal(2, Convert.ToInt32(Data.ExecuteScalar("SELECT object_id FROM tenant_access")));
                Assert.Equal("One", dataB.ExecuteScalar("SELECT name FROM report"));
                Assert.Equal(1, Convert.ToInt32(dataB.ExecuteScalar("SELECT object_id FROM tenant_access")));
            }
            finally
            {
                dataB.DisConnect();
                // The IOException is swallowed so a file still held open does not fail the test
                // during cleanup.
                try { Directory.Delete(other, true); } catch (IOException) { }
            }
        }
    }
}
