// Stand-in for Telerik UI for WPF: RadButton (a plain WPF Button), and RadGlyph, the markup
// extension that draws a glyph as an image ({telerik:RadGlyph Glyph={x:Static telerik:FontGlyph.ADD},
// Foreground=White}). The glyphs are drawn from the system's UI font; FontGlyph holds the ones Aurora uses.
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using System.Windows.Media;

namespace Telerik.Windows.Controls
{
    public class RadButton : Button { }

    public static class FontGlyph
    {
        public const string ADD = "+";
        public const string DELETE = "\u2715";
    }

    [MarkupExtensionReturnType(typeof(ImageSource))]
    public class RadGlyph : MarkupExtension
    {
        public string Glyph { get; set; }

        public Brush Foreground { get; set; } = Brushes.Black;

        public double Size { get; set; } = 16;

        public override object ProvideValue(IServiceProvider serviceProvider)
        {
            var text = new FormattedText(Glyph ?? string.Empty, CultureInfo.InvariantCulture, FlowDirection.LeftToRight,
                new Typeface(SystemFonts.MessageFontFamily, FontStyles.Normal, FontWeights.Bold, FontStretches.Normal),
                Size, Foreground ?? Brushes.Black, 1.0);
            var image = new DrawingImage(new GeometryDrawing(Foreground ?? Brushes.Black, null, text.BuildGeometry(new Point(0, 0))));
            image.Freeze();
            return image;
        }
    }
}
