// Stand-in for Telerik Reporting's Telerik.Reporting.Drawing namespace: units, sizes, styles and
// style rules that report definitions set. Values are held; the plain renderer reads a few of them.
using System;
using System.Collections.Generic;
using System.Drawing;

namespace Telerik.Reporting.Drawing
{
    public enum UnitType { Pixel, Point, Pica, Inch, Mm, Cm, Em, Ex, Percent, Centimeter = Cm }

    public struct Unit : IEquatable<Unit>
    {
        public static readonly Unit Empty = new Unit();
        static readonly double[] PerCm = { 96 / 2.54, 72 / 2.54, 6 / 2.54, 1 / 2.54, 10, 1, 72 / 2.54 / 12, 72 / 2.54 / 6, 1 };
        public Unit(double value, UnitType type) { Value = value; Type = type; IsSet = true; }
        public Unit(double value) : this(value, UnitType.Pixel) { }
        public double Value { get; }
        public UnitType Type { get; }
        bool IsSet { get; }
        public bool IsEmpty => !IsSet;
        public static Unit Cm(double v) => new Unit(v, UnitType.Cm);
        public static Unit Mm(double v) => new Unit(v, UnitType.Mm);
        public static Unit Inch(double v) => new Unit(v, UnitType.Inch);
        public static Unit Point(double v) => new Unit(v, UnitType.Point);
        public static Unit Pixel(double v) => new Unit(v, UnitType.Pixel);
        public Unit To(UnitType type) => IsEmpty ? this : new Unit(Value / PerCm[(int)Type] * PerCm[(int)type], type);
        public static Unit operator +(Unit a, Unit b) => new Unit(a.Value + b.To(a.Type).Value, a.IsEmpty ? b.Type : a.Type);
        public static Unit operator -(Unit a, Unit b) => new Unit(a.Value - b.To(a.Type).Value, a.IsEmpty ? b.Type : a.Type);
        public static bool operator ==(Unit a, Unit b) => a.Equals(b);
        public static bool operator !=(Unit a, Unit b) => !a.Equals(b);
        public static bool operator <(Unit a, Unit b) => a.Value < b.To(a.Type).Value;
        public static bool operator >(Unit a, Unit b) => a.Value > b.To(a.Type).Value;
        public bool Equals(Unit other) => IsEmpty == other.IsEmpty && Value == other.To(Type).Value;
        public override bool Equals(object obj) => obj is Unit u && Equals(u);
        public override int GetHashCode() => To(UnitType.Cm).Value.GetHashCode();
        public override string ToString() => IsEmpty ? "" : Value.ToString(System.Globalization.CultureInfo.InvariantCulture) + Type.ToString().ToLowerInvariant();
    }

    public struct PointU
    {
        public PointU(Unit x, Unit y) { X = x; Y = y; }
        public Unit X { get; set; }
        public Unit Y { get; set; }
    }

    public struct SizeU
    {
        public SizeU(Unit width, Unit height) { Width = width; Height = height; }
        public Unit Width { get; set; }
        public Unit Height { get; set; }
    }

    public struct MarginsU
    {
        public MarginsU(Unit left, Unit right, Unit top, Unit bottom) { Left = left; Right = right; Top = top; Bottom = bottom; }
        public Unit Left { get; set; }
        public Unit Right { get; set; }
        public Unit Top { get; set; }
        public Unit Bottom { get; set; }
    }

    public enum HorizontalAlign { Left, Center, Right, Justify }
    public enum VerticalAlign { Top, Middle, Bottom }
    public enum BorderType { None, Solid, Dashed, Dotted, Double, Groove, Ridge, Inset, Outset }
    public enum ImageSizeMode { AutoSize, Center, Normal, ScaleProportional, Stretch, AutoSizeProportional }
    public enum BackgroundRepeat { Repeat, RepeatX, RepeatY, NoRepeat }
    public enum LineStyle { Solid, Dashed, Dotted }

    public class SideValues<T>
    {
        public T Default { get; set; }
        public T Top { get; set; }
        public T Bottom { get; set; }
        public T Left { get; set; }
        public T Right { get; set; }
    }

    public class BorderStyle : SideValues<BorderType> { }
    public class BorderColor : SideValues<Color> { }
    public class BorderWidth : SideValues<Unit> { }
    public class Padding : SideValues<Unit> { }

    public class Font
    {
        public string Name { get; set; } = "Arial";
        public Unit Size { get; set; } = Unit.Point(10);
        public bool Bold { get; set; }
        public bool Italic { get; set; }
        public bool Underline { get; set; }
        public bool Strikeout { get; set; }
    }

    public class BackgroundImage
    {
        public object ImageData { get; set; }
        public string MimeType { get; set; }
        public BackgroundRepeat Repeat { get; set; }
    }

    public class Style
    {
        public Color Color { get; set; } = Color.Black;
        public Color BackgroundColor { get; set; }
        public Color LineColor { get; set; }
        public Unit LineWidth { get; set; }
        public LineStyle LineStyle { get; set; }
        public HorizontalAlign TextAlign { get; set; }
        public VerticalAlign VerticalAlign { get; set; }
        public bool Visible { get; set; } = true;
        public Font Font { get; } = new Font();
        public BorderStyle BorderStyle { get; } = new BorderStyle();
        public BorderColor BorderColor { get; } = new BorderColor();
        public BorderWidth BorderWidth { get; } = new BorderWidth();
        public Padding Padding { get; } = new Padding();
        public BackgroundImage BackgroundImage { get; } = new BackgroundImage();
    }

    public interface ISelector { }

    public class StyleSelector : ISelector
    {
        public StyleSelector() { }
        public StyleSelector(string styleName) { StyleName = styleName; }
        public StyleSelector(Type type, string styleName) { StyleName = styleName; Type = type; }
        public string StyleName { get; set; }
        public Type Type { get; set; }
    }

    public class TypeSelector : ISelector
    {
        public TypeSelector() { }
        public TypeSelector(Type type) { Type = type; }
        public Type Type { get; set; }
    }

    public class StyleRule
    {
        public List<ISelector> Selectors { get; } = new List<ISelector>();
        public Style Style { get; } = new Style();
    }

    public class StyleSheet : List<StyleRule> { }

    public class FormattingRule
    {
        public List<Filter> Filters { get; } = new List<Filter>();
        public Style Style { get; } = new Style();
        public bool StopIfTrue { get; set; }
    }

    public class ColorPalette
    {
        public List<Color> Colors { get; } = new List<Color>();
    }
}

namespace Telerik.Reporting.Drawing.Shapes
{
    public enum LineDirection { NS, EW, NE, NW }

    public abstract class ShapeBase { }

    public class LineShape : ShapeBase
    {
        public LineShape() { }
        public LineShape(LineDirection direction) { Direction = direction; }
        public LineDirection Direction { get; set; }
    }
}
