// Stand-in for Telerik UI for WPF: LayoutTransformControl, a content control whose LayoutTransform
// (WPF's own) turns its content (Aurora's ForcedWorkingSites rotates its button captions).
using System.Windows.Controls;

namespace Telerik.Windows.Controls
{
    public class LayoutTransformControl : ContentControl
    {
    }
}
