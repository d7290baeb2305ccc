/*
 * Report window that adapts its tree-list context menu to the row clicked. For a row whose data is
 * a Tag, it shows either the exclude item or the include item, depending on whether the row's tag
 * text already contains action=exclude. The chosen item receives both the action name and the row
 * as its command parameter. On category rows and non-Tag rows the menu is suppressed.
 */
namespace Finanzmanager.View.Window
{
    using DevExpress.Xpf.Bars;
    using DevExpress.Xpf.Core;
    using DevExpress.Xpf.Grid;
    using Finanzmanager.ViewModel.Control;
    using System.Collections.Generic;
    using System.Text.RegularExpressions;
    using Finanzmanager.Model;

    public partial class Report : ThemedWindow
    {
        public Report()
        {
            InitializeComponent();
        }

        #region # events
        private void TreeListView_ShowGridMenu(object sender, GridMenuEventArgs e)
        {
            // Each as-cast returns null when the clicked element is not a cell editor in a grid
            // row of TreeItem. In that case nothing is set and the menu opens unchanged.
            var cache = ((e.TargetElement as CellEditorBase)?.CellData as GridCellData)?.Row as TreeItem;
            if(cache != null)
            {
                // The else branch marks the event handled, so no menu appears for category rows or
                // rows without Tag data.
                if(cache.DataContext != null && !cache.IsCategory && cache.DataContext is Tag)
                {
                    foreach(BarButtonItem menuItem in e.Items)
                    {
                        switch(((System.Windows.FrameworkContentElement)menuItem).Name)
                        {
                            case "BiChangeActionExclude":
                                // The pattern matches any text containing action=exclude, so this
                                // condition is the exact negation of the include item's condition:
                                // exactly one of the two items is visible.
                                menuItem.IsVisible = string.IsNullOrEmpty(cache.Tag.ToString()) || !Regex.IsMatch(cache.Tag.ToString(), @".*(action=exclude)+.*");
                                // ChangeHashtagAction takes the action and the tag row.
                                menuItem.CommandParameter = new List<object> { "exclude", cache };
                                break;
                            case "BiChangeActionInclude":
                                menuItem.IsVisible = !string.IsNullOrEmpty(cache.Tag.ToString()) && Regex.IsMatch(cache.Tag.ToString(), @".*(action=exclude)+.*");
                                menuItem.CommandParameter = new List<object> { "include", cache };
                                break;
                            // Menu items with any other name keep their default visibility and
                            // parameter.
                            default: continue;
                        }
                    }
                }
                else e.Handled = true;
            }
        }
        #endregion
    }
}
