/*
 * Reads the details of a report import file from a COM object and copies them into string and
 * number properties. The constructor does all the work. It sends the file path and the expanded
 * session path to GetReportImportFileDetails, then records the path and the name after the last
 * backslash. It then fills each later property only if the returned array is long enough to hold
 * that slot. Properties whose slot is missing keep their defaults: null for strings and 0 for
 * Revision and TemplateSize.
 */
using System;
using Evdavia.NET.Interfaces;

namespace Evdavia.NET
{
    #region Class: ImportFile
    /// <summary>
    /// Contains properties and methods for working with Import File
    /// </summary>
    public class ImportFile : EvdaviaObject, IImportFile
    {
        #region fields
        #endregion
        #region constructors
        #endregion
        #region properties
        #region IImportFile Members

        public string Checksum { get; set; }
        public string Company { get; set; }
        public string CreationDate { get; set; }
        public string ExportLibVersion { get; set; }
        public string OriginalConnection { get; set; }
        public string OriginalConnectionType { get; set; }
        public string ReportName { get; set; }
        public string FilePath { get; set; }
        public string ReportType { get; set; }
        public long Revision { get; set; }
        public string SourceContainer { get; set; }
        public string SystemType { get; set; }
        public string TemplateName { get; set; }
        public long TemplateSize { get; set; }
        public string TargetFolder { get; set; }
        public string TargetConnection { get; set; }
        #endregion
        #endregion
        #region methods
        #region constructors
        /// <summary>
        /// Calls the COM method with the given path and GlobalSessionState.ExpandFilePath(), and
        /// expects an object array back. Slot 0 is read without a length check, so an empty array
        /// gives IndexOutOfRangeException and a null result gives NullReferenceException. Both go
        /// to the catch block below.
        /// </summary>
        public ImportFile(string File)
        {
            object res;

            try
            {
                string programID = "PLINOUT.PLRepOut";
                string methodName = "GetReportImportFileDetails";

                res = SharedCOMRoutines.CallCOMObjectMethod(programID, methodName, new object[] { File, GlobalSessionState.ExpandFilePath() });

                object[] param = (object[])res;

                this.FilePath = File;                
                base.Name = this.StripFileFromPath(File);
                this.ReportName = param[0].ToString();

                // Each later slot is guarded by the array's upper bound. An array of 4 elements
                // has upper bound 3, so Revision, SourceContainer and Company are set, and every
                // field from CreationDate onwards stays unset.
                if (param.GetUpperBound(0) > 0)
                {
                    // An empty string maps to 0. Any other text goes through Convert.ToInt32, so a
                    // non-numeric value throws FormatException; the int is then widened to the
                    // long property. TemplateSize below follows the same rule.
                    this.Revision = param[1].ToString().Length == 0 ? 0 : Convert.ToInt32(param[1].ToString());
                }

                if (param.GetUpperBound(0) > 1)
                {
                    this.SourceContainer = param[2].ToString();
                }

                if (param.GetUpperBound(0) > 2)
                {
                    this.Company = param[3].ToString();
                }

                if (param.GetUpperBound(0) > 3)
                {
                    this.CreationDate = param[4].ToString();
                }

                if (param.GetUpperBound(0) > 4)
                {
                    this.TemplateName = param[5].ToString();
                }

                if (param.GetUpperBound(0) > 5)
                {
                    this.TemplateSize = param[6].ToString().Length == 0 ? 0 : Convert.ToInt32(param[6].ToString());
                }

                if (param.GetUpperBound(0) > 6)
                {
                    this.Checksum = param[7].ToString();
                }

                if (param.GetUpperBound(0) > 7)
                {
                    this.OriginalConnection = param[8].ToString();
                }

                if (param.GetUpperBound(0) > 8)
                {
                    this.OriginalConnectionType = param[9].ToString();
                }
                
                if (param.GetUpperBound(0) > 9)
                {
                    this.ExportLibVersion = param[10].ToString();
                }

                if (param.GetUpperBound(0) > 10)
                {
                    this.SystemType = param[11].ToString();
                }

                if (param.GetUpperBound(0) > 11)
                {
                    this.ReportType = param[12].ToString();
                }

                if (param.GetUpperBound(0) > 12)
                {
                    this.TargetConnection = param[13].ToString();
                }

                if (param.GetUpperBound(0) > 13)
                {
                    this.TargetFolder = param[14].ToString();
                }                
            }
            catch (Exception ex)
            {
                // Rethrows the inner exception when there is one, so the caller sees the wrapped
                // error instead of its wrapper; otherwise the caught exception is thrown again.
                if (ex.InnerException != null)
                {
                    throw ex.InnerException;
                }
                else
                {
                    throw ex;
                }
            }
            finally
            {
                // Runs on success and failure alike: it drops the reference to the COM result and
                // forces a full garbage collection before control leaves the constructor.
                res = null;
                System.GC.Collect();
            }
        }
        #endregion
        #region implementation
        /// <summary>
        /// Splits on backslash and returns the last piece, so C:\a\b.xml gives b.xml. A path with
        /// no backslash yields one piece with upper bound 0, so the method returns null, and that
        /// null becomes the object's Name.
        /// </summary>
        private string StripFileFromPath(string FullPath)
        {
            string file = null;
            string[] fileArr = null;

            fileArr = FullPath.Split('\\');
            if (fileArr.GetUpperBound(0) > 0)
            {
                file = fileArr[fileArr.GetUpperBound(0)];
            }
            return file;
        }
        #endregion
        #endregion
    }
    #endregion
}
