/*
 * Code-behind for a category tree window with a popup input box for naming categories. A row
 * double-click or a popup button click sets StaysOpen, so the popup survives the click that opened
 * it. When the popup opens, the name field is focused and its text selected. A 400 ms timer then
 * clears StaysOpen, so a click outside closes the popup again. While the popup is open, Return and
 * Escape run the OK and Cancel commands.
 */
using DevExpress.Mvvm.UI;
using DevExpress.Xpf.Core;
using DevExpress.Xpf.DocumentViewer.Reports.Native;
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace Finanzmanager.View.Window
{
    /// <summary>
    /// Interaktionslogik für ManageCategories.xaml
    /// </summary>
    public partial class ManageCategories : ThemedWindow
    {
        private System.Windows.Threading.DispatcherTimer StayOpenTimer { get; set; }
        public ManageCategories ()
        {
            InitializeComponent();
            this.StayOpenTimer = new System.Windows.Threading.DispatcherTimer() { Interval = new TimeSpan(0, 0, 0, 0, 400) };
            this.StayOpenTimer.Tick += (o, e) =>
            {
                // The timer stops itself so that StaysOpen is reset once per opening. Each Opened
                // event starts it again.
                this.StayOpenTimer.Stop();
                PopupInputBox.StaysOpen = false;
            };
            this.KeyUp += ManageCategories_KeyUp;
            PopupInputBox.Opened += PopupInputBox_Opened;
            this.PART_TreeListControl.ItemsSourceChanged += PART_TreeListControl_ItemsSourceChanged;
        }

        void TreeListView_RowDoubleClick(object sender, DevExpress.Xpf.Grid.RowDoubleClickEventArgs e)
        {
            // With no selected row there is nothing to edit, so StaysOpen stays unchanged and the
            // edit command is not run.
            if (PART_TreeListControl.SelectedItem == null)
                return;
            PopupInputBox.StaysOpen = true;
            EditRowItem.Command.Execute(EditRowItem.CommandParameter);



        }
      
        void PART_TreeListControl_ItemsSourceChanged(object sender, DevExpress.Xpf.Grid.ItemsSourceChangedEventArgs e)
        {
            // Only the first root node is expanded after each new items source. An empty tree is
            // skipped, because Nodes[0] would not exist.
            if (PART_TreeListView.Nodes != null && PART_TreeListView.Nodes.Count > 0)
            {
                PART_TreeListView.Nodes[0].IsExpanded = true;
            }
        }
        void PopupInputBox_Btn_Click(object sender, RoutedEventArgs e)
        {
            PopupInputBox.StaysOpen = true;


        }
        void ManageCategories_KeyUp(object sender, KeyEventArgs e)
        {
            if (PopupInputBox.IsOpen)
            {
                // Return runs OK only when its command allows it, while Escape runs Cancel
                // directly.
                if (e.Key == Key.Return && BtnOk.Command.CanExecute(BtnOk.CommandParameter))
                    BtnOk.Command.Execute(BtnOk.CommandParameter);
                else if (e.Key == Key.Escape)
                {
                    BtnCancel.Command.Execute(BtnCancel.CommandParameter);
                }
            }
        }
        void PopupInputBox_Opened(object sender, EventArgs e)
        {
            TextEditCategoryName.Focus();
            TextEditCategoryName.SelectAll();
            StayOpenTimer.Start();
        }

      
      
    }
}
