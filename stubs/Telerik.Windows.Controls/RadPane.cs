// Stand-in for Telerik UI for WPF (docking, used by Aurora's status widgets): RadPane, a titled
// pane on WPF's HeaderedContentControl. Title (with TitleTemplate) is what the pane shows as its
// caption; IsHidden hides it; RemoveFromParent takes it out of the panel or items control that
// holds it.
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;

namespace Telerik.Windows.Controls
{
    public partial class RadPane : HeaderedContentControl
    {
        public static readonly DependencyProperty TitleProperty =
            DependencyProperty.Register("Title", typeof(object), typeof(RadPane));

        public static readonly DependencyProperty TitleTemplateProperty =
            DependencyProperty.Register("TitleTemplate", typeof(DataTemplate), typeof(RadPane));

        public static readonly DependencyProperty CanUserPinProperty =
            DependencyProperty.Register("CanUserPin", typeof(bool), typeof(RadPane), new PropertyMetadata(true));

        public static readonly DependencyProperty ContextMenuTemplateProperty =
            DependencyProperty.Register("ContextMenuTemplate", typeof(DataTemplate), typeof(RadPane));

        public static readonly DependencyProperty IsHiddenProperty =
            DependencyProperty.Register("IsHidden", typeof(bool), typeof(RadPane), new PropertyMetadata(false, OnIsHiddenChanged));

        public static readonly DependencyProperty AutoHideWidthProperty =
            DependencyProperty.Register("AutoHideWidth", typeof(double), typeof(RadPane), new PropertyMetadata(200.0));

        public static readonly DependencyProperty AutoHideHeightProperty =
            DependencyProperty.Register("AutoHideHeight", typeof(double), typeof(RadPane), new PropertyMetadata(200.0));

        public object Title
        {
            get { return GetValue(TitleProperty); }
            set { SetValue(TitleProperty, value); }
        }

        public DataTemplate TitleTemplate
        {
            get { return (DataTemplate)GetValue(TitleTemplateProperty); }
            set { SetValue(TitleTemplateProperty, value); }
        }

        public bool CanUserPin
        {
            get { return (bool)GetValue(CanUserPinProperty); }
            set { SetValue(CanUserPinProperty, value); }
        }

        public DataTemplate ContextMenuTemplate
        {
            get { return (DataTemplate)GetValue(ContextMenuTemplateProperty); }
            set { SetValue(ContextMenuTemplateProperty, value); }
        }

        public bool IsHidden
        {
            get { return (bool)GetValue(IsHiddenProperty); }
            set { SetValue(IsHiddenProperty, value); }
        }

        public double AutoHideWidth
        {
            get { return (double)GetValue(AutoHideWidthProperty); }
            set { SetValue(AutoHideWidthProperty, value); }
        }

        public double AutoHideHeight
        {
            get { return (double)GetValue(AutoHideHeightProperty); }
            set { SetValue(AutoHideHeightProperty, value); }
        }

        private static void OnIsHiddenChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            ((RadPane)d).Visibility = (bool)e.NewValue ? Visibility.Collapsed : Visibility.Visible;
        }

        /// <summary>Lets the pane only float: it can no longer be docked.</summary>
        public void MakeFloatingOnly()
        {
            IsDockable = false;
        }

        /// <summary>Takes the pane out of the items control, panel or content control holding it.</summary>
        public void RemoveFromParent()
        {
            var owner = ItemsControl.ItemsControlFromItemContainer(this) ?? Parent as ItemsControl;
            if (owner != null && owner.Items.Contains(this)) { owner.Items.Remove(this); return; }
            var panel = Parent as Panel;
            if (panel != null) { panel.Children.Remove(this); return; }
            var content = Parent as ContentControl;
            if (content != null && content.Content == this) content.Content = null;
        }

        private static ControlTemplate captionTemplate;

        /// <summary>The caption: with a TitleTemplate the pane shows its Title through it; without one, its Header.</summary>
        public RadPane()
        {
            if (captionTemplate == null) captionTemplate = CreateCaptionTemplate();
            Template = captionTemplate;
        }

        private static ControlTemplate CreateCaptionTemplate()
        {
            var panel = new FrameworkElementFactory(typeof(StackPanel));
            var header = new FrameworkElementFactory(typeof(ContentPresenter), "PART_Header");
            header.SetValue(ContentPresenter.ContentSourceProperty, "Header");
            header.SetValue(VisibilityProperty, Visibility.Collapsed);
            var title = new FrameworkElementFactory(typeof(ContentPresenter), "PART_Title");
            title.SetBinding(ContentPresenter.ContentProperty, new Binding("Title") { RelativeSource = RelativeSource.TemplatedParent });
            title.SetBinding(ContentPresenter.ContentTemplateProperty, new Binding("TitleTemplate") { RelativeSource = RelativeSource.TemplatedParent });
            panel.AppendChild(header);
            panel.AppendChild(title);
            panel.AppendChild(new FrameworkElementFactory(typeof(ContentPresenter)));
            var template = new ControlTemplate(typeof(RadPane)) { VisualTree = panel };
            var noTitleTemplate = new Trigger { Property = TitleTemplateProperty, Value = null };
            noTitleTemplate.Setters.Add(new Setter(VisibilityProperty, Visibility.Visible, "PART_Header"));
            noTitleTemplate.Setters.Add(new Setter(VisibilityProperty, Visibility.Collapsed, "PART_Title"));
            template.Triggers.Add(noTitleTemplate);
            return template;
        }
    }
}
