// Stand-in for Telerik UI for WPF: the document panes of the docking XAML namespace
// (http://schemas.telerik.com/2008/xaml/presentation/docking) that Aurora's UserPreferencesSetup
// uses: a DocumentPaneGroup holding DocumentPanes, each a tab control of DocumentTabItems.
using System.Windows.Controls;
using System.Windows.Markup;

[assembly: XmlnsDefinition("http://schemas.telerik.com/2008/xaml/presentation/docking", "Telerik.Windows.Controls")]

namespace Telerik.Windows.Controls
{
    public class DocumentPaneGroup : ItemsControl
    {
    }

    public class DocumentPane : TabControl
    {
        public ItemCollection TabItems { get { return Items; } }

        public bool CanFloat { get; set; } = true;

        public bool CanUserClose { get; set; } = true;
    }

    public class DocumentTabItem : TabItem
    {
    }
}
