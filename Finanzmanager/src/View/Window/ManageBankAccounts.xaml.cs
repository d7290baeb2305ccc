/*
 * Code-behind for a themed window that lists bank accounts in a DevExpress grid. A custom row
 * filter hides accounts flagged as balance entries. Two handlers move keyboard focus into the name
 * field once it can accept input. Focus is requested through the dispatcher, so it runs after the
 * current event has finished.
 */
using DevExpress.Mvvm.UI;
using DevExpress.Xpf.Core;
using DevExpress.Xpf.DocumentViewer.Reports.Native;
using Finanzmanager.Model;
using System;
using System.Windows;
using System.Windows.Controls;

namespace Finanzmanager.View.Window
{
    /// <summary>
    /// Interaktionslogik für ManageBankAccounts.xaml
    /// </summary>
    public partial class ManageBankAccounts : ThemedWindow
    {
        public ManageBankAccounts()
        {
            InitializeComponent();
            BtnNew.Click += BtnNew_Click;
            TxtName.IsEnabledChanged += TxtName_IsEnabledChanged;
        }

        /// <summary>
        /// The grid calls this for each source row. ListSourceRowIndex indexes the data source, so
        /// it must first be mapped to a grid row handle before the grid can be asked about that
        /// row.
        /// </summary>
        private void DataGridCrl_CustomRowFilter(object sender, DevExpress.Xpf.Grid.RowFilterEventArgs e)
        {
            // Get the traversed row's data object.
            int rowHandle = DataGridCrl.GetRowHandleByListIndex(e.ListSourceRowIndex);

            if (DataGridCrl.IsGroupRowHandle(rowHandle))
                // Do not filter group rows.
                return;
            // Check that the traversed row is loaded and its data object is available.
            else if (DataGridCrl.IsValidRowHandle(rowHandle))
            {
                object row = this.DataGridCrl.GetRow(rowHandle);
                if (row == null) return;
                // Specify whether the row should be filtered out.
                if (row is BankAccount _BankAccount)
                {
                    // Only balance-flagged accounts are hidden. Setting Handled makes the grid
                    // take this Visible value, while rows left unhandled keep the grid's normal
                    // filtering.
                    if (_BankAccount.IsBalance)
                    {
                        e.Visible = false;
                        e.Handled = true;
                    }
                }
            }
        }

        public void TxtName_IsEnabledChanged(Object o, DependencyPropertyChangedEventArgs e)
        {
            if (TxtName.IsEnabled)
            {
                // The focus call is queued rather than made inside the IsEnabledChanged
                // notification, so it runs after the enabling change has been processed.
                Dispatcher.BeginInvoke((Action)(() =>
                {
                    TxtName.Focus();

                }), System.Windows.Threading.DispatcherPriority.Normal);
            }
        }
        public void BtnNew_Click(Object o, RoutedEventArgs e)
        {
            // Focus moves only if the field is already enabled. If the new-item action enables it
            // later, TxtName_IsEnabledChanged moves the focus instead.
            if (TxtName.IsEnabled)
            {
                Dispatcher.BeginInvoke((Action)(() =>
                {
                    TxtName.Focus();


                }), System.Windows.Threading.DispatcherPriority.Normal);

            }
        }
    }
}
