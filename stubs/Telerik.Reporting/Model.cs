// Stand-in for Telerik Reporting's report model (Telerik.Reporting namespace): report, sections,
// items, groups, filters, parameters, tables and graphs, as report definitions build them.
// The plain renderer (Processing/ReportProcessor.cs) reads the data source, parameters, filters
// and the text items of the sections.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Drawing.Printing;
using Telerik.Reporting.Drawing;

namespace Telerik.Reporting
{
    public enum PageBreak { None, Before, After, BeforeAndAfter }
    public enum GroupKeepTogether { None, FirstDetail, All }
    public enum SortDirection { Asc, Desc }
    public enum ReportParameterType { String, Integer, Float, DateTime, Boolean }
    public enum FilterOperator { Equal, NotEqual, GreaterThan, GreaterOrEqual, LessThan, LessOrEqual, Like, NotLike, In, NotIn, TopN, BottomN, TopPercent, BottomPercent }
    public enum GraphSeriesArrangeMode { Clustered, Stacked, Stacked100, Overlapped }
    public enum GraphItemPosition { TopLeft, TopCenter, TopRight, BottomLeft, BottomCenter, BottomRight, LeftTop, LeftCenter, LeftBottom, RightTop, RightCenter, RightBottom }
    [Flags] public enum DockingStyle { None = 0, Top = 1, Bottom = 2, Left = 4, Right = 8, Fill = 16 }

    public interface IReportDocument { }

    public class ItemCollection : Collection<ReportItemBase>
    {
        readonly ReportItemBase owner;
        public ItemCollection(ReportItemBase owner) { this.owner = owner; }
        public void AddRange(IEnumerable<ReportItemBase> items) { foreach (var i in items) Add(i); }
        protected override void InsertItem(int index, ReportItemBase item) { item.Parent = owner; base.InsertItem(index, item); }
        public ReportItemBase this[string name] => Find(name, false) is var f && f.Length > 0 ? f[0] : null;
        public ReportItemBase[] Find(string name, bool recursive)
        {
            var found = new List<ReportItemBase>();
            foreach (var i in this)
            {
                if (string.Equals(i.Name, name, StringComparison.OrdinalIgnoreCase)) found.Add(i);
                if (recursive) found.AddRange(i.Items.Find(name, true));
            }
            return found.ToArray();
        }
    }

    public class Binding
    {
        public Binding() { }
        public Binding(string propertyPath, string expression) { PropertyPath = propertyPath; Expression = expression; }
        public string PropertyPath { get; set; }
        public string Expression { get; set; }
    }

    public class ListCollection<T> : List<T>
    {
        public void AddRange(params T[] items) => base.AddRange(items);
    }

    public abstract class ReportItemBase : System.ComponentModel.ISupportInitialize
    {
        public void BeginInit() { }
        public void EndInit() { }
        ItemCollection items;
        public string Name { get; set; }
        public Style Style { get; } = new Style();
        public string StyleName { get; set; }
        public ItemCollection Items => items ?? (items = new ItemCollection(this));
        public ReportItemBase Parent { get; internal set; }
        public Report Report { get { var p = this; while (p != null && !(p is Report)) p = p.Parent; return (Report)p; } }
        public bool Visible { get => Style.Visible; set => Style.Visible = value; }
        public List<Binding> Bindings { get; } = new List<Binding>();
        public ListCollection<FormattingRule> ConditionalFormatting { get; } = new ListCollection<FormattingRule>();
        public object Action { get; set; }
        public DockingStyle Docking { get; set; }
        public PointU Location { get; set; }
        public SizeU Size { get; set; }
        public Unit Left { get => Location.X; set => Location = new PointU(value, Location.Y); }
        public Unit Top { get => Location.Y; set => Location = new PointU(Location.X, value); }
        public Unit Width { get => Size.Width; set => Size = new SizeU(value, Size.Height); }
        public Unit Height { get => Size.Height; set => Size = new SizeU(Size.Width, value); }
        public string DocumentMapText { get; set; }
        public event EventHandler ItemDataBinding;
        public event EventHandler ItemDataBound;
        internal void OnItemDataBinding(object sender) => ItemDataBinding?.Invoke(sender, EventArgs.Empty);
        internal void OnItemDataBound(object sender) => ItemDataBound?.Invoke(sender, EventArgs.Empty);
    }

    public abstract class ReportItem : ReportItemBase
    {
        public bool KeepTogether { get; set; } = true;
    }

    public abstract class TextItemBase : ReportItem
    {
        public string Value { get; set; } = "";
        public bool CanGrow { get; set; }
        public bool CanShrink { get; set; }
        public bool Multiline { get; set; }
        public bool TextWrap { get; set; } = true;
        public string Format { get; set; }
    }

    public class TextBox : TextItemBase { }
    public class HtmlTextBox : TextItemBase { }

    public class CheckBox : ReportItem
    {
        public object Value { get; set; }
        public string Text { get; set; }
        public string Format { get; set; }
        public bool CanGrow { get; set; }
        public bool CanShrink { get; set; }
        public bool Multiline { get; set; }
        public object CheckedImage { get; set; }
        public object UncheckedImage { get; set; }
        public object IndeterminateImage { get; set; }
    }

    public class PictureBox : ReportItem
    {
        public object Value { get; set; }
        public ImageSizeMode Sizing { get; set; }
        public string MimeType { get; set; }
    }

    public class Shape : ReportItem
    {
        public Drawing.Shapes.ShapeBase ShapeType { get; set; }
        public bool Stretch { get; set; }
    }

    public class Panel : ReportItem { }

    public class SubReport : ReportItem
    {
        public ReportSource ReportSource { get; set; }
    }

    public abstract class ReportSectionBase : ReportItemBase
    {
        public PageBreak PageBreak { get; set; }
        public bool KeepTogether { get; set; } = true;
        public bool PrintOnEveryPage { get; set; }
        public bool PrintOnFirstPage { get; set; } = true;
        public bool PrintOnLastPage { get; set; } = true;
        public System.Drawing.Color BackgroundColor { get => Style.BackgroundColor; set => Style.BackgroundColor = value; }
    }

    public abstract class ReportSection : ReportSectionBase
    {
        public bool ColumnHeadersPrintOnEveryPage { get; set; }
    }

    public class DetailSection : ReportSection { }
    public class GroupHeaderSection : ReportSection { }
    public class GroupFooterSection : ReportSection { }
    public class ReportHeaderSection : ReportSection { }
    public class ReportFooterSection : ReportSection { }
    public class PageHeaderSection : ReportSectionBase { }
    public class PageFooterSection : ReportSectionBase { }

    public class Filter
    {
        public Filter() { }
        public Filter(string expression, FilterOperator op, string value) { Expression = expression; Operator = op; Value = value; }
        public string Expression { get; set; }
        public FilterOperator Operator { get; set; }
        public List<string> Values { get; } = new List<string>();
        public string Value { get => Values.Count > 0 ? Values[0] : null; set { Values.Clear(); Values.Add(value); } }
    }

    public class Grouping
    {
        public Grouping() { }
        public Grouping(string expression) { Expression = expression; }
        public string Expression { get; set; }
    }

    public class Sorting
    {
        public Sorting() { }
        public Sorting(string expression, SortDirection direction) { Expression = expression; Direction = direction; }
        public string Expression { get; set; }
        public SortDirection Direction { get; set; }
    }

    public class Group
    {
        public string Name { get; set; }
        public GroupHeaderSection GroupHeader { get; set; }
        public GroupFooterSection GroupFooter { get; set; }
        public ListCollection<Grouping> Groupings { get; } = new ListCollection<Grouping>();
        public ListCollection<Sorting> Sortings { get; } = new ListCollection<Sorting>();
        public ListCollection<Filter> Filters { get; } = new ListCollection<Filter>();
        public GroupKeepTogether GroupKeepTogether { get; set; }
        public string DocumentMapText { get; set; }
    }

    public class ReportParameter
    {
        public ReportParameter() { }
        public ReportParameter(string name, ReportParameterType type) { Name = name; Type = type; }
        public ReportParameter(string name, ReportParameterType type, object value) { Name = name; Type = type; Value = value; }
        public string Name { get; set; }
        public string Text { get; set; }
        public ReportParameterType Type { get; set; }
        public object Value { get; set; }
        public bool Visible { get; set; }
        public bool AllowNull { get; set; }
        public bool AllowBlank { get; set; } = true;
        public bool MultiValue { get; set; }
    }

    public class ReportParameterCollection : ListCollection<ReportParameter>
    {
        public ReportParameter this[string name] => Find(p => string.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase));
    }

    public class PageSettings
    {
        public MarginsU Margins { get; set; }
        public PaperKind PaperKind { get; set; } = PaperKind.Letter;
        public SizeU PaperSize { get; set; }
        public bool Landscape { get; set; }
        public Unit ColumnSpacing { get; set; }
        public int ColumnCount { get; set; } = 1;
    }

    public class Report : ReportItemBase, IReportDocument
    {
        public object DataSource { get; set; }
        public string DataMember { get; set; }
        public string DocumentName { get; set; }
        public ListCollection<Group> Groups { get; } = new ListCollection<Group>();
        public ListCollection<Filter> Filters { get; } = new ListCollection<Filter>();
        public ListCollection<Sorting> Sortings { get; } = new ListCollection<Sorting>();
        public ReportParameterCollection ReportParameters { get; } = new ReportParameterCollection();
        public PageSettings PageSettings { get; } = new PageSettings();
        public StyleSheet StyleSheet { get; } = new StyleSheet();
        public UnitType UnitOfMeasure { get; set; } = UnitType.Cm;
        public event EventHandler NeedDataSource;
        internal void OnNeedDataSource(object sender) => NeedDataSource?.Invoke(sender, EventArgs.Empty);
    }

    public class Parameter
    {
        public Parameter() { }
        public Parameter(string name, object value) { Name = name; Value = value; }
        public string Name { get; set; }
        public object Value { get; set; }
    }

    public class ParameterCollection : List<Parameter>
    {
        public void Add(string name, object value) => Add(new Parameter(name, value));
        public Parameter this[string name] => Find(p => string.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase));
    }

    public abstract class ReportSource
    {
        public ParameterCollection Parameters { get; } = new ParameterCollection();
    }

    public class InstanceReportSource : ReportSource
    {
        public IReportDocument ReportDocument { get; set; }
    }

    // Tables (cross-tab items): body cells, column and row groups.
    public class TableBodyColumn
    {
        public TableBodyColumn() { }
        public TableBodyColumn(Unit width) { Width = width; }
        public Unit Width { get; set; }
    }

    public class TableBodyRow
    {
        public TableBodyRow() { }
        public TableBodyRow(Unit height) { Height = height; }
        public Unit Height { get; set; }
    }

    public class TableCell
    {
        public int RowIndex { get; set; }
        public int ColumnIndex { get; set; }
        public int RowSpan { get; set; } = 1;
        public int ColumnSpan { get; set; } = 1;
        public ReportItem ReportItem { get; set; }
    }

    public class TableBody
    {
        public List<TableBodyColumn> Columns { get; } = new List<TableBodyColumn>();
        public List<TableBodyRow> Rows { get; } = new List<TableBodyRow>();
        public List<TableCell> Cells { get; } = new List<TableCell>();
        public void SetCellContent(int rowIndex, int columnIndex, ReportItem item) => SetCellContent(rowIndex, columnIndex, item, 1, 1);
        public void SetCellContent(int rowIndex, int columnIndex, ReportItem item, int rowSpan, int columnSpan)
        {
            Cells.RemoveAll(c => c.RowIndex == rowIndex && c.ColumnIndex == columnIndex);
            Cells.Add(new TableCell { RowIndex = rowIndex, ColumnIndex = columnIndex, ReportItem = item, RowSpan = rowSpan, ColumnSpan = columnSpan });
        }
        public TableCell GetCell(int rowIndex, int columnIndex) => Cells.Find(c => c.RowIndex == rowIndex && c.ColumnIndex == columnIndex);
    }

    public class TableGroup
    {
        public string Name { get; set; }
        public ReportItem ReportItem { get; set; }
        public ListCollection<Grouping> Groupings { get; } = new ListCollection<Grouping>();
        public ListCollection<Sorting> Sortings { get; } = new ListCollection<Sorting>();
        public ListCollection<Filter> Filters { get; } = new ListCollection<Filter>();
        public ListCollection<TableGroup> ChildGroups { get; } = new ListCollection<TableGroup>();
        public bool PrintOnEveryPage { get; set; }
    }

    public class Table : ReportItem
    {
        public object DataSource { get; set; }
        public TableBody Body { get; } = new TableBody();
        public ListCollection<TableGroup> ColumnGroups { get; } = new ListCollection<TableGroup>();
        public ListCollection<TableGroup> RowGroups { get; } = new ListCollection<TableGroup>();
        public ListCollection<Filter> Filters { get; } = new ListCollection<Filter>();
        public ListCollection<Sorting> Sortings { get; } = new ListCollection<Sorting>();
        public bool ColumnHeadersPrintOnEveryPage { get; set; }
        public bool RowHeadersPrintOnEveryPage { get; set; }
        public string NoDataMessage { get; set; }
    }

    public class Crosstab : Table { }
}
