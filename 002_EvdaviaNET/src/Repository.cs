/*
 * Presents a report repository as one object covering session settings and lists of tenants,
 * folders, reports, connections and requests. It also handles request-queue upkeep, backup,
 * restore, deletion and import. Most data members first call Connectivity.EnsureMetaDataExists
 * with the session variables, then hand the work to a static data interface, passing this object
 * so it can locate the repository. User, tenant, culture, user level and maintenance level are
 * read from and written to GlobalSessionState rather than held per instance, and so is the
 * password, which is write-only. Deletion and import raise events around the work; deletion events
 * are relayed from a ReportDeletions helper.
 */
using System;
using System.IO;
using Evdavia.NET.Interfaces;
using Evdavia.NET.InternalConnectivity;
using Evdavia.NET.InternalObjects;
using Evdavia.NET.InternalFolderObjects;
using Evdavia.NET.Types;
using Evdavia.NET.InternalRequestObjects;
using Evdavia.NET.Integration.Interfaces;
using System.Reflection;
using Evdavia.NET.Integration.SDK;

namespace Evdavia.NET
{
    /// <summary>
    /// Application casts Parent to IApplication, and the request upkeep methods cast Parent to
    /// Application to read CorePath. Those methods therefore throw when Parent is missing or of
    /// another type.
    /// </summary>
    public class Repository : EvdaviaObject, IRepository
    {
        /// <summary>
        /// Built lazily on the first read of AutoConnection and reused afterwards; only its
        /// ConnectionType is set.
        /// </summary>
        private DatabaseConnection autoConnection;
        /// <summary>
        /// Holds a ReportDeletions helper during one DeleteReport call and is reset to null once
        /// that call returns.
        /// </summary>
        private ReportDeletions del;
        #region events
        /// <summary>
        /// Relayed from ReportDeletions for each report removed, carrying its ID and name.
        /// </summary>
        public delegate void ReportDeletedEventHandler(int ID, string Name);
        public event ReportDeletedEventHandler ReportDeleted;

        public delegate void ReportTemplateDeletedEventHandler(string FileName);
        public event ReportTemplateDeletedEventHandler ReportTemplateDeleted;

        public delegate void ContainerDeletedEventHandler(int ID, string Name);
        public event ContainerDeletedEventHandler ContainerDeleted;

        /// <summary>
        /// Raised just before the COM import call with the importFile argument. ReportImported
        /// follows only if that call returns without throwing.
        /// </summary>
        public delegate void ImportingReportEventHandler(string FileName);
        public event ImportingReportEventHandler ImportingReport;

        public delegate void ReportImportedEventHandler(string FileName);
        public event ReportImportedEventHandler ReportImported;

        /// <summary>
        /// Raised by Delete only when the folder contents were removed. Restored and BackedUp are
        /// raised after the backup routine returns.
        /// </summary>
        public delegate void DeletedEventHandler();
        public event DeletedEventHandler Deleted;

        public delegate void RestoredEventHandler();
        public event RestoredEventHandler Restored;

        public delegate void BackedUpEventHandler();
        public event BackedUpEventHandler BackedUp;
#endregion
        #region properties
        #region IRepository Members
        /// <summary>
        /// Returns the parent cast to IApplication, or null when there is no parent; a parent that
        /// does not implement the interface throws InvalidCastException.
        /// </summary>
        public IApplication Application
        {
            get 
            {
                if (base.Parent != null)
                {
                    return (IApplication)base.Parent;
                } 
                else
                {
                    return null;
                }
            }
        }
        /// <summary>
        /// Read from RepositoryLocation on each access rather than cached; Delete clears the
        /// contents of this folder.
        /// </summary>
        public string Path
        {
            get 
            {
                return RepositoryLocation.GetRepositoryFolderLocation();
            }
        }
        #endregion
        #endregion
        #region methods
        #region IRepository Members

        /// <summary>
        /// Only stores the credentials in GlobalSessionState through the User and Password setters
        /// and checks nothing. CheckUserExists is the call that asks the data layer to
        /// authenticate.
        /// </summary>
        public void Logon(string User, string Password)
        {
            this.User = User;
            this.Password = Password;
        }

        public bool IsSecurityOn()
        {
            #region create metadata infrastructure if necessary
            // Precedes most data-layer queries in this class so that the metadata structures exist
            // before they are read. It receives the current session variables.
            Connectivity.EnsureMetaDataExists(GlobalSessionState.SessionVariables);
            #endregion
            return ObjectDataInterface.GetIsSecurityOn(this);
        }

        public bool CheckUserExists(string TenantCode, string Username, string Password, ref string ReturnMessage)
        {
            #region create metadata infrastructure if necessary
            Connectivity.EnsureMetaDataExists(GlobalSessionState.SessionVariables);
            #endregion
            // ReturnMessage is passed by reference, so the data layer can write a message back to
            // the caller alongside the boolean result.
            return ObjectDataInterface.IsUserAuthenticated(this, TenantCode, Username, Password, ref ReturnMessage);            
        }

        public string User
        {
            get
            {
                return GlobalSessionState.SystemUser;
            }
            set
            {
                GlobalSessionState.SystemUser = value;
            }
        }
        /// <summary>
        /// Write-only: the password goes to GlobalSessionState and cannot be read back through this
        /// object.
        /// </summary>
        public string Password
        {
            set
            {
                GlobalSessionState.SystemUserPassword = value;
            }
        }
        public int UserLevel
        {
            get 
            {
                return GlobalSessionState.UserLevel;
            }
            set
            {
                GlobalSessionState.UserLevel = value;
            }
        }
        public string ReportMaintenanceLevel
        {
            get
            {
                return GlobalSessionState.ReportMaintenanceLevel;
            }
            set
            {
                GlobalSessionState.ReportMaintenanceLevel = value;
            }
        }
        public string TenantCode
        {
            set
            {
                GlobalSessionState.TenantCode = value;
            }
            get
            {
                return GlobalSessionState.TenantCode;
            }
        }
        public string CultureCode
        {
            set
            {
                GlobalSessionState.CultureCode = value;
            }
            get
            {
                return GlobalSessionState.CultureCode;
            }
        }

        public TenantCollection Tenants
        {
            get
            {
                #region create metadata infrastructure if necessary
                Connectivity.EnsureMetaDataExists(GlobalSessionState.SessionVariables);
                #endregion
                return ObjectDataInterface.GetTenants(this);
            }
        }
        public FolderCollection Folders
        {
            get
            {
                #region create metadata infrastructure if necessary
                Connectivity.EnsureMetaDataExists(GlobalSessionState.SessionVariables);
                #endregion
                return ObjectFolderDataInterface.GetFolderObjects(this);
            }
        }
        public ReportCollection Reports
        {
            get
            {
                #region create metadata infrastructure if necessary
                Connectivity.EnsureMetaDataExists(GlobalSessionState.SessionVariables);
                #endregion
                // The report list properties differ only in the four flags and two filters given
                // to GetReportObjects. Reports passes all flags false and empty filters. The
                // Published and Cube variants set the first, second and fourth flags in different
                // mixes, and the ETL variants set the third.
                return ObjectDataInterface.GetReportObjects(this, false, false, false,false,"", "");
            }
        }
        public ReportCollection PublishedReports
        {
            get
            {
                #region create metadata infrastructure if necessary
                Connectivity.EnsureMetaDataExists(GlobalSessionState.SessionVariables);
                #endregion
                return ObjectDataInterface.GetReportObjects(this, true, false, false, true, "", "");
            }
        }
        public ReportCollection CubeReports
        {
            get
            {
                #region create metadata infrastructure if necessary
                Connectivity.EnsureMetaDataExists(GlobalSessionState.SessionVariables);
                #endregion
                return ObjectDataInterface.GetReportObjects(this, false, true, false, true, "", "");
            }
        }
        public ReportCollection PublishedCubeReports
        {
            get
            {
                #region create metadata infrastructure if necessary
                Connectivity.EnsureMetaDataExists(GlobalSessionState.SessionVariables);
                #endregion
                return ObjectDataInterface.GetReportObjects(this, true, true, false, true, "", "");
            }
        }
        public ReportCollection ReportsByType(string SystemCode, string Type)
        {
            #region create metadata infrastructure if necessary
            Connectivity.EnsureMetaDataExists(GlobalSessionState.SessionVariables);
            #endregion
            // The argument order puts Type before SystemCode, the reverse of this method's
            // parameters; the flags match Reports.
            return ObjectDataInterface.GetReportObjects(this, false, false, false, false, Type, SystemCode);
        }

        public ReportCollection ETLs
        {
            get
            {
                #region create metadata infrastructure if necessary
                Connectivity.EnsureMetaDataExists(GlobalSessionState.SessionVariables);
                #endregion
                return ObjectDataInterface.GetReportObjects(this, false, false, true, false, "", "");
            }
        }
        public ReportCollection PublishedETLs
        {
            get
            {
                #region create metadata infrastructure if necessary
                Connectivity.EnsureMetaDataExists(GlobalSessionState.SessionVariables);
                #endregion
                return ObjectDataInterface.GetReportObjects(this, true, false, true, false, "", "");
            }
        }
        
        public ConnectionCollection Connections(int ID)
        {
            #region create metadata infrastructure if necessary
            Connectivity.EnsureMetaDataExists(GlobalSessionState.SessionVariables);
            #endregion
            // The three overloads share one call, passing -1 for the ID and null for the name when
            // that filter is not given. Connections("x") therefore sends -1 together with the
            // name.
            return ObjectDataInterface.GetConnections(this, ID, null);
        }
        public ConnectionCollection Connections(string Name)
        {
            #region create metadata infrastructure if necessary
            Connectivity.EnsureMetaDataExists(GlobalSessionState.SessionVariables);
            #endregion
            return ObjectDataInterface.GetConnections(this, -1, Name); 
        }
        public ConnectionCollection Connections()
        {
            #region create metadata infrastructure if necessary
            Connectivity.EnsureMetaDataExists(GlobalSessionState.SessionVariables);
            #endregion
            return ObjectDataInterface.GetConnections(this, -1, null);
        }
        
        /// <summary>
        /// Built once per Repository. The first read configures an Integrator from the session
        /// state: core path, tenant, user, culture and each session variable. It reads the
        /// connection type from the Integrator's DatabaseConnectionDetails and keeps only that type
        /// in a new DatabaseConnection. Later reads return the cached object even if the session
        /// state has changed since.
        /// </summary>
        public IDatabaseConnectionDetails AutoConnection
        {
            get
            {
                if (this.autoConnection == null)
                {
                    Integrator it = new Integrator();
                    it.LoadLicenseIntegrationLibrary(GlobalSessionState.CorePath);
                    it.TenantCode = GlobalSessionState.TenantCode;
                    it.SystemUser.User = GlobalSessionState.SystemUser;
                    it.LanguageCode = GlobalSessionState.CultureCode;

                    // SessionVariables may be null, in which case no variables are added before
                    // the connection type is read.
                    if (GlobalSessionState.SessionVariables != null)
                    {
                        foreach (Evdavia.NET.Integration.Interfaces.SessionVariable var in GlobalSessionState.SessionVariables.Values)
                        {
                            it.AddSessionVariable(var.Name, var.Value, var.VisibleAsSystemVariable);
                        }
                    }

                    eConnectionTypes ConnType = it.DatabaseConnectionDetails.ConnectionType;

                    this.autoConnection = new DatabaseConnection();
                    this.autoConnection.ConnectionType = ConnType;
                    it = null;
                }
                return this.autoConnection;
            }        
        }
        #endregion
        #region requests
        public RequestCollection Requests
        {
            get 
            {
                #region create metadata infrastructure if necessary
                Connectivity.EnsureMetaDataExists(GlobalSessionState.SessionVariables);
                #endregion
                // The request lists differ only in the status passed; each filters by the current
                // User from GlobalSessionState.
                return RequestObjectDataInterface.GetRequestObjects(this, eRequestStatus.Invalid, User, null);
            }
        }
        public RequestCollection PendingRequests
        {
            get
            {
                #region create metadata infrastructure if necessary
                Connectivity.EnsureMetaDataExists(GlobalSessionState.SessionVariables);
                #endregion
                return RequestObjectDataInterface.GetRequestObjects(this, eRequestStatus.Queued, User, null);
            }
        }
        public RequestCollection ShelledRequests
        {
            get
            {
                #region create metadata infrastructure if necessary
                Connectivity.EnsureMetaDataExists(GlobalSessionState.SessionVariables);
                #endregion
                return RequestObjectDataInterface.GetRequestObjects(this, eRequestStatus.Running_out_of_process, User, null);
            }
        }
        public RequestCollection UserRequests
        {
            get
            {
                #region create metadata infrastructure if necessary
                Connectivity.EnsureMetaDataExists(GlobalSessionState.SessionVariables);
                #endregion
                // Uses the same status and user filter as PendingRequests, so both return the
                // same rows.
                return RequestObjectDataInterface.GetRequestObjects(this, eRequestStatus.Queued, User,  null);
            }
        }
        public void ArchiveRequestsOlderThan(int numberOfDays)
        {
            #region create metadata infrastructure if necessary
            Connectivity.EnsureMetaDataExists(GlobalSessionState.SessionVariables);
            #endregion
            // Casts Parent to Application to get CorePath, as do the other upkeep methods below. A
            // Repository without an Application parent therefore throws here.
            RequestObjectDataInterface.ArchiveRequestsOlderThan(this, ((Application)this.Parent).CorePath, numberOfDays);
        }
        public void PurgeArchivedRequestsOlderThan(int numberOfDays)
        {
            #region create metadata infrastructure if necessary
            Connectivity.EnsureMetaDataExists(GlobalSessionState.SessionVariables);
            #endregion
            RequestObjectDataInterface.PurgeRequestsArchiveOlderThan(this, ((Application)this.Parent).CorePath, numberOfDays);
        }
        public void ApplyRequestTableLimit(int limit)
        {
            #region create metadata infrastructure if necessary
            Connectivity.EnsureMetaDataExists(GlobalSessionState.SessionVariables);
            #endregion
            RequestObjectDataInterface.ApplyRequestTableLimit(this, ((Application)this.Parent).CorePath, limit);
        }
        public void ApplyRequestArchiveTableLimit(int limit)
        {
            #region create metadata infrastructure if necessary
            Connectivity.EnsureMetaDataExists(GlobalSessionState.SessionVariables);
            #endregion
            RequestObjectDataInterface.ApplyRequestArchiveTableLimit(this, ((Application)this.Parent).CorePath, limit);
        }
        public RequestCollection RunningRequests()
        {
            #region create metadata infrastructure if necessary
            Connectivity.EnsureMetaDataExists(GlobalSessionState.SessionVariables);
            #endregion
            return RequestObjectDataInterface.GetRequestObjects(this, eRequestStatus.Running, User, null);
        }
        public RequestCollection HangingRequestsOrTerminationRequested(int hangingForMoreThanMinutes)
        {
            #region create metadata infrastructure if necessary
            Connectivity.EnsureMetaDataExists(GlobalSessionState.SessionVariables);
            #endregion
            // Subtracts the minutes from local time to get a cutoff: at 10:00 with 30 minutes the
            // cutoff is 09:30, and that instant is handed to the data layer. A negative argument
            // moves the cutoff into the future.
            DateTime time = DateTime.Now.AddMinutes(-hangingForMoreThanMinutes);
            return RequestObjectDataInterface.GetHangingRequestsOrTerminationRequestedRequestObjects(this, time);
        }
        public void KillHangingShelledRequests()
        {
            #region create metadata infrastructure if necessary
            Connectivity.EnsureMetaDataExists(GlobalSessionState.SessionVariables);
            #endregion
            RequestObjectDataInterface.KillHangingShelledRequests(this, ((Application)this.Parent).CorePath);
        }
        public void ChangeRequestStatus(int requestID, eRequestStatus newStatus)
        {
            #region create metadata infrastructure if necessary
            Connectivity.EnsureMetaDataExists(GlobalSessionState.SessionVariables);
            #endregion
            RequestObjectDataInterface.ChangeRequestStatus(this, requestID, newStatus);
        }
        public void TerminateRequest(int requestID, string errorDescription)
        {
            #region create metadata infrastructure if necessary
            Connectivity.EnsureMetaDataExists(GlobalSessionState.SessionVariables);
            #endregion
            RequestObjectDataInterface.TerminateRequest(this, requestID, errorDescription);
        }
        public int BusyRequestCount()
        {
            #region create metadata infrastructure if necessary
            Connectivity.EnsureMetaDataExists(GlobalSessionState.SessionVariables);
            #endregion
            return RequestObjectDataInterface.GetBusyRequestCount(this);
        }
        #endregion
        #region methods
        /// <summary>
        /// Runs the backup synchronously and raises BackedUp only if it returns. An exception from
        /// BackupRoutines propagates and no event fires; Restore below behaves the same way.
        /// </summary>
        public void Backup(string backupFile)
        {
            BackupRoutines br = new BackupRoutines();
            br.Backup(backupFile);
            br = null;
            if (BackedUp != null)
                BackedUp();
        }
        public void Restore(string backupFile)
        {
            BackupRoutines br = new BackupRoutines();
            br.Restore(backupFile);
            br = null;
            if (Restored != null)
                Restored();            
        }
        public void DeleteReport(int ID, bool DeleteContainer, bool DeleteSubReports)
        {
            // Each call creates a new ReportDeletions bound to the repository's connection string
            // and subscribes the three relay handlers to it, so one call's events stay separate
            // from another's.
            del = new ReportDeletions(Connectivity.ConnectionString(RepositoryLocation.GetLocation(this)));
            del.ReportDeleted += new ReportDeletions.ReportDeletedEventHandler(del_ReportDeleted);
            del.ContainerDeleted += new ReportDeletions.ContainerDeletedEventHandler(del_ContainerDeleted);
            del.ReportTemplateDeleted += new ReportDeletions.ReportTemplateDeletedEventHandler(del_ReportTemplateDeleted);
            del.DeleteReport(ID, DeleteContainer, DeleteSubReports);            
            del = null;
        }

        /// <summary>
        /// These handlers forward the helper's events to this class's events of the same name,
        /// checking for subscribers first.
        /// </summary>
        void del_ReportTemplateDeleted(string FileName)
        {
            if (ReportTemplateDeleted != null)
                ReportTemplateDeleted(FileName);
        }

        void del_ContainerDeleted(int ID, string Name)
        {
            if (ContainerDeleted != null)
                ContainerDeleted(ID, Name);
        }

        void del_ReportDeleted(int ID, string Name)
        {
            if (ReportDeleted != null)
                ReportDeleted(ID, Name);
        }
        /// <summary>
        /// Convenience overloads: any flag not given is passed as false.
        /// </summary>
        public void DeleteReport(int ID, bool DeleteContainer)
        {
            DeleteReport(ID, DeleteContainer, false);
        }
        public void DeleteReport(int ID)
        {
            DeleteReport(ID, false, false);
        }
        /// <summary>
        /// Fetches the reports with the given system code and type, then deletes each one whose
        /// Revision equals the argument, together with its container and sub-reports. A revision of
        /// 3 deletes only rows with Revision 3, and the deletion happens while the fetched
        /// collection is being enumerated.
        /// </summary>
        public void DeleteReports(string SystemCode, string ReportType, int Revision)
        {
            foreach (Report rep in ReportsByType(SystemCode, ReportType))
            {
                if (rep.Revision == Revision)
                {
                    int ID = Convert.ToInt32(rep.ID);
                    DeleteReport(ID, true, true);
                }
            }
        }

        public void Delete()
        {
            // Raises Deleted only when DeleteDirectoryContents reports success; a false result
            // returns silently.
            if (CommonRoutines.DeleteDirectoryContents(this.Path))
            {
                if (Deleted != null)
                    Deleted();
            }
        }
        /// <summary>
        /// Imports through the COM library. It resolves the repository location and templates
        /// folder and checks that the expanded session file path exists. It then sets the
        /// connection string on the COM object, suppresses its progress window, and invokes
        /// ImportReport with eleven positional arguments. The locals below are fixed: metadata is
        /// requested, a print definition is created, and both template names and the root print
        /// definition name are empty.
        /// </summary>
        public void ImportReport(string importFile, long connectionID, string folderName)
        {
            string saveLocation = RepositoryLocation.GetLocation(this);

            string ExtractionPath = RepositoryLocation.GetTemplatesFolderLocation();

            bool NeedMetaData = true;
            string OverrideTemplateName = "";
            string NewTemplateName = "";
            bool CreatePrintDefinition = true;

            object obj = null;
            Type t = null;
            string programID = "PLINOUT.PLRepOut";
            int AlcDrillTemplateType = 0;
            string rootPrintDefinitionName = "";

            string expandedFile = GlobalSessionState.ExpandFilePath();
            // The existence check is on GlobalSessionState.ExpandFilePath(), not on importFile,
            // and the message names that expanded path.
            if (!File.Exists(expandedFile))
            {
                throw new Exception("The file " + expandedFile + " does not exist");
            }
            
            try
            {
                obj = SharedCOMRoutines.GetCOMLibrary(programID, ref t);
                // Both properties are set on the same obj instance that later receives the
                // ImportReport call.
                t.InvokeMember("ConnectionString", BindingFlags.SetProperty, null, obj, new object[] { Connectivity.ConnectionString(saveLocation) });
                t.InvokeMember("SuppressProgressWindow", BindingFlags.SetProperty, null, obj, new object[] { true });
                //raise importing report event
                if (ImportingReport != null)
                    ImportingReport(importFile);
                // The argument array is positional, so reordering or dropping an entry changes
                // what the COM method receives. ReportImported below is skipped if this call
                // throws.
                t.InvokeMember("ImportReport", BindingFlags.InvokeMethod, null, obj, new object[] { connectionID, ExtractionPath, NewTemplateName, OverrideTemplateName, importFile, folderName, NeedMetaData, expandedFile, AlcDrillTemplateType, rootPrintDefinitionName, CreatePrintDefinition });                
                //raise import complete event
                if (ReportImported != null)
                    ReportImported(importFile);
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {                
                // Clears both references and forces a garbage collection whether the import
                // succeeded or failed.
                obj = null;
                t = null;
                System.GC.Collect();
            }
        }
        public void ImportReport(string importFile, string connectionName, string folderName)
        {
            // Looks up the connection ID by name. A result of 0 or less counts as not found and is
            // reported with the connection name in brackets before the main overload is reached.
            long ConnID = ObjectDataInterface.GetConenctionID(connectionName, this);
            if (ConnID <=0 )
            {
                throw new Exception(string.Format("The connection [{0}] does not exist.",connectionName));
            }
            ImportReport(importFile, ConnID, folderName);
        }
        #endregion
        #endregion
    }
}
