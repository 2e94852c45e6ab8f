/*
 * Launches the viewer through the SDK Integrator rather than ReportViewer, with the licensor's
 * viewer name and key changed, and checks the window title and the listed reports. An Idle handler
 * captures both and closes the form. The statics are reset in finally so later tests see the
 * defaults.
 */
using System;
using System.Linq;
using System.Windows.Forms;
using Evdavia.NET.Integration.SDK;
using Evdavia.NET.WinUI;
using Xunit;

namespace EvdaviaNET.Tests
{
    public class WhiteLabellingTests : SessionBase
    {
        [Fact]
        public void ViewerLaunchedThroughTheSdkTakesTheLicensorsNameAndKeyRule()
        {
            Data.ExecTransaction("INSERT INTO folder (id, name) VALUES (1, 'Sales');" +
                "INSERT INTO report (id, name, folder_id, published) VALUES (1, 'Margins', 1, 1);" +
                "INSERT INTO report (id, name, folder_id, published, show_only_no_row_masking) VALUES (2, 'Secret', 1, 1, 1);");
            TestLicensor.ViewerName = "Acme Viewer";
            // A non-empty key, returned as IntegrationKey.
            TestLicensor.Key = "<integration-partner-key>";
            string title = null;
            string[] tree = null;
            EventHandler act = (s, e) =>
            {
                foreach (frmReportViewer f in System.Windows.Forms.Application.OpenForms.OfType<frmReportViewer>().ToArray())
                {
                    // Idle fires repeatedly; once the title is captured, later calls do nothing.
                    if (title != null) return;
                    title = f.Text;
                    tree = f.Controls.OfType<TreeView>().Single().Nodes.Cast<TreeNode>().Select(n => n.Name + ":" + string.Join(",", n.Nodes.Cast<TreeNode>().Select(c => c.Name + "=" + c.Text))).ToArray();
                    f.btnClose.PerformClick();
                }
            };
            System.Windows.Forms.Application.Idle += act;
            try
            {
                Integrator it = new Integrator();
                // Loads the licensor named by the LOAD.INI that SessionBase wrote into the bin
                // folder.
                it.LoadLicenseIntegrationLibrary(BinPath);
                it.SystemUser.User = "ann";
                // Runs until the Idle handler closes the form.
                it.Launcher.LaunchViewer();
            }
            finally
            {
                System.Windows.Forms.Application.Idle -= act;
                TestLicensor.ViewerName = "Test Viewer";
                TestLicensor.Key = "";
            }
            Assert.Equal("Acme Viewer", title);
            // With the partner key and no row mask, only the report flagged for unmasked use is listed.
            Assert.Equal(new[] { "F1:K2=Secret" }, tree);
        }
    }
}
