/*
 * Reads repository objects from the metabase whose connection string
 * Connectivity.SVDConnectionString gives for the caller. Each result row becomes an object whose
 * Parent is the caller or the repository. Filtering methods start from WHERE 1 = 1 and append one
 * AND clause per active filter, pushing its value into a list so that the ? marks and the
 * parameters stay in the same order. Authentication checks the tenant, then the user, then the
 * password, and stops at the first failure with a message.
 */
using System.Collections.Generic;
using Evdavia.NET.Interfaces;
using Evdavia.NET.Types;
using Evdavia.NET.InternalConnectivity;
using q = Evdavia.NET.InternalObjects.MetabaseQuery;

namespace Evdavia.NET.InternalObjects
{
    /// <summary>Reads the repository's objects (reports, tenants, connections, users) from its metabase.</summary>
    internal static class ObjectDataInterface
    {
        public static bool GetIsSecurityOn(IEvdaviaObject caller)
        {
            // An empty master table reads as security off.
            List<object[]> rows = q.Rows(Connectivity.SVDConnectionString(caller), "SELECT [security_on] FROM [master]");
            return rows.Count > 0 && q.Bool(rows[0][0]);
        }

        /// <summary>True when the user of the tenant ("": no tenant) exists and the password is his; else the reason in ReturnMessage.</summary>
        public static bool IsUserAuthenticated(IEvdaviaObject caller, string TenantCode, string Username, string Password, ref string ReturnMessage)
        {
            string conn = Connectivity.SVDConnectionString(caller);
            // A user without a tenant is looked up among rows with tenant_id 0, so an empty or
            // null TenantCode searches there.
            long tenantId = 0;
            if (!string.IsNullOrEmpty(TenantCode))
            {
                List<object[]> tenants = q.Rows(conn, "SELECT [id] FROM [tenant] WHERE [code] = ?", TenantCode);
                if (tenants.Count == 0)
                {
                    ReturnMessage = string.Format("The tenant [{0}] does not exist.", TenantCode);
                    return false;
                }
                tenantId = q.Lng(tenants[0][0]);
            }
            List<object[]> users = q.Rows(conn, "SELECT [password] FROM [sec_user] WHERE [name] = ? AND [tenant_id] = ?", Username, tenantId);
            if (users.Count == 0)
            {
                ReturnMessage = string.Format("The user [{0}] does not exist.", Username);
                return false;
            }
            // The stored password is compared as exact, case-sensitive text. A NULL stored value
            // reads as "", so it matches a null or empty Password.
            if (q.Str(users[0][0]) != (Password ?? ""))
            {
                ReturnMessage = string.Format("The password of the user [{0}] is not correct.", Username);
                return false;
            }
            // ReturnMessage is cleared on success, so a reused variable does not keep an earlier
            // reason.
            ReturnMessage = "";
            return true;
        }

        /// <summary>The tenants of the repository, each with its own code and its cached database connection where there is one.</summary>
        public static TenantCollection GetTenants(Repository repository)
        {
            TenantCollection tenants = new TenantCollection();
            // The LEFT JOIN keeps tenants that have no cached connection. A tenant with several
            // cache rows comes back once per row.
            foreach (object[] r in q.Rows(Connectivity.SVDConnectionString(repository),
                "SELECT [tenant].[id], [tenant].[code], [tenant].[name], [tenant_conn_cache].[tenant_id], [tenant_conn_cache].[conn_type_id], " +
                "[tenant_conn_cache].[db_server], [tenant_conn_cache].[db_catalog], [tenant_conn_cache].[db_uid], [tenant_conn_cache].[db_pswd] " +
                "FROM [tenant] LEFT JOIN [tenant_conn_cache] ON [tenant].[id] = [tenant_conn_cache].[tenant_id] ORDER BY [tenant].[id]"))
            {
                Tenant t = new Tenant(true);
                t.ID = q.Str(r[0]);
                t.Code = q.Str(r[1]);
                t.Name = q.Str(r[2]);
                t.Parent = repository;
                // The joined tenant_id column is NULL only when no cache row matched, so it
                // decides whether a DBConnection is built.
                if (!(r[3] is System.DBNull))
                {
                    TenantDBConnection c = new TenantDBConnection();
                    // The stored number is cast straight to eConnectionTypes. The password is kept
                    // as stored, in its encrypted property.
                    c.DBConnType = (eConnectionTypes)q.Lng(r[4]);
                    c.DBServer = q.Str(r[5]);
                    c.DBCatalog = q.Str(r[6]);
                    c.DBUser = q.Str(r[7]);
                    c.DBPasswordEncrypted = q.Str(r[8]);
                    c.Parent = t;
                    t.DBConnection = c;
                }
                tenants.Add(t);
            }
            return tenants;
        }

        /// <summary>
        /// The reports of the repository, or of the folder when the caller is a Folder, by name. Each flag
        /// that is set narrows the list: published, cubes, ETLs; excludeETLs leaves the ETLs out. An
        /// empty type or system code does not filter.
        /// </summary>
        public static ReportCollection GetReportObjects(EvdaviaObject caller, bool published, bool cube, bool etl, bool excludeETLs, string type, string systemCode)
        {
            // This column order fixes the indexes read below, so a new column must be added in
            // both places.
            string sql = "SELECT [id], [name], [description], [code], [module_code], [system_code], [report_type], [revision], " +
                         "[show_only_no_row_masking], [locked], [unlock_password], [unlock_on_copy] FROM [report] WHERE 1 = 1";
            List<object> values = new List<object>();
            // For a Folder, the caller's text ID is converted to a number and used as the folder
            // filter. Any other caller lists the whole repository. Example: a folder with
            // published set and type "X" gives "AND [folder_id] = ? AND [published] = ? AND
            // [report_type] = ? ORDER BY [name]" with the values {id, true, "X"}.
            if (caller is Folder) { sql += " AND [folder_id] = ?"; values.Add(q.Lng(caller.ID)); }
            if (published) { sql += " AND [published] = ?"; values.Add(true); }
            if (cube) { sql += " AND [is_cube] = ?"; values.Add(true); }
            if (etl) { sql += " AND [is_etl] = ?"; values.Add(true); }
            // excludeETLs adds is_etl = false, so with etl unset it keeps only non-ETL reports.
            if (excludeETLs) { sql += " AND [is_etl] = ?"; values.Add(false); }
            if (!string.IsNullOrEmpty(type)) { sql += " AND [report_type] = ?"; values.Add(type); }
            if (!string.IsNullOrEmpty(systemCode)) { sql += " AND [system_code] = ?"; values.Add(systemCode); }
            sql += " ORDER BY [name]";

            ReportCollection reports = new ReportCollection();
            foreach (object[] r in q.Rows(Connectivity.SVDConnectionString(caller), sql, values.ToArray()))
            {
                Report rep = new Report();
                rep.ID = q.Str(r[0]);
                rep.Name = q.Str(r[1]);
                rep.Description = q.Str(r[2]);
                rep.Code = q.Str(r[3]);
                rep.MuduleCode = q.Str(r[4]);
                rep.SystemCode = q.Str(r[5]);
                rep.Type = q.Str(r[6]);
                rep.Revision = (int)q.Lng(r[7]);
                rep.ShowOnlyWhenNoRowMasking = q.Bool(r[8]);
                rep.Locked = q.Bool(r[9]);
                rep.UnlockPassword = q.Str(r[10]);
                rep.UnlockReportOnCopy = q.Bool(r[11]);
                // Parent is the caller, a Folder or the repository, so each report links back to
                // where it was listed.
                rep.Parent = caller;
                reports.Add(rep);
            }
            return reports;
        }

        /// <summary>The database connections of the repository; ID -1 and a null name do not filter.</summary>
        public static ConnectionCollection GetConnections(Repository repository, int ID, string Name)
        {
            string sql = "SELECT [id], [name], [connection_type_id], [db_server], [db_catalog], [db_uid], [db_pswd], [is_auto], [is_consolidation] " +
                         "FROM [connection_info] WHERE 1 = 1";
            List<object> values = new List<object>();
            // ID -1 and a null Name skip their filter. An empty Name still filters and matches
            // only connections with an empty name.
            if (ID != -1) { sql += " AND [id] = ?"; values.Add(ID); }
            if (Name != null) { sql += " AND [name] = ?"; values.Add(Name); }

            ConnectionCollection connections = new ConnectionCollection();
            foreach (object[] r in q.Rows(Connectivity.SVDConnectionString(repository), sql + " ORDER BY [id]", values.ToArray()))
            {
                Connection c = new Connection();
                c.ID = q.Str(r[0]);
                c.Name = q.Str(r[1]);
                c.ConnectionType = (eConnectionTypes)q.Lng(r[2]);
                c.Server = q.Str(r[3]);
                c.Catalog = q.Str(r[4]);
                c.User = q.Str(r[5]);
                c.Password = q.Str(r[6]);
                c.IsAutoConnection = q.Bool(r[7]);
                c.IsConsolidationConnection = q.Bool(r[8]);
                c.Parent = repository;
                connections.Add(c);
            }
            return connections;
        }

        /// <summary>The id of the named connection, 0 when there is none.</summary>
        public static long GetConenctionID(string connectionName, Repository repository)
        {
            // When several connections share the name, the id of the first row returned is used.
            List<object[]> rows = q.Rows(Connectivity.SVDConnectionString(repository), "SELECT [id] FROM [connection_info] WHERE [name] = ?", connectionName);
            return rows.Count == 0 ? 0 : q.Lng(rows[0][0]);
        }
    }
}
