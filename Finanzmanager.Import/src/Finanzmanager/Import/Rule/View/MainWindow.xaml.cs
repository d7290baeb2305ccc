using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;

namespace Finanzmanager.Import.Rule.View
{
    /// <summary>
    /// Regeln für den Import: Fenster über dem ViewModel Finanzmanager.Import.Rule.ViewModel.MainWindow
    /// </summary>
    public partial class MainWindow : Window
    {
        public MainWindow ()
        {
            this.InitializeComponent ();
        }

        /// <summary>
        /// Hands the closing to the view model, which asks to save unsaved rules and may cancel.
        /// </summary>
        private void Window_Closing (object sender, CancelEventArgs e)
        {
            var lViewModel = this.DataContext as ViewModel.MainWindow;
            if (lViewModel != null && lViewModel.Commands.ContainsKey ("WindowClosing"))
                lViewModel.Commands["WindowClosing"].Action.Execute (e);
        }

        /// <summary>
        /// Sets the data field of the combo box in Tag back to "not set".
        /// </summary>
        private void BtnClear_Click (object sender, RoutedEventArgs e)
        {
            ((ComboBox)((Button)sender).Tag).SelectedItem = null;
        }
    }
}
