/*
 * Code-behind for a themed window whose grid shows only bookings with OffsetBookingID at most zero
 * that are not regular. A bar item opens a popup where the user picks a bank account and an offset
 * bank account. The OK handler gathers the selected grid rows and both choices, then calls a
 * ChangeMultipleBookings method found by reflection on the DataContext. Other handlers disable OK
 * when both selections have the same index, clear a combo box from a button inside it, and swallow
 * a row double-click while the pointer is over the import check box.
 */
using Finanzmanager.Classes.Helper.View;
using DevExpress.Data.Filtering;
using DevExpress.Xpf.Bars;
using DevExpress.Xpf.Editors;
using DevExpress.Xpf.Grid;
using DevExpress.Xpf.Core;
using System.Collections;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Reflection;

namespace Finanzmanager.View.Window
{
    /// <summary>
    /// Interaktionslogik für ChangeUserMapping.xaml
    /// </summary>
    public partial class ChangeUserMapping : ThemedWindow
    {
        /// <summary>
        /// This holds the last CheckEdit whose IsMouseDirectlyOver changed, and the row
        /// double-click handler reads it.
        /// </summary>
        private CheckEdit _ChcImportMe;

        public ChangeUserMapping()
        {
            InitializeComponent();
            DataGridCrl.FilterCriteria = CriteriaOperator.Parse("[OffsetBookingID]<=0 And [IsRegular]<>True");
        }

        private void ComboBoxEdit_SelectedIndexChanged(object sender, RoutedEventArgs e)
        {
            if (CmbSelectBankAccount.SelectedIndex > -1)
            {
                // Equal indexes, for example 2 and 2, disable OK. With no bank account selected,
                // OK stays enabled.
                if (CmbSelectBankAccount.SelectedIndex == CmbSelectOffsetBankAccount.SelectedIndex)
                {
                    BtnMultipleChangesOk.IsEnabled = false;
                    return;
                }
                BtnMultipleChangesOk.IsEnabled = true;
            }
            else
            {
                BtnMultipleChangesOk.IsEnabled = true;
            }
        }

        private void ResetBankAccount_Click(object sender, RoutedEventArgs e)
        {
            // Walks up from the clicked button to the enclosing ComboBoxEdit and clears its
            // selection.
            DevExpress.Xpf.Editors.ComboBoxEdit comboBoxEdit = VisualTreeHelper.FindVisualParent<DevExpress.Xpf.Editors.ComboBoxEdit>(sender as DependencyObject);
            if (comboBoxEdit != null)
            {
                (comboBoxEdit as LookUpEditBase).SelectedItem = null;
            }
        }

        private void DataGridCrlView_RowDoubleClick(object sender, RowDoubleClickEventArgs e)
        {
            if (_ChcImportMe != null && _ChcImportMe.IsMouseOver)
            {
                // Marking the event handled stops a click on the check box from also counting as a
                // row double-click.
                e.Handled = true;
            }
        }

        private void ChcImportMe_IsMouseDirectlyOverChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            CheckEdit checkEdit = sender as CheckEdit;
            if (checkEdit != null)
            {
                _ChcImportMe = checkEdit;
            }
        }

        private void BbiChangeBankAccount_ItemClick(object sender, ItemClickEventArgs e)
        {
            MultipleChangePopup.IsOpen = true;
        }

        private void BtnMultipleChangesAbort_Click(object sender, RoutedEventArgs e)
        {
            MultipleChangePopup.IsOpen = false;
        }

        private void BtnMultipleChangesOk_Click(object sender, RoutedEventArgs e)
        {
            if (this.DataContext == null)
            {
                return;
            }
            // The method is found by name at run time. If the DataContext lacks it, the click does
            // nothing and the popup stays open.
            MethodInfo methodInfo = this.DataContext.GetType().GetMethod("ChangeMultipleBookings");
            if (methodInfo == null)
            {
                return;
            }
            // The keys BankAccount and OffsetBankAccount are what the invoked method receives, and
            // either value may be null.
            Hashtable BankSettings = new Hashtable();
            BankSettings.Add("BankAccount", CmbSelectBankAccount.SelectedItem);
            BankSettings.Add("OffsetBankAccount", CmbSelectOffsetBankAccount.SelectedItem);

            var SelectedRowHandles = DataGridCrl.GetSelectedRowHandles();
            List<object> DataObjects = new List<object>();
            foreach (int i in SelectedRowHandles)
            {
                DataObjects.Add(DataGridCrl.GetRow(i));
            }
            // The arguments are passed in order: first the list of row objects, then the settings
            // table.
            methodInfo.Invoke(this.DataContext, new object[] { DataObjects, BankSettings});
            MultipleChangePopup.IsOpen = false;
        }
    }
}
