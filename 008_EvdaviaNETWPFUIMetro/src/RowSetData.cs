/*
 * Holds the editable rows and the selectable row types as observable collections, so that changes
 * raise collection-change notifications; the constructor creates both empty.
 */
using System.Collections.ObjectModel;

namespace Evdavia.NET.WPFUI.Metro
{
    public class RowSetData
    {
        public ObservableCollection<RowSetItem> RowSetItems { get; set; }
        public ObservableCollection<TypeItem> TypeList { get; set; }

        public RowSetData()
        {
            RowSetItems = new ObservableCollection<RowSetItem>();
            TypeList = new ObservableCollection<TypeItem>();
        }
    }

    
}
