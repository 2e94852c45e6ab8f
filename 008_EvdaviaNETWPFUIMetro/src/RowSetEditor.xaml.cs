/*
 * Edits the rows of a row set in a grid, previews the accounts that each row's rule resolves to,
 * and writes the result back to an Excel workbook. The constructor fills the type list (Account
 * plus any configured attribute types) and fills the grid from the row set's data rows. It also
 * subscribes to grid changes, so that a new row type or selection starts a new preview. Each
 * preview runs GetAccsForLink on a background thread, which hands either an error or the account
 * list back to the UI thread through the Dispatcher; a cached error then cancels the end of rule
 * edits. Saving merges grid items into the row set by ID and writes it to the workbook, and events
 * tell the host about save, back and help.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Linq;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media.Animation;
using Microsoft.Office.Interop.Excel;

using Evdavia.XLBI;
using Sage.BI.ExcelFunctions.Sage.BI.ExcelFunctions.Configuration;
using Sage.BI.ExcelFunctions.RDAtoRDBridge;
namespace Evdavia.NET.WPFUI.Metro
{
    public partial class RowSetEditor : UserControl
    {
        /// <summary>
        /// Both delegates let Dispatcher.Invoke carry a worker thread's error or account list back
        /// to the UI thread.
        /// </summary>
        private delegate void CacheRDABridgeErrorDelegate(Exception error);
        private delegate void UpdatePreviewDelegate(List<string[]> accs);

        /// <summary>
        /// Passed as the account limit to both bridge queries in GetAccsForLink.
        /// </summary>
        private const int MAX_ACCOUNTS_FOR_PREVIEW = 1000;
        /// <summary>
        /// Rows with this type value map to DataLinkTypes.rule on load and save; any other type
        /// value is stored as an attribute link under that name.
        /// </summary>
        private const string ACCOUNT_TYPE_VALUE = "437fd528-6e5d-4a79-a92d-56fcb3249e05"; //RowSetDataRow.DataLinkTypeID(1) //Account - RowSetDataRow.DataLinkTypes.rule

        public delegate void RowSetSavedHandler(object sender, RowSetEventArgs e);

        /// <summary>
        /// Raised only by the Save button, after saveRowSet succeeds; SaveRowSetIfValid saves
        /// without raising it.
        /// </summary>
        public event RowSetSavedHandler OnRowSetSave;

        /// <summary>
        /// Raised only after the user answers Yes to the unsaved-changes prompt.
        /// </summary>
        public event EventHandler OnBackClick;

        public event EventHandler ShowHelpFile;

        private Workbook _workbook = null;
        /// <summary>
        /// The row set is edited in place, so the object passed in is the one that gets changed and
        /// reported in RowSetEventArgs.
        /// </summary>
        private Evdavia.XLBI.RowSet _rowset;
        private RDAConfiguration _rdaConfig = null;
        /// <summary>
        /// Cleared by each preview fetch and set only when the bridge reports an error; while it is
        /// set, every rule edit is cancelled.
        /// </summary>
        private Exception _rdabridgeerror = null;
        
        public RowSetEditor(ref Workbook workbook, ref Evdavia.XLBI.RowSet rowset, ref RDAConfiguration rdaConfig)
        {            
            this.InitializeComponent();
            
            _workbook = workbook;
            _rowset = rowset;
            _rdaConfig = rdaConfig;
            
            // A failure while loading shows a message box, and the constructor then goes on to
            // wire the buttons and labels, so the editor still opens with the rows loaded before
            // the failure.
            try
            {
                //add Account, always available row set type
                rowSetGridData.DataSource.TypeList.Add(new TypeItem() { DisplayName = LangResource.GetResValue("ROWSETEDITOR_ACCOUNT_TYPE_DISPLAYNAME", "Account"), Value = RowSetEditor.ACCOUNT_TYPE_VALUE });
                //react to modifications in the the grid items, to update the preview when the type changes, for example
                rowSetGridData.DataSource.RowSetItems.CollectionChanged += new NotifyCollectionChangedEventHandler(RowSetItems_CollectionChanged); 

                //populate additional row set row types from the configuration
                if (_rdaConfig != null && _rdaConfig.RowSetTypeAttributes != null)
                    foreach (ConfigRowsetTypeAttribute attr in _rdaConfig.RowSetTypeAttributes)
                        rowSetGridData.DataSource.TypeList.Add(new TypeItem() { DisplayName = attr.DisplayName, Value = attr.AttributeName });
                
                //fill grid with rowset rows                
                foreach (RowSetRowBase row in _rowset.Rows)
                {
                    // Only data rows appear in the grid; other row kinds remain in the row set,
                    // and the cleanup in saveRowSet deletes only data rows, so those rows survive
                    // a save.
                    if(row is RowSetDataRow)
                    {
                        RowSetDataRow dataRow = row as RowSetDataRow;
                        // Rule-linked rows get the account type value, and attribute rows keep
                        // their stored type name, which is the value used by configured TypeList
                        // entries; every item shares the same TypeList instance.
                        RowSetItem item = new RowSetItem((row as RowSetDataRow).ID,
                                                         (row as RowSetDataRow).Text,
                                                         (dataRow.DataLinkType == RowSetDataRow.DataLinkTypes.rule) ? ACCOUNT_TYPE_VALUE : dataRow.DataLinkTypeName,
                                                         (row as RowSetDataRow).DataLink,
                                                         false) {TypeList = rowSetGridData.DataSource.TypeList};
                        // CollectionChanged was subscribed above, so this Add also hooks the
                        // item's PropertyChanged, and type changes on loaded rows update the
                        // preview.
                        rowSetGridData.DataSource.RowSetItems.Add(item);
                    }
                }
            }
            catch(Exception x)
            {
                appErrorHandler(x.Message);
            }
            
            btnSave.Click += new RoutedEventHandler(btnSave_Click);
            btnClear.Click += new RoutedEventHandler(btnClear_Click);
            btnInsert.Click += new RoutedEventHandler(btnInsert_Click);
            btnBack.Click += new RoutedEventHandler(btnBack_Click);
            btnHelp.Click += new RoutedEventHandler(btnHelp_Click);

            this.Loaded += new RoutedEventHandler(RowSetEditor_Loaded);

            // Each button uses the same resource key for its content and its tooltip.
            btnBack.Content = LangResource.GetResValue("ROWSETEDITOR_BACK", "Back");
            btnBack.ToolTip = LangResource.GetResValue("ROWSETEDITOR_BACK", "Back");

            btnSave.Content = LangResource.GetResValue("ROWSETEDITOR_SAVE", "Save");
            btnSave.ToolTip = LangResource.GetResValue("ROWSETEDITOR_SAVE", "Save");

            btnClear.Content = LangResource.GetResValue("ROWSETEDITOR_CLEAR", "Clear");
            btnClear.ToolTip = LangResource.GetResValue("ROWSETEDITOR_CLEAR", "Clear");

            btnInsert.Content = LangResource.GetResValue("ROWSETEDITOR_INSERT", "Insert");
            btnInsert.ToolTip = LangResource.GetResValue("ROWSETEDITOR_INSERT", "Insert");

            btnHelp.Content = LangResource.GetResValue("ROWSETEDITOR_HELP", "Help");
            btnHelp.ToolTip = LangResource.GetResValue("ROWSETEDITOR_HELP", "Help");

            //preview header
            tbAccountRulePreview.Text = LangResource.GetResValue("WPFUI_METRO_ROWSETEDITOR_ACCOUNTRULEPREVIEW", "preview");
            lblAccountRulePreview.ToolTip = LangResource.GetResValue("WPFUI_METRO_ROWSETEDITOR_ACCOUNTRULEPREVIEW", "preview");
        }
        
        /// <summary>
        /// Wraps HeaderProperty, whose default is an empty string.
        /// </summary>
        public string Header
        {
            get { return (string)GetValue(HeaderProperty); }
            set { SetValue(HeaderProperty, value); }
        }

        // Using a DependencyProperty as the backing store for Header.  This enables animation, styling, binding, etc...
        public static readonly DependencyProperty HeaderProperty =
            DependencyProperty.Register("Header", typeof(string), typeof(RowSetEditor), new UIPropertyMetadata(""));

        //hook up the handlers to the grid changes
        void RowSetItems_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            // Only additions are handled: each added RowSetItem gets a PropertyChanged handler,
            // and other collection actions or entries of another type are ignored.
            if (e != null && e.NewItems != null)
            {
                foreach (object item in e.NewItems)
                {
                    if (item != null && item is RowSetItem)
                    {
                        RowSetItem ritem = (item as RowSetItem);
                        ritem.PropertyChanged += new PropertyChangedEventHandler(rowsetItem_PropertyChanged);
                    }
                }
            }
        }

        //look for changes to the type of a row, to update the preview
        void rowsetItem_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // The property name is compared in upper case, so "Type" and "type" both match; the
            // item's current type and rule then go through the same path as a selection change.
            if (sender is RowSetItem && e.PropertyName.ToUpper() == "TYPE")
            {
                RowSetItem ritem = (sender as RowSetItem);
                
                rowSetGridData_RowSetRowSelectionChanged(ritem.Type, ritem.Rule);
            }
        }

        /// <summary>
        /// Remember the last previewed type and rule so that a repeat request can be skipped;
        /// because both start empty, a first request with an empty type and rule is ignored.
        /// </summary>
        private string _selectedtype = "";
        private string _selectedrule = "";
        void btnHelp_Click(object sender, RoutedEventArgs e)
        {
            // Raised only when a handler is attached.
            if (ShowHelpFile != null)
                ShowHelpFile(this, new EventArgs());
        }

        void RowSetEditor_Loaded(object sender, RoutedEventArgs e)
        {
            // Grid events are attached when the control loads, unlike the button handlers, which
            // the constructor attaches.
            rowSetGridData.RowSetRowSelectionChanged += new RowSetGrid.RowSetRowSelectionChangedEventHandler(rowSetGridData_RowSetRowSelectionChanged);
            rowSetGridData.RowSetRowBeforeRuleEditEnd += new RowSetGrid.RowSetRowBeforeRuleEditEndEventHandler(rowSetGridData_RowSetRowBeforeRuleEditEnd);
        }

        /// <summary>
        /// Cancels ending a rule edit while the last preview fetch reported an error, and shows
        /// that error; the next fetch clears the error, and edits are allowed again if that fetch
        /// succeeds.
        /// </summary>
        private void rowSetGridData_RowSetRowBeforeRuleEditEnd(string rule, ref bool cancel)
        {
            if (_rdabridgeerror != null)
            {
                appErrorHandler(_rdabridgeerror.Message);
                cancel = true;
            }            
        }
        
        //holds incoming errors from the RDAIPCClient (separate thread)
        private void CacheRDABridgeError(Exception error)
        {
            // Runs on the UI thread through Dispatcher.Invoke from GetAccsForLink, so the field is
            // written on the same thread that reads it in the rule-edit check.
            _rdabridgeerror = error;
        }

        /// <summary>
        /// Runs on a worker thread with a new bridge client for each call. A null or empty rule
        /// skips the query, and the empty list leaves the preview cleared. The account type uses
        /// GetAccountsForLink; any other type is sent to GetAccountsForAttribute as the attribute
        /// name.
        /// </summary>
        private void GetAccsForLink(string type, string rule)
        {
            RDAIPCClient rdabridge = new RDAIPCClient();

            _rdabridgeerror = null;
            List<string[]> accs = new List<string[]>();
            if (!string.IsNullOrEmpty(rule))
            {
                if (type == RowSetEditor.ACCOUNT_TYPE_VALUE) //type of RowSetDataRow.DataLinkTypes.rule
                    accs = rdabridge.GetAccountsForLink(rule, RowSetEditor.MAX_ACCOUNTS_FOR_PREVIEW);
                else
                    accs = rdabridge.GetAccountsForAttribute(type, rule, RowSetEditor.MAX_ACCOUNTS_FOR_PREVIEW);
            }
            
            // When the bridge reports an error, only the error goes back and the preview stays
            // empty; Dispatcher.Invoke blocks this thread until the UI thread has run the
            // delegate.
            if (rdabridge.Error != null)
            {
                this.Dispatcher.Invoke(new CacheRDABridgeErrorDelegate(
                    delegate(Exception error)
                    {
                        this.CacheRDABridgeError(error);
                    }), rdabridge.Error);

                return;
            }

            // UpdatePreview changes the preview grid's collection, so it must run on the UI
            // thread.
            this.Dispatcher.Invoke(new UpdatePreviewDelegate(
                delegate(List<string[]> accounts)
                {
                    this.UpdatePreview(accounts);
                }), accs);

        }
        
        //update the preview grid with account codes, descriptions, and COAs
        private void UpdatePreview(List<string[]> accs)
        {
            // The separator keeps fields apart in the key, so ("ab","c") and ("a","bc") give
            // different keys.
            string bet = "<<<<<<!!!!>>>>>>>>";
            // Holds each combination of fields already added, so that repeated account rows appear
            // once.
            Dictionary<string, string> dupdict = new Dictionary<string, string>();

            if (accs != null)
            {
                for (int i = 0; i < accs.Count; i++)
                {
                    // The key joins fields 2, 0 and 1, and treats null as empty; null and ""
                    // therefore give the same key.
                    string dup = string.IsNullOrEmpty(accs[i][2]) ? "" : accs[i][2];
                    dup += bet;
                    dup += string.IsNullOrEmpty(accs[i][0]) ? "" : accs[i][0];
                    dup += bet;
                    dup += string.IsNullOrEmpty(accs[i][1]) ? "" : accs[i][1];

                    // Only the first occurrence is added; for example, two entries
                    // {"100","Cash","A"} produce one preview row.
                    if (!dupdict.ContainsKey(dup))
                    {
                        // Rows are appended to the existing preview items, which the selection
                        // handler cleared before starting the fetch.
                        rowSetPreviewGrid.DataSource.RowSetPreviewItems.Add(new RowSetPreviewItem(
                            accs[i][2],
                            accs[i][0],
                            accs[i][1],
                            true
                            ));
                        dupdict.Add(dup, dup);
                    }
                }
            }
        }

        /// <summary>
        /// Skips a request whose type and rule match the last one. Otherwise it records the new
        /// pair, clears the preview at once, and fetches the accounts off the UI thread so that the
        /// editor stays responsive.
        /// </summary>
        private void rowSetGridData_RowSetRowSelectionChanged(string selectedType, string rule)
        {
            try
            {
                if (selectedType == _selectedtype && rule == _selectedrule)                
                    return;

                _selectedtype = selectedType;
                _selectedrule = rule;

                rowSetPreviewGrid.DataSource.RowSetPreviewItems.Clear();
                
                // Start() is called with no argument, so x is null; the inputs come from the
                // captured selectedType and rule.
                ParameterizedThreadStart pts = new ParameterizedThreadStart(
                                        delegate(object x)
                                        {
                                            GetAccsForLink(selectedType, rule);
                                        });

                Thread t = new Thread(pts);
                // A background thread does not keep the process alive if a fetch is still running
                // at exit.
                t.IsBackground = true;
                t.Start();

            }
            catch (Exception x)
            {
                appErrorHandler(x.Message);
            }
        }

        private void btnBack_Click(object sender, RoutedEventArgs e)
        {
            // The prompt appears on every Back click, whether or not anything has changed;
            // OnBackClick is raised only on Yes and only when it has a subscriber.
            if (MessageBox.Show(LangResource.GetResValue("WPFUI_METRO_SAVECHANGES", "Your changes have not been saved. " +
                                                                          "Are you sure you want to navigate away before saving?"),
                                                                          LangResource.GetResValue("WPFUI_METRO_SAVECHANGESTITLE", "Notice"),
                                                                          MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes
                                                                          && OnBackClick != null)
            {                
                OnBackClick(this, new EventArgs());
            }
        }

        private void btnInsert_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Inserting and deleting rows are left to the grid; any exception is shown in a
                // message box.
                rowSetGridData.InsertAtSelectedRow();                
            }
            catch (Exception x)
            {
                appErrorHandler(x.Message);
            }
        }

        private void btnClear_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                rowSetGridData.DeleteSelectedRow();                
            }
            catch (Exception x)
            {
                appErrorHandler(x.Message);
            }
        }

        /// <summary>
        /// Saves in three passes: it updates matching rows, adds new rows, and then removes deleted
        /// rows, before writing the row set to the workbook.
        /// </summary>
        private void saveRowSet()
        {
            //parse row items 
            bool match = false;
            // Each item is matched to a row by ID; a matched row is cast to RowSetDataRow, and its
            // text, link type, type name, rule and row code are overwritten from the item.
            foreach (RowSetItem item in rowSetGridData.DataSource.RowSetItems)
            {
                match = false;
                foreach (RowSetRowBase row in _rowset.Rows)
                {
                    if (row.ID == item.Id)
                    {
                        (row as RowSetDataRow).Text = item.Description;
                        (row as RowSetDataRow).DataLinkType = (item.Type == RowSetEditor.ACCOUNT_TYPE_VALUE) ? RowSetDataRow.DataLinkTypes.rule : RowSetDataRow.DataLinkTypes.attribute;
                        (row as RowSetDataRow).DataLinkTypeName = item.Type;
                        (row as RowSetDataRow).DataLink = item.Rule;
                        (row as RowSetDataRow).RowCode = row.ID;

                        match = true;
                        break;
                    }
                }

                //add new rows
                if (!match)
                {
                    // An item with no matching row becomes a new data row. Its link type is
                    // derived from the item type in the same way as for updates, and its row code
                    // equals its ID.
                    RowSetDataRow rsr = new RowSetDataRow(item.Description, item.Rule, (item.Type == RowSetEditor.ACCOUNT_TYPE_VALUE) ? RowSetDataRow.DataLinkTypes.rule : RowSetDataRow.DataLinkTypes.attribute, item.Type);
                    rsr.RowCode = rsr.ID;
                    
                    // Copying the new ID back to the item lets the cleanup pass below find the
                    // row, and lets a later save update it instead of adding it again.
                    item.Id = rsr.ID;

                    _rowset.AddRow(rsr);
                }
            }

            //cleanup deleted rows
            foreach (RowSetRowBase row in _rowset.Rows)
            {
                // A row whose item has an empty description and an empty rule is deleted; for
                // example, an item with description "Total" and rule "" keeps its row.
                match = false;
                foreach (RowSetItem item in rowSetGridData.DataSource.RowSetItems)
                {
                    if (row.ID == item.Id)
                    {
                        match = true;
                        if (item.Description != "" || item.Rule != "")
                            break;

                        //both empty, so its deleted (but not a spacer)
                        _rowset.DeleteRow(row);
                        break;
                    }
                }
                // Data rows with no grid item were removed in the grid and are deleted here; after
                // this loop the row set is saved to the workbook.
                if (row is RowSetDataRow && !match)
                {
                    _rowset.DeleteRow(row);
                }
            }
            
            //rowset
            _rowset.SaveToWorkbook(_workbook);
            
        }

        //called externally to make sure the placed tables are updated when the current page navigation is left
        //not strong enough to be called internally in RowSetEditor since it needs to be suppressed 
        //per rowset in Commands
        public void SaveRowSetIfValid()
        {
            // Saves only when at least one item has a description that is not blank after
            // trimming; for example, with descriptions "  " and "" nothing is saved.
            if (rowSetGridData.DataSource.RowSetItems.Count != 0)
            {
                //can't save based on row count anymore
                //only care if there is non spacer text

                //short circuit on first dec label
                bool match = false;
                foreach (RowSetItem item in rowSetGridData.DataSource.RowSetItems)
                {
                    if (!string.IsNullOrEmpty(item.Description.Trim()))
                    {
                        match = true;

                        break;
                    }
                }
                if (match)
                {                    
                    saveRowSet();
                }
            }
        }

        //a user-specific save decision
        private void btnSave_Click(object sender, RoutedEventArgs e)
        {

            try
            {
                // No rows gives one warning, and only blank descriptions gives another. Otherwise
                // the editor saves and raises OnRowSetSave with the same row set object. If saving
                // throws, the message is shown and the event is not raised.
                if (rowSetGridData.DataSource.RowSetItems.Count == 0)
                {
                    MessageBox.Show(LangResource.GetResValue("EVDAVIAWPFUIMETRO_NOROWSETROWS_MESSAGE", "Please specify at least one row before saving."),
                                    LangResource.GetResValue("EVDAVIAWPFUIMETRO_NOROWSETROWS_TITLE", "Notice"),
                                    MessageBoxButton.OK, MessageBoxImage.Warning);
                }
                else
                {
                    //check to make sure at least 
                    //one row has text before saving
                    bool rowsok = false;
                    foreach (RowSetItem item in rowSetGridData.DataSource.RowSetItems)
                    {
                        if (!string.IsNullOrEmpty(item.Description.Trim()))
                        {
                            rowsok = true;

                            break;
                        }
                    }
                    if (!rowsok)
                    {
                        MessageBox.Show("Please specify at least one row description before saving.",
                                        "Notice",
                                        MessageBoxButton.OK, MessageBoxImage.Warning);
                    }
                    else
                    {

                        saveRowSet();

                        if (OnRowSetSave != null)
                            OnRowSetSave(this, new RowSetEventArgs(_rowset));
                    }
                }
            }
            catch (Exception x)
            {
                appErrorHandler(x.Message);
            }
        }
        
        private void appErrorHandler(string message)
        {
            // Uses the Windows Forms message box, unlike the WPF MessageBox used for prompts
            // elsewhere in this class.
            System.Windows.Forms.MessageBox.Show(message);
        }

        // strips chars whose presence interferes with Excel's formula engine, 
        // so that they don't cause such grief
        private string StripIllegalChars(string input)
        {            
            // Every listed character becomes an underscore; since the underscore is not in the
            // list, the order of the replacements does not matter. For example, "a-b (c)" becomes
            // "a_b__c_".
            string strippedinput = input;

            strippedinput = strippedinput.Replace(" ", "_");
            strippedinput = strippedinput.Replace("(", "_");
            strippedinput = strippedinput.Replace(")", "_");
            strippedinput = strippedinput.Replace("{", "_");
            strippedinput = strippedinput.Replace("}", "_");
            strippedinput = strippedinput.Replace("-", "_");
            strippedinput = strippedinput.Replace("<", "_");
            strippedinput = strippedinput.Replace(">", "_");
            strippedinput = strippedinput.Replace("%", "_");
            strippedinput = strippedinput.Replace("`", "_");
            strippedinput = strippedinput.Replace("!", "_");
            strippedinput = strippedinput.Replace("@", "_");
            strippedinput = strippedinput.Replace("$", "_");
            strippedinput = strippedinput.Replace("^", "_");
            strippedinput = strippedinput.Replace("&", "_");
            strippedinput = strippedinput.Replace("+", "_");
            strippedinput = strippedinput.Replace("=", "_");
            strippedinput = strippedinput.Replace("|", "_");
            strippedinput = strippedinput.Replace("'", "_");
            strippedinput = strippedinput.Replace("\"", "_");
            strippedinput = strippedinput.Replace(",", "_");
            strippedinput = strippedinput.Replace(".", "_");
            strippedinput = strippedinput.Replace(";", "_");
            strippedinput = strippedinput.Replace("/", "_");
            strippedinput = strippedinput.Replace(@"\", "_");
            strippedinput = strippedinput.Replace("*", "_");
            strippedinput = strippedinput.Replace(":", "_");
            strippedinput = strippedinput.Replace("[", "_");
            strippedinput = strippedinput.Replace("]", "_");
            strippedinput = strippedinput.Replace("?", "_");

            return strippedinput;
        }
    }
    
    /// <summary>
    /// Carries the saved row set to OnRowSetSave handlers; the private setter fixes it at
    /// construction.
    /// </summary>
    public class RowSetEventArgs : EventArgs
    {
        public Evdavia.XLBI.RowSet RowSet { get; private set; }
        public RowSetEventArgs(Evdavia.XLBI.RowSet rowset)
        {
            RowSet = rowset;
        }
    }
    
}
