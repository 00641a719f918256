// Stand-in for Telerik UI for WPF: RadGridView.Rebind, which Aurora's HelperFunctions calls after
// the bound data changed outside the grid.
namespace Telerik.Windows.Controls
{
    public partial class RadGridView
    {
        public void Rebind()
        {
            Items.Refresh();
        }
    }
}
