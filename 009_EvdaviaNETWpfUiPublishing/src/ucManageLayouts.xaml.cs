/*
 * Lists a workbook's report layouts and passes the user's commands on to the host, which reads
 * SelectedLayout when an event fires. The constructor fills the back end that the XAML supplies as
 * DataContext and wires each button to the public event of the same purpose. It also sets the
 * captions through LangResource, which falls back to the English text.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Workbook = Microsoft.Office.Interop.Excel.Workbook;

namespace Evdavia.NET.WpfUi.Publishing
{
    /// <summary>
    /// The report layouts of a workbook (ManageLayoutsBackEnd), with buttons that the host handles:
    /// edit (also a double-click on a layout), generate, copy, delete and help.
    /// </summary>
    public partial class ucManageLayouts : UserControl
    {
        public event EventHandler EditClick;
        public event EventHandler GenerateClick;
        public event EventHandler DuplicateClick;
        public event EventHandler DeleteClick;
        public event EventHandler HelpClick;

        public ucManageLayouts(Workbook workbook)
        {
            InitializeComponent();
            // DataSource is set only by the XAML that InitializeComponent builds; if it is
            // missing, this line throws.
            DataSource.LoadLayouts(workbook);

            // Each event is raised with the clicked button as sender, so handlers read
            // SelectedLayout to find the layout.
            btnEdit.Click += (s, e) => EditClick?.Invoke(s, e);
            btnGenerate.Click += (s, e) => GenerateClick?.Invoke(s, e);
            btnDuplicate.Click += (s, e) => DuplicateClick?.Invoke(s, e);
            btnDelete.Click += (s, e) => DeleteClick?.Invoke(s, e);
            btnHelp.Click += (s, e) => HelpClick?.Invoke(s, e);
            // Selecting the first layout on load lets Edit or Generate act without a click first.
            Loaded += (s, e) => { lstLayouts.SelectedIndex = 0; lstLayouts.Focus(); };

            lblHeader.Text = LangResource.GetResValue("PUBLISHUI_MANAGELAYOUTS_HEADERDETAIL", "Edit, generate and manage the report layouts of this workbook here");
            lblHeader.ToolTip = lblHeader.Text;
            btnEdit.Content = LangResource.GetResValue("PUBLISHUI_MANAGELAYOUTS_EDITBUTTON", "Edit");
            btnGenerate.Content = LangResource.GetResValue("PUBLISHUI_MANAGELAYOUTS_GENERATEBUTTON", "Generate");
            btnDuplicate.Content = LangResource.GetResValue("PUBLISHUI_MANAGELAYOUTS_COPYBUTTON", "Copy");
            btnDelete.Content = LangResource.GetResValue("PUBLISHUI_MANAGELAYOUTS_DELETEBUTTON", "Delete");
            btnHelp.Content = LangResource.GetResValue("PUBLISHUI_MANAGELAYOUTS_HELPBUTTON", "Help");
        }

        /// <summary>The layout selected in the list; null when none is.</summary>
        public LayoutMeta SelectedLayout
        {
            get { return (LayoutMeta)lstLayouts.SelectedItem; }
        }

        /// <summary>The back end that the XAML declares as LayoutRoot's DataContext.</summary>
        public ManageLayoutsBackEnd DataSource
        {
            get { return LayoutRoot.DataContext as ManageLayoutsBackEnd; }
        }

        /// <summary>
        /// A double-click acts as Edit only when a layout is selected, and here the sender is the
        /// control itself.
        /// </summary>
        private void lstLayouts_ItemMouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            if (lstLayouts.SelectedIndex >= 0)
                EditClick?.Invoke(this, e);
        }
    }
}
