// Stand-in for Telerik UI for WPF: RadGridView's Filtered event (Aurora's bulk update pages recount
// the rows shown), raised whenever the grid's FilterDescriptors change.
using System;
using System.Collections.Specialized;
using Telerik.Windows.Controls.GridView;

namespace Telerik.Windows.Controls.GridView
{
    public class GridViewFilteredEventArgs : EventArgs
    {
    }
}

namespace Telerik.Windows.Controls
{
    public partial class RadGridView
    {
        private EventHandler<GridViewFilteredEventArgs> filtered;
        private bool filteredHooked;

        public event EventHandler<GridViewFilteredEventArgs> Filtered
        {
            add
            {
                if (!filteredHooked)
                {
                    filteredHooked = true;
                    FilterDescriptors.CollectionChanged += OnFilterDescriptorsChanged;
                }
                filtered += value;
            }
            remove { filtered -= value; }
        }

        private void OnFilterDescriptorsChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            filtered?.Invoke(this, new GridViewFilteredEventArgs());
        }
    }
}
