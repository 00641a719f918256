// Stand-in for Telerik UI for WPF: the visual-tree helpers GetVisualParent<T> (nearest visual
// ancestor of a type) and FindChildByType<T> (first visual descendant of a type, depth first),
// which Aurora's PersonPage and HardwareSetup (ao) call.
using System.Windows;
using System.Windows.Media;

namespace Telerik.Windows.Controls
{
    public static class VisualTreeExtensions
    {
        public static T GetVisualParent<T>(this DependencyObject element) where T : DependencyObject
        {
            DependencyObject parent = element == null ? null : VisualTreeHelper.GetParent(element);
            while (parent != null)
            {
                T result = parent as T;
                if (result != null) return result;
                parent = VisualTreeHelper.GetParent(parent);
            }
            return null;
        }

        public static T FindChildByType<T>(this DependencyObject element) where T : DependencyObject
        {
            if (element == null) return null;
            int count = VisualTreeHelper.GetChildrenCount(element);
            for (int i = 0; i < count; i++)
            {
                DependencyObject child = VisualTreeHelper.GetChild(element, i);
                T result = child as T ?? child.FindChildByType<T>();
                if (result != null) return result;
            }
            return null;
        }
    }
}
