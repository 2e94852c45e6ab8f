using System;
using System.Windows;
using System.Windows.Controls;
using Microsoft.Office.Interop.Excel;
using Evdavia.NET.Publishing;
using System.Windows.Controls.Primitives;
using Evdavia.NET.Publishing.Interfaces;

namespace Evdavia.NET.WpfUi.Publishing
{
	/// <summary>
	/// Interaction logic for ucManageTrees.xaml
	/// </summary>
	public partial class ucManageTrees : UserControl
	{
		/// <summary>
		/// Occurs when [add click].
		/// </summary>
		public event EventHandler AddClick;

		/// <summary>
		/// Occurs when [edit click].
		/// </summary>
		public event EventHandler EditClick;

		/// <summary>
		/// Occurs when [delete click].
		/// </summary>
		public event EventHandler DeleteClick;

		/// <summary>
		/// Occurs when [rename click].
		/// </summary>
		public event EventHandler RenameClick;

		/// <summary>
		/// Occurs when [duplicate click].
		/// </summary>
		public event EventHandler DuplicateClick;

		/// <summary>
		/// Gets the selected reporting tree.
		/// </summary>
		/// <value>
		/// The selected reporting tree.
		/// </value>
		public TreeMeta SelectedReportingTree
		{
			// Null when nothing is selected; the cast throws if the list holds items that are not
			// TreeMeta.
			get
			{
				return (TreeMeta)this.lstTrees.SelectedItem;
			}
			set
			{
				this.lstTrees.SelectedItem = value;
			}
		}

		private Workbook _workbook;
		private string _distPath;

		/// <summary>
		/// Gets the data source.
		/// </summary>
		/// <value>
		/// The data source.
		/// </value>
		public ManageTreesBackEnd DataSource
		{
			get
			{
				// The DataContext is created by the XAML as a ManageTreesBackEnd; this returns
				// null if that is replaced by another type.
				return LayoutRoot.DataContext as ManageTreesBackEnd;
			}
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="ucManageTrees"/> class.
		/// </summary>
		public ucManageTrees(Workbook workbook, string distributionPath)
        {
            this.InitializeComponent();

            _workbook= workbook;
            _distPath = distributionPath;

            // Needs InitializeComponent to have run first, because DataSource reads the
            // DataContext that the XAML creates.
            DataSource.LoadTrees(workbook, _distPath);
            btnAdd.Click += btnAdd_Click;
            btnDelete.Click += btnDelete_Click;
            btnEdit.Click += btnEdit_Click;
            btnRename.Click += btnRename_Click;
            btnDuplicate.Click += btnDuplicate_Click;

            // Selecting and focusing waits for Loaded, because Focus has no effect before the
            // control is in the visual tree.
            this.Loaded += new RoutedEventHandler(ucManageTrees_Loaded);

			lblHeader.Text = LangResource.GetResValue("PUBLISHUI_MANAGETREES_HEADING", "Manage Reporting Trees");
			btnAdd.Content = LangResource.GetResValue("PUBLISHUI_MANAGETREES_ADDBUTTON", "Add...");
			btnEdit.Content = LangResource.GetResValue("PUBLISHUI_MANAGETREES_EDITBUTTON", "Edit...");
			btnDelete.Content = LangResource.GetResValue("PUBLISHUI_MANAGETREES_DELETEBUTTON", "Delete...");
			btnRename.Content = LangResource.GetResValue("PUBLISHUI_MANAGETREES_RENAMEBUTTON", "Rename...");
			btnDuplicate.Content = LangResource.GetResValue("PUBLISHUI_MANAGETREES_COPYBUTTON", "Copy...");

        }

        /// <summary>
        /// Double-clicking an item acts like Edit only when something is selected; the wait cursor
        /// is shown while EditClick handlers run synchronously.
        /// </summary>
        private void lstTrees_ItemMouseDoubleClick(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            if (this.lstTrees.SelectedIndex >= 0)
            {
                // The cursor is not reset if an EditClick handler throws.
                this.Cursor = System.Windows.Input.Cursors.Wait;
                btnEdit_Click(this, e);
                this.Cursor = System.Windows.Input.Cursors.Arrow;
            }
        }

        private void ucManageTrees_Loaded(object sender, RoutedEventArgs e)
        {
            this.setFocusToList();
        }

        /// <summary>
        /// Sets the focus to list.
        /// </summary>
        public void setFocusToList()
        {
            // Selects the first tree; with an empty list, index 0 leaves the selection at -1 and
            // nothing is selected.
            this.lstTrees.SelectedIndex = 0;
            this.lstTrees.Focus();
        }

        #region Event Handlers
        /// <summary>
        /// The buttons raise only these events; the host decides what to do with the selected tree,
        /// and with no subscriber a click does nothing.
        /// </summary>
        private void btnDuplicate_Click(object sender, RoutedEventArgs e)
        {
            if (DuplicateClick != null)
                DuplicateClick(sender, e);
        }
        private void btnRename_Click(object sender, RoutedEventArgs e)
        {
            if (RenameClick != null)
                RenameClick(sender, e);
        }
        private void btnEdit_Click(object sender, RoutedEventArgs e)
        {
            if (EditClick != null)
                EditClick(sender, e);
        }
        private void btnDelete_Click(object sender, RoutedEventArgs e)
        {
            if (DeleteClick != null)
                DeleteClick(sender, e);
        }
        private void btnAdd_Click(object sender, RoutedEventArgs e)
        {
            if (AddClick != null)
                AddClick(sender, e);
        }
        #endregion

		#region Public Methods
		/// <summary>
		/// Sets the button templates.
		/// </summary>
		/// <param name="template">The template.</param>
		/// <param name="foreground">The foreground.</param>
		public void SetButtonTemplates(ControlTemplate template, System.Windows.Media.Brush foreground)
		{
			// Foreground is set before the template, for templates that use the button's
			// Foreground.
			this.btnAdd.Foreground = foreground;
			this.btnEdit.Foreground = foreground;
			this.btnDelete.Foreground = foreground;
			this.btnRename.Foreground = foreground;
			this.btnDuplicate.Foreground = foreground;

			this.SetButtonTemplates(template);
		}

		/// <summary>
		/// Sets the button templates.
		/// </summary>
		/// <param name="template">The template.</param>
		public void SetButtonTemplates(ControlTemplate template)
		{
            // The same template instance is shared by all five buttons.
            this.btnAdd.Template = template;
            this.btnEdit.Template = template;
            this.btnDelete.Template = template;
            this.btnRename.Template = template;
            this.btnDuplicate.Template = template;
		}
		#endregion
    }
}
