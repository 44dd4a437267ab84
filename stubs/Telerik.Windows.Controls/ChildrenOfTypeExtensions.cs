// Stand-in for Telerik UI for WPF: ChildrenOfType lists the elements of a type under an element of the visual tree.
using System.Collections.Generic;
using System.Windows;
using System.Windows.Media;

namespace Telerik.Windows.Controls
{
    public static class ChildrenOfTypeExtensions
    {
        public static IList<T> ChildrenOfType<T>(this DependencyObject element) where T : DependencyObject
        {
            List<T> found = new List<T>();
            for (int i = 0; i < VisualTreeHelper.GetChildrenCount(element); i++)
            {
                DependencyObject child = VisualTreeHelper.GetChild(element, i);
                if (child is T)
                    found.Add((T)child);
                found.AddRange(child.ChildrenOfType<T>());
            }
            return found;
        }
    }
}
