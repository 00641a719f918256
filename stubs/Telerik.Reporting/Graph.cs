// Stand-in for Telerik Reporting's graph items (Graph, axes, scales, series): the definition is
// held as the report sets it; the plain renderer does not draw graphs.
using System.Collections.Generic;
using Telerik.Reporting.Drawing;

namespace Telerik.Reporting
{
    public class GraphGroup
    {
        public string Name { get; set; }
        public ListCollection<Grouping> Groupings { get; } = new ListCollection<Grouping>();
        public ListCollection<Sorting> Sortings { get; } = new ListCollection<Sorting>();
        public ListCollection<Filter> Filters { get; } = new ListCollection<Filter>();
        public ListCollection<GraphGroup> ChildGroups { get; } = new ListCollection<GraphGroup>();
    }

    public abstract class Scale { }
    public class NumericalScale : Scale
    {
        public object Minimum { get; set; }
        public object Maximum { get; set; }
        public object MajorStep { get; set; }
    }
    public class CategoryScale : Scale
    {
        public double SpacingSlotCount { get; set; }
    }

    public class LineStyleSettings
    {
        public System.Drawing.Color LineColor { get; set; }
        public Unit LineWidth { get; set; }
        public bool Visible { get; set; } = true;
    }

    public class GraphAxis
    {
        public string Name { get; set; }
        public Scale Scale { get; set; }
        public string LabelFormat { get; set; }
        public Style Style { get; } = new Style();
        public Style LabelStyle { get; } = new Style();
        public LineStyleSettings MajorGridLineStyle { get; } = new LineStyleSettings();
        public LineStyleSettings MinorGridLineStyle { get; } = new LineStyleSettings();
        public Style TitleStyle { get; } = new Style();
        public string Title { get; set; }
    }

    public abstract class GraphCoordinateSystem
    {
        public string Name { get; set; }
    }

    public class PolarCoordinateSystem : GraphCoordinateSystem
    {
        public GraphAxis AngularAxis { get; set; }
        public GraphAxis RadialAxis { get; set; }
        public double InnerRadiusRatio { get; set; }
    }

    public class CartesianCoordinateSystem : GraphCoordinateSystem
    {
        public GraphAxis XAxis { get; set; }
        public GraphAxis YAxis { get; set; }
    }

    public class DataPointLabelStyle : Style { }

    public class LegendItem
    {
        public string Value { get; set; }
        public Style Style { get; } = new Style();
    }

    public abstract class GraphSeriesBase
    {
        public string Name { get; set; }
        public GraphGroup CategoryGroup { get; set; }
        public GraphGroup SeriesGroup { get; set; }
        public GraphCoordinateSystem CoordinateSystem { get; set; }
        public string DataPointLabel { get; set; }
        public string DataPointLabelFormat { get; set; }
        public Style DataPointLabelStyle { get; } = new Style();
        public Style DataPointStyle { get; } = new Style();
        public LegendItem LegendItem { get; } = new LegendItem();
        public string Legend { get; set; }
        public string LegendFormat { get; set; }
        public string ToolTip { get; set; }
    }

    public class BarSeries : GraphSeriesBase
    {
        public GraphSeriesArrangeMode ArrangeMode { get; set; }
        public string X { get; set; }
        public string Y { get; set; }
    }

    public class GraphLegend
    {
        public Style Style { get; } = new Style();
        public Style TitleStyle { get; } = new Style();
        public GraphItemPosition Position { get; set; }
        public string Title { get; set; }
        public bool IsInsidePlotArea { get; set; }
        public Unit Width { get; set; }
        public Unit Height { get; set; }
        public Unit Left { get; set; }
        public Unit Top { get; set; }
    }

    public class GraphTitle
    {
        public string Text { get; set; }
        public GraphItemPosition Position { get; set; }
        public Style Style { get; } = new Style();
    }

    public class Graph : ReportItem
    {
        public object DataSource { get; set; }
        public ColorPalette ColorPalette { get; set; }
        public ListCollection<Filter> Filters { get; } = new ListCollection<Filter>();
        public ListCollection<GraphGroup> CategoryGroups { get; } = new ListCollection<GraphGroup>();
        public ListCollection<GraphGroup> SeriesGroups { get; } = new ListCollection<GraphGroup>();
        public ListCollection<GraphCoordinateSystem> CoordinateSystems { get; } = new ListCollection<GraphCoordinateSystem>();
        public ListCollection<GraphSeriesBase> Series { get; } = new ListCollection<GraphSeriesBase>();
        public ListCollection<GraphTitle> Titles { get; } = new ListCollection<GraphTitle>();
        public GraphLegend Legend { get; set; } = new GraphLegend();
        public Style PlotAreaStyle { get; } = new Style();
    }
}
