using System.Windows;

namespace Finanzmanager.Classes.Helper.View
{
    /// <summary>
    /// Searches the visual tree for an element of a given type, optionally with a given name.
    /// </summary>
    public static class VisualTreeHelper
    {
        /// <summary>
        /// Returns the first descendant of Parent (depth first, Parent itself excluded) that is a T
        /// and, when Name is given, has that name; null when there is none.
        /// </summary>
        public static T FindVisualChild<T>(DependencyObject Parent, string Name = null) where T : DependencyObject
        {
            if (Parent == null) return null;

            for (int i = 0; i < System.Windows.Media.VisualTreeHelper.GetChildrenCount(Parent); i++)
            {
                DependencyObject lChild = System.Windows.Media.VisualTreeHelper.GetChild(Parent, i);

                if (lChild is T && HasName(lChild, Name)) return (T)lChild;

                T lFound = FindVisualChild<T>(lChild, Name);
                if (lFound != null) return lFound;
            }

            return null;
        }

        /// <summary>
        /// Returns the first descendant of Parent with the given name, of any type.
        /// </summary>
        public static DependencyObject FindVisualChild(DependencyObject Parent, string Name)
        {
            return FindVisualChild<DependencyObject>(Parent, Name);
        }

        /// <summary>
        /// Returns the nearest ancestor of Child that is a T and, when Name is given, has that
        /// name; null when there is none.
        /// </summary>
        public static T FindVisualParent<T>(DependencyObject Child, string Name = null) where T : DependencyObject
        {
            DependencyObject lParent = Child == null ? null : System.Windows.Media.VisualTreeHelper.GetParent(Child);

            while (lParent != null && !(lParent is T && HasName(lParent, Name)))
                lParent = System.Windows.Media.VisualTreeHelper.GetParent(lParent);

            return (T)lParent;
        }

        private static bool HasName(DependencyObject Element, string Name)
        {
            return string.IsNullOrEmpty(Name) || (Element is FrameworkElement && ((FrameworkElement)Element).Name == Name);
        }
    }
}
