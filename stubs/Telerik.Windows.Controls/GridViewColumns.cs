// Stand-in for Telerik UI for WPF: RadGridView's column types on WPF's DataGrid columns, with the
// members Aurora's XAML and code use (DataMemberBinding, HeaderCellStyle, IsFilterable, SortingState, Style).
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;

namespace Telerik.Windows.Controls
{
    public enum SortingState { None, Ascending, Descending }

    public partial class GridViewColumn : DataGridTemplateColumn
    {
        public Style HeaderCellStyle
        {
            get { return HeaderStyle; }
            set { HeaderStyle = value; }
        }

        public Style Style { get; set; }

        public bool IsFilterable { get; set; } = true;

        public SortingState SortingState
        {
            get { return SortDirection == ListSortDirection.Ascending ? SortingState.Ascending : SortDirection == ListSortDirection.Descending ? SortingState.Descending : SortingState.None; }
            set { SortDirection = value == SortingState.Ascending ? ListSortDirection.Ascending : value == SortingState.Descending ? (ListSortDirection?)ListSortDirection.Descending : null; }
        }
    }

    public class GridViewBoundColumnBase : GridViewColumn
    {
        BindingBase dataMemberBinding;

        public BindingBase DataMemberBinding
        {
            get { return dataMemberBinding; }
            set
            {
                dataMemberBinding = value;
                var binding = value as Binding;
                if (binding != null && binding.Path != null && string.IsNullOrEmpty(SortMemberPath)) SortMemberPath = binding.Path.Path;
            }
        }

        protected override FrameworkElement GenerateElement(DataGridCell cell, object dataItem)
        {
            if (CellTemplate != null || CellTemplateSelector != null || dataMemberBinding == null) return base.GenerateElement(cell, dataItem);
            var text = new TextBlock { Margin = new Thickness(2, 0, 2, 0), VerticalAlignment = VerticalAlignment.Center };
            BindingOperations.SetBinding(text, TextBlock.TextProperty, dataMemberBinding);
            return text;
        }
    }

    public class GridViewDataColumn : GridViewBoundColumnBase { }

    /// <summary>A check box per row that shows and sets whether the row is selected.</summary>
    public class GridViewSelectColumn : GridViewColumn
    {
        protected override FrameworkElement GenerateElement(DataGridCell cell, object dataItem)
        {
            var box = new CheckBox { HorizontalAlignment = HorizontalAlignment.Center, VerticalAlignment = VerticalAlignment.Center };
            box.SetBinding(ToggleButton.IsCheckedProperty, new Binding("IsSelected")
            {
                RelativeSource = new RelativeSource(RelativeSourceMode.FindAncestor, typeof(DataGridRow), 1),
                Mode = BindingMode.TwoWay
            });
            return box;
        }
    }

    /// <summary>A toggle per row that shows or hides the row's details.</summary>
    public class GridViewToggleRowDetailsColumn : GridViewColumn
    {
        protected override FrameworkElement GenerateElement(DataGridCell cell, object dataItem)
        {
            var toggle = new ToggleButton { Content = "+", Width = 18, Height = 18, VerticalAlignment = VerticalAlignment.Center };
            toggle.Click += (s, e) =>
            {
                var row = DataGridRow.GetRowContainingElement(toggle);
                if (row != null) row.DetailsVisibility = toggle.IsChecked == true ? Visibility.Visible : Visibility.Collapsed;
            };
            return toggle;
        }
    }
}
