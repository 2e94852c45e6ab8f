/*
 * Checks how export files (.al_) are found and imported. App.ImportFiles searches below
 * ReportUpdatePath, and Repository.ImportReport raises its events and files the report in its
 * target folder and connection. A helper drives the InspectExportFile program's Main by
 * reflection, closing each message box it opens and returning that box's text.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using Evdavia.NET;
using Xunit;
using WinForms = System.Windows.Forms;

namespace EvdaviaNET.Tests
{
    public class ImportTests : SessionBase
    {
        private string NewExportFile(string folder)
        {
            Directory.CreateDirectory(folder);
            string file = Path.Combine(folder, "Margins.al_");
            // The header is key=value lines; TemplateSize is left empty, and the import file reads
            // it as 0.
            File.WriteAllLines(file, new[] { "ReportName=Margins", "Revision=4", "SourceContainer=Items", "TemplateName=margins.xlsx", "TemplateSize=",
                                             "SystemType=GL", "ReportType=R", "TargetConnection=Local", "TargetFolder=Imported" });
            return file;
        }

        [Fact]
        public void ImportFilesAreFoundBelowTheUpdateFolderAndImported()
        {
            string updates = Path.Combine(RepoPath, "updates");
            string file = NewExportFile(Path.Combine(updates, "sub"));
            // A non-.al_ file in the top folder, while the export file sits in a subfolder;
            // Single() below shows that only the export file is found, by a search that goes into
            // subfolders.
            File.WriteAllText(Path.Combine(updates, "notes.txt"), "");
            Directory.CreateDirectory(Path.Combine(BinPath, "UR"));
            File.WriteAllText(Path.Combine(BinPath, "UR", "expand.exe"), "");
            // Connection 'Local' gets id 7, so the later check that the container's
            // connection_info_id is 7 shows that TargetConnection=Local was resolved by name.
            Data.ExecTransaction("INSERT INTO connection_info (id, connection_type_id, name) VALUES (7, 1, 'Local');");
            App.ReportUpdatePath = updates;

            ImportFile found = (ImportFile)App.ImportFiles.Single();
            Assert.Equal(file, found.FilePath);
            Assert.Equal("Margins", found.ReportName);
            Assert.Equal(4, found.Revision);
            Assert.Equal(0, found.TemplateSize);
            Assert.Equal("Imported", found.TargetFolder);

            Repository repo = Repo;
            var events = new System.Collections.Generic.List<string>();
            repo.ImportingReport += f => events.Add("importing");
            repo.ReportImported += f => events.Add("imported");
            repo.ImportReport(file, "Local", "");
            Assert.Equal(new[] { "importing", "imported" }, events);
            Report imported = (Report)FolderNamed("Imported").Reports.Single();
            Assert.Equal("Margins", imported.Name);
            Assert.Equal(4, imported.Revision);
            Assert.Equal("GL", imported.SystemCode);
            Assert.Equal(7, Convert.ToInt32(Data.ExecuteScalar("SELECT connection_info_id FROM container")));

            // An unknown connection name fails with exactly this message.
            Assert.Equal("The connection [Nope] does not exist.", Assert.Throws<Exception>(() => repo.ImportReport(file, "Nope", "x")).Message);
            App.ReportUpdatePath = Path.Combine(RepoPath, "none");
            // Pointing ReportUpdatePath at a folder that does not exist makes the ImportFiles
            // getter throw.
            Assert.Contains("does not exist", Assert.Throws<Exception>(() => App.ImportFiles).Message);
        }

        /// <summary>Runs 018's Main with the arguments and returns the text of the message box it shows.</summary>
        private static string InspectExportFileMain(params string[] args)
        {
            // Main blocks while a message box is open, so an Application.Idle handler closes the
            // box and records its title and its text, read from the private msgbox_text field of
            // the WinForms message box form in use here.
            string shown = null;
            EventHandler close = (s, e) =>
            {
                // The forms are copied to an array first because closing a form changes
                // Application.OpenForms during the loop.
                foreach (WinForms.Form f in WinForms.Application.OpenForms.Cast<WinForms.Form>().ToArray())
                {
                    if (f.GetType().Name != "MessageBoxForm") continue;
                    shown = f.Text + ": " + (string)f.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(f);
                    f.Close();
                }
            };
            WinForms.Application.Idle += close;
            try
            {
                // Main is private and static; the string[] is wrapped in object[] so that it is
                // passed as one argument.
                typeof(Evdavia.NET.WinUI.InspectExportFile.Program).GetMethod("Main", BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, new object[] { args });
            }
            finally
            {
                // Unhooking in finally keeps the handler from running for later tests if Main
                // throws.
                WinForms.Application.Idle -= close;
            }
            return shown;
        }

        [Fact]
        public void InspectExportFileShowsTheHeaderOfAnExportFile()
        {
            string file = NewExportFile(RepoPath);
            // Every header line, the last one included, is followed by two newlines.
            string nl = Environment.NewLine + Environment.NewLine;
            Assert.Equal("Report Information: Report Name: Margins" + nl + "System Type: GL" + nl + "Report Type: R" + nl + "Report Revision: 4" + nl +
                         "Target Folder: Imported" + nl + "Target Connection: Local" + nl, InspectExportFileMain(file));

            string other = Path.Combine(RepoPath, "Margins.txt");
            File.WriteAllText(other, "");
            Assert.Equal("Error Occurred: The file is not of type al_", InspectExportFileMain(other));
            // A missing file shows no message box, so nothing is recorded and the helper returns
            // null.
            Assert.Null(InspectExportFileMain(Path.Combine(RepoPath, "missing.al_")));
        }
    }
}
