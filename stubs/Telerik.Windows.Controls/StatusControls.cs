// Stand-in for Telerik UI for WPF (Aurora's status screens): RadBusyIndicator, a content control
// that shows BusyContent over its content while IsBusy; LocalizationManager.GetString and the
// {telerik:Localization Key=...} markup extension, which give the text of a key (the key itself,
// as no Telerik string table is loaded).
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;

namespace Telerik.Windows.Controls
{
    public class RadBusyIndicator : ContentControl
    {
        public static readonly DependencyProperty IsBusyProperty =
            DependencyProperty.Register("IsBusy", typeof(bool), typeof(RadBusyIndicator), new FrameworkPropertyMetadata(false, OnBusyChanged));

        public static readonly DependencyProperty BusyContentProperty =
            DependencyProperty.Register("BusyContent", typeof(object), typeof(RadBusyIndicator));

        /// <summary>Whether a progress bar is shown with BusyContent (not drawn here).</summary>
        public bool ShowProgress { get; set; } = true;

        public bool IsBusy
        {
            get { return (bool)GetValue(IsBusyProperty); }
            set { SetValue(IsBusyProperty, value); }
        }

        public object BusyContent
        {
            get { return GetValue(BusyContentProperty); }
            set { SetValue(BusyContentProperty, value); }
        }

        private static void OnBusyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var indicator = (RadBusyIndicator)d;
            indicator.IsHitTestVisible = !(bool)e.NewValue;
            indicator.Cursor = (bool)e.NewValue ? System.Windows.Input.Cursors.Wait : null;
        }
    }

    public static class LocalizationManager
    {
        public static string GetString(string key)
        {
            return key;
        }
    }

    [MarkupExtensionReturnType(typeof(string))]
    public class Localization : MarkupExtension
    {
        public Localization() { }

        public Localization(string key) { Key = key; }

        public string Key { get; set; }

        public override object ProvideValue(IServiceProvider serviceProvider)
        {
            return LocalizationManager.GetString(Key);
        }
    }
}

namespace Telerik.Windows.Controls
{
    /// <summary>RadColorEditor (the map editor's colour popups): the same colour list as RadColorPicker.</summary>
    public class RadColorEditor : RadColorPicker { }
}
