/*
 * Code-behind for a regular-bookings window that groups its grid by the booking-kind column, in
 * ascending order, once the window has loaded.
 */
using DevExpress.Mvvm.UI;
using DevExpress.Xpf.Core;
using DevExpress.Xpf.DocumentViewer.Reports.Native;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace Finanzmanager.View.Window
{
    /// <summary>
    /// Interaktionslogik für ManageRegularBookings.xaml
    /// </summary>
    public partial class ManageRegularBookings : ThemedWindow
    {
        public ManageRegularBookings()
        {
            InitializeComponent();
            this.Loaded += ManageCurrent_Loaded;
        }

        public void ManageCurrent_Loaded(object sender, RoutedEventArgs e)
        {
            // Columns is indexed by field name, so a grid column bound to
            // RegularBooking.KindTranslated must be defined in the XAML.
            DataGridCrl.GroupBy(DataGridCrl.Columns["RegularBooking.KindTranslated"], DevExpress.Data.ColumnSortOrder.Ascending);
        }
    }
}
