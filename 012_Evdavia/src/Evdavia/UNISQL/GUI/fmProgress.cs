/*
 * Shows progress while a long copy runs. The caller drives it through ShowProgress and may offer
 * Cancel; a click only sets Cancelled, which the caller must poll between steps.
 */
using System;
using System.Windows.Forms;

namespace Evdavia.UNISQL.GUI
{
    /// <summary>
    /// Progress window shown while an interactive query copies rows into the worker database; its
    /// Cancel button stops the copy.
    /// </summary>
    public class fmProgress : Form
    {
        private readonly ProgressBar pbProgress = new ProgressBar();
        private readonly Button cmdCancel = new Button();

        public bool Cancelled { get; private set; }

        public fmProgress()
        {
            Text = "Preparing data";
            FormBorderStyle = FormBorderStyle.FixedDialog;
            StartPosition = FormStartPosition.CenterScreen;
            ClientSize = new System.Drawing.Size(320, 70);
            // The window has no title-bar buttons, so stopping is meant to go through Cancel.
            ControlBox = false;
            pbProgress.SetBounds(10, 10, 300, 20);
            cmdCancel.SetBounds(235, 38, 75, 25);
            cmdCancel.Text = "Cancel";
            cmdCancel.Visible = false;
            cmdCancel.Click += cmdCancel_Click;
            Controls.Add(pbProgress);
            Controls.Add(cmdCancel);
        }

        private void cmdCancel_Click(object sender, EventArgs e)
        {
            Cancelled = true;
        }

        public void ShowCancel()
        {
            // Resets the flag so that an earlier cancel does not end the new run.
            Cancelled = false;
            cmdCancel.Visible = true;
            Application.DoEvents();
        }

        public void HideCancel()
        {
            cmdCancel.Visible = false;
        }

        public void ShowProgress(int percent)
        {
            if (!Visible)
                Show();
            // Clamped to the bar's 0 to 100 range, so 130 shows as 100 and -5 shows as 0.
            pbProgress.Value = Math.Max(0, Math.Min(100, percent));
            // DoEvents lets the bar repaint and lets a Cancel click be handled while the caller
            // keeps the UI thread busy.
            Application.DoEvents();
        }

        public void HideProgress()
        {
            Hide();
        }
    }
}
