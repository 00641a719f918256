// Stand-in for Telerik Reporting's WPF report viewer (Telerik.ReportViewer.Wpf): a control that
// renders its ReportSource with the plain renderer (CSV text) and shows that text, scrollable.
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using Telerik.Reporting;
using Telerik.Reporting.Processing;

namespace Telerik.ReportViewer.Wpf
{
    public enum ViewMode { Interactive, PrintPreview }

    public class ReportViewer : ContentControl
    {
        ReportSource reportSource;

        public ReportViewer() { Focusable = true; }

        public ViewMode ViewMode { get; set; } = ViewMode.Interactive;

        public ReportSource ReportSource
        {
            get => reportSource;
            set { reportSource = value; RefreshReport(); }
        }

        /// <summary>Renders the report source again and shows the result (or the rendering errors).</summary>
        public void RefreshReport()
        {
            if (reportSource == null) { Content = null; return; }
            var result = new ReportProcessor().RenderReport("CSV", reportSource, null);
            var text = result.HasErrors ? string.Join("\n", System.Array.ConvertAll(result.Errors, e => e.Message)) : Encoding.UTF8.GetString(result.DocumentBytes);
            Content = new ScrollViewer
            {
                HorizontalScrollBarVisibility = ScrollBarVisibility.Auto,
                Content = new TextBlock { Text = text, FontFamily = new FontFamily("Courier New"), Margin = new Thickness(8) }
            };
        }
    }
}
