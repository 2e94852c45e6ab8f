/*
 * WPF code-behind for the publishing screens. A row-set manager control forwards its six button
 * clicks as public events for a host to act on. A distribution setup control moves DirectiveMeta
 * items between two backend collections and saves through that backend. A converter turns a
 * selected index into a boolean, and a close glyph raises RemoveLinkClicked on a left press. Both
 * user controls reach their backend through LayoutRoot.DataContext, so InitializeComponent has to
 * run before DataSource is read.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Workbook = Microsoft.Office.Interop.Excel.Workbook;
using System.Windows.Media;

using System.Windows.Data;





namespace Evdavia.NET.WpfUi.Publishing
{
#pragma warning disable
    ///////////////////////////////
    // ucManageRowSets CodeBehind
    ///////////////////////////////
    public partial class ucManageRowSets : UserControl
    {

        #region Event Declarations
        /// <summary>
        /// Each event is raised only by its matching button handler, and only when a handler is
        /// attached, so a button does nothing until the host subscribes to its event.
        /// </summary>
        public event EventHandler AddClick;
        public event EventHandler EditClick;
        public event EventHandler DeleteClick;
        public event EventHandler RenameClick;
        public event EventHandler DuplicateClick;
        public event EventHandler HelpClick;
        #endregion //Event Declarations

        private Workbook _workbook;

        #region Constructor

        /// <summary>
        /// Constructor taking the workbook whose row sets are managed
        /// </summary>
        public ucManageRowSets(Workbook workbook)
        {
            // LayoutRoot and the buttons are assigned here, so this call must come before
            // DataSource or any button is used below.
            InitializeComponent();

            _workbook = workbook;
            // Load RowSets
            DataSource.LoadRowSets(workbook);

            #region Event Handling
            // The private handlers only relay to the public events, so the real work for each
            // button happens in whatever the host attaches.
            btnAdd.Click += new System.Windows.RoutedEventHandler(btnAdd_Click);
            btnDelete.Click += new System.Windows.RoutedEventHandler(btnDelete_Click);
            btnEdit.Click += new System.Windows.RoutedEventHandler(btnEdit_Click);
            btnRename.Click += new System.Windows.RoutedEventHandler(btnRename_Click);
            btnDuplicate.Click += new System.Windows.RoutedEventHandler(btnDuplicate_Click);
            btnHelp.Click += new System.Windows.RoutedEventHandler(btnHelp_Click);
            Loaded += new System.Windows.RoutedEventHandler(ucManageRowSets_Loaded);
            #endregion

            // Language
			lblHeader.Text = LangResource.GetResValue("PUBLISHUI_MANAGEROWSETS_HEADERDETAIL", "Create new row sets and manage existing row sets here");
			// The tooltip reads the same resource key as the header text, so both show the same
			// localized sentence.
			lblHeader.ToolTip = LangResource.GetResValue("PUBLISHUI_MANAGEROWSETS_HEADERDETAIL", "Create new row sets and manage existing row sets here");
			setButtonText(btnAdd, LangResource.GetResValue("PUBLISHUI_MANAGEROWSETS_ADDBUTTON", "Add"));
			setButtonText(btnEdit, LangResource.GetResValue("PUBLISHUI_MANAGEROWSETS_EDITBUTTON", "Edit"));
			setButtonText(btnDelete, LangResource.GetResValue("PUBLISHUI_MANAGEROWSETS_DELETEBUTTON", "Delete"));
			setButtonText(btnRename, LangResource.GetResValue("PUBLISHUI_MANAGEROWSETS_RENAMEBUTTON", "Rename"));
			setButtonText(btnDuplicate, LangResource.GetResValue("PUBLISHUI_MANAGEROWSETS_COPYBUTTON", "Copy"));
            setButtonText(btnHelp, LangResource.GetResValue("PUBLISHUI_MANAGEROWSETS_HELPBUTTON", "Help"));
        }

        /// <summary>
        /// Expects each button's Content to be a Grid whose first child is a TextBlock; any other
        /// layout makes a cast throw InvalidCastException. The text is reused as that TextBlock's
        /// tooltip.
        /// </summary>
        private void setButtonText(Button button, string text)
        {
            Grid grid = (Grid)button.Content;
            TextBlock txt = (TextBlock)grid.Children[0];
            txt.Text = text;
            txt.ToolTip = text;
        }
        #endregion

        #region Properties
        /// <summary>
        /// The getter is null when nothing is selected and throws if the selected item is not a
        /// RowSetsMeta. The setter uses 'as', so assigning any other type sets the selection to
        /// null.
        /// </summary>
        public RowSetsMeta SelectedRowSet
        {
            get
            {
                return (RowSetsMeta)lstRowSets.SelectedItem;
            }

            set
            {
                lstRowSets.SelectedItem = value as RowSetsMeta;
            }
        }

        #region DataSource

        /// <summary>
        /// Null when the DataContext is missing or is not a ManageRowSetsBackEnd, and every member
        /// access on it would then throw.
        /// </summary>
        public ManageRowSetsBackEnd DataSource
        {
            get
            {
                return this.LayoutRoot.DataContext as ManageRowSetsBackEnd;
            }
        }
        #endregion
        #endregion

        #region Event Handling
        /// <summary>
        /// A SelectedIndex of -1 means no row is selected, so a double-click on empty space does
        /// nothing. The wait cursor stays while the Edit handlers run synchronously, and EditClick
        /// receives this control as its sender rather than the Edit button.
        /// </summary>
        private void lstRowSets_ItemMouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            // This should be the Edit function
            if (lstRowSets.SelectedIndex >= 0)
            {
                this.Cursor = Cursors.Wait;
                this.btnEdit_Click(this, e);
                this.Cursor = Cursors.Arrow;
            }
        }
        private void ucManageRowSets_Loaded(object sender, EventArgs e)
        {
            this.setFocusToList();
        }
        /// <summary>
        /// Public so a host can reselect the first row and give the list keyboard focus after it
        /// changes the row sets.
        /// </summary>
        public void setFocusToList()
        {
            lstRowSets.SelectedIndex = 0;
            lstRowSets.Focus();
        }
        /// <summary>
        /// The sender passed on is the button itself, so a host handler attached to several of
        /// these events can tell them apart.
        /// </summary>
        private void btnDuplicate_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            // Call the DuplicateClick function of the parent
            if (DuplicateClick != null)
                DuplicateClick(sender, e);
        }
        private void btnRename_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            // Call the RenameClick function of the parent
            if (RenameClick != null)
                RenameClick(sender, e);
        }
        private void btnEdit_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            // Call the EditClick function of the parent
            if (EditClick != null)
                EditClick(sender, e);
        }
        private void btnDelete_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            // Call the DeleteClick function of the parent
            if (DeleteClick != null)
                DeleteClick(sender, e);
        }
        private void btnAdd_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            // Call the AddClick function of the parent
            if (AddClick != null)
                AddClick(sender, e);
        }
        private void btnHelp_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            // Call the Help function of the parent
            if (HelpClick != null)
                HelpClick(sender, e);
        }
        #endregion

        #region Functions
        /// <summary>
        /// Sets the text colour on all six buttons, then delegates to the one-argument overload for
        /// the template.
        /// </summary>
        public void SetButtonTemplates(ControlTemplate template, Brush foreground)
        {
            btnAdd.Foreground = foreground;
            btnEdit.Foreground = foreground;
            btnDelete.Foreground = foreground;
            btnRename.Foreground = foreground;
            btnDuplicate.Foreground = foreground;
            btnHelp.Foreground = foreground;

            SetButtonTemplates(template);
        }

        /// <summary>
        /// The same ControlTemplate instance is applied to every button, so all six share one look.
        /// </summary>
        public void SetButtonTemplates(ControlTemplate template)
        {
            btnAdd.Template = template;
            btnEdit.Template = template;
            btnDelete.Template = template;
            btnRename.Template = template;
            btnDuplicate.Template = template;
            btnHelp.Template = template;
        }
        #endregion
    }

    ///////////////////////////////////////
    // ucSetupDistRptUnit
    // Code Behind
    ///////////////////////////////////////
    public partial class ucSetupDistRptUnit : UserControl
    {
        #region Properties
        #region DataSource
        /// <summary>
        /// Cast with 'as', so it is null if the DataContext is not a SetupPublishingBackEnd.
        /// </summary>
        public SetupPublishingBackEnd DataSource
        {
            get
            {
                return this.LayoutRoot.DataContext as SetupPublishingBackEnd;
            }
        }
        #endregion

        #endregion

        #region Fields
        Workbook _workbook;
        /// <summary>
        /// The distribution path is used only when the directives are loaded in the constructor.
        /// </summary>
        string _distPath;
        #endregion

        #region Constructor
        public ucSetupDistRptUnit(Workbook workbook, string distributionPath)
        {
            InitializeComponent();
            
            InitializeComponent();

            _workbook = workbook;
            this._distPath = distributionPath;

            btnAdd.Click += new System.Windows.RoutedEventHandler(btnAdd_Click);
            btnRemove.Click += new System.Windows.RoutedEventHandler(btnRemove_Click);
            lstDirectives.MouseDoubleClick += new MouseButtonEventHandler(lstDirectives_MouseDoubleClick);
            lstDirectivesInUse.SelectionChanged += new SelectionChangedEventHandler(lstDirectivesInUse_SelectionChanged);
            Loaded += new System.Windows.RoutedEventHandler(setupDistRptUnit_Loaded);

            // Directives are loaded from the workbook and distribution path before the worksheets.
            // The ClearCheckboxes subscription comes after both loads.
            DataSource.LoadDirectives(_workbook, _distPath);
            DataSource.LoadWorksheets(_workbook);
            DataSource.ClearCheckboxes += new EventHandler(DataSource_ClearCheckboxes);
        }
 
        void DataSource_ClearCheckboxes(object sender, EventArgs e)
        {
            
        }

        /// <summary>
        /// Refreshes the worksheet view for the newly selected in-use directive. When the selection
        /// is cleared, SelectedItem is null and that null is passed on as the directive.
        /// </summary>
        void lstDirectivesInUse_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            DataSource.LoadWorksheetsVisually(_workbook,(DirectiveMeta)lstDirectivesInUse.SelectedItem, false);
        }

        /// <summary>
        /// A double-click on the available list behaves like pressing Add for the item under
        /// selection, with the list as the sender.
        /// </summary>
        void lstDirectives_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            btnAdd_Click(lstDirectives, new System.Windows.RoutedEventArgs());
        }
       #endregion

        #region Event Handling
        private void setupDistRptUnit_Loaded(object sender, System.Windows.RoutedEventArgs e)
        {
           
        }
        #endregion

        #region Functions
        public void SetButtonTemplates(ControlTemplate template, Brush foreground)
        {
            btnAdd.Foreground = foreground;
            btnRemove.Foreground = foreground;

            SetButtonTemplates(template);
        }

        public void SetButtonTemplates(ControlTemplate template)
        {
            btnAdd.Template = template;
            btnRemove.Template = template;
        }
        #endregion

        /// <summary>
        /// Persisting is left to the backend, which receives the workbook given to the constructor.
        /// </summary>
        public void Save()
        {
            DataSource.Save(_workbook);
        }

        /// <summary>
        /// Moves the selected in-use directive back to the available list. For example, with D2
        /// selected, D2 leaves DirectivesInUse and is appended to the end of Directives.
        /// </summary>
        private void btnRemove_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            if (lstDirectivesInUse.SelectedIndex > -1)
            {
                DirectiveMeta dm = (DirectiveMeta)lstDirectivesInUse.SelectedItem;
                try
                {
                    DataSource.DirectivesInUse.Remove(dm);
                }
                catch (Exception ex)
                {
                    string err = ex.Message;
                }
                DataSource.Directives.Add(dm);
            }
        }

        /// <summary>
        /// Moves the selected available directive into DirectivesInUse, then selects it there. That
        /// selection fires lstDirectivesInUse_SelectionChanged, so the worksheet view is
        /// immediately reloaded for the added directive.
        /// </summary>
        private void btnAdd_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            if (lstDirectives.SelectedIndex > -1)
            {
                DirectiveMeta dm = (DirectiveMeta)lstDirectives.SelectedItem;
                DataSource.Directives.Remove(dm);
                DataSource.DirectivesInUse.Add(dm);
                lstDirectivesInUse.SelectedItem = dm;
                
            }
        }

       
        /// <summary>
        /// Walks five parents up the visual tree: CheckBox, Grid, StackPanel, ContentPresenter,
        /// Border, ListBoxItem. It depends on the item template having exactly that shape, and any
        /// other shape throws InvalidCastException on a cast.
        /// </summary>
        ListBoxItem getListBoxItem(CheckBox checkbox)
        {
            Grid grid = (Grid)VisualTreeHelper.GetParent(checkbox);
            StackPanel sp = (StackPanel)VisualTreeHelper.GetParent(grid);
            ContentPresenter cp = (ContentPresenter)VisualTreeHelper.GetParent(sp);
            Border b = (Border)VisualTreeHelper.GetParent(cp);
            ListBoxItem lbi = (ListBoxItem)VisualTreeHelper.GetParent(b);

            return lbi;
        }
        
        private void checkBox_Checked(object sender, RoutedEventArgs e)
        {
        }

        private void checkBox_Unchecked(object sender, RoutedEventArgs e)
        {
        }

        /// <summary>
        /// Sets the three section captions from the language resources, with English fallbacks.
        /// </summary>
        private void setupDistRptUnit_Loaded_1(object sender, RoutedEventArgs e)
        {
            txtAllocateDistributions.Text = LangResource.GetResValue("PUBLISHUI_UCSETUPDISTRPTUNIT_ALLOCATE_DISTRIBUTIONS", "Allocate Distributions");
            txtAvailableDirectives.Text = LangResource.GetResValue("PUBLISHUI_UCSETUPDISTRPTUNIT_AVAILABLE_DIRECTIVES", "Available Directives");
            txtDirectivesInUse.Text = LangResource.GetResValue("PUBLISHUI_UCSETUPDISTRPTUNIT_DIRECTIVES_IN_USE", "Directives In Use");
        }
    }

    ////////////////////////////////////
    // Value Converter 
    ////////////////////////////////////
    public class IndexToBooleanConverter : IValueConverter
    {
        /// <summary>
        /// Only the int -1 maps to false. Any other int, including other negatives, maps to true,
        /// and a null or non-int value also gives false. For example, SelectedIndex 3 gives true
        /// and -1 gives false, which fits binding IsEnabled to a list's selection.
        /// </summary>
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            bool result = false;

            if (value is int)
            {
                int selectedIndex = (int)value;

                if (selectedIndex == -1)
                {
                    result = false;
                }
                else
                {
                    result = true;
                }
            }
            return result;
        }

        /// <summary>
        /// Throws on any call, so the converter supports only one-way bindings.
        /// </summary>
        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }

    //////////////////////////////////////////////////////
    // Adorner Control code behind
    //////////////////////////////////////////////////////
    /// <summary>
    /// Interaction logic for CloseAdorner.xaml
    /// </summary>
    public partial class CloseAdorner : UserControl
    {

        public event EventHandler RemoveLinkClicked;
        /// <summary>
        /// The pressed look is set on MouseDown and the normal look is restored on MouseUp.
        /// </summary>
        public CloseAdorner()
        {
            this.InitializeComponent();

            // Insert code required on object creation below this point.
            this.MouseDown += new System.Windows.Input.MouseButtonEventHandler(CloseAdorner_MouseDown);
            this.MouseUp += new System.Windows.Input.MouseButtonEventHandler(CloseAdorner_MouseUp);
        }


        /// <summary>
        /// Restores the normal look: a white outline 1.5 thick and white cross lines.
        /// </summary>
        private void CloseAdorner_MouseUp(object sender, MouseButtonEventArgs e)
        {
            rectangle.Stroke = Brushes.White;
            rectangle.StrokeThickness = 1.5;
            line.Stroke = Brushes.White;
            line1.Stroke = Brushes.White;
        }

        /// <summary>
        /// Checks the global left-button state, so a right or middle press alone changes nothing.
        /// The removal event fires on press, not on release, with the adorner as sender.
        /// </summary>
        private void CloseAdorner_MouseDown(object sender, MouseButtonEventArgs e)
        {
            if(Mouse.LeftButton == MouseButtonState.Pressed)
            {
                rectangle.Stroke = Brushes.DarkGray;
                rectangle.StrokeThickness = 1;
                line.Stroke = Brushes.DarkGray;
                line1.Stroke = Brushes.DarkGray;
                if (RemoveLinkClicked != null)
                    RemoveLinkClicked(this, new EventArgs());
            }
        }

    }
}
namespace Expression.Blend.SampleData.FileFormats
{
    using System;
    using System.Collections.ObjectModel;
    using System.Windows;

    /// <summary>
    /// An ObservableCollection, so bound item controls update when Items are added or removed. It
    /// starts empty.
    /// </summary>
    public class ItemCollection : ObservableCollection<Item>
    {
        public ItemCollection()
        {
        }
    }
}
#pragma warning restore
