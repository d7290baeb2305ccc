/*
 * Code-behind for the window that edits a regular booking. The constructor wires keyboard, focus
 * and load handlers and limits both bank account combo boxes to IDs above zero. Enter runs the
 * save button's command unless the shared flag _PreventEnterAction is set. CmbTags sets that flag
 * while it holds keyboard focus. When the purpose box's bound Tag turns out numeric and not
 * positive, TxtPurposeTag_TargetUpdated narrows both filters further to active accounts.
 */
using DevExpress.Xpf.Core;
using DevExpress.Xpf.Editors;
using DevExpress.Xpf.Editors.DateNavigator;
using Finanzmanager.Utilities;
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;

namespace Finanzmanager.View.Window
{
    // Interaction logic for EditRegularBooking.xaml
    public partial class EditRegularBooking : ThemedWindow
    {
        /// <summary>
        /// True only while CmbTags holds keyboard focus; EditBooking_KeyUp returns early then, so
        /// pressing Enter in the tag box never saves.
        /// </summary>
        private bool _PreventEnterAction = false;

        public EditRegularBooking()
        {
            InitializeComponent();

            this.KeyUp += new KeyEventHandler(EditBooking_KeyUp);
            this.Loaded += new RoutedEventHandler(EditBooking_Loaded);
            this.TxtPurpose.GotFocus += new RoutedEventHandler(TxtPurpose_GotFocus);
            this.CmbTags.PreviewKeyDown += new KeyEventHandler(CmbTags_PreviewKeyDown);
            this.CmbTags.GotKeyboardFocus += new KeyboardFocusChangedEventHandler(CmbTags_GotKeyboardFocus);
            this.CmbTags.LostKeyboardFocus += new KeyboardFocusChangedEventHandler(CmbTags_LostKeyboardFocus);

            // Runs after InitializeComponent because the combo boxes are created there.
            SetBankAccountFilterCriteria();
        }

        #region Events

        public void EditBooking_KeyUp(object sender, KeyEventArgs e)
        {
            
            if (_PreventEnterAction) return;

            // Enter inside the note box or on the add-date button keeps its normal meaning; saving
            // also requires the save command to allow execution.
            if (e.Key == Key.Return && this.txtNotiz.IsKeyboardFocusWithin == false && this.BtnAddIndividualDate.IsFocused == false && this.BtnSave.Command.CanExecute(null))
            {
                this.BtnSave.Command.Execute(this.BtnSave.CommandParameter);

                // Marking the event handled stops the KeyUp from routing further once the save has
                // run.
                e.Handled = true;
            }
        }

        // Adjust Windowsheight to banks availability
        public void EditBooking_Loaded(object sender, RoutedEventArgs e)
        {
            // Combined with TxtPurpose_GotFocus this leaves the purpose text selected. The
            // following height change adds 20 when the disabled-account notice is visible and
            // otherwise subtracts 20, so a 500 high window becomes 520 or 480.
            this.TxtPurpose.Focus();

            //Adjust height of window when available banks are to low
            this.Height = this.Height + (TxtDisabledBankAccountNotice.Visibility == Visibility.Visible ? 20 : -20);
        }

        private void BtnAddIndividualDate_Click(object sender, RoutedEventArgs e) {
            if (!this.PopupAddIndividualDate.IsOpen)

                this.PopupAddIndividualDate.IsOpen = true;
        }

        public void TxtPurpose_GotFocus(object sender, RoutedEventArgs e)
        {
            // SelectAll is queued on the dispatcher so it runs after the focus change has been
            // fully processed rather than inside it.
            Dispatcher.BeginInvoke(new Action(() =>
            {
                // Works for both a WPF TextBox and a DevExpress TextEdit; any other sender is left
                // untouched.
                if (sender is TextBox)
                    ((TextBox)sender).SelectAll();
                else if (sender is TextEdit)
                    ((TextEdit)sender).SelectAll();
            }));
        }

        #endregion

        #region Methods

        private void SetBankAccountFilterCriteria()
        {
            this.CmbBankAccounts.FilterCriteria = DevExpress.Data.Filtering.CriteriaOperator.Parse("[ID]>0");

            this.CmbOffsetBankAccount.FilterCriteria = DevExpress.Data.Filtering.CriteriaOperator.Parse("[ID]>0");
        }

        /// <summary>
        /// Example: a Tag of 0 or -1 switches both boxes to active accounts only, while a Tag of 5
        /// or a non-numeric Tag keeps the plain ID filter.
        /// </summary>
        private void TxtPurposeTag_TargetUpdated(object sender, DataTransferEventArgs e)
        {
            if (this.TxtPurpose.Tag != null && 
                Common.IsNumeric(this.TxtPurpose.Tag) && 
                Convert.ToInt32(this.TxtPurpose.Tag) <= 0)
            {
                CmbBankAccounts.FilterCriteria = DevExpress.Data.Filtering.CriteriaOperator.Parse("[ID] > 0 And [IsActive] = true");
                CmbOffsetBankAccount.FilterCriteria = DevExpress.Data.Filtering.CriteriaOperator.Parse("[ID] > 0 And [IsActive] = true");
            }
        }

        #endregion

        #region ButtonEvents

        private void ResetBankAccount_Click(object sender, RoutedEventArgs e)
        {
            this.CmbBankAccounts.SelectedItem = null;
        }

        private void ResetOffsetBankAccount_Click(object sender, RoutedEventArgs e)
        {
            this.CmbOffsetBankAccount.SelectedItem = null;
        }

        #endregion Buttons

        #region ComboBoxEvent

        public void CmbTags_GotKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e) {
            _PreventEnterAction = true;
        }
        public void CmbTags_LostKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e) {
            _PreventEnterAction = false;
        }

        private void CmbTags_MouseDoubleClick(object sender, MouseButtonEventArgs e) {
            // Double-clicking opens the tag drop-down only when it is closed, so a second
            // double-click does not close it.
            if (!this.CmbTags.IsPopupOpen)

                this.CmbTags.IsPopupOpen = true;
        }

        public void CmbTags_PreviewKeyDown(object sender, KeyEventArgs e) {

            // Escape is swallowed only when the tag box has no items; otherwise it passes to the
            // control.
            if (e.Key == Key.Escape && this.CmbTags.Items.Count <= 0)
                e.Handled = true;
        }

        #endregion

    }
}
