/*
 * Holds a report parameter's value, default, data type and operator settings, and reaches its
 * owning report, folder, repository and application by walking up from Parent. Each of these links
 * returns null when Parent is not a Report, or when the report's own link is null or of a
 * different class. Lookup values are fetched on demand: SetLookupInfo stores a connection string
 * and SQL statement, and GetLookupData later runs them, so it must be called first.
 */
using Evdavia.NET.Interfaces;
using Evdavia.NET.Types;
using ALDATA;

namespace Evdavia.NET
{
    public class Parameter : EvdaviaObject, IParameter
    {

        #region Private Variable Declarations

        /// <summary>
        /// Both lookup fields are set only by SetLookupInfo and read only by GetLookupData.
        /// </summary>
        private string _lookupConnectionString;
        private string _lookupSQLStatement;

        #endregion


        #region Public Properties

        public IReport Report
        {
            get 
            {
                if (this.Parent != null )
                {
                    // A Parent of any other class yields null rather than a cast exception.
                    if (this.Parent is Report )
                    {
                        return (IReport)this.Parent;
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

        public IFolder Folder
        {
            get
            {
                IFolder _folder = null;
                // Report is read again at each step, and each read re-checks Parent.
                if (this.Report != null)
                {
                    if (this.Report.Folder != null)
                    {
                        // A folder that implements IFolder but is not the Folder class is dropped,
                        // so the result is null.
                        if (this.Report.Folder is Folder)
                        {
                            _folder = this.Report.Folder;
                        }
                    }
                }
                return _folder;
            }
        }

        public IRepository Repository
        {
            get
            {
                IRepository _repository = null;
                if (this.Report != null)
                {
                    if (this.Report.Repository != null)
                    {
                        // As with Folder, only the concrete Repository class is passed through.
                        if (this.Report.Repository is Repository)
                        {
                            _repository = this.Report.Repository;
                        }
                    }
                }
                return _repository;
            }
        }

        public IApplication Application
        {
            get
            {
                IApplication _application = null;
                if (this.Report != null)
                {
                    if (this.Report.Application != null)
                    {
                        // Only the concrete Application class is passed through; anything else
                        // gives null.
                        if (this.Report.Application is Application)
                        {
                            _application = this.Report.Application;
                        }
                    }
                }
                return _application;
            }
        }


        #endregion
        
        public object Value { get; set; }

        public object DefaultValue { get; set; }

        public long DataType { get; set; }

        public string DataTypeDescription { get; set; }

        public bool HasLookup { get; set; }

        public bool IsDateLookup { get; set; }

        public int OperatorID { get; set; }

        public string OperatorDesc { get; set; }

        public object[] GetLookupData()
        {

            // A new CData is built from the stored connection string on every call, and the
            // query's result list is copied into an array.
            var _data = new CData(_lookupConnectionString);
            return _data.GetDataArrayList(_lookupSQLStatement).ToArray();
        }

        /// <summary>
        /// A later call replaces both values, so the next GetLookupData runs the newest query.
        /// </summary>
        internal void SetLookupInfo(string lookupConnectionString, string lookupSQLStatement)
        {
            _lookupConnectionString = lookupConnectionString;
            _lookupSQLStatement = lookupSQLStatement;
        }

    }
}
