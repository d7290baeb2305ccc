/*
 * Shows a filter popup only while the pointer is over the chart it belongs to: entering the
 * category pie or the bank account line makes its popup visible, and leaving it hides the popup
 * again.
 */
using System.Windows.Input;
using Finanzmanager.ViewModel;

namespace Finanzmanager.View.Usercontrol.Workspace
{
    /// <summary>
    /// Interaktionslogik für Dashboard.xaml
    /// </summary>
    public partial class Dashboard
    {
        public Dashboard()
        {
            InitializeComponent();
        }

        private void CategoryPie_MouseEnter(object sender, MouseEventArgs e)
        {
            CategoriesFilterPopup.IsVisible = true;
        }

        private void CategoryPie_MouseLeave(object sender, MouseEventArgs e)
        {
            CategoriesFilterPopup.IsVisible = false;
        }

        private void BankAccountLine_MouseEnter(object sender, MouseEventArgs e)
        {
            BankAccountFilterPopup.IsVisible = true;
        }

        private void BankAccountLine_MouseLeave(object sender, MouseEventArgs e)
        {
            BankAccountFilterPopup.IsVisible = false;
        }
    }
}
