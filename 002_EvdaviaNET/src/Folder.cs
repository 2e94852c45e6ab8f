using Evdavia.NET;
using Evdavia.NET.InternalObjects;
using Evdavia.NET.Interfaces;
using Evdavia.NET.Types;

namespace Evdavia.NET
{
    /// <summary>
    /// Repository Folder
    /// </summary>
    /// <remarks>
    /// Folder represents a repository folder and gives access to
    /// the repository, application and the reports it contains
    /// </remarks>
    public class Folder : EvdaviaObject, IFolder
    {

        /// <summary>
        /// The repository that this folder is created in
        /// </summary>
        public IRepository Repository
        {
            get
            {
                // A folder's parent is expected to be its repository. The cast throws if it is
                // some other type.
                if ((Parent != null))
                    return (IRepository)Parent;
                return null;
            }
        }

        /// <summary>
        /// The application object that the repository that this folder is created in that contains it
        /// </summary>
        public IApplication Application
        {
            get
            {
                if ((Repository != null))
                    return Repository.Application;
                return null;
            }
        }

        /// <summary>
        /// Returns a list of all reports in the folder (Cube,Published,Unpublished,ETL)
        /// </summary>
        public ReportCollection Reports
        {
            get
            {
                // A is never used, but the cast still throws if Parent or Parent.Parent is null or
                // is not an Application.
                Application A = (Application)Parent.Parent;
                // The flags passed are published, cube, ETL and a fourth flag whose meaning is not
                // shown. This getter passes all four as false, and every read queries the store
                // again.
                return ObjectDataInterface.GetReportObjects(this, false, false, false, false, "", "");
            }
        }

        /// <summary>
        /// Returns a list of published reports in the folder (cubes and reports)
        /// </summary>
        public ReportCollection PublishedReports
        {
            get
            {
                Application A = (Application)Parent.Parent;
                // Published cubes and reports: published is true, ETL is false and the fourth flag
                // is true.
                return ObjectDataInterface.GetReportObjects(this, true, false, false, true, "", "");
            }
        }

        /// <summary>
        /// Returns a list of all cubes in the folder
        /// </summary>
        public ReportCollection CubeReports
        {
            get
            {
                Application A = (Application)Parent.Parent;
                return ObjectDataInterface.GetReportObjects(this, false, true, false, true, "", "");
            }
        }

        /// <summary>
        /// Returns a list of all published cubes in the folder
        /// </summary>
        public ReportCollection PublishedCubeReports
        {
            get
            {
                Application A = (Application)Parent.Parent;
                return ObjectDataInterface.GetReportObjects(this, true, true, false, true, "", "");
            }
        }

        /// <summary>
        /// Returns a list of all ETLs in the folder
        /// </summary>
        public ReportCollection ETLs
        {
            get
            {
                Application A = (Application)Parent.Parent;
                // ETLs pass the ETL flag as true and the fourth flag as false, unlike the cube and
                // report lists.
                return ObjectDataInterface.GetReportObjects(this, false, false, true, false, "", "");
            }
        }

        /// <summary>
        /// Returns a list of published ETLS in the folder
        /// </summary>
        public ReportCollection PublishedETLs
        {
            get
            {
                Application A = (Application)Parent.Parent;
                return ObjectDataInterface.GetReportObjects(this, true, false, true, false, "", "");
            }
        }
    }        
}
