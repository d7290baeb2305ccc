/*
 * Code-behind for a document tree window. A right mouse press selects the tree item under the
 * pointer. An unbound tree-list column shows each document's length as a formatted file size
 * computed by Common.GetFileSize.
 */
using DevExpress.Mvvm.UI;
using DevExpress.Xpf.Core;
using DevExpress.Xpf.DocumentViewer.Reports.Native;
using Finanzmanager.Utilities;
using Finanzmanager.ViewModel.Control;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace Finanzmanager.View.Window
{
    /// <summary>
    /// Interaktionslogik für ManageDocuments.xaml
    /// </summary>
    public partial class ManageDocuments : ThemedWindow
    {
        public ManageDocuments()
        {
            InitializeComponent();
        }
        private void TreeViewItem_MouseRightButtonDown(object sender, MouseButtonEventArgs e)
        {
            TreeViewItem item = sender as TreeViewItem;
            if (item != null)
                item.IsSelected = true;
        }

        private void TreeListView_CustomUnboundColumnData(object sender, DevExpress.Xpf.Grid.TreeList.TreeListUnboundColumnDataEventArgs e)
        {
            // Only get-requests for the unbound column with this field name are answered. Nodes
            // whose content is not a TreeItem holding a Model.Document get no value.
            if (e.Column.FieldName == "DataContext.Lenght" && e.IsGetData && e.Node != null && e.Node.Content != null)
            {

                TreeItem item = e.Node.Content as TreeItem;
                if (item != null)
                {
                    if (item.DataContext != null && item.DataContext is Model.Document)
                        e.Value = Common.GetFileSize("",(double)((Model.Document)item.DataContext).Lenght,false);
                }
               
            }
        }
    }
}
