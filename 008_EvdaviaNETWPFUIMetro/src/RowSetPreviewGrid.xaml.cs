/*
 * Shows preview rows in a data grid whose DataContext is exposed as DataSource. The constructor
 * sets the three column headers from localized resources, and LangResource falls back to the
 * built-in English text when no resource object is registered.
 */
using System.Windows;
using System.Windows.Controls;

namespace Evdavia.NET.WPFUI.Metro
{
    /// <summary>
    /// Interaction logic for RowSetPreviewGrid.xaml
    /// </summary>
    public partial class RowSetPreviewGrid : UserControl
    {
        /// <summary>
        /// Reads the DataContext on each access; the result is null while no DataContext is set,
        /// and the cast throws if another type is assigned.
        /// </summary>
        public RowSetPreviewData DataSource { get { return (RowSetPreviewData)this.dgRowSetPreview.DataContext; } }

        public RowSetPreviewGrid()
        {
            InitializeComponent();

            this.dgtcCOAorCompany.Header = LangResource.GetResValue("WPFUI_METRO_ROWSETPREVIEWGRID_COAORCOMPANY", "chart of accounts");

            this.dgtcAccountNumber.Header = LangResource.GetResValue("WPFUI_METRO_ROWSETPREVIEWGRID_ACCOUNTNUMBER", "account");
            
            this.dgtcAccountDescription.Header = LangResource.GetResValue("WPFUI_METRO_ROWSETPREVIEWGRID_ACCOUNTDESCRIPTION", "account description");
            
        }

    }
}
