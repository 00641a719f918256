// Stand-in for Telerik UI for WPF: RadAutoCompleteBox on WPF's editable ComboBox. SearchText is the
// typed text (WPF's Text); SelectedItem is the ComboBox's.
using System.Windows;
using System.Windows.Controls;

namespace Telerik.Windows.Controls
{
    public class RadAutoCompleteBox : ComboBox
    {
        public static readonly DependencyProperty SearchTextProperty =
            DependencyProperty.Register("SearchText", typeof(string), typeof(RadAutoCompleteBox),
                new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, OnSearchTextChanged));

        public RadAutoCompleteBox()
        {
            IsEditable = true;
        }

        public string SearchText
        {
            get { return (string)GetValue(SearchTextProperty); }
            set { SetValue(SearchTextProperty, value); }
        }

        private static void OnSearchTextChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            ((RadAutoCompleteBox)d).Text = e.NewValue == null ? null : e.NewValue.ToString();
        }
    }
}
