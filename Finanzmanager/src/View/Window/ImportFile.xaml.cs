#pragma warning disable 1591
#pragma warning disable 1587
#pragma warning disable 1573

using DevExpress.Xpf.Bars;
using DevExpress.Xpf.Core;
using DevExpress.Xpf.Editors;
using DevExpress.Xpf.Grid;
using DevExpress.Xpf.Grid.LookUp;


using Finanzmanager.ViewModel;

using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;







namespace Finanzmanager.View.Window
{
    /// <summary>
    /// Interaktionslogik für ImportFile.xaml
    /// </summary>
    public partial class ImportFile : ThemedWindow
    {
        /// <summary>
        /// Set only while the mouse is directly over an import checkbox, and never cleared; holds
        /// the last checkbox hovered.
        /// </summary>
        private CheckEdit _ChcImportMe;

        public ImportFile()
        {
            InitializeComponent();
            // Hides entries with ID 0 or below from the bank account choice, so a multiple change
            // can only pick an account with a positive ID.
            CmbSelectBankAccount.FilterCriteria = DevExpress.Data.Filtering.CriteriaOperator.Parse("[ID] > 0");
            DataGridCrl.ItemsSourceChanged += DataGridCrl_ItemsSourceChanged;
        }

        #region Properties

        /// <summary>
        /// Gets the ViewModel which is assigned to the DataContext of the current view
        /// </summary>
        private ViewModelBase DataContextViewModel => DataContext != null ? (DataContext as ViewModelBase) : null;

        #endregion
        #region private funktions & EventHandler

        private void ChcImportMe_IsMouseDirectlyOverChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Cell templates are recycled, so the sender is only used when it really is a
            // CheckEdit.
            if (!(sender is CheckEdit _CheckEdit))
            {
                return;
            }

            _ChcImportMe = _CheckEdit;
        }

        /// <summary>
        /// Function to handle the behavior which is shown while a user double clicks a row in the gridview
        /// Prevents the row from entering each cells edit mode if the user just wanted to flag a checkbox
        /// </summary>
        /// <param name="sender">TableView which has been Double clicked</param>
        /// <param name="e">TableViewItemEventArgs which contain the DataControlBase and a Handled field to signal the gridconntrol if the Row has been handled correctly</param>
        private void DataGridCrlView_RowDoubleClick(object sender, RowDoubleClickEventArgs e)
        {
            // A double click that lands on the import checkbox only toggles it; marking it handled
            // keeps the row out of edit mode.
            if (_ChcImportMe != null && _ChcImportMe.IsMouseOver)
            {
                e.Handled = true;
            }
        }

        public void DataGridCrl_ItemsSourceChanged(object sender, ItemsSourceChangedEventArgs e)
        {
            // Stays false for a null source, an empty one, or items without an IsAlreadyImported
            // property.
            bool _AlreadyImportedPresent = false;
            //Check if a AlreadyImported is present which then needs to be grouped as well
            if (e.NewItemsSource != null && e.NewItemsSource is IEnumerable)
            {
                // The cast throws if the source is a non-generic IEnumerable that is not also
                // IEnumerable<object>; items are checked by reflection, so any row type works.
                _AlreadyImportedPresent = ((IEnumerable<object>)e.NewItemsSource).AsParallel().Any(lItem =>
                {
                    PropertyInfo alreadyImportedProperty = lItem.GetType().GetProperty("IsAlreadyImported");
                    if (alreadyImportedProperty == null)
                    {
                        return false;
                    }
                    return Convert.ToBoolean(alreadyImportedProperty.GetValue(lItem));
                });
            }


            // Grouping by user always happens first, so the imported/not-imported groups, when
            // present, sit inside each user group.
            DataGridCrl.GroupBy(DataGridCrl.Columns["User.Name"], DevExpress.Data.ColumnSortOrder.Ascending, false);

            if (_AlreadyImportedPresent)
            {
                DataGridCrl.GroupBy(DataGridCrl.Columns["IsAlreadyImported"], DevExpress.Data.ColumnSortOrder.Ascending, false);
            }
        }

        private void DataGridCrl_CustomGroupDisplayText(object sender, CustomGroupDisplayTextEventArgs e)
        {
            if (e.Column.FieldName == "IsAlreadyImported")
            {
                // Turns the raw true/false group value into the localized "already imported" or
                // "not imported" text.
                e.DisplayText = DataContextViewModel.lng.GetValue("ImportFile", Convert.ToBoolean(e.Value) ? "AlreadyImported" : "NotAlreadyImported", "");
            }
        }

        private void BbiChangeCategory_ItemClick(object sender, ItemClickEventArgs e)
        {
            CmbSelectBankAccount.Visibility = Visibility.Collapsed;
            CmbSelectCategory.Visibility = Visibility.Visible;
            MultipleChangePopup.IsOpen = true;
        }

        private void BbiChangeBankAccount_ItemClick(object sender, ItemClickEventArgs e)
        {
            CmbSelectBankAccount.Visibility = Visibility.Visible;
            CmbSelectCategory.Visibility = Visibility.Collapsed;
            MultipleChangePopup.IsOpen = true;
        }

        private void BtnMultipleChangesAbort_Click(object sender, RoutedEventArgs e)
        {
            MultipleChangePopup.IsOpen = false;
        }

        private void BtnMultipleChangesOk_Click(object sender, RoutedEventArgs e)
        {
            if (DataContext == null)
            {
                return;
            }

            System.Reflection.MethodInfo methodClearPermissions = DataContext.GetType().GetMethod("ChangeMultipleBookings");
            if (methodClearPermissions == null)
            {
                return;
            }

            object newChangeItem = null;
            // Only one combo is visible at a time, set by the context menu item that opened the
            // popup, so this decides whether a category or an account is applied.
            if (CmbSelectCategory.Visibility == Visibility.Visible)
            {
                newChangeItem = CmbSelectCategory.SelectedItem;
            }
            if (CmbSelectBankAccount.Visibility == Visibility.Visible)
            {
                newChangeItem = CmbSelectBankAccount.SelectedItem;
            }

            //Loop through all selected rows and collect them into a list
            List<object> sel = new List<object>();
            // Group rows have negative handles; GetRow returns their data too, so a selected group
            // row adds its entry as well.
            foreach (int i in DataGridCrl.GetSelectedRowHandles())
            {
                sel.Add(DataGridCrl.GetRow(i));
            }

            // The view model is bound late by name; the signature must accept (List<object>,
            // object) or Invoke throws. A null second argument means nothing was chosen in the
            // combo.
            methodClearPermissions.Invoke(DataContext, new object[] { sel, newChangeItem });

            MultipleChangePopup.IsOpen = false;
        }

        #endregion
    }
}
#pragma warning restore 1573
#pragma warning restore 1587
#pragma warning restore 1591
