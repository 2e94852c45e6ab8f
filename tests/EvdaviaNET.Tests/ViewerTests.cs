/*
 * Drives the viewer through a WinForms Idle handler. Show runs until the form is closed, so the
 * handler finds the open viewer form, records its tree, clicks Run with and without a selection,
 * then clicks Close. The test asserts only after Show returns.
 */
using System;
using System.Linq;
using System.Windows.Forms;
using Evdavia.NET.WinUI;
using Xunit;

namespace EvdaviaNET.Tests
{
    public class ViewerTests : SessionBase
    {
        [Fact]
        public void ViewerListsPublishedReportsByFolderAndRaisesTheOneRun()
        {
            Data.ExecTransaction("INSERT INTO folder (id, name) VALUES (1, 'Sales'); INSERT INTO folder (id, name) VALUES (2, 'Stock');" +
                "INSERT INTO report (id, name, folder_id, published, description) VALUES (1, 'Margins', 1, 1, 'By item');" +
                "INSERT INTO report (id, name, folder_id, published, show_only_no_row_masking) VALUES (2, 'Secret', 1, 1, 1);" +
                "INSERT INTO report (id, name, folder_id) VALUES (3, 'Draft', 1);" +
                "INSERT INTO report (id, name, folder_id, published, is_etl) VALUES (4, 'Load', 2, 1, 1);");
            // With row masking applied, Secret is hidden; Draft is unpublished and Load is an ETL,
            // so Stock has nothing to list and is left out. Node names read F plus the folder id
            // and K plus the report id.
            ReportViewer viewer = new ReportViewer { RowMaskingApplied = true, TenantCode = "ACME" };
            viewer.AddSessionVariable("COMPANY", "1");
            long selected = -1;
            // The handler receives the id of the report that was run.
            viewer.ReportSelected += id => selected = id;

            string[] tree = null;
            EventHandler act = (s, e) =>
            {
                foreach (frmReportViewer f in Application.OpenForms.OfType<frmReportViewer>().ToArray())
                {
                    // Idle fires repeatedly; once tree is filled, later calls do nothing.
                    if (tree != null) return;
                    TreeView tv = f.Controls.OfType<TreeView>().Single();
                    tree = tv.Nodes.Cast<TreeNode>().Select(n => n.Name + ":" + string.Join(",", n.Nodes.Cast<TreeNode>().Select(c => c.Name + "=" + c.Text))).ToArray();
                    // With no node selected, Run raises nothing.
                    f.btnRun.PerformClick();
                    Assert.Equal(-1, selected);
                    // Selects the first report under the first folder, so the next Run raises id
                    // 1.
                    tv.SelectedNode = tv.Nodes[0].Nodes[0];
                    f.btnRun.PerformClick();
                    f.btnClose.PerformClick();
                }
            };
            Application.Idle += act;
            try
            {
                viewer.Show();
            }
            finally
            {
                Application.Idle -= act;
            }
            Assert.Equal(new[] { "F1:K1=Margins" }, tree);
            Assert.Equal(1, selected);
        }
    }
}
