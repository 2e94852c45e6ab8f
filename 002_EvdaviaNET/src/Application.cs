using System;
using System.Collections.Generic;
using System.IO;
using Evdavia.NET.Interfaces;
using Al = ALDATA;

using Evdavia.NET.InternalConnectivity;

using ed = Evdavia.NET.Integration.Interfaces;

namespace Evdavia.NET
{
    /// <summary>
    /// A Repository system object that exposes a set of correlated reports (and other objects) that can be used for web publication or internal use
    /// </summary>
    [Serializable]
    public class Application : EvdaviaObject,IApplication
    {
        #region Constructors
        /// <summary>
        /// Initializes a new instance of this type and purges the global session state
        /// </summary>
        public Application()
        {
            // Every new instance clears the process-wide session state, so creating a second
            // Application wipes the session variables, paths and tenant code set through any
            // earlier instance.
            GlobalSessionState.PurgeState();
        }

        ~Application()
        {
        }
        #endregion Constructors

        /// <summary>
        /// A <see cref="RepositoryCollection"/> objects that represent all the Repository objects for this application
        /// </summary>  
        public RepositoryCollection Repositories
        {
            get
            {
                try
                {
                    // The metadata check runs on every read of this property, and any exception it
                    // raises propagates to the caller.
                    Connectivity.EnsureMetaDataExists(SessionVariables);
                    // The collection always holds exactly one Repository whose parent is this
                    // application, and a new one is built on each access.
                    Repository rep = new Repository();
                    RepositoryCollection reps = new RepositoryCollection();
                    rep.Parent = this;
                    reps.Add(rep);
                    return reps;
                }
                catch (Exception ex)
                {
                    // Rethrowing this way resets the stack trace to this getter.
                    throw ex;
                }
            }
        }
        /// <summary>
        /// A <see cref="ImportFilesCollection"/> that represents the auto import files for this specific application
        /// </summary>
        public ImportFilesCollection ImportFiles
        {
            get
            {
                ImportFilesCollection importFiles = new ImportFilesCollection();
                // The folder comes from the global session state, so it reflects whatever
                // ReportUpdatePath was last set on any instance.
                string ReportUpdatePath = GlobalSessionState.ReportUpdateFilePath();

                if (!Directory.Exists(ReportUpdatePath))
                {
                    // A missing root folder is an error, whereas missing subfolders are skipped
                    // silently during the recursive scan.
                    throw new Exception(String.Format("The specified Import folder {0} does not exist.", ReportUpdatePath));
                }

                this.AppendImportFiles(ref importFiles, ReportUpdatePath);

                return importFiles;
            }
        }

        #region Import Files

        /// <summary>
        /// Depth-first scan that adds every "*.al_" file in Path and all of its subfolders; the
        /// files of a folder are added before those of its children.
        /// </summary>
        private void AppendImportFiles(ref ImportFilesCollection importFiles, string Path)
        {
            if (Directory.Exists(Path))
            {
                DirectoryInfo DirInfo = new DirectoryInfo(Path);
                // The search pattern also matches longer extensions that begin with ".al_",
                // because of the way short file-name matching works.
                var Files = DirInfo.GetFiles("*.al_");
                foreach (var f in Files)
                {
                    importFiles.Add(new ImportFile(f.FullName));
                }

                foreach (var d in DirInfo.GetDirectories())
                {
                    AppendImportFiles(ref importFiles, d.FullName);
                }
            }
        }

        #endregion Import Files

        #region Methods

        /// <summary>
        /// Backup the selected Repository to the backup file
        /// </summary>
        /// <param name="RepositoryPath">
        /// The path to the repository folder
        /// </param>
        /// <param name="BackupFile">
        /// The name of the backup file, in PKZIP format
        /// </param>
        public void BackupRepository(String RepositoryPath, String BackupFile)
        {
            BackupRoutines backup = new BackupRoutines();
            // The false argument is passed straight through to the backup routine; this method
            // adds nothing else around the call.
            backup.Backup(BackupFile, RepositoryPath, false);
            backup = null;
        }

        /// <summary>
        /// Copy Repository from one folder to another
        /// </summary>
        /// <param name="RepositoryFolder"></param>
        /// <param name="TargetFolder"></param>
        public void CopyRepository(String RepositoryFolder, String TargetFolder)
        {
            DirectoryInfo CurrentDirectory = new DirectoryInfo(RepositoryFolder);
            DirectoryInfo TargetDirectory = new DirectoryInfo(TargetFolder);

            CommonRoutines.CopyAll(CurrentDirectory, TargetDirectory);

            // The handler is copied to a local first, so an unsubscribe on another thread cannot
            // null it between the check and the call.
            RepositoryCopiedEventHandler handler = RepositoryCopied;
            if (handler != null)
            {
                // The event is raised only after CopyAll returns; if the copy throws, subscribers
                // are never notified.
                handler(RepositoryFolder, TargetFolder);
            }

            CurrentDirectory = null;
            TargetDirectory = null;
        }

        #endregion Methods



        #region Session Variables
        /// <summary>
        /// Add a session variable
        /// </summary>
        /// <param name="Name"></param>
        /// <param name="Value"></param>
        /// <param name="IncludeAsSystemVariable"></param>
        public void AddSessionVariable(string Name, string Value, bool IncludeAsSystemVariable)
        {
            ed.SessionVariable sessionVar;

            // The shared dictionary is created lazily, so SessionVariables may still be null until
            // the first variable is added.
            if (GlobalSessionState.SessionVariables == null) GlobalSessionState.SessionVariables = new Dictionary<string, ed.ISessionVariable>();

            sessionVar = new ed.SessionVariable(Name, Value, IncludeAsSystemVariable);
            // Names are unique, and a duplicate name replaces the earlier value instead of
            // throwing. The key comparison uses the dictionary's own comparer.
            if (GlobalSessionState.SessionVariables.ContainsKey(Name))
            {
                GlobalSessionState.SessionVariables.Remove(Name);
                GlobalSessionState.SessionVariables.Add(Name, sessionVar);
            }
            else
            {
                GlobalSessionState.SessionVariables.Add(Name, sessionVar);
            }   
        }

        /// <summary>
        /// Add a session variable
        /// </summary>
        /// <param name="Name"></param>
        /// <param name="Value"></param>
        public void AddSessionVariable(string Name, string Value)
        {
            this.AddSessionVariable(Name, Value, false);
        }

        /// <summary>
        /// Gets or sets the current session variables
        /// </summary>
        public Dictionary<string, ed.ISessionVariable> SessionVariables
        {
            get
            {
                return GlobalSessionState.SessionVariables;
            }
            set
            {
                GlobalSessionState.SessionVariables = value;
            }
        }
        #endregion Session Variables

        #region Events
        public delegate void RepositoryCopiedEventHandler(String from, string to);
        public event RepositoryCopiedEventHandler RepositoryCopied;

        #endregion Events

        #region Properties

        /// <summary>
        /// Gets or sets the Core path of the Evdavia application (must be the full path)
        /// e.g. "C:\Program Files (x86)\Evdavia 6\Evdavia Enterprise 6.2 (Core)\"
        /// </summary>
        public string CorePath
        {
            get
            {
                return GlobalSessionState.CorePath;
            }
            set
            {
                GlobalSessionState.CorePath = value;
            }
        }

        /// <summary>
        /// Gets or sets the ReportUpdatePath of the Evdavia application (must be the full path)
        /// e.g. "C:\Program Files (x86)\Evdavia 6\Evdavia Enterprise 6.2 (Core)\Report_updates\"
        /// </summary>
        public string ReportUpdatePath
        {
            get
            {
                // Reads go through ReportUpdateFilePath() rather than the stored field, so the
                // value returned may be derived rather than the one last set.
                return GlobalSessionState.ReportUpdateFilePath();
            }
            set
            {
                GlobalSessionState.ReportUpdatePath = value;
            }
        }

        #endregion Properties
    }
}
