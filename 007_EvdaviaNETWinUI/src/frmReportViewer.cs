/*
 * Modal form that lists published reports in a tree, grouped by folder, and reports the chosen
 * report's ID back to the owning ReportViewer. On Load it sets a white-label title, icon and
 * integration key from an Integrator. It then builds the tree from the first repository of an
 * Application primed with the parent's session variables and credentials. Report nodes are keyed
 * "K"+ID and folder nodes "F"+ID; Run or a double-click parses the selected key into an ID and
 * assigns SelectedReport, which raises the parent's event. The window size is restored from the
 * registry in the constructor and saved back after each resize, with minimums enforced.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using Microsoft.Win32;

using Evdavia.NET.Integration.Interfaces;
using Evdavia.NET.Interfaces;
using Evdavia.NET.Integration.SDK;
using System.Windows.Forms;

namespace Evdavia.NET.WinUI
{
    internal partial class frmReportViewer : Form
    {

        /// <summary>
        /// Minimum size in pixels, also used as the default when no usable saved size exists.
        /// </summary>
        private const int minimumHeight = 340;
        private const int minimumWidth = 450;

        /// <summary>
        /// Set by ApplyWhiteLabelling during Load, before LoadReportsMenu reads it to choose the
        /// report filter rule.
        /// </summary>
        private string strIntegrationPartnerKey { get; set; }
        /// <summary>
        /// Reads the "width;height" string stored under keyName. A missing key yields null, which
        /// finally replaces with the minimums. On a read error the message is shown and the empty
        /// string is returned, which ResizeForm turns into the minimums.
        /// </summary>
        private string SavedFormSize
        {
            get {
                string tempSaveFormDimensions = "";
                try
                {
                    tempSaveFormDimensions = (string)Registry.GetValue(keyName, "FormSize", minimumWidth + ";" + minimumHeight);
                }
                catch (Exception Ex)
                {
                    MessageBox.Show(Ex.Message);
                }
                finally
                {
                    if (tempSaveFormDimensions == null)
                    {
                        tempSaveFormDimensions = minimumWidth + ";" + minimumHeight;
                    }
                }

                return tempSaveFormDimensions; 

            }
        }
        #region Construct & Init
        /// <summary>
        /// SavedFormSize never returns null, so a saved or default size is always applied over the
        /// designer layout.
        /// </summary>
        public frmReportViewer()
        {
            InitializeComponent();

            if (SavedFormSize != null)
            {
                ResizeForm(SavedFormSize);
            }

        }
        #endregion

        #region Data
        /// <summary>
        /// Must be set before the form is shown, because Load and the SelectedReport setter
        /// dereference it.
        /// </summary>
        internal ReportViewer Parent { get; set; }
        #endregion

        #region Properties
        private const string userRoot = "HKEY_CURRENT_USER";
        private const string subKey = @"Software\Evdavia (Pty) Ltd\Example Reporting Suite";
        /// <summary>
        /// Full path including the hive name, as Registry.GetValue and SetValue expect.
        /// </summary>
        private const string keyName = "HKEY_CURRENT_USER\\Software\\Evdavia (Pty) Ltd\\Example Reporting Suite";

        private long selected_report_id;
        /// <summary>
        /// Any value other than -1 notifies the parent before being stored, so every Run on a
        /// report raises ReportSelected, even for the same ID again; -1 (no selection or a folder)
        /// is stored silently.
        /// </summary>
        public long SelectedReport
        {
            get { return selected_report_id; }
            set
            {
                if (value != -1)
                {
                    Parent.RaiseReportSelectedEvent(value);
                }
                selected_report_id = value;
            }
        }

        #endregion

        #region Methods

        /// <summary>
        /// Rebuilds the tree by adding one root per folder with published reports and one child per
        /// report that passes the row-masking filter. Any exception is shown in a message box,
        /// leaving the tree as far as it got.
        /// </summary>
        private void LoadReportsMenu()
        {
            try
            {
                Application Alx = new Application();
                RepositoryCollection Repositories = null;
                Repository Repo = null;
                bool blnAllowAddNode = false;

                if (Parent.SessionVariables != null)
                {
                    foreach (SessionVariable SessionVariable in Parent.SessionVariables.Values)
                    {
                        Alx.AddSessionVariable(SessionVariable.Name, SessionVariable.Value);
                    }
                }

                Repositories = Alx.Repositories;
                // Only the first repository is used; an empty collection throws here and lands in
                // the catch below.
                Repo = (Repository)Repositories[0];
                Repo.CultureCode = Parent.CultureCode;
                Repo.TenantCode = Parent.TenantCode;
                Repo.User = Parent.SystemUser;
                Repo.Password = Parent.SystemUserPassword;



                tvReports.Nodes.Clear();
                tvReports.ShowLines = true;
                tvReports.ShowPlusMinus = false;
                tvReports.ShowRootLines = false;
                tvReports.BorderStyle = BorderStyle.Fixed3D;
                TreeNode Root = null;
                TreeNode Node = null;
                TreeNode FirstNode = null;

                {
                    //Folders
                    foreach (Folder Folder in Repo.Folders)
                    {
                        if (Folder.PublishedReports.Count > 0)
                        {
                            Root = tvReports.Nodes.Add("F" + Folder.ID, Folder.Name + " ");

                            //Reports
                            foreach (Report objReport in Folder.PublishedReports)
                            {
                                // There are two filter rules. For the key compared here, flagged
                                // reports show only while masking is off and unflagged ones only
                                // while it is on, so each report appears in exactly one state. For
                                // any other key, flagged reports are hidden while masking is
                                // applied and the rest always show.
                                if(strIntegrationPartnerKey == "<integration-partner-key>")
                                {
                                    if (!Parent.RowMaskingApplied)
                                    {
                                        blnAllowAddNode = objReport.ShowOnlyWhenNoRowMasking ? true : false;
                                    }
                                    else if (Parent.RowMaskingApplied)
                                    {
                                        blnAllowAddNode = objReport.ShowOnlyWhenNoRowMasking ? false: true;
                                    }
                                    else
                                    {
                                        blnAllowAddNode = true;
                                    }
                                }
                                else
                                {
                                    if (objReport.ShowOnlyWhenNoRowMasking)
                                    {
                                        blnAllowAddNode = (!Parent.RowMaskingApplied) ? true : false;
                                    }
                                    else
                                    {
                                        blnAllowAddNode = true;
                                    }

                                }


                                if (blnAllowAddNode)
                                {
                                    // GetSelectedReport parses this "K"+ID key back into an ID;
                                    // the description in Tag feeds the description box.
                                    Node = Root.Nodes.Add("K" + objReport.ID, objReport.Name);
                                    Node.NodeFont = new Font(tvReports.Font, FontStyle.Regular);
                                    Node.Tag = objReport.Description;

                                    if (FirstNode == null)
                                    {
                                        FirstNode = Node;
                                    }
                                }

                            }

                            //Do Not Display If There Are No Reports
                            if (Root.Nodes.Count == 0)
                            {
                                // A folder whose reports were all filtered out is removed again.
                                tvReports.Nodes.Remove(Root);
                            }
                        }

                        if (Root != null)
                        {
                            Root.Expand();
                        }

                    }

                    // Shows the first added report's description. After Sort the selection moves
                    // to the first root folder, so Run without a further click yields -1.
                    if (FirstNode != null)
                    {
                        tvReports.SelectedNode = FirstNode;
                        txtDescription.Text = FirstNode.Tag.ToString();
                    }

                    // With no custom sorter, this orders nodes alphabetically by text at every
                    // level, so reports appear by name rather than in repository order.
                    tvReports.Sort();
                    tvReports.Focus();

                    if (tvReports.Nodes.Count > 0)
                    {
                        tvReports.SelectedNode = tvReports.Nodes[0];
                    }
                }
                //clean up:
                Alx = null;
                Repositories = null;
                Repo = null;
            }
            catch (Exception ex)
            {
                System.Windows.Forms.MessageBox.Show(ex.Message, My.Resources.ERROR_MESSAGE_HEADER, MessageBoxButtons.OK);
            }
        }

        #endregion

        #region Events
        /// <summary>
        /// ApplyWhiteLabelling must run first because it sets strIntegrationPartnerKey for the
        /// filter; if it throws, the tree is not loaded and the error is shown.
        /// </summary>
        private void frmReportViewer_Load(object sender, EventArgs e)
        {
            try
            {

                //Change the Icon
                this.Icon = My.Resources.ReportViewer;
                ApplyWhiteLabelling();
                LoadReportsMenu();
            }
            catch (Exception ex)
            {
                ErrorHandler(ex.Message);
            }
        }


        private void ErrorHandler(string ErrorMessage)
        {
            MessageBox.Show(ErrorMessage, My.Resources.ERROR_MESSAGE_HEADER, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
        }

        private void btnRun_Click(object sender, EventArgs e)
        {
            try
            {
                // A folder node or no selection gives -1, which the setter stores without raising
                // the event; the form stays open either way.
                SelectedReport = GetSelectedReport();
            }
            catch (Exception ex)
            {
                ErrorHandler(ex.Message);
            }
        }

        /// <summary>
        /// For example, "K42" yields 42 and "F7" yields -1. A non-numeric suffix makes
        /// Convert.ToInt64 throw, which btnRun_Click catches and shows.
        /// </summary>
        private long GetSelectedReport()
        {
            long lngSelectedReportId = -1;
            if (tvReports.SelectedNode != null)
            {
                string ReportType = null;
                ReportType = tvReports.SelectedNode.Name;
                if (ReportType.Substring(0, 1) == "K")
                {
                    lngSelectedReportId = Convert.ToInt64(ReportType.Substring(1));
                    Integrator Integrator = new Integrator();
                    return lngSelectedReportId;

                }
                else
                {
                    return -1;
                }
            }
            else
            {
                return -1;
            }
        }

        /// <summary>
        /// Hiding a modal form ends ShowDialog, after which ReportViewer.Show disposes it.
        /// </summary>
        private void btnClose_Click(object sender, EventArgs e)
        {
            try
            {
                //close the report viewer
                this.Hide();
            }
            catch (Exception ex)
            {
                ErrorHandler(ex.Message);
            }

        }

        /// <summary>
        /// A double-click on any node acts like Run; on a folder node it yields -1.
        /// </summary>
        private void tvReports_NodeMouseDoubleClick(object sender, TreeNodeMouseClickEventArgs e)
        {
            this.btnRun_Click(sender, e);
        }

        private void tvReports_NodeMouseClick(object sender, TreeNodeMouseClickEventArgs e)
        {
            // Folder nodes carry no Tag, so clicking one clears the description box.
            txtDescription.Text = (string)e.Node.Tag;

        }

        /// <summary>
        /// Errors loading the integration library or reading its settings propagate to the Load
        /// handler. Any failure while building the icon is ignored, keeping the icon already set in
        /// Load.
        /// </summary>
        private void ApplyWhiteLabelling()
        {
            Integrator objIntegrator = new Integrator();

            objIntegrator.LoadLicenseIntegrationLibrary();

            //Change the form to be the name of the alias
            this.Text = objIntegrator.Specifics.WhiteLabelling.ViewerAlias;

            strIntegrationPartnerKey = objIntegrator.Specifics.Licensing.IntegrationKey;

            //change the icon
            try
            {

                //get the logo
                System.Drawing.Image Img = objIntegrator.Specifics.WhiteLabelling.ViewerIcon;
                System.Drawing.Bitmap bmpToBeTransparent = new System.Drawing.Bitmap(Img);
                // White pixels become transparent before the bitmap is turned into an icon handle.
                bmpToBeTransparent.MakeTransparent(System.Drawing.Color.White);
                IntPtr Hicon = bmpToBeTransparent.GetHicon();
                Icon objIcon = Icon.FromHandle(Hicon);
                this.Icon = objIcon;
            }
            catch (Exception ex) { }
        }

        /// <summary>
        /// Raises each dimension below its minimum, then saves the resulting Width and Height. For
        /// example, a drag to 300x200 ends at 450x340 and is stored as "450;340".
        /// </summary>
        private void frmReportViewer_ResizeEnd(object sender, EventArgs e)
        {
            int newWidth = this.Height;
            int newHeight = this.Width;

            if (newWidth < minimumHeight)
            {

                this.Height = minimumHeight;
            }

            if (newHeight < minimumWidth)
            {
                this.Width = minimumWidth;
            }

            SaveFormSizeToRegistry(this.Width, this.Height);
        }

        private void SaveFormSizeToRegistry(int width, int height)
        {
            try
            {
                // Writes the "width;height" format that ResizeForm parses; SetValue creates the
                // key if it does not exist.
                Registry.SetValue(keyName, "FormSize", width + ";" + height);
                
            }
            catch (Exception Ex)
            {
                MessageBox.Show(Ex.Message);
            }
        }

        /// <summary>
        /// An empty string, or one without exactly two parts, falls back to both minimums, and an
        /// unparsable part falls back to that dimension's minimum, so "800;abc" gives 800x340.
        /// Parsed values are not clamped here, and any exception leaves the current size.
        /// </summary>
        private void ResizeForm(string savedFormDimensions)
        {
            try
            {
                if (savedFormDimensions.Length > 0 && !string.IsNullOrEmpty(savedFormDimensions))
                {
                    string[] dimensions = savedFormDimensions.Split(';');
                    if (dimensions.Length == 2)
                    {
                        string dimentionsWidth = dimensions[0];
                        string dimentionsHeight = dimensions[1];

                        int width = 0;
                        if (!int.TryParse(dimentionsWidth, out width))
                        {
                            width = minimumWidth;
                        }

                        int height = 0;
                        if (!int.TryParse(dimentionsHeight, out height))
                        {
                            height = minimumHeight;
                        }

                        this.Width = width;
                        this.Height = height;
                    }
                    else
                    {
                        this.Width = minimumWidth;
                        this.Height = minimumHeight;
                    }
                }
                else
                {
                    this.Width = minimumWidth;
                    this.Height = minimumHeight;
                }
            }
            catch (Exception ex)
            { 
            
            }
        }
        #endregion

    }
}
