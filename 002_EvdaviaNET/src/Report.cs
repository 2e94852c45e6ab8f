using System;
using System.Data;
using System.Collections;
using System.Collections.Generic;

using Al = ALDATA;

using Evdavia.NET.Integration.SDK;
using Evdavia.NET.Metadata;

using Evdavia.NET.Interfaces;
using Evdavia.NET.InternalConnectivity;

using ed = Evdavia.NET.Integration.Interfaces;

namespace Evdavia.NET
{
	/// <summary>
    /// The encapsulating class representing reports set up in Evdavia.
    /// </summary>
    public class Report : EvdaviaObject, IReport
	{
        #region Helpers

        /// <summary>
        /// Delegates to to ease use of events on report objects
        /// </summary>
        /// <param name="ID"></param>
        /// <param name="Name"></param>
        public delegate void ReportDeletedEventHandler(int ID, string Name);

        #endregion Helpers

        #region Events
        /// <summary>
        /// Event to handle report delete (data cleanup)
        /// </summary>
        public event ReportDeletedEventHandler ReportDeleted;
        #endregion Events

        private bool _reportDeleted;

        #region Properties

        /// <summary>
        /// Describes the report or it's function
        /// </summary>
        public string Description
        {
            get;
            set;
        }

        /// <summary>
        /// Defines an accounting code used for transferring information to an account system
        /// </summary>
        public string Code
        {
            get;
            set;
        }

        /// <summary>
        /// Defines the module code for this type of <see cref="Evdavia.NET.Report"/>
        /// </summary>
        public string MuduleCode
        {
            get;
            set;
        }

        /// <summary>
        /// Defines the system module code for this type of <see cref="Evdavia.NET.Report"/>
        /// </summary>
        public string SystemCode
        {
            get;
            set;
        }

        /// <summary>
        /// Defines the type, i.e. a report, sql, stored procedure, chart, or other, NOT a union report
        /// </summary>
        public string Type
        {
            get;
            set;
        }

        /// <summary>
        /// Defines the revision number of the <see cref="Evdavia.NET.Report"/>
        /// </summary>
        public int Revision
        {
            get;
            set;
        }

        /// <summary>
        /// Flags reports that are are set up to show on if no row masking will be applied
        /// </summary>
		public bool ShowOnlyWhenNoRowMasking
        {
            get;
            set;
        }

        /// <summary>
        /// Describes this <see cref="Evdavia.NET.Report"/> as being locked if
        /// it has been tampered with and the maintenance level is 0
        /// </summary>
        public bool Locked
        {
            get;
            set;
        }

        /// <summary>
        /// Defines an override password used to unlock the 
        /// <see cref="Evdavia.NET.Report"/> when updates have been applied. 
        /// </summary>
        public string UnlockPassword
        {
            get;
            set;
        }

        /// <summary>
        /// Defines if the <see cref="Evdavia.NET.Report"/> object is to be unlocked, 
        /// when updates have been applied, when a copy of the
        /// report is performed.
        /// </summary>
        public bool UnlockReportOnCopy
        {
            get;
            set;
        }

        /// <summary>
        /// Defines the folder that the report resides in
        /// </summary>
        public IFolder Folder
        {
            get
            {
                // Only a Folder parent yields a folder; reports directly under a Repository, or
                // with any other parent, return null.
                if (Parent != null)
                {
                    if (Parent is Folder)
                    {
                        return (IFolder)Parent;
                    }
                    else if (Parent is Repository)
                    {
                        return null;
                    }
                    else
                    {
                        return null;
                    }
                }
                else
                {
                    return null;
                }
            }
        }

        /// <summary>
        /// Defines the parent application
        /// </summary>
        public IApplication Application
        {
            get
            {
                if (this.Repository != null)
                {
                    return this.Repository.Application;
                }
                return null;
            }
        }

        /// <summary>
        ///  Defines the <see cref="Evdavia.NET.Repository"/> containing the report
        /// </summary>
        public IRepository Repository
        {
            get
            {
                // A report inside a folder takes its repository from the folder; otherwise the
                // parent itself must be a Repository.
                if (this.Folder != null)
                {
                    return (IRepository)this.Folder.Repository;
                }
                else
                {
                    if (this.Parent != null)
                    {
                        if (this.Parent is Repository)
                        {
                            return (IRepository)this.Parent;
                        }
                        else
                        {
                            return null;
                        }
                    }
                    else
                    {
                        return null;
                    }
                }
            }
        }

        /// <summary>
        /// Returns an enumeration of parameter values inside a collection of <see cref="Evdavia.NET.Parameter"/>
        /// </summary>
        public ParameterCollection Parameters
        {
            get
            {
                // Walks up to five parent levels looking for the Application. Parent must not be
                // null, and if no Application is found, app stays null and the CorePath access
                // throws a NullReferenceException.
                Application app = null;
                if (this.Parent is Application)
                {
                    app = (Application)this.Parent;
                }
                else if (this.Parent.Parent is Application)
                {
                    app = (Application)this.Parent.Parent;
                }
                else if (this.Parent.Parent.Parent is Application)
                {
                    app = (Application)this.Parent.Parent.Parent;
                }
                else if (this.Parent.Parent.Parent.Parent is Application)
                {
                    app = (Application)this.Parent.Parent.Parent.Parent;
                }
                else if (this.Parent.Parent.Parent.Parent.Parent is Application)
                {
                    app = (Application)this.Parent.Parent.Parent.Parent.Parent;
                }
                return GetParameterObjectsViaMetadataDLL(this, app.CorePath);
            }
        }
        #endregion Properties

        #region Methods
        /// <summary>
        /// Returns a collection of <see cref="Parameter"/> by calling the metadataDLL
        /// and does not use a direct connection to the database.
        /// (This method takes the IEvdaviaObject parent of the Report as input
        /// so that extraneous interactions with Evdavia properties are minimized)
        /// </summary>
        /// <param name="Parent"></param>
        /// <param name="CorePath"></param>
        /// <returns></returns>
        private ParameterCollection GetParameterObjectsViaMetadataDLL(EvdaviaObject Parent, string CorePath)
        {
            ParameterCollection pcl = new ParameterCollection();
            Parameter par = null;

            string Location = RepositoryLocation.GetLocation(Parent);
            string conn = Connectivity.ConnectionString(Location);
            Metadata.Metadata mdm = new Metadata.Metadata(conn, GlobalSessionState.TenantCode);
            // The report ID must be a numeric string, otherwise Int32.Parse throws a
            // FormatException.
            Metadata.Report report = mdm.GetReport(Int32.Parse(Parent.ID));

            List<Metadata.Report> reports = new List<Evdavia.NET.Metadata.Report>();
            // A union report has no parameters of its own; those of each sub-report are gathered,
            // so a name may appear more than once in the result.
            if (!report.IsUnionReport)
            {
                reports.Add(report);
            }
            else
            {
                foreach (Metadata.Report rep in report.SubReports)
                {
                    reports.Add(rep);
                }
            }

            foreach (Metadata.Report rep in reports)
            {
                foreach (Metadata.ReportParameter p in rep.Parameters)
                {
                    par = new Parameter();
                    par.Name = p.Name;
                    par.ID = p.ID.ToString();
                    par.DataType = p.FieldADODBDataType;
                    par.DefaultValue = p.DefaultValue;
                    par.Parent = Parent;
                    par.IsDateLookup = p.IsDateLookup;
                    par.HasLookup = p.HasLookup;
                    // Lookups run against each sub-report's own data connection, not the union
                    // report's.
                    par.SetLookupInfo(rep.DataConnectionString, p.LookupSQL);
                    pcl.Add(par);

                }
            }
            return pcl;
        }

        /// <summary>
        /// Returns a collection of <see cref="Parameter"/> 
        /// </summary>
        /// <param name="Parent"></param>
        /// <returns></returns>
		private ParameterCollection GetParameterObjects(EvdaviaObject Parent, string CorePath)
        {
            ParameterCollection pcl = new ParameterCollection();
            Parameter par = null;
            ArrayList parameters = null;

            // Returns null when the caller is not a Report, and the foreach then throws a
            // NullReferenceException.
            parameters = GetParameters(Parent, CorePath);
            foreach (object[] param in parameters)
            {
                par = new Parameter();
                // Row columns follow the select order of GetParametersCommand: index 0 is id and
                // index 2 is name.
                par.Name = (string)param[2];
                par.ID = Convert.ToString(param[0]);
                par.Parent = Parent;
                pcl.Add(par);
            }
            return pcl;
        }

        /// <summary>
        /// Returns all the parameters for the current <see cref="Report"/>
        /// </summary>
        /// <returns></returns>
        private ArrayList GetParameters(IEvdaviaObject caller, string CorePath)
        {
            #region Setup

            string Location = RepositoryLocation.GetLocation(caller);

            ArrayList al = null;
            ALDATA.CData objData = new ALDATA.CData(Connectivity.ConnectionString(Location));

            #endregion
            try
            {
                #region Reports
                if (caller is Report)
                {
                    al = objData.GetDataArrayList(GetParametersCommand(Convert.ToInt32(caller.ID)));
                }
                else
                {
                    #region Invalid Parent

                    al = null;

                    #endregion
                }
                #endregion
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return al;
        }

        /// <summary>
        /// Returns the query for retrieving all of this <see cref="Report"/>'s parameters.
        /// </summary>
        /// <returns></returns>
        private string GetParametersCommand(int ReportID)
        {
            string s = "";
            s = "SELECT id, entity_id, name, sequence_id, operator_id FROM report_entity " +
                "WHERE report_id = " + ReportID + " AND report_entity_type_id = 4";

            return s;
        }

        /// <summary>
        /// Launches this <see cref="Report"/> through the integration library
        /// and returns the request number of the launched report.
        /// </summary>
        /// <param name="ParameterValues">
        /// Parameter list for the requested report
        /// </param>
        /// <returns>
        /// The request number
        /// </returns>
        public int Run(params object[] ParameterValues)
        {
            DatabaseConnection dc;
            Integrator olib = new Integrator();
            // An empty CorePath loads the integration library from its default location. A null
            // CorePath would throw here.
            if (GlobalSessionState.CorePath.Length == 0)
                olib.LoadLicenseIntegrationLibrary();
            else
                olib.LoadLicenseIntegrationLibrary(GlobalSessionState.CorePath);

            olib.TenantCode = GlobalSessionState.TenantCode;
            olib.SystemUser.User = GlobalSessionState.SystemUser;
            olib.LanguageCode = GlobalSessionState.CultureCode;
            // User level and maintenance level are passed on only when the library reports support
            // for them.
            if (olib.Specifics.FeautrueSupport.UseUserLevelSecurityMode)
                olib.UserLevel = GlobalSessionState.UserLevel;

            //Set Report Maintenance Level: 2015/02/02
            if (olib.Specifics.FeautrueSupport.UseReportMaintenanceLevels)
                olib.ReportMaintenanceLevel = GlobalSessionState.ReportMaintenanceLevel;

            //Load Application Session Variables: 2014/04/26
            if (GlobalSessionState.SessionVariables != null)
            {
                // The cast assumes every stored value is the concrete SessionVariable type; any
                // other ISessionVariable implementation throws an InvalidCastException.
                foreach (ed.SessionVariable sv in GlobalSessionState.SessionVariables.Values)
                {
                    olib.AddSessionVariable(sv.Name, sv.Value, sv.VisibleAsSystemVariable);
                }
            }


            Repository repository;
            // Connection details are copied from the report's repository, whether it is the parent
            // or reached through a folder. ParameterValues
            // is not passed to the launch.
            if (this.Repository is Repository)
            {
                repository = (Repository)this.Repository;
                dc = (DatabaseConnection)repository.AutoConnection;

                olib.DatabaseConnectionDetails.ConnectionType = dc.ConnectionType;
                olib.DatabaseConnectionDetails.Server = dc.Server;
                olib.DatabaseConnectionDetails.Catalog = dc.Catalog;
                olib.DatabaseConnectionDetails.UserName = dc.User;
                olib.DatabaseConnectionDetails.Password = dc.Password;
            }



            #region Launch Report
            int RequestNumber = olib.Launcher.LaunchReport(Convert.ToInt64(this.ID));
            #endregion

            dc = null;
            repository = null;
            olib = null;

            return RequestNumber;
        }


        public int LogRequest(long OutputFormat, params object[] ParameterValues)
        {
            string strPCB = "";
            if (ParameterValues != null)
            {
                if (ParameterValues.Length > 0)
                {
                    // Only the first value is used, as the whole parameter string; any further
                    // values are ignored.
                    strPCB = ParameterValues[0].ToString();
                }
            }


            int iRequestNumber = 0;
            Application app = (Application)this.Application;
            Repository repository = (Repository)this.Repository;

            try
            {
                string strError = "";
                string strUser = repository.User;
                // A fixed placeholder is stored as the request password, not the user's real one.
                string strPassword = "PSWD";
                int tenantId = 0;

                if (repository.Tenants.Count > 0)
                {
                    foreach (ITenant tenant in repository.Tenants)
                    {
                        // The match is case-insensitive; if codes repeat, the last matching tenant
                        // wins, and when none matches the ID stays 0.
                        if (tenant.Code.ToUpper() == repository.TenantCode.ToUpper())
                        {
                            tenantId = Int32.Parse(tenant.ID);
                        }
                    }
                }


                iRequestNumber = RunReport(Connectivity.SVDConnectionString(this), (int)Convert.ToInt64(this.ID), strUser,
                                            strPassword, (int)OutputFormat, strPCB, "", tenantId);


                #region Throw Error

                // strError is never assigned, so this branch cannot throw.
                if (!String.IsNullOrEmpty(strError))
                {
                    throw new Exception(strError);
                }
                #endregion

                return iRequestNumber;
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                repository = null;
            }
        }

        #region Run Report
        private int RunReport(string ConnectionString, int iReportID, string strUserName,
                               string strPassword, int iFileFormat, string strParams,
                               string strExternalDataFile, int tenantID)
        {
            string strParamCmd = null;
            string strReportName = null;

            strParamCmd = strParams;
            // Example: a report named "Sales" run at 14:05:09.123 on 3 March 2024 gives
            // "Sales_20240303_02_05_09_123". "hh" is a 12-hour clock, so morning and afternoon
            // runs can share a name.
            strReportName = this.Name + "_" + DateTime.Now.ToString("yyyyMMdd_hh_mm_ss_fff");

            // The logged and start times are both the current time, formatted in the current
            // culture.
            return InsertRequest(ConnectionString, iReportID, strReportName, DateTime.Now.ToString(), DateTime.Now.ToString(),
                                  strUserName, strPassword, iFileFormat, strParamCmd, strExternalDataFile, tenantID);

        }
        #endregion

        #region Update Request
        private int InsertRequest(string ConnectionString, int iReportID, string strReportName,
                                   string strTimeLogged, string strStartTime, string strUser,
                                   string strPassword, int iFileFormat, string strParamCmd,
                                   string strExternalDataFile, int tenantID)
        {
            Al.CData objData = null;
            int iRequestId = 0;
            try
            {
                objData = new Al.CData(ConnectionString);
                // The insert and the read below share one open connection, so @@IDENTITY gives
                // this session's new request.
                objData.Connection.Open();

                string strCommand = GetInsertRequestCommand(iReportID, strReportName, strTimeLogged, strStartTime,
                                                             strUser, strPassword, iFileFormat, strParamCmd, strExternalDataFile, tenantID);

                objData.ExecuteScalar(strCommand);

                string sMaxId = GetMaxRequestIdCommand();
                using (IDataReader reader = objData.GetDataReader(sMaxId))
                {
                    iRequestId = GetFirstValue(reader);
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                if (objData != null) objData.DisConnect();
                objData = null;
            }
            return iRequestId;
        }
        #endregion

        #region Helpers
        /// <summary>
        /// Returns the first column of the last row read, or 0 when there are no rows.
        /// </summary>
        private int GetFirstValue(IDataReader iReader)
        {
            int iMaxId = 0;
            while (iReader.Read())
            {
                iMaxId = iReader.GetInt32(0);
            }

            return iMaxId;
        }

        private static string SqlQuote(string value)
        {
            // Doubling single quotes is the only escaping done here; null becomes an empty string
            // literal.
            return value == null ? "" : value.Replace("'", "''");
        }

        private string GetInsertRequestCommand(int iReportID, string strReportName, string strTimeLogged,
                                                string strStartTime, string strUser, string strPassword,
                                                int iFileFormat, string strParamCmd,
                                                string strExternalDataFile, int tenantID)
        {
            string strCommand = "";
            // Names are cut to 50 characters, which can drop the timestamp suffix and make request
            // names collide.
            if (strReportName.Length > 50)
            {
                strReportName = strReportName.Substring(0, 50);
            }

            strCommand = "Insert into request (name, ReportID, TimeLogged, StartTime, UserName, UserPassword, " +
                         "ParameterString, FileFormat, ExternalDataFile, tenant_id) " +
                         "Values('" + SqlQuote(strReportName) + "'," +
                         iReportID + ",'" + SqlQuote(strTimeLogged) + "','" +
                         SqlQuote(strStartTime) + "','" + SqlQuote(strUser) + "','" + SqlQuote(strPassword) + "','" + SqlQuote(strParamCmd) +
                         "'," + iFileFormat + ",'" + SqlQuote(strExternalDataFile) + "', " + tenantID.ToString() + ")";

            return strCommand;
        }

        private string GetMaxRequestIdCommand()
        {
            return "SELECT @@IDENTITY";
        }

        private string GetCorePath()
        {
            if (this.Parent != null)
            {
                if (this.Parent is Folder)
                {
                    // Assumes the chain Folder → Repository → Application; if the chain is
                    // different, the cast throws.
                    return ((Application)this.Parent.Parent.Parent).CorePath;
                }
                else if (this.Parent is Repository)
                {
                    return ((Application)this.Parent.Parent).CorePath;
                }
                else
                {
                    return "";
                }
            }
            else
            {
                return "";
            }
        }

        #endregion

        #region Report Operations

        public void Delete(bool deleteContainer, bool deleteSubReports)
        {


            int reportID = Convert.ToInt32(this.ID);
            string reportName = this.Name;
            // The connection is resolved before the delete so the event can report the ID and name
            // captured beforehand.
            string dbConnection = Connectivity.ConnectionString(RepositoryLocation.GetLocation(this));


            ReportDeletions deleter = new ReportDeletions(dbConnection);
            deleter.DeleteReport(Convert.ToInt32(this.ID), deleteContainer, deleteSubReports);
            deleter = null;

            // The flag is set only when DeleteReport returns without throwing.
            _reportDeleted = true;

            ReportDeletedEventHandler handler = ReportDeleted;
            if (handler != null)
            {
                // Subscribers receive the values captured before the deletion, for cleaning up
                // related data.
                handler(reportID, reportName);
            }
        }



        public void Delete(bool deleteContainer)
        {
            this.Delete(deleteContainer, false);
        }

        public void Delete()
        {
            this.Delete(false, false);

        }

        #endregion
        #endregion

        #region Helpers
        /// <summary>
        /// The numeric values are stored in report_entity.report_entity_type_id, so they must not
        /// be renumbered.
        /// </summary>
        public enum enumRptEntityGroups : int
        {
            eNone = 0,
            eSourceContainer = 1,
            eDisplay = 2,
            eFilter = 3,
            eParameter = 4,
            eSort = 5,
            eOutputTo = 6,
            eAggFilter = 7,
            eAggParameter = 8,
            eUnionChildReport = 9

        }
        #endregion Helpers
	}

}
