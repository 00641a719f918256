// Stand-in for Telerik UI for WPF: the property definition a RadDataFilter editor is chosen for,
// with the member Aurora's EditorTemplateSelector reads.
namespace Telerik.Windows.Controls.Data.DataFilter
{
    public class ItemPropertyDefinition
    {
        public string PropertyName { get; set; }
    }
}
