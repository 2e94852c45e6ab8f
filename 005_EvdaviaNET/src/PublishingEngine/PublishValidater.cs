/*
 * Checks a workbook's distribution setup and returns a readable report of problems, or an empty
 * string when nothing needs reporting. It reaches Excel only through late-bound reflection on
 * plain objects. It reads the repository path from a workbook named range, finds directive files
 * under its Distribution folder and groups the workbook's sheet links by directive file. Links to
 * missing sheets are dropped and saved back. Each directive is then checked for a missing folder,
 * an FTP host that cannot be pinged, no email recipients, or malformed addresses, and each kind of
 * problem becomes a localized section of the report.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using Microsoft.VisualBasic;
using Excel = Microsoft.Office.Interop.Excel;

using Evdavia.NET.Publishing;
using Evdavia.NET.ExcelStringParser;

namespace Evdavia.NET.PublishingEngine {
	public class PublishValidater {
		private const string DISTRIBUTIONDIRECTIVE_FILE_EXTENSION = ".rul";
		
		/// <summary>
		/// Adds the directive extension when absent: Monthly becomes Monthly.rul, and Monthly.rul
		/// is returned unchanged; null or empty input is returned as given.
		/// </summary>
		public static string GetDirectiveFileNameFromName(string directiveName) {
			if (String.IsNullOrEmpty(directiveName)) return directiveName;

			if (!directiveName.EndsWith(DISTRIBUTIONDIRECTIVE_FILE_EXTENSION)) {
				return directiveName + DISTRIBUTIONDIRECTIVE_FILE_EXTENSION;
			} else {
				return directiveName;
			}
		}

		/// <summary>
		/// Removes every .rul occurrence, then keeps only the text after the last backslash:
		/// C:\Repo\Distribution\Monthly.rul gives Monthly.
		/// </summary>
		public static string GetDirectiveNameFromFileName(string directiveFileName) {
			if (String.IsNullOrEmpty(directiveFileName)) return directiveFileName;

			string name = directiveFileName.Replace(DISTRIBUTIONDIRECTIVE_FILE_EXTENSION, "");
			if (name.IndexOf("\\") >= 0) name = name.Substring(name.LastIndexOf("\\") + 1);
			return name;
		}

		private string WrapPath(string Path) {
			if (String.IsNullOrEmpty(Path)) return Path;
			// Ensures exactly one trailing backslash is added when missing: C:\Repo gives C:\Repo\
			// and C:\Repo\ is unchanged.
			return (Path + (Strings.Right(Path, 1) == "\\" ? "" : "\\"));
		}

		/// <summary>
		/// Strips a value of the form ="C:\Repo": the first = is removed, Mid from 2 drops the
		/// opening quote and Left drops the closing one, leaving C:\Repo.
		/// </summary>
		private string NamedRangeToString(string NameRange) {
			string s = Strings.Replace(NameRange, "=", "", 1, 1, CompareMethod.Text);
			s = Strings.Mid(s, (2));
			s = Strings.Left(s, Strings.Len(s) - 1);
			return s;
		}

		private string GetMetaDataPath(object workbook) {

			string metadataPath = "";
			// Missing range is an error; a present range whose stripped value is empty yields an
			// empty path, so the directive folder becomes the relative Distribution\.
			if (DoesWorkBookNamedRangeExist(workbook, "ENG_BI_REPOS_PATH")) {
				object nRange = GetWorkbookNamedRangeByName(workbook, "ENG_BI_REPOS_PATH");
				string NamedRange = (string)(nRange.GetType().InvokeMember("Value",
				System.Reflection.BindingFlags.GetProperty,
				null,
				nRange, null));

				metadataPath = NamedRangeToString(NamedRange);

			} else {
				throw new Exception(string.Format(LangResource.GetResValue("PUBENG_ERRMSG_BIREPOSPATH_NAMEDRANGE_NOTEXIST", "{0} named range does not exist"), "ENG_BI_REPOS_PATH"));
			}

			if (metadataPath.Length > 0) {
				metadataPath = WrapPath(metadataPath);
			}

			return metadataPath;
		}

		private string GetPublishingDirectivePath(object workbook) {
			// Example: C:\Repo\ gives C:\Repo\Distribution\.
			return (GetMetaDataPath(workbook) + @"Distribution\");
		}

		private bool EmailAddressCheck(string emailAddress) {
			string pattern = @"^[a-zA-Z][\w\.-]*[a-zA-Z0-9]@[a-zA-Z0-9][\w\.-]*[a-zA-Z0-9]\.[a-zA-Z][a-zA-Z\.]*[a-zA-Z]$";
			System.Text.RegularExpressions.Match match = System.Text.RegularExpressions.Regex.Match(emailAddress, pattern);
			if (match.Success) {
				return true;
			} else {
				return false;
			}
		}

		private bool DoesWorkBookNamedRangeExist(object workbook, string namedRangeName) {
			return (GetWorkbookNamedRangeByName(workbook, namedRangeName) != null);
		}

		/// <summary>
		/// Excel collections are indexed from 1. Only the workbook's name is upper-cased before
		/// comparing, so callers must pass namedRangeName already in upper case to get a match.
		/// </summary>
		private object GetWorkbookNamedRangeByName(object workbook, string namedRangeName) {
			if (string.IsNullOrEmpty(namedRangeName)) return null;
			
			object names = workbook.GetType().InvokeMember("Names", System.Reflection.BindingFlags.GetProperty, null, workbook, null);
			int nameCount = (int)(names.GetType().InvokeMember("Count", BindingFlags.GetProperty, null, names, null));
			for (int i = 1; i <= nameCount; i++) {
				object name =  names.GetType().InvokeMember("Item", System.Reflection.BindingFlags.InvokeMethod, null, names, new object[] { i });
				var currentRangeName = (string)(name.GetType().InvokeMember("Name" , System.Reflection.BindingFlags.GetProperty, null,name , null));
				if (currentRangeName.ToUpper() == namedRangeName) {
					return name;
				}
			}

			return null;
		}

		private bool DoesWorksheetExist(object workbook, string sheetName) {
			return (GetWorksheetByName(workbook, sheetName) != null);
		}

		/// <summary>
		/// Matches sheet names without regard to case by upper-casing both sides; the indexed
		/// Worksheets property returns the i-th sheet.
		/// </summary>
		private object GetWorksheetByName(object workbook, string sheetName) {
			if (string.IsNullOrEmpty(sheetName)) return null;

			object worksheets = workbook.GetType().InvokeMember("Worksheets" , System.Reflection.BindingFlags.GetProperty, null,workbook , null);
			int worksheetCount = (int)(worksheets.GetType().InvokeMember("Count", BindingFlags.GetProperty, null, worksheets, null));
			for (int i = 1; i <= worksheetCount; i++) {
				object worksheet = workbook.GetType().InvokeMember("Worksheets", System.Reflection.BindingFlags.GetProperty, null, workbook, new object[] { i });
				var worksheetName = (string)(worksheet.GetType().InvokeMember("Name" , System.Reflection.BindingFlags.GetProperty, null,worksheet , null));
				if (worksheetName.ToUpper() == sheetName.ToUpper()) {
					return worksheet;
				}
			}

			return null;
		}

		public bool isValidUrl(string url) {
			// Requires an http, https or ftp scheme, a host ending in a dot and two or three
			// letters, an optional port, and a final character that is not a dot, comma,
			// parenthesis or white space.
			string pattern = @"^(http|https|ftp)\://[a-zA-Z0-9\-\.]+\.[a-zA-Z]{2,3}(:[a-zA-Z0-9]*)?/?([a-zA-Z0-9\-\._\?\,\'/\\\+&amp;%\$#\=~])*[^\.\,\)\(\s]$";
			System.Text.RegularExpressions.Regex reg = new System.Text.RegularExpressions.Regex(pattern, System.Text.RegularExpressions.RegexOptions.IgnoreCase | System.Text.RegularExpressions.RegexOptions.Compiled);
			return reg.IsMatch(url);
		}

		private string StripUrlHeaders(string ServerName) {
			string _ServerName = ServerName;
			_ServerName = _ServerName.ToLower();
			_ServerName = _ServerName.Replace("ftp://", "");
			_ServerName = _ServerName.Replace("http://", "");
			_ServerName = _ServerName.Replace("https://", "");
			return _ServerName;
		}

		/// <summary>
		/// Cuts the name at its first slash and returns true (host/dir becomes host), otherwise
		/// lower-cases it and returns false; either way the ref argument receives the result.
		/// </summary>
		public bool DoesHostNameContainFolder(ref string ServerName) {
			string _ServerName = ServerName;
			if (_ServerName.Contains('/')) {
				_ServerName = _ServerName.Remove(_ServerName.IndexOf('/', 0));
				ServerName = _ServerName;
				return true;
			} else {
				_ServerName = _ServerName.ToLower();
				ServerName = _ServerName;
				return false;
			}
		}

		public string GetValidateDistributionInstructions(object workbook) {
			string ErrorMessage = "";
			// Resolving the directive path reads the named range, so a workbook without it throws
			// before any check runs.
			PublishingDirectivesManager distributionDirectives = new PublishingDirectivesManager(this.GetPublishingDirectivePath(workbook));

			string[] distributionDirectivesFiles = { };
			List<WorksheetPublishingDirectiveLink> invalid = new List<WorksheetPublishingDirectiveLink>();
			List<PublishingDirective> emailDirectiveNoAddress = new List<PublishingDirective>();
			List<PublishingDirective> ftpDirectiveNoAddress = new List<PublishingDirective>();
			List<PublishingDirective> fileDirectiveNoAddress = new List<PublishingDirective>();
			List<KeyValuePair<PublishingDirective, string>> ftpStatusAddress = new List<KeyValuePair<PublishingDirective, string>>();
			List<KeyValuePair<PublishingDirective, List<string>>> emailDirectiveAddress = new List<KeyValuePair<PublishingDirective, List<string>>>();

			try {
				distributionDirectivesFiles = distributionDirectives.FileList();
				PublishingDirective distributionDirective;
				if (distributionDirectivesFiles.GetUpperBound(0) >= 0) {
					distributionDirective = new PublishingDirective(distributionDirectivesFiles[0]);
				}

				WorkbookPublishingInfo publishingInfo = new WorkbookPublishingInfo(workbook);
				// A workbook with no sheet links has nothing to check and reports an empty string.
				if (publishingInfo.PublishingDirectiveLinks.Count > 0) {
					List<KeyValuePair<PublishingDirective, List<object>>> directives = new List<KeyValuePair<PublishingDirective, List<object>>>();
					foreach (WorksheetPublishingDirectiveLink item in publishingInfo.PublishingDirectiveLinks) {
						PublishingDirective pd = null;
						string fullDirectivePath = "";
						fullDirectivePath = GetPublishingDirectivePath(workbook) + "\\" + GetDirectiveFileNameFromName(item.PublishingDirectiveName);
						// A single missing directive file aborts the whole validation with an
						// exception instead of adding to the report.
						if (!System.IO.File.Exists(fullDirectivePath)) {
							throw new Exception(string.Format(LangResource.GetResValue("PUBENG_ERRMSG_DIST_DIRECTIVE_FILE_NOTEXIST", "The disribution directive file [{0}] does not exist."), fullDirectivePath));
						}

						// Several links can name the same directive file, so directives are keyed
						// by full path and each file is loaded and checked only once.
						bool found = false;
						foreach (KeyValuePair<PublishingDirective, List<object>> directive in directives) {
							if (directive.Key.File == fullDirectivePath) {
								found = true;
								pd = directive.Key;
								break;
							}
						}

						if (!found) {
							pd = new PublishingDirective(fullDirectivePath);
							KeyValuePair<PublishingDirective, List<object>> pair = new KeyValuePair<PublishingDirective, List<object>>(pd, new List<object>());
							directives.Add(pair);
						}

						KeyValuePair<PublishingDirective, List<object>> publishPair = directives[directives.Count - 1];

						object ws = null;
						if (DoesWorksheetExist(workbook, item.SheetName)) {
							ws = GetWorksheetByName(workbook, item.SheetName);

							// Sheets are compared by name so a sheet linked twice to one directive
							// is listed once.
							bool exists = false;
							foreach (object wsPair in publishPair.Value) {
								string wsName = (string)(ws.GetType().InvokeMember("Name", System.Reflection.BindingFlags.GetProperty, null, ws, null));
								string wsListName = (string)(wsPair.GetType().InvokeMember("Name", System.Reflection.BindingFlags.GetProperty, null, wsPair, null));
								if (wsListName == wsName) {
									exists = true; break;
								}
							}
							if (!exists) publishPair.Value.Add(ws);
						} else {
							// The header is written only before the first missing sheet; each
							// missing sheet then adds one line.
							if (ErrorMessage == "") {
								ErrorMessage = LangResource.GetResValue("PUBENG_ERRMSG_DIST_INSTRUCTIONS_SHEET_NOTEXIST", "The following worksheet(s) do not exist or may have been deleted and have been removed from the Select Instruction(s) list:") + "\r\n";
							}
							ErrorMessage = ErrorMessage + "- " + item.SheetName + "\r\n";
							invalid.Add(item);
						}
					}

					// Removal runs after the loop because a list cannot be changed while it is
					// being enumerated; Save then stores the pruned links in the workbook.
					foreach (WorksheetPublishingDirectiveLink item in invalid) {
						publishingInfo.PublishingDirectiveLinks.Remove(item);
					}

					publishingInfo.Save();

					foreach (KeyValuePair<PublishingDirective, List<object>> directive in directives) {
						PublishingDirective pd = directive.Key;
						// Only enabled directory directives whose folder is absent are reported.
						if ((pd.DirectoryDirective.isEnabled) && (!System.IO.Directory.Exists(pd.DirectoryDirective.Location))) {
							fileDirectiveNoAddress.Add(pd);
						}

						if (pd.FTPDirective.isEnabled) {
							try {
								System.Net.NetworkInformation.Ping pingSender = new System.Net.NetworkInformation.Ping();
								// The stripped server name is written back onto the directive
								// object, and only the host part before any slash is pinged. Any
								// exception from the ping is recorded with its message.
								pd.FTPDirective.Server = StripUrlHeaders(pd.FTPDirective.Server);
								string serverName = pd.FTPDirective.Server;
								if (DoesHostNameContainFolder(ref serverName)) {
									pingSender.Send(serverName);
								} else {
									pingSender.Send(serverName);
								}
							} catch (Exception ex) {
								ftpStatusAddress.Add(new KeyValuePair<PublishingDirective, string>(pd, ex.Message));
							}
						}

						if (pd.EmaileDirective.isEnabled) {

							Parser parser = new Parser();
							string emailTo = pd.EmaileDirective.To;
							string emailCC = pd.EmaileDirective.CC;
							string emailBCC = pd.EmaileDirective.BCC;

							string[] toMails = { };
							string[] ccMails = { };
							string[] bccMails = { };

							List<string> invalidEmails = new List<string>();

							// extract any references to excel cells 
							emailTo = parser.SubStituteExcelValues(emailTo, ref workbook);
							emailCC = parser.SubStituteExcelValues(emailCC, ref workbook);
							emailBCC = parser.SubStituteExcelValues(emailBCC, ref workbook);

							// All three fields empty after substitution means no recipients; the
							// later checks are skipped because each needs a non-empty field.
							if ((string.IsNullOrEmpty(emailTo)) && (string.IsNullOrEmpty(emailCC)) && (string.IsNullOrEmpty(emailBCC))) {
								emailDirectiveNoAddress.Add(pd);
							}

							if (!string.IsNullOrEmpty(emailTo)) {
								toMails = Strings.Split(emailTo, ";", -1, CompareMethod.Text);
								foreach (string toMail in toMails) {
									if (!EmailAddressCheck(Strings.Trim(toMail))) {
										invalidEmails.Add(toMail);
									}
								}
							}

							if (!string.IsNullOrEmpty(emailCC)) {
								ccMails = Strings.Split(emailCC, ";", -1, CompareMethod.Text);
								foreach (string ccMail in ccMails) {
									if (!EmailAddressCheck(Strings.Trim(ccMail))) {
										invalidEmails.Add(ccMail);
									}
								}
							}

							if (!string.IsNullOrEmpty(emailBCC)) {
								bccMails = Strings.Split(emailBCC, ";", -1, CompareMethod.Text);
								foreach (string bccMail in bccMails) {
									if (!EmailAddressCheck(Strings.Trim(bccMail))) {
										invalidEmails.Add(bccMail);
									}
								}
							}

							if (invalidEmails.Count > 0) {
								emailDirectiveAddress.Add(new KeyValuePair<PublishingDirective, List<string>>(pd, invalidEmails));
							}

						}
					}

					EmailSettings serverSetting = new EmailSettings("");
					// Invalid addresses are reported only when the mail server option is SMTP;
					// under any other option they are collected but left out of the report.
					if (emailDirectiveAddress.Count > 0 && serverSetting._MailServerOption == EmailSettings.MailServerOption.eSMPT) {
						// Each section after the first is set off by a blank line. Sections come
						// in this order: missing sheets, invalid addresses, no recipients, missing
						// folders, then unreachable FTP hosts.
						if (emailDirectiveAddress.Count > 0 && ErrorMessage != "") {
							ErrorMessage += "\r\n\r\n";
						}

						ErrorMessage += LangResource.GetResValue("PUBENG_ERRMSG_INVALIDEMAILADDRESS_FOR_SMTP", "Only email addresses are supported when using the 'SMTP / Exchange Server' distribution setting. \r\nThe following Distribution Instruction(s) contain incorrectly formatted email addresses:\r\n");
						foreach (KeyValuePair<PublishingDirective, List<string>> item in emailDirectiveAddress) {
							ErrorMessage = ErrorMessage + "\r\n" + GetDirectiveNameFromFileName(item.Key.File) + ":";
							foreach (string email in item.Value) {
								ErrorMessage = ErrorMessage + "\r\n" + "     " + email;
							}
						}
					}

					if (emailDirectiveNoAddress.Count > 0) {
						if (ErrorMessage != "") {
							ErrorMessage += "\r\n\r\n";
						}
						ErrorMessage = ErrorMessage + LangResource.GetResValue("PUBENG_ERRMSG_MISSINGEMAILADDRESS_FOR_INSTRUCTION", "The following Distribution Instruction(s) have no email recipients - emails will not be sent:") + "\r\n";
						foreach (PublishingDirective item in emailDirectiveNoAddress) {
							ErrorMessage = ErrorMessage + "\r\n" + GetDirectiveNameFromFileName(item.File);
						}
					}

					if (fileDirectiveNoAddress.Count > 0) {
						if (ErrorMessage != "") {
							ErrorMessage += "\r\n\r\n";
						}
						ErrorMessage = ErrorMessage + LangResource.GetResValue("PUBENG_ERRMSG_FOLDERNOTEXIST_FOR_INSTRUCTION", "The File Publish folder specified in the following Distribution Instruction(s) could not be found:") + "\r\n";
						foreach (PublishingDirective item in fileDirectiveNoAddress) {
							ErrorMessage = ErrorMessage + "\r\n" + GetDirectiveNameFromFileName(item.File);
						}
					}

					if (ftpStatusAddress.Count > 0) {
						if (ErrorMessage != "") {
							ErrorMessage += "\r\n\r\n";
						}
						ErrorMessage = ErrorMessage + LangResource.GetResValue("PUBENG_ERRMSG_FTPADDRESSNOTEXIST_FOR_INSTRUCTION", "The FTP remote server specified within the following Distribution Instruction(s) could not be accessed:") + "\r\n";
						foreach (KeyValuePair<PublishingDirective, string> item in ftpStatusAddress) {
							ErrorMessage = ErrorMessage + "\r\n" + GetDirectiveNameFromFileName(item.Key.File) + "\r\n  Error:" + item.Value;
						}
					}
					return ErrorMessage;
				} else {
					return "";
				}
			}
			catch (Exception) {
				throw;
			}
			finally {
				// Drops the local workbook reference and forces a full collection and finalizer
				// pass so runtime wrappers around Excel COM objects can be finalized. Errors here
				// are ignored so they cannot hide the method's own result or exception.
				try {
					workbook = null;
					System.GC.Collect();
					System.GC.WaitForPendingFinalizers();
					System.GC.WaitForFullGCComplete();
				}
				catch (Exception) { }
			}
		}
	}
}
