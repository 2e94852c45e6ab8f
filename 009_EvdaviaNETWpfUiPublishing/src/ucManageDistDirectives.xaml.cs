/*
 * Builds a WPF panel that lists distribution directives, plus a few small UI helpers. The
 * constructor loads directives from the given path into the backend bound to the layout root. Each
 * button handler only re-raises a public event, so the host decides what Add, Edit, Delete and
 * Rename do, and reads SelectedDirective to find the target. Double-clicking a list item takes the
 * same path as the Edit button. A colour swatch control re-raises rectangle clicks, TreeMeta pairs
 * a name with a path, and modCommon shows WinForms message boxes and builds a font.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using Microsoft.Office.Interop.Excel;
using Evdavia.NET.WpfUi.Publishing.ManageDistDirectives;

namespace Evdavia.NET.WpfUi.Publishing
{
    public partial class ucManageDistDirectives : UserControl
    {
        private Workbook _workbook;
        private string _distPath;

        public event EventHandler AddClick;
        public event EventHandler EditClick;
        public event EventHandler DeleteClick;
        public event EventHandler RenameClick;

        /// <summary>
        /// Casts the list's selected item directly, so an item of any other type throws instead of
        /// producing null.
        /// </summary>
        public DistMeta SelectedDirective
        {
            get
            {
                return (DistMeta)lstTrees.SelectedItem;
            }
        }

        /// <summary>
        /// Uses "as", so this returns null when the layout root's DataContext is not a
        /// ManageDistDirectivesBackEnd; the constructor dereferences it without a check.
        /// </summary>
        public ManageDistDirectivesBackEnd DataSource { get { return LayoutRoot.DataContext as ManageDistDirectivesBackEnd; } }

        public ucManageDistDirectives(Workbook workbook, string distributionPath)
        {
            // This must run first, because LayoutRoot, its DataContext and the buttons are only
            // created by the markup.
            InitializeComponent();
            _workbook = workbook;
            _distPath = distributionPath;

            // Directives are loaded before the handlers are wired and before Loaded selects the
            // first entry, so the list already holds the directives by then.
            DataSource.LoadDirectives(_distPath);

            btnAdd.Click += new RoutedEventHandler(btnAdd_Click);
            btnDelete.Click += new RoutedEventHandler(btnDelete_Click);
            btnEdit.Click += new RoutedEventHandler(btnEdit_Click);
            btnRename.Click += new RoutedEventHandler(btnRename_Click);

            // Once the control is shown, the first directive is selected and the list takes
            // keyboard focus.
            this.Loaded += new RoutedEventHandler(ucManageDistDirectives_Loaded);

            // Set Button Captions

            lblManageInstructions.Text = LangResource.GetResValue("PUBLISHUI_MANAGEINSTRUCT_HEADING","Manage Distribution Instructions");
            btnAdd.Content =LangResource.GetResValue("PUBLISHUI_MANAGEINSTRUCT_ADDBUTTON", "Add...");
            btnEdit.Content = LangResource.GetResValue("PUBLISHUI_MANAGEINSTRUCT_EDITBUTTON", "Edit...");
            btnDelete.Content = LangResource.GetResValue("PUBLISHUI_MANAGEINSTRUCT_DELETEBUTTON", "Delete...");
            btnRename.Content = LangResource.GetResValue("PUBLISHUI_MANAGEINSTRUCT_RENAMEBUTTON", "Rename...");


        }


        private void lstTrees_ItemMouseDoubleClick(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            // A double-click only counts with a selection, so the host's Edit handler always has a
            // SelectedDirective to work on.
            if (lstTrees.SelectedIndex >= 0)
            {
                // The wait cursor covers only the synchronous part of the host's Edit handler. The
                // control is passed as sender, and the mouse arguments go through as
                // RoutedEventArgs.
                this.Cursor = System.Windows.Input.Cursors.Wait;
                btnEdit_Click(this, e);
                this.Cursor = System.Windows.Input.Cursors.Arrow;
            }
        }

        void ucManageDistDirectives_Loaded(object sender, RoutedEventArgs e)
        {
            setFocusToList();
        }

        public void setFocusToList()
        {
            lstTrees.SelectedIndex = 0;
            lstTrees.Focus();
        }

        private void btnEdit_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            // With no subscriber, a click does nothing.
            if (EditClick != null)
            {
                EditClick(sender, e);
            }
        }

        private void btnDelete_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            if (DeleteClick != null)
            {
                DeleteClick(sender, e);
            }
        }

        private void btnAdd_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            if (AddClick != null)
            {
                AddClick(sender, e);
            }
        }

        /// <summary>
        /// Applies the foreground to all four buttons, then lets the one-argument overload assign
        /// the shared template.
        /// </summary>
        public void SetButtonTemplates(ControlTemplate template, System.Windows.Media.Brush foreground)
        {
            btnAdd.Foreground = foreground;
            btnEdit.Foreground = foreground;
            btnDelete.Foreground = foreground;
            btnRename.Foreground = foreground;
            SetButtonTemplates(template);
        }

        /// <summary>
        /// Add is left alone because it needs no selection.
        /// </summary>
        public void SetButtonEnabledDisabled(bool enabled)
        {
            btnEdit.IsEnabled = enabled;
            btnDelete.IsEnabled = enabled;
            btnRename.IsEnabled = enabled;
        }

        public void SetButtonTemplates(ControlTemplate template)
        {
            btnAdd.Template = template;
            btnEdit.Template = template;
            btnDelete.Template = template;
            btnRename.Template = template;
        }

        private void btnRename_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            if (RenameClick != null)
            {
                RenameClick(sender, e);
            }
        }

        private void lstTrees_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Any selection change re-enables Rename, including a change that clears the
            // selection. This undoes an earlier SetButtonEnabledDisabled(false) for this button
            // only.
            btnRename.IsEnabled = true;
        }

        private void btnEdit_Click_1(object sender, RoutedEventArgs e)
        {

        }
    }

	public partial class colorControl : UserControl 
	{
		
		/// <summary>
		/// occurns when the control recieved a mousedown event
		/// </summary>
		public event EventHandler ControlClick;
		
		public colorControl()
            : base()
        {
            InitializeComponent();

        }
		
        private void rectangle_MouseDown( object sender ,System.Windows.Input.MouseButtonEventArgs e )
        {
			
			// The sender is the rectangle rather than the control, so subscribers receive the
			// clicked shape, together with empty event arguments.
			if (ControlClick != null)
            {
                ControlClick(this.rectangle, new System.EventArgs());
            }
        }
	}

	public class TreeMeta
    {
        public string Name { get; set; }
        public string TreePath { get; set; }
        public TreeMeta(string name, string treepath)
        {
            this.Name = name;
            this.TreePath = treepath;
        }
    }

    static public class modCommon
    {
        /// <summary>
        /// Each call returns a new Font, which is IDisposable, so the caller owns it and must
        /// dispose it.
        /// </summary>
        public static System.Drawing.Font GetSegoeFont()
        {
            return new System.Drawing.Font("Segoe UI",
                                8.5f,
                                System.Drawing.FontStyle.Regular,
                                System.Drawing.GraphicsUnit.Point,
                                Convert.ToByte(0));
        }

        /// <summary>
        /// Shows a plain message with an information (asterisk) icon. The overload below shows only
        /// the exception's Message.
        /// </summary>
        public static void AppInfoError(string ex, string Title)
        {
            System.Windows.Forms.MessageBox.Show(ex, Title,
           System.Windows.Forms.MessageBoxButtons.OK,
           System.Windows.Forms.MessageBoxIcon.Asterisk);
        }

        public static void AppInfoError(Exception ex, string Title)
        {
            System.Windows.Forms.MessageBox.Show(ex.Message, Title,
                   System.Windows.Forms.MessageBoxButtons.OK,
                   System.Windows.Forms.MessageBoxIcon.Asterisk);
        }

        public static void AppErrorHandler(Exception ex)
        {
            // The title comes from the language resources, with English text as the fallback when
            // the key is missing.
            string strTitle = LangResource.GetResValue("PUBLISHUI_APPERRHANDLER_TITLE", "An unexpected error has occurred");
            System.Windows.Forms.MessageBox.Show(ex.Message, strTitle,
                System.Windows.Forms.MessageBoxButtons.OK,
                System.Windows.Forms.MessageBoxIcon.Exclamation);
        }

		/// <summary>
		/// Same exclamation-icon box as above, but the caller supplies the title instead of the
		/// localized default.
		/// </summary>
		public static void AppErrorHandler(Exception ex, string Header)
        {
            System.Windows.Forms.MessageBox.Show(ex.Message, Header,
                System.Windows.Forms.MessageBoxButtons.OK,
                System.Windows.Forms.MessageBoxIcon.Exclamation);
        }
	}
}
