// Stand-in for Telerik.Windows.Controls' visual-tree helpers (ChildrenOfType, ParentOfType, GetVisualParent, FindChildByType).
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Media;

namespace Telerik.Windows.Controls
{
    /// <summary>Walks up the visual (then logical) tree.</summary>
    public static class ParentOfTypeExtensions
    {
        /// <summary>The nearest ancestor of type T, not counting the element itself.</summary>
        public static T ParentOfType<T>(this DependencyObject element) where T : DependencyObject
        {
            if (element == null) return null;
            return GetParents(element).OfType<T>().FirstOrDefault();
        }

        /// <summary>The element itself when it is a T, otherwise its nearest ancestor of type T.</summary>
        public static T GetVisualParent<T>(this DependencyObject element) where T : DependencyObject
        {
            if (element == null) return null;
            return element as T ?? element.ParentOfType<T>();
        }

        public static IEnumerable<DependencyObject> GetParents(this DependencyObject element)
        {
            var current = GetParent(element);
            while (current != null)
            {
                yield return current;
                current = GetParent(current);
            }
        }

        private static DependencyObject GetParent(DependencyObject element)
        {
            DependencyObject parent = null;
            if (element is Visual || element is System.Windows.Media.Media3D.Visual3D) parent = VisualTreeHelper.GetParent(element);
            if (parent == null && element is FrameworkElement fe) parent = fe.Parent ?? fe.TemplatedParent;
            if (parent == null && element is FrameworkContentElement fce) parent = fce.Parent;
            return parent;
        }
    }

    /// <summary>Walks down the visual tree.</summary>
    public static class ChildrenOfTypeExtensions
    {
        /// <summary>All descendants of type T, depth first, not counting the element itself.</summary>
        public static IEnumerable<T> ChildrenOfType<T>(this DependencyObject element)
        {
            return Descendants(element).OfType<T>().ToList();
        }

        /// <summary>The first descendant of type T, or Nothing.</summary>
        public static T FindChildByType<T>(this DependencyObject element) where T : DependencyObject
        {
            return Descendants(element).OfType<T>().FirstOrDefault();
        }

        private static IEnumerable<DependencyObject> Descendants(DependencyObject element)
        {
            if (element == null) yield break;
            if (element is FrameworkElement fe) fe.ApplyTemplate();
            int count = element is Visual || element is System.Windows.Media.Media3D.Visual3D ? VisualTreeHelper.GetChildrenCount(element) : 0;
            for (int i = 0; i < count; i++)
            {
                var child = VisualTreeHelper.GetChild(element, i);
                yield return child;
                foreach (var d in Descendants(child)) yield return d;
            }
        }
    }
}
