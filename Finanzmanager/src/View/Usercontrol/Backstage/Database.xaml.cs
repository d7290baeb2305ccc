/*
 * Shows one of four workspace panels on a backstage page, chosen by toggle buttons whose Name
 * selects the panel. The constructor and the buttons' click handler both call SwitchActiveWrkSpc.
 * It hides the panel and unchecks the button held in two fields, then shows the panel that matches
 * the clicked button and stores both. The information panel is active from construction on.
 */
using System;
using System.Security.Cryptography;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;

using System.Windows;
using Microsoft.Practices.Unity;

namespace Finanzmanager.View.Usercontrol.Backstage
{
    /// <summary>
    /// Interaktionslogik für Database.xaml
    /// </summary>
    public partial class Database : UserControl
    {
        /// <summary>
        /// Button and panel from the last successful switch; both stay null until the constructor's
        /// first switch.
        /// </summary>
        private ToggleButton _lastActiveTglBtn = null;
        private ContentControl _lastActiveWrkSpc = null;
        public Database()
        {
            InitializeComponent();
            // The button is checked only if the switch succeeded, so the checked button and the
            // visible panel start in step.
            if (SwitchActiveWrkSpc(TglBtnDatabaseInformation))
                TglBtnDatabaseInformation.IsChecked = true;
        }

        private void TglBtnSwitchWrksSpc_Clicked(object sender, RoutedEventArgs e)
        {
            // A false result, from re-clicking the active button or from an unknown name, marks
            // the click handled.
            if (!SwitchActiveWrkSpc((ToggleButton)sender))
                e.Handled = true;
        }

        private bool SwitchActiveWrkSpc(ToggleButton ClickedButton)
        {
            if (_lastActiveTglBtn != null)
            {
                if (_lastActiveTglBtn.Equals(ClickedButton)) //Backstage btn toggle for workspace already activated
                {
                    // Clicking a checked ToggleButton unchecks it before Click is raised, so
                    // checking it again keeps the active workspace's button highlighted.
                    ClickedButton.IsChecked = true;
                    return false;
                }
            }

            //Hide old and deselect old btn
            if (_lastActiveWrkSpc != null)
                _lastActiveWrkSpc.Visibility = Visibility.Hidden;
            if (_lastActiveTglBtn != null)
                _lastActiveTglBtn.IsChecked = false;


            //Activate ClickButton (with workspace and highlighting)
            switch ((ClickedButton.Name))
            {
                case "TglBtnDatabaseInformation":
                    DatabaseInformationControl.Visibility = Visibility.Visible;
                    _lastActiveWrkSpc = DatabaseInformationControl;
                    break;

                case "TglBtnDatabaseNewOpen":
                    DatabaseOpenCreateControl.Visibility = Visibility.Visible;
                    _lastActiveWrkSpc = DatabaseOpenCreateControl;
                    break;

                case "TglBtnDatabaseBackup":
                    DatabaseBackupControl.Visibility = Visibility.Visible;
                    _lastActiveWrkSpc = DatabaseBackupControl;
                    break;

                case "TglBtnDatabaseRestore":
                    DatabaseRestoreControl.Visibility = Visibility.Visible;
                    _lastActiveWrkSpc = DatabaseRestoreControl;
                    break;

                default:
                    return false;//nothing to do here... (with wrong name defined buttons)
            }
            _lastActiveTglBtn = ClickedButton;
            return true;
        }
    }
}
