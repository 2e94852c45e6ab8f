/*
 * Covers the request queue and report launch on a session whose constructor adds one folder, one
 * published report with id 1, and two tenants. One test takes a request from queued through
 * running and termination to the table limits, archiving and purging. Another runs the report and
 * compares the command line that an engine stub writes to the file named by STUB_LOG. The last
 * seeds running rows and checks which ones are killed and marked.
 */
using System;
using System.Diagnostics;
using System.Linq;
using Evdavia.NET;
using Evdavia.NET.Types;
using Xunit;

namespace EvdaviaNET.Tests
{
    public class RequestTests : SessionBase
    {
        public RequestTests()
        {
            Data.ExecTransaction("INSERT INTO folder (id, name) VALUES (1, 'Sales');" +
                "INSERT INTO report (id, name, folder_id, published) VALUES (1, 'Margins', 1, 1);" +
                "INSERT INTO tenant (id, code, name) VALUES (1, 'ACME', 'Acme'); INSERT INTO tenant (id, code, name) VALUES (2, 'BETA', 'Beta');");
        }

        /// <summary>
        /// Reads the first report of Sales on each access.
        /// </summary>
        private Report Margins { get { return (Report)FolderNamed("Sales").Reports[0]; } }

        [Fact]
        public void QueuedRequestIsRunTerminatedAndArchived()
        {
            Repo.Logon("ann", "pw");
            // Lower-case "beta" still resolves to tenant id 2, as the assertion below shows.
            Repo.TenantCode = "beta";
            // Returns the new request's id; the third argument is not among the values asserted
            // below.
            int id = Margins.LogRequest(3, "p=1", "ignored");

            Request queued = (Request)Repo.PendingRequests.Single();
            Assert.Equal(id, queued.InstanceID);
            Assert.StartsWith("Margins_", queued.Name);
            Assert.Equal(1, queued.ReportId);
            Assert.Equal("p=1", queued.ParameterString);
            Assert.Equal(3, queued.FileFormat);
            Assert.Equal(2, queued.TenantID);
            // The stored password is "PSWD", not the logon password "pw".
            Assert.Equal("PSWD", queued.UserPassword);
            Assert.Equal(eRequestStatus.Queued, queued.Status);

            Repo.ChangeRequestStatus(id, eRequestStatus.Running);
            Assert.Empty(Repo.PendingRequests);
            Assert.Equal(id, ((Request)Repo.RunningRequests().Cast<Request>().Single()).InstanceID);
            Assert.Equal(1, Repo.BusyRequestCount());
            // A request that has just started and has not been asked to stop is not listed at 60.
            Assert.Empty(Repo.HangingRequestsOrTerminationRequested(60));
            Repo.TerminateRequest(id, "stop");
            // After TerminateRequest the request is listed, and its Errordetails hold the reason
            // that was passed.
            Assert.Equal("stop", ((Request)Repo.HangingRequestsOrTerminationRequested(60).Single()).Errordetails);

            int second = Margins.LogRequest(1);
            // With a limit of 1 the newer request stays and the older one moves to
            // request_archive.
            Repo.ApplyRequestTableLimit(1);
            Assert.Equal(new long[] { second }, Repo.Requests.Cast<Request>().Select(r => r.InstanceID));
            Assert.Equal(1, Count("request_archive"));
            Repo.ApplyRequestArchiveTableLimit(0);
            Assert.Equal(0, Count("request_archive"));

            // An age of 1 spares the request just logged, while -1 puts the cutoff ahead of now
            // and archives it.
            Repo.ArchiveRequestsOlderThan(1);
            Assert.Single(Repo.Requests);
            Repo.ArchiveRequestsOlderThan(-1);
            Assert.Empty(Repo.Requests);
            // Purging follows the same rule: 1 keeps the freshly archived row and -1 removes it.
            Repo.PurgeArchivedRequestsOlderThan(1);
            Assert.Equal(1, Count("request_archive"));
            Repo.PurgeArchivedRequestsOlderThan(-1);
            Assert.Equal(0, Count("request_archive"));
        }

        [Fact]
        public void RunLaunchesTheReportOnTheEngineForTheSession()
        {
            string log = System.IO.Path.Combine(RepoPath, "engine.log");
            Environment.SetEnvironmentVariable("STUB_LOG", log);
            Repo.Logon("ann", "");
            Repo.TenantCode = "ACME";
            App.AddSessionVariable("PERIOD", "2024", true);
            ((Report)Repo.Reports.Single()).Run();
            // Waits up to 100 × 100 ms = 10 s for the stub to create the log, then 200 ms more for
            // it to finish writing.
            for (int i = 0; i < 100 && !System.IO.File.Exists(log); i++) System.Threading.Thread.Sleep(100);
            System.Threading.Thread.Sleep(200);
            // Tab-separated: the engine executable, -R with the report id, -I with the user, and
            // -J with the tenant code, the private connection settings (empty here) and the public
            // session variables.
            Assert.Equal("BICore.exe\t-R1\t-Iann\t-J{TENANT_CODE=ACME}{_privatePSWDAUTOGET=1}{_privateDBSERVER=}{_privateDBCATALOG=}{_privateDBUSER=}{_privateDBPASSWORD=}{_publicPERIOD=2024}",
                         System.IO.File.ReadAllLines(log).Single());
        }

        [Fact]
        public void ShelledRequestsAskedToStopOrWithoutProcessAreKilledAndMarked()
        {
            // Needs a sleep command on the PATH; it gives a live process the kill can end.
            Process sleeper = Process.Start("sleep", "60");
            try
            {
                // Row 1 is a live process asked to stop, row 2 is this test's own process not
                // asked to stop, and row 3 has process id 0.
                Data.ExecTransaction("INSERT INTO request (ID, name, ReportID, Status, ProcessID, RequestTerminate) VALUES (1, 'a', 1, 2, " + sleeper.Id + ", 1);" +
                    "INSERT INTO request (ID, name, ReportID, Status, ProcessID, RequestTerminate) VALUES (2, 'b', 1, 2, " + Process.GetCurrentProcess().Id + ", 0);" +
                    "INSERT INTO request (ID, name, ReportID, Status, ProcessID, RequestTerminate) VALUES (3, 'c', 1, 2, 0, 0);");
                Repo.KillHangingShelledRequests();
                Assert.True(sleeper.WaitForExit(5000));
                Assert.Equal(new[] { "Terminated", "Running_out_of_process", "Terminated" }, Repo.Requests.Cast<Request>().Select(r => r.Status.ToString()));
            }
            finally
            {
                // Kills the process if it is still alive, so a failing test leaves no stray
                // process behind.
                if (!sleeper.HasExited) sleeper.Kill();
            }
        }
    }
}
