// Stand-in for Telerik UI for WPF: RadGridView on WPF's DataGrid, with the members 001 calls.
using System.Windows;
using System.Windows.Controls;

namespace Telerik.Windows.Controls
{
    public enum GridViewValidationMode
    {
        Default,
        InEditMode,
        InViewMode,
        None
    }

    public class RadGridView : DataGrid
    {
        public static readonly DependencyProperty ValidatesOnDataErrorsProperty =
            DependencyProperty.Register("ValidatesOnDataErrors", typeof(GridViewValidationMode), typeof(RadGridView),
                new PropertyMetadata(GridViewValidationMode.Default));

        public GridViewValidationMode ValidatesOnDataErrors
        {
            get { return (GridViewValidationMode)GetValue(ValidatesOnDataErrorsProperty); }
            set { SetValue(ValidatesOnDataErrorsProperty, value); }
        }
    }
}
