/*
 * Holds the settings a caller supplies (culture, tenant, login, row-masking flag and session
 * variables) and opens the report picker as a modal dialog. The form reads these settings through
 * its Parent reference. When a report is chosen, the form calls RaiseReportSelectedEvent, which
 * passes the report ID on to ReportSelected subscribers.
 */
using System.Collections.Generic;
using System.Windows.Forms;


using Evdavia.NET.Interfaces;
using Evdavia.NET.Integration.Interfaces;

namespace Evdavia.NET.WinUI
{
    public delegate void ReportSelectedEventHandler(long reportId);
    public class ReportViewer
    {
        /// <summary>
        /// Stays null until the first AddSessionVariable call or an outside assignment;
        /// LoadReportsMenu skips session variables while it is null.
        /// </summary>
        private Dictionary<string, ISessionVariable> _SessionVariables = null;
        public Dictionary<string, ISessionVariable> SessionVariables
        {
            get { return _SessionVariables; }
            set { _SessionVariables = value; }
        }

        public event ReportSelectedEventHandler ReportSelected;

        public string CultureCode { get; set; }
        public string TenantCode { get; set; }
        public string SystemUser { get; set; }
        public string SystemUserPassword { get; set; }
        public bool RowMaskingApplied { get; set; }

        #region Methods

        /// <summary>
        /// Creates the dictionary on first use and replaces any entry with the same name, so the
        /// latest value wins; keys use the default case-sensitive string comparison.
        /// </summary>
        public void AddSessionVariable(string Name, string Value)
        {
            if (this.SessionVariables == null)
            {
                this.SessionVariables = new Dictionary<string, ISessionVariable>();
            }
            SessionVariable SessionVariable = new SessionVariable(Name, Value);
            if (SessionVariables.ContainsKey(Name))
            {
                SessionVariables.Remove(Name);
                SessionVariables.Add(Name, SessionVariable);

            }
            else
            {

                SessionVariables.Add(Name, SessionVariable);
            }

        }


        /// <summary>
        /// Blocks until the dialog closes. Parent is set before ShowDialog because the form's Load
        /// handler reads these settings through it.
        /// </summary>
        public void Show()
        {

            frmReportViewer Viewer = new frmReportViewer();
            Viewer.Parent = this;
            Viewer.StartPosition = FormStartPosition.CenterScreen;
            Viewer.ShowDialog();
            Viewer.Dispose();
            Viewer = null;

        }

        #endregion

        /// <summary>
        /// Called by the form each time a report ID is chosen; does nothing when no handler is
        /// attached.
        /// </summary>
        internal void RaiseReportSelectedEvent(long lngRptId)
        {
            if (ReportSelected != null)
            {
                ReportSelected(lngRptId);
            }
        }

    }
}
