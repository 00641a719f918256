// Stand-in for Telerik UI for WPF: RadGridView on WPF's DataGrid, with the members Aurora calls.
using System;
using System.Collections;
using System.Windows;
using System.Windows.Controls;

namespace Telerik.Windows.Controls
{
    public enum GridViewValidationMode
    {
        Default,
        InEditMode,
        InViewMode,
        None,
        OnValueChanged
    }

    public class SelectionChangeEventArgs : EventArgs
    {
        public SelectionChangeEventArgs(IList addedItems, IList removedItems)
        {
            AddedItems = addedItems;
            RemovedItems = removedItems;
        }

        public IList AddedItems { get; private set; }

        public IList RemovedItems { get; private set; }
    }

    public partial class RadGridView : DataGrid
    {
        public static readonly DependencyProperty ValidatesOnDataErrorsProperty =
            DependencyProperty.Register("ValidatesOnDataErrors", typeof(GridViewValidationMode), typeof(RadGridView),
                new PropertyMetadata(GridViewValidationMode.Default));

        public GridViewValidationMode ValidatesOnDataErrors
        {
            get { return (GridViewValidationMode)GetValue(ValidatesOnDataErrorsProperty); }
            set { SetValue(ValidatesOnDataErrorsProperty, value); }
        }

        public bool ShowGroupPanel { get; set; } = true;

        public bool ShowInsertRow { get; set; }

        public bool ShowSearchPanel { get; set; }

        public bool CanUserInsertRows
        {
            get { return CanUserAddRows; }
            set { CanUserAddRows = value; }
        }

        /// <summary>Whether rows can be selected by the user (the selection is kept, clicks no longer change it).</summary>
        public bool CanUserSelect
        {
            get { return IsHitTestVisible; }
            set { IsHitTestVisible = value; }
        }
        /// <summary>Raised after the grid's selection changes, with the added and removed items.</summary>
        public new event EventHandler<SelectionChangeEventArgs> SelectionChanged;

        /// <summary>Raised once the grid has taken a new ItemsSource.</summary>
        public event EventHandler<EventArgs> DataLoaded;

        protected override void OnSelectionChanged(SelectionChangedEventArgs e)
        {
            base.OnSelectionChanged(e);
            if (e.OriginalSource == this && SelectionChanged != null) SelectionChanged(this, new SelectionChangeEventArgs(e.AddedItems, e.RemovedItems));
        }

        protected override void OnItemsSourceChanged(IEnumerable oldValue, IEnumerable newValue)
        {
            base.OnItemsSourceChanged(oldValue, newValue);
            if (DataLoaded != null) DataLoaded(this, EventArgs.Empty);
        }
    }
}
