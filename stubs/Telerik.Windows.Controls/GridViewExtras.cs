// Stand-in for Telerik UI for WPF: the rest of RadGridView's surface that Aurora's setup screens use
// (row and cell containers, check box and combo box columns, column visibility, filter and sort
// descriptors, the Sorting event), built on WPF's DataGrid; also RadComboBox and RadTabControl.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Linq;
using System.Linq.Expressions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Media;
using Telerik.Windows.Controls.GridView;
using Telerik.Windows.Data;

namespace Telerik.Windows.Controls
{
    [System.Windows.Markup.RuntimeNameProperty("Name")]
    public partial class GridViewColumn
    {
        /// <summary>The column's name; XAML treats it as the column's x:Name.</summary>
        public string Name { get; set; }

        public static readonly DependencyProperty IsVisibleProperty =
            DependencyProperty.Register("IsVisible", typeof(bool), typeof(GridViewColumn),
                new PropertyMetadata(true, (d, e) => ((GridViewColumn)d).Visibility = (bool)e.NewValue ? Visibility.Visible : Visibility.Collapsed));

        public bool IsVisible
        {
            get { return (bool)GetValue(IsVisibleProperty); }
            set { SetValue(IsVisibleProperty, value); }
        }

        public bool AllowSorting
        {
            get { return CanUserSort; }
            set { CanUserSort = value; }
        }

        public string UniqueName { get; set; }

        public TextAlignment TextAlignment { get; set; }

        public TextAlignment HeaderTextAlignment { get; set; }

        public TextWrapping TextWrapping { get; set; }

        public object FilterControlFactory { get; set; }

        /// <summary>The grid that holds the column.</summary>
        public RadGridView DataControl { get; internal set; }
    }

    /// <summary>A check box per row, bound to DataMemberBinding.</summary>
    public class GridViewCheckBoxColumn : GridViewBoundColumnBase
    {
        protected override FrameworkElement GenerateElement(DataGridCell cell, object dataItem)
        {
            if (CellTemplate != null || DataMemberBinding == null) return base.GenerateElement(cell, dataItem);
            var box = new CheckBox { HorizontalAlignment = HorizontalAlignment.Center, VerticalAlignment = VerticalAlignment.Center, IsEnabled = !IsReadOnly };
            BindingOperations.SetBinding(box, ToggleButton.IsCheckedProperty, DataMemberBinding);
            return box;
        }
    }

    /// <summary>A combo box per row: ItemsSource (or ItemsSourceBinding), DisplayMemberPath and SelectedValueMemberPath, the value bound to DataMemberBinding.</summary>
    public class GridViewComboBoxColumn : GridViewBoundColumnBase
    {
        public IEnumerable ItemsSource { get; set; }

        public string DisplayMemberPath { get; set; }

        public string SelectedValueMemberPath { get; set; }

        protected override FrameworkElement GenerateElement(DataGridCell cell, object dataItem)
        {
            if (CellTemplate != null || DataMemberBinding == null) return base.GenerateElement(cell, dataItem);
            var box = new RadComboBox { ItemsSource = ItemsSource, DisplayMemberPath = DisplayMemberPath, SelectedValuePath = SelectedValueMemberPath, IsEnabled = !IsReadOnly };
            if (ItemsSourceBinding != null) BindingOperations.SetBinding(box, ItemsControl.ItemsSourceProperty, ItemsSourceBinding);
            BindingOperations.SetBinding(box, string.IsNullOrEmpty(SelectedValueMemberPath) ? Selector.SelectedItemProperty : Selector.SelectedValueProperty, DataMemberBinding);
            return box;
        }

        /// <summary>The items of each row's combo box, bound against the row's item.</summary>
        public BindingBase ItemsSourceBinding { get; set; }
    }

    public class RadComboBox : ComboBox { }

    public class RadTabControl : TabControl { }

    public class GridViewSortingEventArgs : EventArgs
    {
        public GridViewSortingEventArgs(GridViewColumn column, SortingState oldState, SortingState newState, bool multiple)
        {
            Column = column;
            OldSortingState = oldState;
            NewSortingState = newState;
            IsMultipleColumnSorting = multiple;
        }

        public GridViewColumn Column { get; private set; }

        public SortingState OldSortingState { get; private set; }

        public SortingState NewSortingState { get; set; }

        public bool IsMultipleColumnSorting { get; private set; }

        public bool Cancel { get; set; }
    }

    public partial class RadGridView
    {
        readonly ObservableCollection<FilterDescriptor> filterDescriptors = new ObservableCollection<FilterDescriptor>();
        readonly ObservableCollection<ISortDescriptor> sortDescriptors = new ObservableCollection<ISortDescriptor>();

        public RadGridView()
        {
            BeginningEdit += (s, e) => RowInEditMode = e.Row as GridViewRow;
            RowEditEnding += (s, e) => RowInEditMode = null;
            filterDescriptors.CollectionChanged += (s, e) => ApplyFilter();
            sortDescriptors.CollectionChanged += (s, e) => ApplySort();
            Columns.CollectionChanged += (s, e) =>
            {
                if (e.NewItems != null) foreach (var column in e.NewItems.OfType<GridViewColumn>()) column.DataControl = this;
            };
        }

        public Brush AlternateRowBackground
        {
            get { return AlternatingRowBackground; }
            set { AlternatingRowBackground = value; AlternationCount = 2; }
        }

        public Visibility RowIndicatorVisibility
        {
            get { return (HeadersVisibility & DataGridHeadersVisibility.Row) != 0 ? Visibility.Visible : Visibility.Collapsed; }
            set { HeadersVisibility = value == Visibility.Visible ? HeadersVisibility | DataGridHeadersVisibility.Row : HeadersVisibility & ~DataGridHeadersVisibility.Row; }
        }

        public bool IsFilteringAllowed { get; set; }

        /// <summary>The row being edited, if any.</summary>
        public GridViewRow RowInEditMode { get; private set; }

        public bool ShowColumnFooters { get; set; }

        public bool ShowColumnHeaders
        {
            get { return (HeadersVisibility & DataGridHeadersVisibility.Column) != 0; }
            set { HeadersVisibility = value ? HeadersVisibility | DataGridHeadersVisibility.Column : HeadersVisibility & ~DataGridHeadersVisibility.Column; }
        }

        public bool CanUserGroupColumns { get; set; }

        public bool CanUserFreezeColumns { get; set; }

        public SortingMode SortingMode { get; set; }

        public DataTemplate HeaderTemplate { get; set; }

        public DataTemplate RowIndicatorTemplate { get; set; }

        public Style RowGroupFooterStyle { get; set; }

        public ObservableCollection<FilterDescriptor> FilterDescriptors { get { return filterDescriptors; } }

        public ObservableCollection<ISortDescriptor> SortDescriptors { get { return sortDescriptors; } }

        /// <summary>Raised before the grid sorts by a column; Cancel leaves the sorting to the handler.</summary>
        public new event EventHandler<GridViewSortingEventArgs> Sorting;

        protected override DependencyObject GetContainerForItemOverride()
        {
            return new GridViewRow();
        }

        protected override void OnSorting(DataGridSortingEventArgs eventArgs)
        {
            var column = eventArgs.Column as GridViewColumn;
            if (Sorting != null && column != null)
            {
                var old = column.SortingState;
                var args = new GridViewSortingEventArgs(column, old, old == SortingState.Ascending ? SortingState.Descending : SortingState.Ascending, SortingMode == SortingMode.Multiple);
                Sorting(this, args);
                if (args.Cancel) { eventArgs.Handled = true; return; }
            }
            base.OnSorting(eventArgs);
        }

        void ApplyFilter()
        {
            var view = Items;
            if (filterDescriptors.Count == 0) view.Filter = null;
            else view.Filter = item => filterDescriptors.All(f => f.SatisfiesFilter(item));
        }

        void ApplySort()
        {
            var view = CollectionViewSource.GetDefaultView(ItemsSource) as ListCollectionView;
            if (view == null) return;
            view.CustomSort = sortDescriptors.Count == 0 ? null : new DescriptorComparer(sortDescriptors.ToList());
        }

        sealed class DescriptorComparer : IComparer
        {
            readonly List<ISortDescriptor> descriptors;
            public DescriptorComparer(List<ISortDescriptor> descriptors) { this.descriptors = descriptors; }

            public int Compare(object x, object y)
            {
                foreach (var d in descriptors)
                {
                    int result = Comparer.Default.Compare(d.GetKey(x), d.GetKey(y));
                    if (result != 0) return d.SortDirection == ListSortDirection.Descending ? -result : result;
                }
                return 0;
            }
        }
    }

    public enum SortingMode { Single, Multiple, None }

    /// <summary>Telerik's base of the data controls; here it only names the ItemsSource property RadGridView has.</summary>
    public static class DataControl
    {
        public static readonly DependencyProperty ItemsSourceProperty = ItemsControl.ItemsSourceProperty;
    }

    public static class ChildrenOfTypeExtensions
    {
        /// <summary>The element's ancestors, nearest first (visual tree, then logical tree).</summary>
        public static IEnumerable<DependencyObject> GetParents(this DependencyObject element)
        {
            var parents = new List<DependencyObject>();
            var current = element;
            while (current != null)
            {
                DependencyObject parent = current is Visual || current is System.Windows.Media.Media3D.Visual3D ? VisualTreeHelper.GetParent(current) : null;
                if (parent == null) parent = LogicalTreeHelper.GetParent(current);
                if (parent != null) parents.Add(parent);
                current = parent;
            }
            return parents;
        }

        /// <summary>All descendants of the element in the visual tree that are of type T.</summary>
        public static IEnumerable<T> ChildrenOfType<T>(this DependencyObject element) where T : DependencyObject
        {
            var found = new List<T>();
            if (element == null) return found;
            var pending = new Queue<DependencyObject>();
            pending.Enqueue(element);
            while (pending.Count > 0)
            {
                var current = pending.Dequeue();
                int count = current is Visual || current is System.Windows.Media.Media3D.Visual3D ? VisualTreeHelper.GetChildrenCount(current) : 0;
                for (int i = 0; i < count; i++)
                {
                    var child = VisualTreeHelper.GetChild(current, i);
                    var typed = child as T;
                    if (typed != null) found.Add(typed);
                    pending.Enqueue(child);
                }
            }
            return found;
        }
    }
}

namespace Telerik.Windows.Controls.GridView
{
    public class GridViewRow : DataGridRow { }

    public class GridViewCell : DataGridCell
    {
        public GridViewColumn DataColumn { get { return Column as GridViewColumn; } }

        public bool IsInEditMode
        {
            get { return IsEditing; }
            set { IsEditing = value; }
        }

        /// <summary>Whether the cell is its grid's current cell.</summary>
        public bool IsCurrent
        {
            get
            {
                var grid = this.ParentOfType<DataGrid>();
                return grid != null && grid.CurrentCell.Column == Column && Equals(grid.CurrentCell.Item, DataContext);
            }
        }
    }

    public class GridViewRowGroupFooter : Control { }

    /// <summary>Sorts by a column's SortMemberPath (a property path of the row item).</summary>
    public class ColumnSortDescriptor : ISortDescriptor
    {
        public DataGridColumn Column { get; set; }

        public ListSortDirection SortDirection { get; set; }

        public object GetKey(object item)
        {
            if (Column == null || string.IsNullOrEmpty(Column.SortMemberPath)) return null;
            object value = item;
            foreach (var name in Column.SortMemberPath.Split('.'))
            {
                if (value == null) break;
                var property = TypeDescriptor.GetProperties(value).Find(name, false);
                value = property == null ? null : property.GetValue(value);
            }
            return value;
        }
    }
}

namespace Telerik.Windows.Data
{
    public enum FilterOperator { IsEqualTo, IsNotEqualTo, IsLessThan, IsLessThanOrEqualTo, IsGreaterThan, IsGreaterThanOrEqualTo, Contains, DoesNotContain, StartsWith, EndsWith }

    /// <summary>Keeps the items whose Member (a property path) compares to Value by Operator.</summary>
    public class FilterDescriptor
    {
        public FilterDescriptor() { }

        public FilterDescriptor(string member, FilterOperator filterOperator, object filterValue)
        {
            Member = member;
            Operator = filterOperator;
            Value = filterValue;
        }

        public string Member { get; set; }

        public FilterOperator Operator { get; set; }

        public object Value { get; set; }

        public bool IsCaseSensitive { get; set; }

        public bool SatisfiesFilter(object item)
        {
            object value = item;
            if (!string.IsNullOrEmpty(Member))
                foreach (var name in Member.Split('.'))
                {
                    if (value == null) break;
                    var property = TypeDescriptor.GetProperties(value).Find(name, false);
                    value = property == null ? null : property.GetValue(value);
                }
            var text = value == null ? null : value.ToString();
            var other = Value == null ? null : Value.ToString();
            var comparison = IsCaseSensitive ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase;
            switch (Operator)
            {
                case FilterOperator.IsEqualTo: return Equals(value, Value) || (text != null && other != null && string.Equals(text, other, comparison));
                case FilterOperator.IsNotEqualTo: return !(Equals(value, Value) || (text != null && other != null && string.Equals(text, other, comparison)));
                case FilterOperator.Contains: return text != null && other != null && text.IndexOf(other, comparison) >= 0;
                case FilterOperator.DoesNotContain: return text == null || other == null || text.IndexOf(other, comparison) < 0;
                case FilterOperator.StartsWith: return text != null && other != null && text.StartsWith(other, comparison);
                case FilterOperator.EndsWith: return text != null && other != null && text.EndsWith(other, comparison);
                default:
                    int result = Comparer.Default.Compare(value, Value);
                    switch (Operator)
                    {
                        case FilterOperator.IsLessThan: return result < 0;
                        case FilterOperator.IsLessThanOrEqualTo: return result <= 0;
                        case FilterOperator.IsGreaterThan: return result > 0;
                        default: return result >= 0;
                    }
            }
        }
    }

    public interface ISortDescriptor
    {
        ListSortDirection SortDirection { get; set; }

        object GetKey(object item);
    }

    /// <summary>Sorts by Member, a property path of the row item (TransactionResponsePage: "Date").</summary>
    public class SortDescriptor : ISortDescriptor
    {
        public string Member { get; set; }

        public ListSortDirection SortDirection { get; set; }

        public object GetKey(object item)
        {
            object value = item;
            foreach (var name in (Member ?? string.Empty).Split('.'))
            {
                if (value == null || name.Length == 0) break;
                var property = System.ComponentModel.TypeDescriptor.GetProperties(value).Find(name, false);
                value = property == null ? null : property.GetValue(value);
            }
            return value;
        }
    }

    /// <summary>Sorts by the key that SortingExpression gives for each item.</summary>
    public class SortDescriptor<TElement, TKey> : ISortDescriptor
    {
        Func<TElement, TKey> compiled;
        Expression<Func<TElement, TKey>> sortingExpression;

        public Expression<Func<TElement, TKey>> SortingExpression
        {
            get { return sortingExpression; }
            set { sortingExpression = value; compiled = value == null ? null : value.Compile(); }
        }

        public ListSortDirection SortDirection { get; set; }

        public object GetKey(object item)
        {
            return compiled == null || !(item is TElement) ? null : (object)compiled((TElement)item);
        }
    }
}
