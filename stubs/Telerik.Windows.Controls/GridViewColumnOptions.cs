// Stand-in for Telerik UI for WPF: column options that Aurora's OptionalFieldSetup sets in XAML.
// IsResizable and IsSortable hand on to DataGridColumn's CanUserResize and CanUserSort; the
// others are kept for the column. GetBindingExpression as on a FrameworkElement.
using System.Windows;
using System.Windows.Data;

namespace Telerik.Windows.Controls
{
    public partial class GridViewColumn
    {
        public bool IsResizable
        {
            get { return CanUserResize; }
            set { CanUserResize = value; }
        }

        public bool IsSortable
        {
            get { return CanUserSort; }
            set { CanUserSort = value; }
        }

        public bool CanUserFreeze { get; set; } = true;

        public string DataFormatString { get; set; }

        public string DisplayMemberPath { get; set; }

        public BindingExpression GetBindingExpression(DependencyProperty dp)
        {
            return BindingOperations.GetBindingExpression(this, dp);
        }
    }
}
