using System.Windows.Controls;
using System.Windows.Data;

namespace Evdavia.NET.WPFUI.Metro
{
    /// <summary>
    /// The row set editor's grid: one line per data row (description, type, rule) over
    /// <see cref="DataSource"/>. It reports the selected row's type and rule, lets the host refuse
    /// the end of a rule edit, and inserts or deletes the selected row.
    /// </summary>
    public class RowSetGrid : UserControl
    {
        public delegate void RowSetRowSelectionChangedEventHandler(string selectedType, string rule);
        public delegate void RowSetRowBeforeRuleEditEndEventHandler(string rule, ref bool cancel);

        /// <summary>Raised when another row is selected, and when a rule edit ends, with that row's type and rule.</summary>
        public event RowSetRowSelectionChangedEventHandler RowSetRowSelectionChanged;

        /// <summary>Raised before a rule edit is committed; setting cancel keeps the cell in edit.</summary>
        public event RowSetRowBeforeRuleEditEndEventHandler RowSetRowBeforeRuleEditEnd;

        private readonly DataGrid _grid;
        private readonly DataGridTextColumn _ruleColumn;

        public RowSetData DataSource { get; private set; }

        public RowSetGrid()
        {
            DataSource = new RowSetData();
            _grid = new DataGrid
            {
                AutoGenerateColumns = false,
                CanUserAddRows = false,
                CanUserDeleteRows = false,
                SelectionMode = DataGridSelectionMode.Single,
                ItemsSource = DataSource.RowSetItems
            };
            _grid.Columns.Add(new DataGridTextColumn
            {
                Header = LangResource.GetResValue("WPFUI_METRO_ROWSETGRID_DESCRIPTION", "description"),
                Binding = new Binding("Description"),
                Width = new DataGridLength(1, DataGridLengthUnitType.Star)
            });
            _grid.Columns.Add(new DataGridComboBoxColumn
            {
                Header = LangResource.GetResValue("WPFUI_METRO_ROWSETGRID_TYPE", "type"),
                ItemsSource = DataSource.TypeList,
                DisplayMemberPath = "DisplayName",
                SelectedValuePath = "Value",
                SelectedValueBinding = new Binding("Type") { UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged }
            });
            _ruleColumn = new DataGridTextColumn
            {
                Header = LangResource.GetResValue("WPFUI_METRO_ROWSETGRID_RULE", "rule"),
                Binding = new Binding("Rule"),
                Width = new DataGridLength(1, DataGridLengthUnitType.Star)
            };
            _grid.Columns.Add(_ruleColumn);

            _grid.SelectionChanged += grid_SelectionChanged;
            _grid.BeginningEdit += grid_BeginningEdit;
            _grid.CellEditEnding += grid_CellEditEnding;
            Content = _grid;
        }

        private void grid_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            RowSetItem item = _grid.SelectedItem as RowSetItem;
            if (item != null && RowSetRowSelectionChanged != null)
                RowSetRowSelectionChanged(item.Type, item.Rule);
        }

        private void grid_BeginningEdit(object sender, DataGridBeginningEditEventArgs e)
        {
            RowSetItem item = e.Row.Item as RowSetItem;
            if (item != null && item.IsReadOnly)
                e.Cancel = true;
        }

        private void grid_CellEditEnding(object sender, DataGridCellEditEndingEventArgs e)
        {
            if (e.Column != _ruleColumn || e.EditAction != DataGridEditAction.Commit)
                return;

            string rule = ((TextBox)e.EditingElement).Text;
            bool cancel = false;
            if (RowSetRowBeforeRuleEditEnd != null)
                RowSetRowBeforeRuleEditEnd(rule, ref cancel);
            if (cancel)
            {
                e.Cancel = true;
                return;
            }

            RowSetItem item = e.Row.Item as RowSetItem;
            if (item != null && RowSetRowSelectionChanged != null)
                RowSetRowSelectionChanged(item.Type, rule);
        }

        /// <summary>Puts an empty row of the first type (Account) above the selected row, or at the end when none is selected.</summary>
        public void InsertAtSelectedRow()
        {
            int index = _grid.SelectedIndex < 0 ? DataSource.RowSetItems.Count : _grid.SelectedIndex;
            string type = DataSource.TypeList.Count > 0 ? DataSource.TypeList[0].Value : "";
            RowSetItem item = new RowSetItem("", "", type, "", false) { TypeList = DataSource.TypeList };
            DataSource.RowSetItems.Insert(index, item);
            _grid.SelectedItem = item;
        }

        public void DeleteSelectedRow()
        {
            RowSetItem item = _grid.SelectedItem as RowSetItem;
            if (item != null)
                DataSource.RowSetItems.Remove(item);
        }
    }
}
