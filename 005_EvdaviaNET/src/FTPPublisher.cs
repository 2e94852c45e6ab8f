/*
 * Writes Excel worksheets to temporary files and uploads them to an FTP server. The first
 * constructor converts the worksheets right away through ConvertWorkSheetIntoFile. That fills
 * _TransferFiles with one combined workbook file or one file per visible sheet, depending on the
 * directive's format and its DistributeSeparateDocs setting. The second constructor queues a file
 * that already exists. Publish then uploads the queued files in list order and afterwards deletes
 * them, so a constructor must run before Publish, and the queued files do not outlive it.
 */
namespace Evdavia.NET
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Net;
    using Evdavia.NET.ExcelPublishingUtilities;
    using Evdavia.NET.PublishingEngine;
    using Evdavia.NET.Publishing;
    using Evdavia.NET.Publishing.Interfaces;
    using Microsoft.Office.Interop.Excel;


    public class FTPPublisher
    {

        private Publishing.FTPDirective _directive;
        private List<object> _ExcelWorkSheets;
        /// <summary>
        /// Files queued for upload. After the uploads, Publish deletes every one of them that still
        /// exists on disk, including a file passed to the second constructor.
        /// </summary>
        private List<FileInfo> _TransferFiles = new List<FileInfo>();
        /// <summary>
        /// Conversion runs inside the constructor, so Excel export and temp-file errors surface
        /// when the object is created, before any FTP connection is opened.
        /// </summary>
        public FTPPublisher(Publishing.FTPDirective Directive, List<object> ExcelWorkSheetsList)
        {
            this._directive = Directive;
            this._ExcelWorkSheets = ExcelWorkSheetsList;
            this.ConvertWorkSheetIntoFile();
        }

        public FTPPublisher(Publishing.FTPDirective Directive, FileInfo transferFile)
        {
            this._directive = Directive;
            this._TransferFiles.Add(transferFile);
        }

        /// <summary>
        /// Sets the shared formula switch, exports the worksheets to bytes through
        /// WorkbookPublisher, writes each result under the system temp folder and adds its FileInfo
        /// to _TransferFiles.
        /// </summary>
        private void ConvertWorkSheetIntoFile()
        {
            // This static switch is shared by every WorkbookPublisher call that follows. It
            // defaults to values only and is changed by the directive's formula setting.
            Evdavia.NET.ExcelPublishingUtilities.WorkbookPublisher.ChangeFormulaeToValues = true;
            // With no Formulas setting the switch stays true. Only eIncludeFormulas keeps
            // formulas; any other value turns them into values.
            if (_directive.FileDetails.Formulas != null)
            {
                if (_directive.FileDetails.Formulas.fileFormulas == eFileFormulas.eIncludeFormulas)
                    WorkbookPublisher.ChangeFormulaeToValues = false;
                else
                    WorkbookPublisher.ChangeFormulaeToValues = true;
            }
            // If the format matches no switch case, the first file written gets this zero-filled
            // buffer and the .tmp extension. In the per-sheet loop, later sheets then keep the
            // previous sheet's bytes and extension.
            var stream = new byte[1000000];
            string FileExtension = ".tmp";
            List<object> excelList = new List<object>();

            // Each element is cast to Worksheet here, so a list holding anything else throws
            // InvalidCastException before any file is written.
            foreach (Worksheet sheet in this._ExcelWorkSheets)
            {
                excelList.Add(sheet);
            }

            // A single combined file is built only when separate documents are off and the format
            // can hold several sheets. HTML and PDF are exported from one worksheet at a time, so
            // they always take the per-sheet branch, even when separate documents are off.
            if (!this._directive.FileDetails.DistributeSeparateDocs && (_directive.FileDetails.Format.fileFormat == eFileFormat.eXLSX || _directive.FileDetails.Format.fileFormat == eFileFormat.eXLSM || _directive.FileDetails.Format.fileFormat == eFileFormat.eXLS || _directive.FileDetails.Format.fileFormat == eFileFormat.eMHT))
            {

                switch (_directive.FileDetails.Format.fileFormat)
                {
                    case eFileFormat.eXLSX:
                        stream = WorkbookPublisher.GetXLSXStream(excelList);
                        FileExtension = ".xlsx";
                        break;
                    // An XLSM request goes through the XLSX export and is saved with the .xlsx
                    // extension.
                    case eFileFormat.eXLSM:
                        stream = WorkbookPublisher.GetXLSXStream(excelList);
                        FileExtension = ".xlsx";
                        break;
                    case eFileFormat.eXLS:
                        stream = WorkbookPublisher.GetXLSStream(excelList);
                        FileExtension = ".xls";
                        break;
                    case eFileFormat.eMHT:
                        stream = WorkbookPublisher.GetMHTStream(excelList);
                        FileExtension = ".mht";
                        break;
                    default:
                        break;
                }

                string _tempPath;
                string _transferFile = "";
                string _timeStamp;
                _tempPath = Path.GetTempPath();
                _transferFile = "";
                _timeStamp = "";
                _transferFile = _tempPath + "\\";
                // The name is FileName, an underscore, the current time as a Windows file time, an
                // underscore, then the extension. For example, FileName Report, file time
                // 133000000000000000 and XLSX give Report_133000000000000000_.xlsx.
                _timeStamp = this._directive.FileDetails.FileName + "_" + DateTime.Now.ToFileTime().ToString().Replace("/", "_") + "_" + FileExtension;
                File.WriteAllBytes(_transferFile + _timeStamp, stream);
                this._TransferFiles.Add(new FileInfo(_transferFile + _timeStamp));
            }
            else
            {
                // Sheets that are hidden or very hidden are skipped here, whereas the combined
                // branch above passes every sheet regardless of visibility.
                foreach (Worksheet worksheet in this._ExcelWorkSheets)
                {
                    if (worksheet.Visible == XlSheetVisibility.xlSheetVisible)
                    {
                        // A fresh one-item list for each sheet makes every export contain only
                        // that sheet.
                        excelList = new List<object>();
                        excelList.Add(worksheet);
                        switch (this._directive.FileDetails.Format.fileFormat)
                        {
                            case eFileFormat.eXLSX:
                                stream = WorkbookPublisher.GetXLSXStream(excelList);
                                FileExtension = ".xlsx";
                                break;
                            case eFileFormat.eXLSM:
                                stream = WorkbookPublisher.GetXLSXStream(excelList);
                                FileExtension = ".xlsx";
                                break;
                            case eFileFormat.eXLS:
                                stream = WorkbookPublisher.GetXLSStream(excelList);
                                FileExtension = ".xls";
                                break;
                            case eFileFormat.eHTML:
                                stream = WorkbookPublisher.GetHTMLStream(worksheet);
                                FileExtension = ".html";
                                break;
                            case eFileFormat.eMHT:
                                stream = WorkbookPublisher.GetMHTStream(excelList);
                                FileExtension = ".mht";
                                break;
                            case eFileFormat.ePDF:
                                stream = WorkbookPublisher.GetPDFStream(worksheet);
                                FileExtension = ".pdf";
                                break;
                            default:
                                break;
                        }

                        var tempPath = Path.GetTempPath();
                        var transferFile = "";
                        var timeStamp = "";
                        var sheetName = worksheet.Name;
                        transferFile = tempPath + "\\";
                        // The sheet name sits between the file name and the time stamp. Sheets
                        // Sales and Costs therefore give Report_Sales_..._.pdf and
                        // Report_Costs_..._.pdf, which stay distinct even within one file-time
                        // tick.
                        timeStamp = this._directive.FileDetails.FileName + "_" + sheetName + "_"
                            + DateTime.Now.ToFileTime().ToString().Replace("/", "_") + "_" + FileExtension;
                        File.WriteAllBytes(transferFile + timeStamp, stream);
                        this._TransferFiles.Add(new FileInfo(transferFile + timeStamp));
                    }
                }   //One File per Sheet
            }
        }

        /// <summary>
        /// Uploads each queued file with its own FtpWebRequest in binary mode, then deletes the
        /// temporary files. An exception from any upload is rethrown at once, which stops the loop
        /// and skips the deletion pass.
        /// </summary>
        public void Publish()
        {

            var _FileDetails = this._directive.FileDetails;
            string _folder = this._directive.Folder;
            string _Server = this._directive.Server;
            string _UserName = this._directive.Username;
            string _Password = this._directive.Password;
            int _PortNo = this._directive.PortNumber;

            Exception exceptionOccurred = null;


            foreach (FileInfo transfer in this._TransferFiles)
            {
                string fileDestination = "";
                FtpWebRequest request;
                if (_folder != "" && _folder != null)
                {
                    fileDestination = (_Server.ToLower().Contains("ftp://") ? "" : "ftp://") + _Server + "/" + _folder + "/" + transfer.Name;
                    request = (FtpWebRequest)FtpWebRequest.Create(new Uri(fileDestination));
                }
                else
                {
                    if (_Server.ToLower().Contains("ftp://"))
                    {
                        fileDestination = _Server + "/" + transfer.Name;
                    }
                    else
                    {
                        fileDestination = "ftp://" + _Server + "/" + transfer.Name;
                    }
                    request = (FtpWebRequest)FtpWebRequest.Create(new Uri(fileDestination));
                }

                request.Credentials = new NetworkCredential(_UserName, _Password);
                // With KeepAlive false, the control connection is closed after each upload rather
                // than reused for the next file.
                request.KeepAlive = false;
                request.Method = WebRequestMethods.Ftp.UploadFile;
                request.UseBinary = true;
                request.ContentLength = transfer.Length;

                const int BufferSize = 2048;
                var content = new byte[BufferSize];

                var fs = transfer.OpenRead();

                try
                {
                    var stream = request.GetRequestStream();

                    // Copies the file in 2048-byte chunks. Read returns 0 only at end of file,
                    // which ends the loop, and each write sends just the dataRead bytes that were
                    // actually filled.
                    int dataRead = fs.Read(content, 0, BufferSize);

                    while (dataRead != 0)
                    {
                        stream.Write(content, 0, dataRead);
                        dataRead = fs.Read(content, 0, BufferSize);
                    }

                    stream.Close();
                    fs.Close();
                }
                catch (Exception ex)
                {
                    exceptionOccurred = ex;
                    throw exceptionOccurred;
                }
            }

            // This pass is reached only when every upload returned without throwing. Files that
            // are already gone are skipped by the Exists check.
            foreach (FileInfo transfer in this._TransferFiles)
            {
                // This check and the delete both use FullName.
                if (File.Exists(transfer.FullName))
                {
                    File.Delete(transfer.FullName);
                }
            }
        }
    }
}
