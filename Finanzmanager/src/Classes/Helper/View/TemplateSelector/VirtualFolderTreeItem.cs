/*
 * Chooses the template for a tree row: rows whose TreeItem holds a Document get CustomTemplate,
 * and all others get the base selection.
 */
using Finanzmanager.Model;
using Finanzmanager.ViewModel.Control;
using Microsoft.Practices.Unity;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Animation;

namespace Finanzmanager.Classes.Helper.View.TemplateSelector
{
    public class VirtualFolderTreeItem : DataTemplateSelector
    {
        public DataTemplate CustomTemplate { get; set; }
        public override DataTemplate SelectTemplate(object item, DependencyObject container)
        {
            // The item is cast to DevExpress RowData, so any other item type throws
            // InvalidCastException.
            if (((DevExpress.Xpf.Grid.RowData)item).Row is Finanzmanager.ViewModel.Control.TreeItem treeItem)
                if (((dynamic)treeItem.DataContext) != (null) && treeItem.DataContext is Document)
                    return CustomTemplate;

            return base.SelectTemplate(item, container);
        }
    }
}
