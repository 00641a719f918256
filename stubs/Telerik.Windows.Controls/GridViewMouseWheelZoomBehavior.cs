// Stand-in for Telerik UI for WPF: GridViewMouseWheelZoomBehavior, Ctrl + mouse wheel scales the grid.
using System.Windows.Input;
using System.Windows.Interactivity;
using System.Windows.Media;

namespace Telerik.Windows.Controls
{
    public class GridViewMouseWheelZoomBehavior : Behavior<RadGridView>
    {
        protected override void OnAttached()
        {
            base.OnAttached();
            AssociatedObject.PreviewMouseWheel += OnPreviewMouseWheel;
        }

        protected override void OnDetaching()
        {
            AssociatedObject.PreviewMouseWheel -= OnPreviewMouseWheel;
            base.OnDetaching();
        }

        void OnPreviewMouseWheel(object sender, MouseWheelEventArgs e)
        {
            if ((Keyboard.Modifiers & ModifierKeys.Control) == 0) return;
            var scale = AssociatedObject.LayoutTransform as ScaleTransform ?? new ScaleTransform(1, 1);
            var factor = System.Math.Max(0.5, System.Math.Min(3.0, scale.ScaleX * (e.Delta > 0 ? 1.1 : 1 / 1.1)));
            AssociatedObject.LayoutTransform = new ScaleTransform(factor, factor);
            e.Handled = true;
        }
    }
}
