using System.Collections.ObjectModel;
using System.ComponentModel;

namespace Evdavia.NET.WPFUI.Metro
{
    /// <summary>
    /// One data row of a row set as the row grid edits it: the row's ID (empty until the row is
    /// saved), its description, its type (a <see cref="TypeItem.Value"/>) and its rule. Changes are
    /// announced through PropertyChanged, so the editor can follow a change of type.
    /// </summary>
    public class RowSetItem : INotifyPropertyChanged
    {
        private string _description;
        private string _type;
        private string _rule;

        public event PropertyChangedEventHandler PropertyChanged;

        public RowSetItem(string id, string description, string type, string rule, bool isReadOnly)
        {
            Id = id;
            _description = description;
            _type = type;
            _rule = rule;
            IsReadOnly = isReadOnly;
        }

        public string Id { get; set; }

        /// <summary>A read-only row takes no edits in the grid.</summary>
        public bool IsReadOnly { get; private set; }

        /// <summary>The types the row's type column offers.</summary>
        public ObservableCollection<TypeItem> TypeList { get; set; }

        public string Description
        {
            get { return _description; }
            set { _description = value; OnPropertyChanged("Description"); }
        }

        public string Type
        {
            get { return _type; }
            set { _type = value; OnPropertyChanged("Type"); }
        }

        public string Rule
        {
            get { return _rule; }
            set { _rule = value; OnPropertyChanged("Rule"); }
        }

        private void OnPropertyChanged(string name)
        {
            if (PropertyChanged != null)
                PropertyChanged(this, new PropertyChangedEventArgs(name));
        }
    }

    /// <summary>A row type as the type column shows it (DisplayName) and stores it (Value).</summary>
    public class TypeItem
    {
        public string DisplayName { get; set; }
        public string Value { get; set; }
    }

    /// <summary>Backing data for the preview grid: the accounts a rule takes in.</summary>
    public class RowSetPreviewData
    {
        public ObservableCollection<RowSetPreviewItem> RowSetPreviewItems { get; set; }

        public RowSetPreviewData()
        {
            RowSetPreviewItems = new ObservableCollection<RowSetPreviewItem>();
        }
    }

    /// <summary>
    /// One account in the preview: its chart of accounts (or company), number and description.
    /// The preview grid is read-only as a whole, so isReadOnly (as for <see cref="RowSetItem"/>) changes nothing here.
    /// </summary>
    public class RowSetPreviewItem
    {
        public RowSetPreviewItem(string coaOrCompany, string accountNumber, string accountDescription, bool isReadOnly)
        {
            COAorCompany = coaOrCompany;
            AccountNumber = accountNumber;
            AccountDescription = accountDescription;
        }

        public string COAorCompany { get; private set; }
        public string AccountNumber { get; private set; }
        public string AccountDescription { get; private set; }
    }
}
