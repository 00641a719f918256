// Stand-in for Telerik Reporting's processing and rendering (Telerik.Reporting.Processing): binds a
// report to its data source, applies its filters, parameters and groups, raises the items'
// ItemDataBinding events and renders the text of its sections to CSV or to a plain text PDF.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Text;
using Telerik.Reporting.Expressions;

namespace Telerik.Reporting.Processing
{
    public class DataObject
    {
        internal DataObject(object rawData) { RawData = rawData; }
        public object RawData { get; }
        public object this[string name] => EvalContext.Field(RawData, name);
    }

    public class ReportItemBase
    {
        internal ReportItemBase(Telerik.Reporting.ReportItemBase definition, object row) { ItemDefinition = definition; DataObject = new DataObject(row); }
        public Telerik.Reporting.ReportItemBase ItemDefinition { get; }
        public DataObject DataObject { get; }
        public bool Visible { get; set; } = true;
    }

    public class DetailSection : ReportItemBase { internal DetailSection(Telerik.Reporting.ReportItemBase d, object row) : base(d, row) { } }
    public class Table : ReportItemBase { internal Table(Telerik.Reporting.ReportItemBase d, object row) : base(d, row) { } }

    public class RenderingResult
    {
        public byte[] DocumentBytes { get; internal set; }
        public string MimeType { get; internal set; }
        public string Extension { get; internal set; }
        public string DocumentName { get; internal set; }
        public Encoding Encoding { get; internal set; }
        public Exception[] Errors { get; internal set; } = new Exception[0];
        public bool HasErrors => Errors.Length > 0;
    }

    /// <summary>One printed line: the text of a section's items, with their left offset in cm.</summary>
    internal sealed class Line
    {
        public string Section;
        public List<KeyValuePair<double, string>> Cells = new List<KeyValuePair<double, string>>();
        public List<string> Names = new List<string>();
    }

    public class ReportProcessor
    {
        /// <summary>Renders the report to "PDF" or "CSV".</summary>
        public RenderingResult RenderReport(string format, ReportSource reportSource, Hashtable deviceInfo)
        {
            var report = (reportSource as InstanceReportSource)?.ReportDocument as Report
                ?? throw new ArgumentException("Only an InstanceReportSource holding a Report can be rendered.", nameof(reportSource));
            var result = new RenderingResult { DocumentName = report.DocumentName ?? report.Name ?? "Report", Encoding = Encoding.UTF8 };
            try
            {
                var lines = new List<Line>();
                Process(report, reportSource.Parameters, null, lines);
                switch ((format ?? "").ToUpperInvariant())
                {
                    case "CSV":
                        result.DocumentBytes = Encoding.UTF8.GetBytes(ToCsv(lines));
                        result.MimeType = "text/csv"; result.Extension = "csv"; break;
                    case "PDF":
                        result.DocumentBytes = PlainPdf.Write(lines, report.PageSettings);
                        result.MimeType = "application/pdf"; result.Extension = "pdf"; break;
                    default: throw new NotSupportedException("The rendering format '" + format + "' is not supported.");
                }
            }
            catch (Exception ex) when (!(ex is ArgumentException))
            {
                result.Errors = new[] { ex };
            }
            return result;
        }

        internal static IList<object> Rows(object dataSource, string dataMember)
        {
            switch (dataSource)
            {
                case null: return new List<object>();
                case DataSet ds: return ds.Tables.Count == 0 ? new List<object>() : Rows(string.IsNullOrEmpty(dataMember) ? ds.Tables[0] : ds.Tables[dataMember], null);
                case DataTable dt: return dt.DefaultView.Cast<object>().ToList();
                case DataView dv: return dv.Cast<object>().ToList();
                case string _: return new List<object> { dataSource };
                case IEnumerable e: return e.Cast<object>().ToList();
                default: return new List<object> { dataSource };
            }
        }

        static void Process(Report report, ParameterCollection given, EvalContext outer, List<Line> lines)
        {
            var ctx = new EvalContext();
            foreach (var p in report.ReportParameters)
            {
                var g = given[p.Name];
                object value = g != null ? Evaluator.Evaluate(g.Value, outer ?? ctx) : Evaluator.Evaluate(p.Value, ctx);
                ctx.Parameters[p.Name] = value;
            }
            report.OnNeedDataSource(report);
            var rows = Rows(report.DataSource, report.DataMember)
                .Where(r => report.Filters.All(f => Passes(f, ctx.WithRow(r, null)))).ToList();
            rows = Sort(rows, report.Sortings, ctx);
            ctx.Scope = rows;

            var sections = report.Items.OfType<ReportSectionBase>().ToList();
            Emit(sections.OfType<PageHeaderSection>(), null, ctx, lines);
            Emit(sections.OfType<ReportHeaderSection>(), null, ctx, lines);
            var groups = report.Groups.ToList();
            var keys = new object[groups.Count];
            bool first = true;
            for (int r = 0; r < rows.Count; r++)
            {
                var row = rows[r];
                var rowCtx = ctx.WithRow(row, rows);
                int changed = groups.Count;
                for (int g = 0; g < groups.Count; g++)
                {
                    var key = string.Join("|", groups[g].Groupings.Select(x => Convert.ToString(Evaluator.Evaluate(x.Expression, rowCtx), CultureInfo.InvariantCulture)));
                    if (first || !Equals(key, keys[g])) { changed = Math.Min(changed, g); }
                    keys[g] = key;
                }
                if (!first)
                    for (int g = groups.Count - 1; g >= changed; g--) Emit(new[] { groups[g].GroupFooter }, rows[r - 1], ctx.WithRow(rows[r - 1], rows), lines);
                for (int g = changed; g < groups.Count; g++) Emit(new[] { groups[g].GroupHeader }, row, rowCtx, lines);
                Emit(sections.OfType<Telerik.Reporting.DetailSection>(), row, rowCtx, lines);
                first = false;
            }
            if (rows.Count > 0)
                for (int g = groups.Count - 1; g >= 0; g--) Emit(new[] { groups[g].GroupFooter }, rows[rows.Count - 1], ctx.WithRow(rows[rows.Count - 1], rows), lines);
            Emit(sections.OfType<ReportFooterSection>(), null, ctx, lines);
            Emit(sections.OfType<PageFooterSection>(), null, ctx, lines);
        }

        static bool Passes(Filter f, EvalContext ctx) =>
            Values.Passes(Evaluator.Evaluate(f.Expression, ctx), f.Operator,
                f.Values.Count > 1 || f.Operator == FilterOperator.In || f.Operator == FilterOperator.NotIn
                    ? f.Values.Select(v => Evaluator.Evaluate(v, ctx)).ToList() : Evaluator.Evaluate(f.Value, ctx));

        static List<object> Sort(List<object> rows, IList<Sorting> sortings, EvalContext ctx)
        {
            IOrderedEnumerable<object> ordered = null;
            foreach (var s in sortings)
            {
                Func<object, object> key = r => Evaluator.Evaluate(s.Expression, ctx.WithRow(r, null));
                var cmp = Comparer<object>.Create(Values.Compare);
                ordered = ordered == null
                    ? (s.Direction == SortDirection.Asc ? rows.OrderBy(key, cmp) : rows.OrderByDescending(key, cmp))
                    : (s.Direction == SortDirection.Asc ? ordered.ThenBy(key, cmp) : ordered.ThenByDescending(key, cmp));
            }
            return ordered?.ToList() ?? rows;
        }

        static void Emit(IEnumerable<Telerik.Reporting.ReportItemBase> sections, object row, EvalContext ctx, List<Line> lines)
        {
            foreach (var section in sections)
            {
                if (section == null) continue;
                var processed = new DetailSection(section, row);
                section.OnItemDataBinding(processed);
                if (!section.Visible || !processed.Visible || !Visible(section, ctx)) continue;
                var line = new Line { Section = section.GetType().Name };
                lines.Add(line);
                foreach (var item in section.Items.OrderBy(x => x.Top.To(Drawing.UnitType.Cm).Value).ThenBy(x => x.Left.To(Drawing.UnitType.Cm).Value))
                    EmitItem(item, row, ctx, line, lines);
                section.OnItemDataBound(processed);
            }
        }

        static bool Visible(Telerik.Reporting.ReportItemBase item, EvalContext ctx)
        {
            bool visible = item.Visible;
            foreach (var b in item.Bindings.Where(b => b.PropertyPath == "Visible"))
                visible = Convert.ToBoolean(Evaluator.Evaluate(b.Expression, ctx), CultureInfo.InvariantCulture);
            foreach (var rule in item.ConditionalFormatting)
                if (rule.Filters.All(f => Passes(f, ctx))) { visible = rule.Style.Visible && visible; if (rule.StopIfTrue) break; }
            return visible;
        }

        static void EmitItem(Telerik.Reporting.ReportItemBase item, object row, EvalContext ctx, Line line, List<Line> lines)
        {
            // An item hidden by its definition is left out; one hidden for this row keeps an empty cell.
            if (!item.Visible) return;
            bool shown = Visible(item, ctx);
            double x = item.Left.To(Drawing.UnitType.Cm).Value;
            switch (item)
            {
                case TextItemBase t:
                    line.Cells.Add(new KeyValuePair<double, string>(x, shown ? Format(Evaluator.Evaluate(t.Value, ctx), t.Format) : ""));
                    line.Names.Add(t.Name);
                    break;
                case CheckBox c when !shown:
                    line.Cells.Add(new KeyValuePair<double, string>(x, ""));
                    line.Names.Add(c.Name);
                    break;
                case CheckBox c:
                    var v = Evaluator.Evaluate(c.Value, ctx);
                    line.Cells.Add(new KeyValuePair<double, string>(x, (v != null && Convert.ToBoolean(v, CultureInfo.InvariantCulture) ? "[x] " : "[ ] ") + Evaluator.Evaluate(c.Text, ctx)));
                    line.Names.Add(c.Name);
                    break;
                case Telerik.Reporting.ReportItemBase _ when !shown:
                    break;
                case SubReport s when s.ReportSource is InstanceReportSource src && src.ReportDocument is Report sub:
                    Process(sub, src.Parameters, ctx, lines);
                    break;
                case Telerik.Reporting.Table tb:
                    var processed = new Table(tb, row);
                    tb.OnItemDataBinding(processed);
                    if (!processed.Visible || !tb.Visible) break;
                    foreach (var r in Rows(tb.DataSource, null).Where(r => tb.Filters.All(f => Passes(f, ctx.WithRow(r, null)))))
                    {
                        var tl = new Line { Section = "Table" };
                        lines.Add(tl);
                        foreach (var cell in tb.Body.Cells.OrderBy(c => c.RowIndex).ThenBy(c => c.ColumnIndex))
                            EmitItem(cell.ReportItem, r, ctx.WithRow(r, null), tl, lines);
                    }
                    tb.OnItemDataBound(processed);
                    break;
                case Telerik.Reporting.Panel p:
                    foreach (var child in p.Items) EmitItem(child, row, ctx, line, lines);
                    break;
            }
        }

        static string Format(object value, string format)
        {
            if (value == null) return "";
            if (!string.IsNullOrEmpty(format)) return string.Format(CultureInfo.CurrentCulture, format, value);
            return Convert.ToString(value, CultureInfo.CurrentCulture);
        }

        /// <summary>CSV: the detail lines, headed by the names of their items.</summary>
        static string ToCsv(List<Line> lines)
        {
            var detail = lines.Where(l => l.Section == nameof(Telerik.Reporting.DetailSection) && l.Cells.Count > 0).ToList();
            var sb = new StringBuilder();
            if (detail.Count > 0) sb.AppendLine(string.Join(",", detail[0].Names.Select(Quote)));
            foreach (var l in detail) sb.AppendLine(string.Join(",", l.Cells.Select(c => Quote(c.Value))));
            return sb.ToString();
        }

        static string Quote(string v) => v == null ? "" : v.IndexOfAny(new[] { ',', '"', '\r', '\n' }) >= 0 ? "\"" + v.Replace("\"", "\"\"") + "\"" : v;
    }

    /// <summary>A plain PDF: each line's cells placed at their offsets in Helvetica, paged by the paper size.</summary>
    internal static class PlainPdf
    {
        public static byte[] Write(List<Line> lines, PageSettings settings)
        {
            double w = 612, h = 792;
            if (settings.PaperKind == System.Drawing.Printing.PaperKind.A4) { w = 595; h = 842; }
            if (settings.Landscape) { var t = w; w = h; h = t; }
            double margin = 36, lineHeight = 12, cm = 72 / 2.54;
            var pages = new List<StringBuilder>();
            StringBuilder page = null; double y = 0;
            foreach (var line in lines.Where(l => l.Cells.Any(c => c.Value.Length > 0)))
                foreach (var text in Split(line))
                {
                    if (page == null || y < margin) { page = new StringBuilder(); pages.Add(page); y = h - margin; }
                    foreach (var c in text)
                        page.AppendFormat(CultureInfo.InvariantCulture, "BT /F1 9 Tf {0:0.##} {1:0.##} Td ({2}) Tj ET\n", margin + c.Key * cm, y, Escape(c.Value));
                    y -= lineHeight;
                }
            if (pages.Count == 0) pages.Add(new StringBuilder());

            var objects = new List<string> { "<< /Type /Catalog /Pages 2 0 R >>", null, "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>" };
            var kids = new List<string>();
            foreach (var p in pages)
            {
                var content = p.ToString();
                objects.Add("<< /Length " + Encoding.GetEncoding(1252).GetByteCount(content) + " >>\nstream\n" + content + "endstream");
                objects.Add(string.Format(CultureInfo.InvariantCulture, "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 {0:0} {1:0}] /Resources << /Font << /F1 3 0 R >> >> /Contents {2} 0 R >>", w, h, objects.Count));
                kids.Add(objects.Count + " 0 R");
            }
            objects[1] = "<< /Type /Pages /Kids [" + string.Join(" ", kids) + "] /Count " + pages.Count + " >>";

            var enc = Encoding.GetEncoding(1252);
            var ms = new System.IO.MemoryStream();
            void Put(string s) { var b = enc.GetBytes(s); ms.Write(b, 0, b.Length); }
            Put("%PDF-1.4\n");
            var offsets = new List<long>();
            for (int i = 0; i < objects.Count; i++) { offsets.Add(ms.Position); Put((i + 1) + " 0 obj\n" + objects[i] + "\nendobj\n"); }
            long xref = ms.Position;
            Put("xref\n0 " + (objects.Count + 1) + "\n0000000000 65535 f \n");
            foreach (var o in offsets) Put(o.ToString("0000000000", CultureInfo.InvariantCulture) + " 00000 n \n");
            Put("trailer\n<< /Size " + (objects.Count + 1) + " /Root 1 0 R >>\nstartxref\n" + xref + "\n%%EOF\n");
            return ms.ToArray();
        }

        /// <summary>A multi-line cell value prints on successive lines.</summary>
        static IEnumerable<List<KeyValuePair<double, string>>> Split(Line line)
        {
            var parts = line.Cells.Select(c => new { c.Key, Lines = c.Value.Replace("\r", "").Split('\n') }).ToList();
            int n = parts.Max(p => p.Lines.Length);
            for (int i = 0; i < n; i++)
                yield return parts.Where(p => i < p.Lines.Length).Select(p => new KeyValuePair<double, string>(p.Key, p.Lines[i])).ToList();
        }

        static string Escape(string s)
        {
            var sb = new StringBuilder();
            foreach (var ch in s)
            {
                if (ch == '(' || ch == ')' || ch == '\\') sb.Append('\\');
                sb.Append(ch < 32 ? ' ' : ch);
            }
            return sb.ToString();
        }
    }
}
