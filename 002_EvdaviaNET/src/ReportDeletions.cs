/*
 * Deletes a report from the repository database through a CData connection, and can also remove
 * its container or, for a union report, its sub reports. DeleteReport opens the connection on
 * first use and passes control to msubDeleteReport. That method checks that the report exists,
 * reads its type and picks a cascade: sub reports for a union report, the container for any other.
 * It then runs a fixed series of helper deletes and raises ReportDeleted. Every helper uses the
 * shared objData field, so each one depends on DeleteReport having set it first.
 */
using System;
using System.Collections;
using ALDATA;

namespace Evdavia.NET
{
    internal class ReportDeletions
    {
        /// <summary>
        /// Value of report.consolidator that sends a report down the sub report branch instead of
        /// the container branch.
        /// </summary>
        const int UNION_REP = 3;
        const string SQL_COUNT_REPORTS = "SELECT COUNT(*) FROM report WHERE id in ({0})";

        const string SQL_GET_REPORT_TYPE = "SELECT consolidator FROM report WHERE id in ({0})";
        const string SQL_GET_REPORT_NAME = "SELECT name FROM report WHERE id in ({0})";

        /// <summary>
        /// Rows with report_entity_type_id 9 link a report to its sub reports. The count query
        /// excludes report_id {0}, so it counts only other reports that use the sub report.
        /// </summary>
        const string SQL_GET_SUB_REPORT_IDS = "SELECT entity_id FROM report_entity WHERE report_entity_type_id = 9 AND report_id in ({0})";
        const string SQL_COUNT_OTHER_REPS_THAT_USE_SUB = "SELECT COUNT(entity_id) FROM report_entity WHERE report_entity_type_id = 9 AND report_id <> {0} AND entity_id = {1}";

        /// <summary>
        /// Rows with report_entity_type_id 1 link a report to its container. As above, the count
        /// excludes the report being deleted.
        /// </summary>
        const string SQL_GET_REP_CONTAINER_ID = "SELECT entity_id FROM report_entity WHERE report_entity_type_id = 1 AND report_id = {0}";
        const string SQL_COUNT_OTHER_REPS_THAT_USE_CONTAINER = "SELECT COUNT(entity_id) FROM report_entity WHERE report_entity_type_id = 1 AND report_id <> {0} AND entity_id = {1}";
        const string SQL_GET_CONTAINER_NAME = "SELECT name FROM [container] WHERE id in ({0})";

        const string SQL_DELETE_SCOPE_RECORDS_FOR_REPORT = "DELETE FROM tenant_access WHERE object_id = {0} AND object_type_id = 6";
        const string SQL_DELETE_ACE_RECORDS_FOR_REPORT = "DELETE FROM ace WHERE acl_id IN (SELECT acl.id FROM acl where acl.object_type_id = 6 AND acl.object_id = {0})";
        const string SQL_DELETE_ACL_RECORDS_FOR_REPORT = "DELETE FROM acl where acl.object_type_id = 6 AND acl.object_id = {0}";

        const string SQL_DELETE_SCHEDULER_RECORDS_FOR_REPORT = "DELETE FROM simple_schedule WHERE report_id = {0}";

        const string SQL_DELETE_ACE_RECORDS_FOR_CONTAINER = "DELETE FROM ace WHERE acl_id IN (SELECT acl.id FROM acl where acl.object_type_id = 3 AND acl.object_id = {0})";
        const string SQL_DELETE_ACL_RECORDS_FOR_CONTAINER = "DELETE FROM acl where acl.object_type_id = 3 AND acl.object_id = {0}";

        const string SQL_DEL_REPORTS = "DELETE FROM report WHERE id = {0};";
        const string SQL_DEL_REPORT_ENTITIES = "DELETE FROm report_entity WHERE report_id = {0};";
        const string SQL_DEL_CONTAINER = "DELETE FROM [container] WHERE id = {0};";
        const string SQL_DEL_CONTAINER_EXPRESSIONS = "DELETE FROM expression WHERE container_id = {0};";

        /// <summary>
        /// UCASE on both sides makes the template name match ignore case, and the report itself is
        /// excluded from the count.
        /// </summary>
        const string SQL_COUNT_REPORTS_USING_TEMPLATE = "SELECT COUNT(*) FROM report WHERE ID <> {0} AND UCASE(output_template) = UCASE('{1}');";
        const string SQL_GET_REP_TEMPLATE_NAME = "SELECT output_template FROm report WHERE id = {0}";

        /// <summary>
        /// Null until DeleteReport first runs; every helper below reads it without a null check.
        /// </summary>
        CData objData;
        string _conn = "";

        public ReportDeletions(string ConnectionString)
        {
            _conn = ConnectionString;
        }

        public delegate void ReportDeletedEventHandler(int ID, string Name);
        public event ReportDeletedEventHandler ReportDeleted;

        public delegate void ReportTemplateDeletedEventHandler(string FileName);
        public event ReportTemplateDeletedEventHandler ReportTemplateDeleted;

        public delegate void ContainerDeletedEventHandler(int ID, string Name);
        public event ContainerDeletedEventHandler ContainerDeleted;

        /// <summary>
        /// Builds a new CData from the stored connection string and keeps it in objData as well as
        /// returning it.
        /// </summary>
        private CData MetadataConnection()
        {
            objData = new CData(_conn);
            return objData;
        }

        /// <summary>
        /// prepares the metadata connection and deletes a report
        /// </summary>
        /// <remarks>
        /// deletes a report and optionally the container, and any sub reports linked to that report.
        /// </remarks>
        public void DeleteReport(int ID, bool DeleteContainer, bool DeleteSubReports)
        {

            // The connection is created only once per instance and is reused by later DeleteReport
            // calls.
            if (objData == null)
                objData = MetadataConnection();

            msubDeleteReport(ID, DeleteContainer, DeleteSubReports);
        }


        /// <summary>
        /// deletes a report and optionally the container, and any sub reports linked to that report
        /// that no other report uses.
        /// </summary>
        private void msubDeleteReport(int ID, bool DeleteContainer, bool DeleteSubReports)
        {
            int lContainerID;
            // A report that no longer exists returns here without raising any event. This also
            // ends the recursion when a sub report is already gone.
            int lCount = (int)GetScalarValue(string.Format(SQL_COUNT_REPORTS, ID.ToString()), 0);
            if (lCount <= 0)
            {
                return;
            }

            // A NULL consolidator becomes 0, so that report takes the container branch.
            int lReportType = (int)GetScalarValue(string.Format(SQL_GET_REPORT_TYPE, ID.ToString()), 0);
            if ((lReportType == UNION_REP))
            {
                if ((DeleteSubReports))
                {
                    // Each row is an object array whose first column is the sub report id.
                    ArrayList dtSubReportIDs = objData.GetDataArrayList(string.Format(SQL_GET_SUB_REPORT_IDS, ID.ToString()));
                    foreach (object[] SubReportID in dtSubReportIDs)
                    {
                        int lSubReportId = (int)SubReportID[0];
                        // The union's own link rows still exist at this point, and the query
                        // excludes them. Example: if sub 42 is used by union 10 and union 11,
                        // deleting 10 gives a count of 1, so 42 is kept. The recursion passes on
                        // the same flags, so nested unions cascade as well.
                        lCount = (int)GetScalarValue(string.Format(SQL_COUNT_OTHER_REPS_THAT_USE_SUB, ID, lSubReportId), 0);
                        if (lCount == 0)
                        {
                            msubDeleteReport(lSubReportId, DeleteContainer, DeleteSubReports);
                        }
                    }
                }
            }
            else
            {
                if ((DeleteContainer))
                {
                    lContainerID = (int)GetScalarValue(string.Format(SQL_GET_REP_CONTAINER_ID, ID.ToString()), 0);
                    lCount = (int)GetScalarValue(string.Format(SQL_COUNT_OTHER_REPS_THAT_USE_CONTAINER, ID, lContainerID), 0);
                    // The container and its security rows go only when no other report links to
                    // it. The ContainerDeleted handler receives the report ID together with the
                    // container name.
                    if (lCount == 0)
                    {
                        string sContainerDesc = (string)GetScalarValue(string.Format(SQL_GET_CONTAINER_NAME, lContainerID), "");
                        DoContainerSecurityRecordDelete(lContainerID);
                        DoContainerDelete(lContainerID);
                        if (ContainerDeleted != null)
                            ContainerDeleted(ID, sContainerDesc);
                    }
                }
            }

            // The name is read before the row is deleted so that it can be passed to
            // ReportDeleted.
            string sRepDesc = (string)GetScalarValue(string.Format(SQL_GET_REPORT_NAME, ID), "");
            DoReportScopeRecordDelete(ID);
            DoReportSecurityRecordDelete(ID);
            DoReportScheduleRecordsDelete(ID);
            // The template step must run before DoReportDelete because it reads output_template
            // from the report row.
            DoReportTemplateDelete(ID);
            DoReportDelete(ID);
            if (ReportDeleted != null)
                ReportDeleted(ID, sRepDesc);
        }

        private void DoReportDelete(int ID)
        {
            // Entity links are removed before the report row they point to.
            objData.ExecTransaction(string.Format(SQL_DEL_REPORT_ENTITIES, ID));
            objData.ExecTransaction(string.Format(SQL_DEL_REPORTS, ID));
        }

        private void DoReportTemplateDelete(int ID)
        {
            int lCount;
            string sTemplateName = (string)GetScalarValue(string.Format(SQL_GET_REP_TEMPLATE_NAME, ID), "");
            // An empty or NULL template name skips the file handling.
            if (sTemplateName != "")
            {
                string sTemplateFile = Evdavia.NET.InternalConnectivity.RepositoryLocation.GetTemplatesFolderLocation();
                // The name is appended with no separator, so this relies on the folder location
                // ending in one.
                sTemplateFile += sTemplateName;
                if (System.IO.File.Exists(sTemplateFile))
                {
                    // Single quotes are doubled so the name stays a valid SQL literal. The file is
                    // deleted only when no other report names the same template, and the event
                    // receives the full path.
                    lCount = (int)GetScalarValue(string.Format(SQL_COUNT_REPORTS_USING_TEMPLATE, ID, sTemplateName.Replace("'", "''")), 0);
                    if (lCount == 0)
                    {
                        System.IO.File.Delete(sTemplateFile);
                        if (ReportTemplateDeleted != null)
                            ReportTemplateDeleted(sTemplateFile);
                    }
                }
            }
        }

        private void DoContainerDelete(int ID)
        {
            // Expressions are deleted before the container row they belong to.
            objData.ExecTransaction(string.Format(SQL_DEL_CONTAINER_EXPRESSIONS, ID));
            objData.ExecTransaction(string.Format(SQL_DEL_CONTAINER, ID));
        }

        private void DoReportSecurityRecordDelete(int ID)
        {
            // Ace rows are found through a subquery on acl, so they must go first. Deleting acl
            // first would leave them unmatched.
            objData.ExecTransaction(string.Format(SQL_DELETE_ACE_RECORDS_FOR_REPORT, ID));
            objData.ExecTransaction(string.Format(SQL_DELETE_ACL_RECORDS_FOR_REPORT, ID));
        }
        private void DoContainerSecurityRecordDelete(int ID)
        {
            objData.ExecTransaction(string.Format(SQL_DELETE_ACE_RECORDS_FOR_CONTAINER, ID));
            objData.ExecTransaction(string.Format(SQL_DELETE_ACL_RECORDS_FOR_CONTAINER, ID));
        }

        private void DoReportScopeRecordDelete(int ID)
        {
            objData.ExecTransaction(string.Format(SQL_DELETE_SCOPE_RECORDS_FOR_REPORT, ID));
        }
        private void DoReportScheduleRecordsDelete(int ID)
        {
            // The schedule table may be missing in some databases, so the delete runs only when it
            // exists.
            if ((objData.TableExists("simple_schedule")))
            {
                objData.ExecTransaction(string.Format(SQL_DELETE_SCHEDULER_RECORDS_FOR_REPORT, ID));
            }
        }

        private object GetScalarValue(string SQL, object NullifValue)
        {
            object objRet = objData.ExecuteScalar(SQL);
            // DBNull becomes the caller's default so that the casts at call sites succeed. For
            // example, a NULL name comes back as "".
            objRet = (objRet is DBNull ? NullifValue : objRet);
            return objRet;
        }

    }

}
