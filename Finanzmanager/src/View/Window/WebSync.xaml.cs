/*
 * Bookings window that regroups its grid after a fetch. Clicking the button or pressing Return in
 * the password box arms GetBookingsExecuted. The next VisibleRowCount change that finds rows
 * groups them by user and, when synchronized bookings are shown, by month. IsInGrouping blocks the
 * nested change notifications that the grouping calls raise themselves.
 */
namespace Finanzmanager.View.Window
{
    using System.ComponentModel;
    using System.Windows;
    using System.Windows.Controls;
    using DevExpress.Data;
    using DevExpress.Xpf.Core;
    using DevExpress.Xpf.Editors;
    using DevExpress.Xpf.Grid;
    using DevExpress.XtraGrid;
    using System.Windows.Input;
    using Finanzmanager.Model;

    public partial class WebSync : ThemedWindow
    {
        #region # properties
        private bool IsInGrouping { get; set; }
        /// <summary>
        /// Stays armed while the grid is empty, so a later row-count change still triggers the
        /// regroup.
        /// </summary>
        private bool GetBookingsExecuted { get; set; }
        #endregion

        #region # construction and destruction
        public WebSync()
        {
            InitializeComponent();
            this.Loaded += WebSync_Loaded;
            DataGridCrl.PropertyChanged += DataGridCrl_PropertyChanged;
        }
        #endregion
        #region # events
        private void DataGridCrlView_RowDoubleClick(object sender, RowDoubleClickEventArgs e)
        {
            // ChcImportMe is the last checkbox whose mouse-over state changed. A double click over
            // it is swallowed so it only toggles the checkbox.
            if (ChcImportMe != null && ChcImportMe.IsMouseOver)
            {
                e.Handled = true;
            }
        }

        private CheckEdit ChcImportMe;
        private void ChcImportMe_IsMouseDirectlyOverChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            var cache = sender as CheckEdit;
            if(cache != null)
            {
                // Null until the first event; afterwards it always refers to the most recently
                // hovered checkbox.
                ChcImportMe = cache;
            }
        }
        #endregion

        #region # functions
        public void WebSync_Loaded(object sender, RoutedEventArgs e)
        {
            // If the user name is already filled in, focus goes straight to the password.
            if (!string.IsNullOrEmpty(TxtUser.Text)) { TxtPw.Focus(); }
            else { TxtUser.Focus(); }
        }

        #endregion

        #region # Methods
        private void TxtPw_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            // Return arms the regroup exactly as the button click does.
            if (e.Key == Key.Return) GetBookingsExecuted = true;
        }
        #endregion
        #region Grouping
        public void DataGridCrl_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == "VisibleRowCount"
                && !IsInGrouping && GetBookingsExecuted
                )
            {
                // Groups start expanded only when synchronized bookings are hidden.
                DataGridCrl.AutoExpandAllGroups = ChcSynchronizedBookings.IsChecked == false;
                IsInGrouping = true;
                DataGridCrl.ClearGrouping();
                // With no rows, grouping stays cleared and the flag stays armed for the next count
                // change.
                if(DataGridCrl.VisibleRowCount <= 0)
                {
                    IsInGrouping = false;
                    return;
                }

                GetBookingsExecuted = false;

                // Rows are grouped by user name ascending; with synchronized bookings, Date adds
                // month groups, newest first.
                DataGridCrl.GroupBy(DataGridCrl.Columns["User.Name"], ColumnSortOrder.Ascending, false);
                if (ChcSynchronizedBookings.IsChecked == true)
                {
                    DataGridCrl.GroupBy("Date", false);
                    DataGridCrl.Columns["Date"].GroupInterval = ColumnGroupInterval.DateMonth;
                    DataGridCrl.Columns["Date"].SortOrder = ColumnSortOrder.Descending;
                }

                IsInGrouping = false;
            }
        }

        private void BtnGetBookings_Click(object sender, RoutedEventArgs e)
        {
            GetBookingsExecuted = true;
        }

        #endregion
    }
}
