// Stand-in for FontAwesome.WPF: <fa:FontAwesome Icon="..."/> shows the icon as a Unicode symbol.
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;

[assembly: XmlnsDefinition("http://schemas.fontawesome.io/icons/", "FontAwesome.WPF")]

namespace FontAwesome.WPF
{
    public enum FontAwesomeIcon
    {
        None,
        CheckSquareOutline,
        Minus,
        PencilSquareOutline,
        Plus,
        Refresh,
        Search,
        SquareOutline
    }

    public class FontAwesome : TextBlock
    {
        private static readonly Dictionary<FontAwesomeIcon, string> Symbols = new Dictionary<FontAwesomeIcon, string>
        {
            { FontAwesomeIcon.None, "" },
            { FontAwesomeIcon.CheckSquareOutline, "\u2611" },
            { FontAwesomeIcon.Minus, "\u2212" },
            { FontAwesomeIcon.PencilSquareOutline, "\u270E" },
            { FontAwesomeIcon.Plus, "+" },
            { FontAwesomeIcon.Refresh, "\u21BB" },
            { FontAwesomeIcon.Search, "\u2315" },
            { FontAwesomeIcon.SquareOutline, "\u2610" }
        };

        public static readonly DependencyProperty IconProperty =
            DependencyProperty.Register("Icon", typeof(FontAwesomeIcon), typeof(FontAwesome),
                new PropertyMetadata(FontAwesomeIcon.None, OnIconChanged));

        public FontAwesomeIcon Icon
        {
            get { return (FontAwesomeIcon)GetValue(IconProperty); }
            set { SetValue(IconProperty, value); }
        }

        private static void OnIconChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            ((FontAwesome)d).Text = Symbols[(FontAwesomeIcon)e.NewValue];
        }
    }
}
