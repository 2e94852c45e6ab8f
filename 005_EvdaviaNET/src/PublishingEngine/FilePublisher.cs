/*
 * Writes a set of Excel worksheets to disk in the format a directory save directive names, and
 * returns the full paths it wrote. The constructor only stores the directive and the sheet list,
 * and Publish does all the work. Publish first sets the static
 * WorkbookPublisher.ChangeFormulaeToValues flag, which the stream builders then read, so that flag
 * is shared across callers. It then writes either one combined file or one file per visible sheet,
 * calling ensureDirectories before each write.
 */
using System;
using System.Collections.Generic;
using System.IO;

using Excel = Microsoft.Office.Interop.Excel;

using Evdavia.NET.Publishing;
using Evdavia.NET.ExcelPublishingUtilities;
using Evdavia.NET.ExcelStringParser;

namespace Evdavia.NET.PublishingEngine {
	public class FilePublisher {
		private DirectoryFileSaveDirective _directive;
		private List<object> _excelWorkSheets;

		public FilePublisher(DirectoryFileSaveDirective Directive, List<object> ExcelWorkSheetsList) {
			this._directive = Directive;
			this._excelWorkSheets = ExcelWorkSheetsList;
		}

		public List<string> Publish() {
			// Formulas become values unless a Formulas setting exists and asks to include them; a
			// null setting keeps true.
			WorkbookPublisher.ChangeFormulaeToValues = true;
			if (this._directive.FileDetails.Formulas != null) {
				if (this._directive.FileDetails.Formulas.fileFormulas == Evdavia.NET.Publishing.Interfaces.eFileFormulas.eIncludeFormulas) {
					WorkbookPublisher.ChangeFormulaeToValues = false;
				} else {
					WorkbookPublisher.ChangeFormulaeToValues = true;
				}
			}
			byte[] stream = new byte[1000000];
			string ext = ".tmp";
			string distributedFile = "";
			List<string> publishedFiles = new List<string>();
			// Only XLSX, XLSM, XLS and MHT can be combined into one file; HTML, PDF and any
			// directive asking for separate documents fall through to the per-sheet loop.
			if (this._directive.FileDetails.DistributeSeparateDocs == false) {
				if ((this._directive.FileDetails.Format.fileFormat == Evdavia.NET.Publishing.Interfaces.eFileFormat.eXLSX)
						|| (this._directive.FileDetails.Format.fileFormat == Evdavia.NET.Publishing.Interfaces.eFileFormat.eXLSM)
						|| (this._directive.FileDetails.Format.fileFormat == Evdavia.NET.Publishing.Interfaces.eFileFormat.eXLS)
						|| (this._directive.FileDetails.Format.fileFormat == Evdavia.NET.Publishing.Interfaces.eFileFormat.eMHT)) {

					// Each entry is cast to Excel.Worksheet, so a non-worksheet object in the list
					// throws here.
					List<object> worksheets = new List<object>();
					foreach (Excel.Worksheet worksheet in this._excelWorkSheets) {
						worksheets.Add(worksheet);
					}

					switch (this._directive.FileDetails.Format.fileFormat) {
						case Evdavia.NET.Publishing.Interfaces.eFileFormat.eXLSX:
							stream = WorkbookPublisher.GetXLSXStream(worksheets);
							ext = ".xlsx";
							break;
						case Evdavia.NET.Publishing.Interfaces.eFileFormat.eXLSM:
							stream = WorkbookPublisher.GetXLSXStream(worksheets);
							ext = ".xlsx";
							break;
						case Evdavia.NET.Publishing.Interfaces.eFileFormat.eXLS:
							stream = WorkbookPublisher.GetXLSStream(worksheets);
							ext = ".xls";
							break;
						case Evdavia.NET.Publishing.Interfaces.eFileFormat.eMHT:
							stream = WorkbookPublisher.GetMHTStream(worksheets);
							ext = ".mht";
							break;
					}
					ensureDirectories(this._directive.Location);
					// Example: Location C:\Out, FileName Report and XLSX give C:\Out\Report.xlsx;
					// WriteAllBytes overwrites an existing file.
					distributedFile = this._directive.Location + "\\" + this._directive.FileDetails.FileName + ext;
					File.WriteAllBytes(distributedFile, stream);
					publishedFiles.Add(distributedFile);
					return publishedFiles;
				}
			}

			foreach (Excel.Worksheet worksheet in this._excelWorkSheets) {
				List<object> workSheets = new List<object>();
				workSheets.Add(worksheet);

				// Hidden sheets get no file here, although the combined branch above includes
				// every sheet.
				if (worksheet.Visible == Microsoft.Office.Interop.Excel.XlSheetVisibility.xlSheetVisible) {
					switch (this._directive.FileDetails.Format.fileFormat) {
						case Evdavia.NET.Publishing.Interfaces.eFileFormat.eXLSX:
							stream = WorkbookPublisher.GetXLSXStream(workSheets);
							ext = ".xlsx";
							break;
						case Evdavia.NET.Publishing.Interfaces.eFileFormat.eXLSM:
							stream = WorkbookPublisher.GetXLSXStream(workSheets);
							ext = ".xlsx";
							break;
						case Evdavia.NET.Publishing.Interfaces.eFileFormat.eXLS:
							stream = WorkbookPublisher.GetXLSStream(workSheets);
							ext = ".xls";
							break;
						case Evdavia.NET.Publishing.Interfaces.eFileFormat.eHTML:
							stream = WorkbookPublisher.GetHTMLStream(worksheet);
							ext = ".html";
							break;
						case Evdavia.NET.Publishing.Interfaces.eFileFormat.eMHT:
							stream = WorkbookPublisher.GetMHTStream(workSheets);
							ext = ".mht";
							break;
						case Evdavia.NET.Publishing.Interfaces.eFileFormat.ePDF:
							stream = WorkbookPublisher.GetPDFStream(worksheet);
							ext = ".pdf";
							break;
					}
					string sheetname = worksheet.Name;
					ensureDirectories(this._directive.Location);
					// Example: sheet Sales, FileName Report and PDF give C:\Out\Report_Sales.pdf.
					distributedFile = this._directive.Location + "\\" + this._directive.FileDetails.FileName + "_" + sheetname + ext;
					File.WriteAllBytes(distributedFile, stream);
					publishedFiles.Add(distributedFile);
				}
			}
			return publishedFiles;
		}

		/// <summary>
		/// Peels backslash-separated segments off the end until an existing folder or no backslash
		/// remains, then creates them outermost first: for C:\Out\A\B with only C:\Out present it
		/// collects B, A and creates C:\Out\A, then C:\Out\A\B; empty segments are dropped.
		/// </summary>
		private void ensureDirectories(string path) {
			List<string> attempts = new List<string>();
			int index = -1;
			string last = "";
			while (!Directory.Exists(path)) {
				index = path.LastIndexOf("\\");
				if (index == -1) {
					break;
				}

				last = path.Substring(index);
				last = last.Replace("\\", "");

				if (last != "") {
					attempts.Add(last);
				}

				path = path.Remove(index);
			}

			for (int i = attempts.Count - 1; i >= 0; i--) {
				path = path + "\\" + attempts[i];
				Directory.CreateDirectory(path);
			}
		}
	}
}
