/*
 * Code-behind for a DevExpress themed window; it only loads its XAML layout.
 */
using DevExpress.Xpf.Core;

namespace Finanzmanager.View.Window
{
    /// <summary>
    /// Interaction logic for EditSplitBookingEntries.xaml
    /// </summary>
    public partial class EditSplitBookingEntries : ThemedWindow
    {
        public EditSplitBookingEntries()
        {
            // Builds the controls declared in XAML.
            InitializeComponent();
        }
    }
}
