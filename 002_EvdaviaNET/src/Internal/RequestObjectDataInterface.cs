/*
 * Reads and maintains report requests in the metabase's request table and its request_archive
 * copy. Every read goes through COLUMNS and ToRequests, so both share the column positions.
 * Housekeeping methods load ids, decide in code which rows to move or delete, and then run one
 * statement per row. Archive copies a row into the archive before deleting it. Out-of-process runs
 * are checked against the local machine's process list through IsRunning.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using Evdavia.NET.Interfaces;
using Evdavia.NET.Types;
using Evdavia.NET.InternalConnectivity;
using q = Evdavia.NET.InternalObjects.MetabaseQuery;

namespace Evdavia.NET.InternalRequestObjects
{
    /// <summary>
    /// The report requests of the repository (table request) and their archive (request_archive,
    /// the same columns). Times are compared here, as they are kept as the text they were logged with.
    /// </summary>
    internal static class RequestObjectDataInterface
    {
        /// <summary>
        /// GetRequestObjects selects this same list, Archive copies it, and ToRequests reads it by
        /// position: index 0 is ID, 11 Status, 19 ProcessID and 26 ScheduledFor. Reordering or
        /// inserting a column shifts every later index there.
        /// </summary>
        private const string COLUMNS = "[ID], [name], [ReportID], [TimeLogged], [StartTime], [UserName], [UserPassword], [ParameterString], " +
            "[FileFormat], [ExternalDataFile], [tenant_id], [Status], [ExecutionSeconds], [CompletionTime], [ExecutionStatus], [Errordetails], " +
            "[ErrNumber], [OutputFile], [ProcessServer], [ProcessID], [ExcelProcessID], [RequestTerminate], [SysApp], [SysMachine], [SysUser], " +
            "[DeliveryMethod], [ScheduledFor]";

        /// <summary>The requests in the given state (Invalid: any) of the user ("" or null: any), oldest first.</summary>
        public static RequestCollection GetRequestObjects(Repository repository, eRequestStatus status, string user, long? reportID)
        {
            string sql = "SELECT " + COLUMNS + " FROM [request] WHERE 1 = 1";
            List<object> values = new List<object>();
            // Invalid means no status filter, not a search for Invalid rows.
            if (status != eRequestStatus.Invalid) { sql += " AND [Status] = ?"; values.Add((int)status); }
            if (!string.IsNullOrEmpty(user)) { sql += " AND [UserName] = ?"; values.Add(user); }
            if (reportID.HasValue) { sql += " AND [ReportID] = ?"; values.Add(reportID.Value); }
            return ToRequests(repository, q.Rows(Connectivity.SVDConnectionString(repository), sql + " ORDER BY [ID]", values.ToArray()));
        }

        /// <summary>Running requests started before the time, and requests asked to terminate.</summary>
        public static RequestCollection GetHangingRequestsOrTerminationRequestedRequestObjects(Repository repository, DateTime time)
        {
            // All requests are loaded and filtered here, because start times are compared as dates
            // after parsing. A running request with no StartTime reads as DateTime.MinValue, so it
            // always counts as started before the time.
            RequestCollection all = GetRequestObjects(repository, eRequestStatus.Invalid, null, null);
            RequestCollection found = new RequestCollection();
            foreach (Request r in all)
            {
                bool running = r.Status == eRequestStatus.Running || r.Status == eRequestStatus.Running_out_of_process;
                // Any non-zero RequestTerminate selects the request, whatever its status.
                if ((running && r.StartTime < time) || r.RequestTerminate != 0) found.Add(r);
            }
            return found;
        }

        /// <summary>Moves the requests logged more than the given days ago into the archive.</summary>
        public static void ArchiveRequestsOlderThan(Repository repository, string corePath, int numberOfDays)
        {
            // Example: numberOfDays 30 puts the cutoff 30 days before now, so a request logged 31
            // days ago is archived and one logged 29 days ago stays. A NULL TimeLogged reads as
            // DateTime.MinValue and is always archived.
            DateTime cutoff = DateTime.Now.AddDays(-numberOfDays);
            // Each row is archived on its own with two statements, so a failure partway leaves the
            // earlier rows already moved.
            foreach (object[] r in IdsAndTimes(repository, "request"))
                if (q.Date(r[1]) < cutoff) Archive(repository, q.Lng(r[0]));
        }

        public static void PurgeRequestsArchiveOlderThan(Repository repository, string corePath, int numberOfDays)
        {
            DateTime cutoff = DateTime.Now.AddDays(-numberOfDays);
            // Uses the same cutoff rule as ArchiveRequestsOlderThan, but deletes the archived rows
            // outright.
            foreach (object[] r in IdsAndTimes(repository, "request_archive"))
                if (q.Date(r[1]) < cutoff) q.Execute(Connectivity.SVDConnectionString(repository), "DELETE FROM [request_archive] WHERE [ID] = ?", q.Lng(r[0]));
        }

        /// <summary>Keeps the newest requests up to the limit and archives the rest.</summary>
        public static void ApplyRequestTableLimit(Repository repository, string corePath, int limit)
        {
            // Rows come highest ID first, so the indices below the limit are kept. Example: limit
            // 100 with 130 rows archives indices 100 to 129, the 30 lowest IDs. A negative limit
            // counts as 0 and archives every row.
            List<object[]> rows = q.Rows(Connectivity.SVDConnectionString(repository), "SELECT [ID] FROM [request] ORDER BY [ID] DESC");
            for (int i = Math.Max(limit, 0); i < rows.Count; i++) Archive(repository, q.Lng(rows[i][0]));
        }

        /// <summary>Keeps the newest archived requests up to the limit and deletes the rest.</summary>
        public static void ApplyRequestArchiveTableLimit(Repository repository, string corePath, int limit)
        {
            string conn = Connectivity.SVDConnectionString(repository);
            List<object[]> rows = q.Rows(conn, "SELECT [ID] FROM [request_archive] ORDER BY [ID] DESC");
            // Applies the same rule to the archive, but rows beyond the limit are deleted rather
            // than moved.
            for (int i = Math.Max(limit, 0); i < rows.Count; i++) q.Execute(conn, "DELETE FROM [request_archive] WHERE [ID] = ?", q.Lng(rows[i][0]));
        }

        /// <summary>
        /// Requests run out of process that were asked to terminate or whose process has gone: their
        /// processes (and their Excel) are ended and the requests marked Terminated.
        /// </summary>
        public static void KillHangingShelledRequests(Repository repository, string corePath)
        {
            foreach (Request r in GetRequestObjects(repository, eRequestStatus.Running_out_of_process, null, null))
            {
                // A request is left alone only when no termination was asked and its process still
                // runs. Otherwise it is ended and marked Terminated.
                bool alive = IsRunning(r.ProcessID);
                if (r.RequestTerminate == 0 && alive) continue;
                if (alive) Process.GetProcessById((int)r.ProcessID).Kill();
                // The Excel process is checked separately, so it is ended even when the main
                // process has already gone.
                if (IsRunning(r.ExcelProcessID)) Process.GetProcessById((int)r.ExcelProcessID).Kill();
                // InstanceID holds the numeric ID, cast to int for the status update.
                ChangeRequestStatus(repository, (int)r.InstanceID, eRequestStatus.Terminated);
            }
        }

        public static void ChangeRequestStatus(Repository repository, int requestID, eRequestStatus newStatus)
        {
            q.Execute(Connectivity.SVDConnectionString(repository), "UPDATE [request] SET [Status] = ? WHERE [ID] = ?", (int)newStatus, requestID);
        }

        /// <summary>Asks the request to stop, with the reason as its error details.</summary>
        public static void TerminateRequest(Repository repository, int requestID, string errorDescription)
        {
            // Only the flag and the details are written here.
            // GetHangingRequestsOrTerminationRequestedRequestObjects and
            // KillHangingShelledRequests pick the request up by reading RequestTerminate.
            q.Execute(Connectivity.SVDConnectionString(repository), "UPDATE [request] SET [RequestTerminate] = ?, [Errordetails] = ? WHERE [ID] = ?", 1, errorDescription, requestID);
        }

        /// <summary>The number of requests running in or out of process.</summary>
        public static int GetBusyRequestCount(Repository repository)
        {
            // COUNT(*) always returns one row, so rows[0] exists even when nothing is running.
            List<object[]> rows = q.Rows(Connectivity.SVDConnectionString(repository), "SELECT COUNT(*) FROM [request] WHERE [Status] IN (?, ?)",
                (int)eRequestStatus.Running, (int)eRequestStatus.Running_out_of_process);
            return (int)q.Lng(rows[0][0]);
        }

        private static List<object[]> IdsAndTimes(Repository repository, string table)
        {
            // The table name is spliced into the SQL, so it must be one of the fixed names the
            // callers here pass.
            return q.Rows(Connectivity.SVDConnectionString(repository), "SELECT [ID], [TimeLogged] FROM [" + table + "]");
        }

        private static void Archive(Repository repository, long id)
        {
            string conn = Connectivity.SVDConnectionString(repository);
            // The copy runs before the delete, so if the insert throws, the row stays in request.
            q.Execute(conn, "INSERT INTO [request_archive] (" + COLUMNS + ") SELECT " + COLUMNS + " FROM [request] WHERE [ID] = ?", id);
            q.Execute(conn, "DELETE FROM [request] WHERE [ID] = ?", id);
        }

        private static bool IsRunning(long processId)
        {
            // An id of 0 or below means no process was recorded.
            if (processId <= 0) return false;
            // GetProcessById throws ArgumentException when no process has that id, which is read
            // as not running.
            try { return !Process.GetProcessById((int)processId).HasExited; }
            catch (ArgumentException) { return false; }
        }

        private static RequestCollection ToRequests(Repository repository, List<object[]> rows)
        {
            RequestCollection requests = new RequestCollection();
            foreach (object[] r in rows)
            {
                Request req = new Request();
                req.ID = q.Str(r[0]);
                // The ID column is read twice: as text for ID and as a number for InstanceID,
                // which the status updates use.
                req.InstanceID = q.Lng(r[0]);
                req.Name = q.Str(r[1]);
                req.ReportId = q.Lng(r[2]);
                req.TimeLogged = q.Date(r[3]);
                req.StartTime = q.Date(r[4]);
                req.UserName = q.Str(r[5]);
                req.UserPassword = q.Str(r[6]);
                req.ParameterString = q.Str(r[7]);
                req.FileFormat = q.Lng(r[8]);
                req.ExternalDataFile = q.Str(r[9]);
                req.TenantID = q.Lng(r[10]);
                req.Status = (eRequestStatus)q.Lng(r[11]);
                req.ExecutionSeconds = q.Lng(r[12]);
                req.CompletionTime = q.Date(r[13]);
                req.ExecutionStatus = q.Str(r[14]);
                req.Errordetails = q.Str(r[15]);
                req.ErrNumber = q.Lng(r[16]);
                req.OutputFile = q.Str(r[17]);
                req.ProcessServer = q.Str(r[18]);
                req.ProcessID = q.Lng(r[19]);
                req.ExcelProcessID = q.Lng(r[20]);
                req.RequestTerminate = q.Lng(r[21]);
                req.SysApp = q.Str(r[22]);
                req.SysMachine = q.Str(r[23]);
                req.SysUser = q.Str(r[24]);
                req.DeliveryMethod = q.Lng(r[25]);
                req.ScheduledFor = q.Date(r[26]);
                req.Parent = repository;
                requests.Add(req);
            }
            return requests;
        }
    }
}
