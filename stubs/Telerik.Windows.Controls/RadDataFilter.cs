// Stand-in for Telerik UI for WPF: RadDataFilter used from code only, a Source sequence, its
// FilterDescriptors (all must match) and FilteredSource, a view of Source that follows them.
using System.Collections;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows.Controls;
using System.Windows.Data;
using Telerik.Windows.Data;

namespace Telerik.Windows.Controls
{
    public class RadDataFilter : Control
    {
        readonly ObservableCollection<FilterDescriptor> filterDescriptors = new ObservableCollection<FilterDescriptor>();
        IEnumerable source;
        ListCollectionView filteredSource;

        public RadDataFilter()
        {
            filterDescriptors.CollectionChanged += (s, e) => ApplyFilter();
        }

        public IEnumerable Source
        {
            get { return source; }
            set
            {
                source = value;
                filteredSource = value == null ? null : new ListCollectionView(value as IList ?? value.Cast<object>().ToList());
                ApplyFilter();
            }
        }

        public IEnumerable FilteredSource { get { return filteredSource; } }

        public ObservableCollection<FilterDescriptor> FilterDescriptors { get { return filterDescriptors; } }

        void ApplyFilter()
        {
            if (filteredSource == null) return;
            if (filterDescriptors.Count == 0) filteredSource.Filter = null;
            else filteredSource.Filter = item => filterDescriptors.All(f => f.SatisfiesFilter(item));
        }
    }
}
