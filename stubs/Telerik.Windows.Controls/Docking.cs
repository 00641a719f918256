// Stand-in for Telerik UI for WPF's docking (RadDocking, RadSplitContainer, RadPaneGroup and the
// Telerik.Windows.Controls.Docking helpers), with the members Aurora's status area (StatusDock,
// LayoutSerializer) and map editor call. No floating windows or drag-and-drop compass: the
// docking lays its split containers out side by side, each split container stacks its items,
// and a pane group shows its panes as tabs.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using Telerik.Windows.Controls.Docking;

namespace Telerik.Windows.Controls.Docking
{
    public enum DockState { DockedLeft, DockedBottom, DockedRight, DockedTop, Floating, FloatingDockable, FloatingOnly }

    /// <summary>A floating window of the docking; the stand-in never floats, so none is found.</summary>
    public class ToolWindow : ContentControl
    {
        /// <summary>Where the floating window stands on the screen.</summary>
        public double Left { get; set; }

        public double Top { get; set; }

        /// <summary>The window's place in the stacking order of the floating windows.</summary>
        public int GetZIndex() { return Panel.GetZIndex(this); }
    }

    /// <summary>The docking's document area.</summary>
    public class DocumentHost : ContentControl { }

    public static class DockingLogicalTreeHelper
    {
        public static ToolWindow GetParentToolWindow(DependencyObject element)
        {
            return element.ParentOfType<ToolWindow>();
        }
    }

    /// <summary>The drop indicators shown while a pane is dragged.</summary>
    public class Compass
    {
        public bool IsLeftIndicatorVisible { get; set; } = true;
        public bool IsTopIndicatorVisible { get; set; } = true;
        public bool IsRightIndicatorVisible { get; set; } = true;
        public bool IsBottomIndicatorVisible { get; set; } = true;
        public bool IsCenterIndicatorVisible { get; set; } = true;
    }

    public class PreviewShowCompassEventArgs : RoutedEventArgs
    {
        public PreviewShowCompassEventArgs(RoutedEvent routedEvent, Compass compass) : base(routedEvent) { Compass = compass; }

        public Compass Compass { get; private set; }
    }
}

namespace Telerik.Windows.Controls
{
    public enum DockPosition { Center, Left, Top, Right, Bottom }

    public class RadDocking : ItemsControl
    {
        public static readonly DependencyProperty SerializationTagProperty =
            DependencyProperty.RegisterAttached("SerializationTag", typeof(string), typeof(RadDocking));

        public static readonly DependencyProperty DockStateProperty =
            DependencyProperty.RegisterAttached("DockState", typeof(DockState), typeof(RadDocking), new PropertyMetadata(DockState.DockedLeft));

        public static readonly DependencyProperty FloatingSizeProperty =
            DependencyProperty.RegisterAttached("FloatingSize", typeof(Size), typeof(RadDocking), new PropertyMetadata(Size.Empty));

        public static readonly DependencyProperty FloatingLocationProperty =
            DependencyProperty.RegisterAttached("FloatingLocation", typeof(Point), typeof(RadDocking), new PropertyMetadata(new Point()));

        public static readonly RoutedEvent PreviewShowCompassEvent =
            EventManager.RegisterRoutedEvent("PreviewShowCompass", RoutingStrategy.Bubble, typeof(EventHandler<PreviewShowCompassEventArgs>), typeof(RadDocking));

        public RadDocking()
        {
            var panel = new FrameworkElementFactory(typeof(DockPanel));
            panel.SetValue(DockPanel.LastChildFillProperty, true);
            ItemsPanel = new ItemsPanelTemplate(panel);
        }

        public static string GetSerializationTag(DependencyObject element) { return (string)element.GetValue(SerializationTagProperty); }
        public static void SetSerializationTag(DependencyObject element, string value) { element.SetValue(SerializationTagProperty, value); }

        public static DockState GetDockState(DependencyObject element) { return (DockState)element.GetValue(DockStateProperty); }
        public static void SetDockState(DependencyObject element, DockState value) { element.SetValue(DockStateProperty, value); }

        public static Size GetFloatingSize(DependencyObject element) { return (Size)element.GetValue(FloatingSizeProperty); }
        public static void SetFloatingSize(DependencyObject element, Size value) { element.SetValue(FloatingSizeProperty, value); }

        public static Point GetFloatingLocation(DependencyObject element) { return (Point)element.GetValue(FloatingLocationProperty); }
        public static void SetFloatingLocation(DependencyObject element, Point value) { element.SetValue(FloatingLocationProperty, value); }

        public event EventHandler<PreviewShowCompassEventArgs> PreviewShowCompass
        {
            add { AddHandler(PreviewShowCompassEvent, value); }
            remove { RemoveHandler(PreviewShowCompassEvent, value); }
        }

        private object documentHost;

        /// <summary>The document area: the last item, so it fills what the docked split containers leave.</summary>
        public object DocumentHost
        {
            get { return documentHost; }
            set
            {
                if (documentHost != null) Items.Remove(documentHost);
                documentHost = value;
                if (value != null) Items.Add(value);
            }
        }

        /// <summary>The split containers the docking holds directly.</summary>
        public IEnumerable<RadSplitContainer> SplitContainers { get { return Items.OfType<RadSplitContainer>().ToList(); } }

        /// <summary>Every pane inside the docking, at any depth.</summary>
        public IEnumerable<RadPane> Panes { get { return SplitContainers.SelectMany(c => c.AllPanes()).ToList(); } }

        protected override void PrepareContainerForItemOverride(DependencyObject element, object item)
        {
            base.PrepareContainerForItemOverride(element, item);
            var container = item as RadSplitContainer;
            if (container == null) return;
            var state = container.ReadLocalValue(DockStateProperty) != DependencyProperty.UnsetValue ? GetDockState(container) : container.InitialPosition;
            DockPanel.SetDock(container, state == DockState.DockedRight ? Dock.Right : state == DockState.DockedTop ? Dock.Top : state == DockState.DockedBottom ? Dock.Bottom : Dock.Left);
        }
    }

    /// <summary>Stacks its pane groups and nested split containers along Orientation.</summary>
    public class RadSplitContainer : ItemsControl
    {
        public static readonly DependencyProperty OrientationProperty =
            DependencyProperty.Register("Orientation", typeof(Orientation), typeof(RadSplitContainer),
                new PropertyMetadata(Orientation.Horizontal, (d, e) => ((RadSplitContainer)d).UpdatePanel()));

        public RadSplitContainer() { UpdatePanel(); }

        public Orientation Orientation
        {
            get { return (Orientation)GetValue(OrientationProperty); }
            set { SetValue(OrientationProperty, value); }
        }

        public DockState InitialPosition { get; set; } = DockState.DockedLeft;

        /// <summary>The split container that holds this one, if any.</summary>
        public RadSplitContainer ParentContainer { get { return ItemsControlFromItemContainer(this) as RadSplitContainer ?? Parent as RadSplitContainer; } }

        internal IEnumerable<RadPane> AllPanes()
        {
            foreach (var item in Items)
            {
                if (item is RadSplitContainer) foreach (var p in ((RadSplitContainer)item).AllPanes()) yield return p;
                else if (item is RadPaneGroup) foreach (var p in ((RadPaneGroup)item).Items.OfType<RadPane>()) yield return p;
                else if (item is RadPane) yield return (RadPane)item;
            }
        }

        void UpdatePanel()
        {
            var panel = new FrameworkElementFactory(typeof(StackPanel));
            panel.SetValue(StackPanel.OrientationProperty, Orientation);
            ItemsPanel = new ItemsPanelTemplate(panel);
        }
    }

    /// <summary>Shows its panes as tabs.</summary>
    public class RadPaneGroup : TabControl
    {
        /// <summary>Adds a pane to the group (the stand-in has one tab strip, so the position is not used).</summary>
        public void AddItem(RadPane pane, DockPosition dockPosition)
        {
            Items.Add(pane);
            SelectedItem = pane;
        }

        /// <summary>Takes the group out of the split container or panel that holds it.</summary>
        public void RemoveFromParent()
        {
            var owner = ItemsControlFromItemContainer(this) ?? Parent as ItemsControl;
            if (owner != null && owner.Items.Contains(this)) { owner.Items.Remove(this); return; }
            var panel = Parent as Panel;
            if (panel != null) panel.Children.Remove(this);
        }
    }

    /// <summary>The relative size of a pane group or split container among its neighbours.</summary>
    public static class ProportionalStackPanel
    {
        public static readonly DependencyProperty RelativeSizeProperty =
            DependencyProperty.RegisterAttached("RelativeSize", typeof(Size), typeof(ProportionalStackPanel), new PropertyMetadata(new Size(100, 100)));

        public static Size GetRelativeSize(DependencyObject element) { return (Size)element.GetValue(RelativeSizeProperty); }
        public static void SetRelativeSize(DependencyObject element, Size value) { element.SetValue(RelativeSizeProperty, value); }
    }

    public partial class RadPane
    {
        public bool IsPinned { get; set; } = true;
        public bool IsDockable { get; set; } = true;
        public bool CanUserClose { get; set; } = true;
        public bool CanFloat { get; set; } = true;
        public bool CanDockInDocumentHost { get; set; } = true;
    }
}
