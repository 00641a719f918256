// Stand-in for Telerik UI for WPF: RadColorPicker, a list of the named WPF colours with the members
// Aurora calls (SelectedColor, SelectedColorChanged).
using System;
using System.Linq;
using System.Reflection;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Shapes;

namespace Telerik.Windows.Controls
{
    public class RadColorPicker : ContentControl
    {
        public static readonly DependencyProperty SelectedColorProperty =
            DependencyProperty.Register("SelectedColor", typeof(Color), typeof(RadColorPicker),
                new FrameworkPropertyMetadata(Colors.Black, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, (d, e) => ((RadColorPicker)d).OnSelectedColorChanged()));

        readonly ComboBox list = new ComboBox();
        bool updating;

        public RadColorPicker()
        {
            foreach (var property in typeof(Colors).GetProperties(BindingFlags.Public | BindingFlags.Static))
            {
                var color = (Color)property.GetValue(null, null);
                var swatch = new StackPanel { Orientation = Orientation.Horizontal, Tag = color };
                swatch.Children.Add(new Rectangle { Width = 14, Height = 14, Margin = new Thickness(0, 0, 4, 0), Fill = new SolidColorBrush(color) });
                swatch.Children.Add(new TextBlock { Text = property.Name });
                list.Items.Add(swatch);
            }
            list.SelectionChanged += (s, e) =>
            {
                var swatch = list.SelectedItem as FrameworkElement;
                if (!updating && swatch != null) SelectedColor = (Color)swatch.Tag;
            };
            Content = list;
        }

        public Color SelectedColor
        {
            get { return (Color)GetValue(SelectedColorProperty); }
            set { SetValue(SelectedColorProperty, value); }
        }

        public event EventHandler SelectedColorChanged;

        void OnSelectedColorChanged()
        {
            updating = true;
            list.SelectedItem = list.Items.OfType<FrameworkElement>().FirstOrDefault(x => (Color)x.Tag == SelectedColor);
            updating = false;
            var handler = SelectedColorChanged;
            if (handler != null) handler(this, EventArgs.Empty);
        }
    }
}
