/*
 * Gets a file path from the first command-line argument, or from a file picker if there is none,
 * and shows a summary of the report details that ImportFile reads from it. Only existing files
 * whose names end in "al_" are inspected. Any exception, including one thrown while reading the
 * file, ends in an error message box.
 */
using System;
using System.Windows.Forms;

namespace Evdavia.NET.WinUI.InspectExportFile
{
    static class Program
    {
        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        [STAThread]
        static void Main(string[] args)
        {
            System.Windows.Forms.Application.EnableVisualStyles();
            System.Windows.Forms.Application.SetCompatibleTextRenderingDefault(false);

            try
            {
                // An empty name means no file was given, for example when the picker is cancelled.
                String fileName = "";

                if (args.Length > 0)
                {
                    fileName = args[0];
                }
                else
                {

                    OpenFileDialog openFileDialog1 = new OpenFileDialog();
                    openFileDialog1.InitialDirectory = "C:\\temp\\";
                    if (openFileDialog1.ShowDialog() == DialogResult.OK)
                    {
                        fileName = openFileDialog1.FileName;
                    }
                }
                // A missing or empty path ends the program silently, with no message.
                if (fileName.Length > 0 && System.IO.File.Exists(fileName))
                {
                    // Lowercasing makes the check case-insensitive, so "REPORT.AL_" is accepted.
                    if (fileName.ToLower().EndsWith("al_"))
                    {
                        InspectFile(fileName);
                    }
                    else
                    {
                        // The catch below shows this text as the error message.
                        throw new Exception("The file is not of type al_");

                    }




                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "Error Occurred", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
            }

        }

        static private void InspectFile(String fileName)
        {
            String messageText = "";
            // Placeholders {0} to {5} are filled in the same order by String.Format below.
            messageText = messageText + "Report Name: {0}" + Environment.NewLine + Environment.NewLine;   
            messageText = messageText + "System Type: {1}" + Environment.NewLine + Environment.NewLine;   
            messageText = messageText + "Report Type: {2}" + Environment.NewLine + Environment.NewLine;   
            messageText = messageText + "Report Revision: {3}" + Environment.NewLine + Environment.NewLine;   
            messageText = messageText + "Target Folder: {4}" + Environment.NewLine + Environment.NewLine;   
            messageText = messageText + "Target Connection: {5}" + Environment.NewLine + Environment.NewLine;

            // Reading errors from ImportFile propagate to Main's catch block.
            ImportFile importFile = new ImportFile(fileName);
            messageText = String.Format(messageText, importFile.ReportName, importFile.SystemType, importFile.ReportType, importFile.Revision, importFile.TargetFolder, importFile.TargetConnection);
            MessageBox.Show(messageText, "Report Information", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
            importFile = null;
        }
    }
}
