// Stand-in for Telerik UI for WPF barcodes (Aurora's card templates): BarcodeBase and the RadBarcode
// symbologies, each a control that shows its Text (no bars are drawn), with the members Aurora sets
// (ShowChecksum, RenderChecksum, RestrictAspectRatio; PDF417 EncodingMode; QR Mode and Version).
using System.Windows;
using System.Windows.Controls;

namespace Telerik.Windows.Controls.Barcode
{
    public class BarcodeBase : Control
    {
        public static readonly DependencyProperty TextProperty =
            DependencyProperty.Register("Text", typeof(string), typeof(BarcodeBase), new PropertyMetadata(null, (d, e) => ((BarcodeBase)d).shown.Text = (string)e.NewValue));

        private readonly TextBlock shown = new TextBlock { HorizontalAlignment = HorizontalAlignment.Center, VerticalAlignment = VerticalAlignment.Center };

        public BarcodeBase()
        {
            AddVisualChild(shown);
        }

        public string Text
        {
            get { return (string)GetValue(TextProperty); }
            set { SetValue(TextProperty, value); }
        }

        public bool ShowChecksum { get; set; }

        public bool RenderChecksum { get; set; }

        public bool RestrictAspectRatio { get; set; } = true;

        protected override int VisualChildrenCount { get { return 1; } }

        protected override System.Windows.Media.Visual GetVisualChild(int index) { return shown; }

        protected override Size MeasureOverride(Size constraint) { shown.Measure(constraint); return shown.DesiredSize; }

        protected override Size ArrangeOverride(Size arrangeBounds) { shown.Arrange(new Rect(arrangeBounds)); return arrangeBounds; }
    }
}

namespace Telerik.Windows.Controls
{
    using Telerik.Windows.Controls.Barcode;

    public class RadBarcode11 : BarcodeBase { }
    public class RadBarcode128 : BarcodeBase { }
    public class RadBarcode128A : BarcodeBase { }
    public class RadBarcode128B : BarcodeBase { }
    public class RadBarcode128C : BarcodeBase { }
    public class RadBarcode25Interleaved : BarcodeBase { }
    public class RadBarcode25Standard : BarcodeBase { }
    public class RadBarcode39 : BarcodeBase { }
    public class RadBarcode39Extended : BarcodeBase { }
    public class RadBarcode93 : BarcodeBase { }
    public class RadBarcode93Extended : BarcodeBase { }
    public class RadBarcodeCodebar : BarcodeBase { }
    public class RadBarcodeEAN13 : BarcodeBase { }
    public class RadBarcodeEAN8 : BarcodeBase { }
    public class RadBarcodeMSI : BarcodeBase { }
    public class RadBarcodePostnet : BarcodeBase { }
    public class RadBarcodeUPCA : BarcodeBase { }
    public class RadBarcodeUPCE : BarcodeBase { }
    public class RadBarcodeUPCSupplement2 : BarcodeBase { }
    public class RadBarcodeUPCSupplement5 : BarcodeBase { }

    public class RadBarcodePDF417 : BarcodeBase
    {
        public PDF417ClassLibrary.EncodingMode EncodingMode { get; set; }
    }

    public class RadBarcodeQR : BarcodeBase
    {
        public QRClassLibrary.Modes.CodeMode Mode { get; set; }

        public int Version { get; set; }
    }
}

namespace PDF417ClassLibrary
{
    public enum EncodingMode { Text, Byte, Numeric }
}

namespace QRClassLibrary.Modes
{
    public enum CodeMode { Numeric, Alphanumeric, Byte, Kanji }
}
