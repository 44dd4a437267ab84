// Stand-in for Telerik UI for WPF: finds the nearest ancestor of a type, through the visual tree and,
// where that ends (a popup's content), the logical tree.
using System.Windows;
using System.Windows.Media;

namespace Telerik.Windows.Controls
{
    public static class ParentOfTypeExtensions
    {
        public static T ParentOfType<T>(this DependencyObject element) where T : DependencyObject
        {
            DependencyObject parent = element;
            while (parent != null)
            {
                DependencyObject next = parent is Visual ? VisualTreeHelper.GetParent(parent) : null;
                parent = next ?? LogicalTreeHelper.GetParent(parent);
                if (parent is T)
                    return (T)parent;
            }
            return null;
        }
    }
}
