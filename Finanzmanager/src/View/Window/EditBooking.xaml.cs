/*
 * Code-behind for the booking edit window. It wires keyboard, focus and popup handling for a
 * purpose autocomplete lookup, a template popup, two bank-account combos and a tag combo. Enter on
 * the window runs the save button's command unless _PreventEnterAction is set. That flag is set
 * while the tag combo holds focus and for one timer interval after an autocomplete selection is
 * accepted. When the purpose popup opens, the code captures its inner grid and popup so that empty
 * results can be hidden. When the popup closes, the chosen Booking is reported through bubbling
 * routed events, and licence state read from the view model gates reopening it.
 */
using DevExpress.Data.Filtering;
using DevExpress.Xpf.Core;
using DevExpress.Xpf.Editors;
using DevExpress.Xpf.Editors.Native;
using DevExpress.Xpf.Editors.Popups;
using DevExpress.Xpf.Grid;
using Finanzmanager.Model;
using System;
using System.ComponentModel;
using System.Linq;
using System.Reflection;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Threading;

namespace Finanzmanager.View.Window
{
    public partial class EditBooking : ThemedWindow, INotifyPropertyChanged
    {
        # region Events

        /// <summary>
        /// Raised when the purpose popup closes on a Booking whose Guid differs from the one last
        /// reported; outside code subscribes through the AutoCompleteSelectedIndexChanged wrapper
        /// below.
        /// </summary>
        public static readonly RoutedEvent AutoCompleteSelectedIndexChangedEvent = EventManager.RegisterRoutedEvent("AutoCompleteSelectedIndexChanged", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(View.Window.EditBooking));
        /// <summary>
        /// Raised from the purpose lookup's ProcessNewValue handler, and only for text that is not
        /// blank.
        /// </summary>
        public static readonly RoutedEvent AutoCompleteProcessNewValueEvent = EventManager.RegisterRoutedEvent("AutoCompleteProcessNewValue", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(View.Window.EditBooking));

        #endregion

        # region Defining elements

        /// <summary>
        /// While true, Enter does not save. It is set while the tag combo has focus and right after
        /// an autocomplete accept, so the Enter that confirms a choice does not also save the
        /// booking.
        /// </summary>
        private bool _PreventEnterAction = false;

        /// <summary>
        /// Set when the purpose popup is closed with Esc and blocks automatic reopening while
        /// typing; only a double click on the lookup clears it again.
        /// </summary>
        private bool _AutoCompleteClosedWithEsc = false;

        # endregion

        # region EventHandling

        /// <summary>
        /// The shown code raises this only for AutoCompleteSelectedGuid.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;
        protected void OnPropertyChanged(string PropertyName)
        {
            PropertyChanged(this, new PropertyChangedEventArgs(PropertyName));
        }

        public event RoutedEventHandler AutoCompleteSelectedIndexChanged
        {
            add { AddHandler(AutoCompleteSelectedIndexChangedEvent, value); }
            remove { RemoveHandler(AutoCompleteSelectedIndexChangedEvent, value); }
        }
        void OnAutoCompleteSelectedIndexChanged(object sender, RoutedEventArgs e)
        {
            RaiseEvent(e);
        }
        public event RoutedEventHandler AutoCompleteProcessNewValue
        {
            add { AddHandler(AutoCompleteProcessNewValueEvent, value); }
            remove { RemoveHandler(AutoCompleteProcessNewValueEvent, value); }
        }

        void OnAutoCompleteProcessNewValue(object sender, RoutedEventArgs e)
        {
            RaiseEvent(e);
        }

        # endregion

        # region General

        /// <summary>
        /// False whenever DataContext is not the edit-booking view model, which turns every
        /// licence-gated autocomplete reopen into a no-op.
        /// </summary>
        bool HasValidLicense
        {
            get
            {
                if (DataContext == null || !(DataContext is Finanzmanager.ViewModel.Window.EditBooking))
                    return false;
                return ((Finanzmanager.ViewModel.Window.EditBooking)DataContext).ProgramSetting.HasValidLicense;
            }
        }

        /// <summary>
        /// Started after an autocomplete accept; its first tick, about 200 ms later, stops it and
        /// lets Enter save again.
        /// </summary>
        private DispatcherTimer AutoCompleteAcceptTimeOut { get; }

        private ViewModel.Window.EditBooking ViewModel => DataContext != null ? DataContext as ViewModel.Window.EditBooking : null;

        /// <summary>
        /// Guid string of the Booking last selected in the autocomplete grid; it stays unchanged
        /// when the grid has no Booking selected.
        /// </summary>
        public string AutoCompleteSelectedGuid { get; set; }

        /// <summary>
        /// Guid last reported through AutoCompleteSelectedIndexChangedEvent, so picking the same
        /// booking twice in a row raises the event only once.
        /// </summary>
        private string _AutoCompleteLastSelectedGuid = string.Empty;

        # endregion

        /// <summary>
        /// Initializes a new instance of the <see cref="EditBooking" /> window.
        /// </summary>
        public EditBooking()
        {
            InitializeComponent();

            // Initialize AutoComplete Timeout
            AutoCompleteAcceptTimeOut = new DispatcherTimer { Interval = new TimeSpan(0, 0, 0, 0, 200) };

            // Set Bankaccount Filtercriteria
            SetBankAccountFilterCriteria();

            // The tick handler must be attached before the first Start call, or
            // _PreventEnterAction would never be cleared.
            AutoCompleteAcceptTimeOut.Tick += AutoCompleteAcceptTimeOut_Tick;

            this.KeyUp += EditBooking_KeyUp;
            Loaded += EditBooking_Loaded;

            CmbTags.PreviewKeyDown += CmbTags_PreviewKeyDown;
            CmbTags.GotKeyboardFocus += CmbTags_GotKeyboardFocus;
            CmbTags.LostKeyboardFocus += CmbTags_LostKeyboardFocus;
        }

        /// <summary>
        /// Enter saves from anywhere except the note field. CanExecute is checked with null while
        /// Execute receives the button's CommandParameter, and the key is marked handled only when
        /// the save actually runs.
        /// </summary>
        public void EditBooking_KeyUp(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return && !txtNotiz.IsKeyboardFocusWithin)
            {
                if (_PreventEnterAction)
                    return;

                if (BtnSave.Command.CanExecute(null))
                {
                    BtnSave.Command.Execute(BtnSave.CommandParameter);
                    e.Handled = true;
                }
            }
        }

        #region Events

        /// <summary>
        /// Does nothing without the edit-booking view model. The focus switch is queued on the
        /// dispatcher so it runs after rendering, when the target controls can take focus.
        /// </summary>
        public void EditBooking_Loaded(object sender, RoutedEventArgs e)
        {
            // Execute after window rendering
            if (ViewModel != null)
            {
                Dispatcher.BeginInvoke(new Action(() =>
                {
                    switch (ViewModel.InitialFocusedElementName)
                    {
                        case Finanzmanager.ViewModel.Window.EditBooking.FocusedElement.Amount:
                            TxtAmount.Focus();
                            TxtAmount.SelectAll();
                            break;

                        case Finanzmanager.ViewModel.Window.EditBooking.FocusedElement.Purpose:
                            LookUpEditPurpose.Focus();
                            LookUpEditPurpose.SelectAll();
                            break;

                        case Finanzmanager.ViewModel.Window.EditBooking.FocusedElement.TitleBox:
                            txtBezeichnung.Focus();
                            txtBezeichnung.SelectAll();
                            break;
                    }
                }));

                if (DataContext != null)
                {
                    // ProgramSetting is found by reflection; if the property is missing, neither
                    // grouping nor column visibility is changed.
                    var ProgramSettingType = DataContext.GetType().GetProperty("ProgramSetting");
                    if (ProgramSettingType != null)
                    {
                        var TmpProgramSetting = (Repositories.ProgramSetting)ProgramSettingType.GetValue(DataContext, null);
                        // With a licence, rows are grouped by KindTranslated; without one, that
                        // column is simply shown.
                        if (TmpProgramSetting.HasValidLicense)
                            DataGridCrl.GroupBy(DataGridCrl.Columns["KindTranslated"], DevExpress.Data.ColumnSortOrder.Ascending, false);
                        else
                            DataGridCrl.Columns["KindTranslated"].Visible = true;
                    }
                }

                // Mirrors every change of the grid's ActualShowSearchPanel into the view model;
                // ViewModel is checked again because DataContext may change later.
                DependencyPropertyDescriptor.FromProperty(DataViewBase.ActualShowSearchPanelProperty, typeof(GridViewBase)).AddValueChanged(DataGridCrlView, delegate
                {
                    if (ViewModel != null)
                        ViewModel.ShowSearchPanel = DataGridCrlView.ActualShowSearchPanel;
                });

                // Hides template rows that refer to a disabled bank account.
                DataGridCrl.FilterCriteria = CriteriaOperator.Parse("Not [RefersToDisabledBankAccount]");
                // The window grows or shrinks by 20 depending on the notice, e.g. 400 becomes 420
                // when it is visible and 380 when it is not.
                if (TxtDisabledBankAccountNotice.Visibility == Visibility.Visible)
                    this.Height = this.Height + 20;
                else
                    this.Height = this.Height - 20;
            }
        }

        #endregion

        #region Autocomplete

        private void AutoCompleteAcceptTimeOut_Tick(object o, EventArgs e)
        {
            AutoCompleteAcceptTimeOut.Stop();
            _PreventEnterAction = false;
        }

        /// <summary>
        /// Marks the event handled only when the text holds something other than whitespace, so
        /// empty input falls through to the lookup's own processing.
        /// </summary>
        private void LookUpEditPurpose_ProcessNewValue(DependencyObject sender, ProcessNewValueEventArgs e)
        {
            if (!string.IsNullOrEmpty(e.DisplayText) && !string.IsNullOrWhiteSpace(e.DisplayText))
            {
                RaiseEvent(new RoutedEventArgs(AutoCompleteProcessNewValueEvent));
                e.Handled = true;
            }
        }

        /// <summary>
        /// Esc switches off ImmediatePopup, sets the Esc flag and cancels the popup. For other
        /// keys, a reopen is considered only when the display text differs from the edit value,
        /// meaning the user changed it, and a licence exists. Ctrl+V qualifies even when the popup
        /// is open; other keys qualify only when it is closed.
        /// </summary>
        private void LookUpEditPurpose_KeyUp(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Escape)
            {
                LookUpEditPurpose.ImmediatePopup = false;
                _AutoCompleteClosedWithEsc = true;
                RepressAutoCompletePopup();
            }
            else
            {
                bool reActiveAutoComplete = false;
                if (LookUpEditPurpose.EditValue != null && LookUpEditPurpose.DisplayText != LookUpEditPurpose.EditValue.ToString())
                {
                    if ((Keyboard.IsKeyDown(Key.LeftCtrl) || Keyboard.IsKeyDown(Key.RightCtrl)) && e.Key == Key.V)
                    {
                        if (HasValidLicense)
                            reActiveAutoComplete = true;
                    }
                    else if (!LookUpEditPurpose.IsPopupOpen && HasValidLicense)
                        reActiveAutoComplete = true;
                }

                // Bearbeitung des Vorschlagspopups, falls geöffnet
                if (e.Key == Key.Up || e.Key == Key.Down)
                {
                    // Arrow keys reopen regardless of an earlier Esc.
                    if (reActiveAutoComplete)
                        ReactivateAutoCompletePopup();
                }
                else
                {
                    // Bearbeitung des Vorschlagspopups, falls nicht geöffnet
                    if (!_AutoCompleteClosedWithEsc & reActiveAutoComplete)
                    {
                        // Other keys reopen only if Esc was not used and ImmediatePopup is still
                        // on.
                        if (LookUpEditPurpose.ImmediatePopup.Value)
                            ReactivateAutoCompletePopup();
                    }
                }
            }
        }

        /// <summary>
        /// Double click is the only way back after Esc: it clears the flag and reopens, provided a
        /// licence exists.
        /// </summary>
        private void LookUpEditPurpose_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            if (HasValidLicense)
            {
                _AutoCompleteClosedWithEsc = false;
                ReactivateAutoCompletePopup();
            }
        }

        /// <summary>
        /// Attached to the popup's inner grid while the popup is open. When VisibleRowCount drops
        /// to zero, the popup border becomes transparent and ignores hits, so an empty result list
        /// neither shows nor catches clicks; it is restored once rows reappear.
        /// </summary>
        private void AutoComplete_DataGrid_PropertyChanged(object o, PropertyChangedEventArgs e)
        {
            if (e == null)
                return;

            if (string.IsNullOrEmpty(e.PropertyName))
                return;

            switch (e.PropertyName)
            {
                case "VisibleRowCount":

                    if (((GridControl)o).VisibleRowCount <= 0)
                    {
                        if (_LookupEditPurpose_Popup != null && _LookupEditPurpose_Popup.Child != null &&  _LookupEditPurpose_Popup.Child is PopupBorderControl)
                        {
                            ((PopupBorderControl)_LookupEditPurpose_Popup.Child).Opacity = 0;
                            ((PopupBorderControl)_LookupEditPurpose_Popup.Child).IsHitTestVisible = false;
                        }

                    }
                    else
                    {
                        if (_LookupEditPurpose_Popup != null && _LookupEditPurpose_Popup.Child != null && _LookupEditPurpose_Popup.Child is PopupBorderControl)
                        {
                            ((PopupBorderControl)_LookupEditPurpose_Popup.Child).Opacity = 1;
                            ((PopupBorderControl)_LookupEditPurpose_Popup.Child).IsHitTestVisible = true;
                        }
                    }

                    break;
            }
        }

        /// <summary>
        /// Reads the inner grid's selected item. A null or non-Booking selection leaves
        /// AutoCompleteSelectedGuid as it was, and change notification fires only when the Guid
        /// string actually differs.
        /// </summary>
        private void LookUpEditPurpose_Validate_SelectedItem()
        {
            // Check if selected value is valid
            var tmpVisualClient = LookUpEditHelper.GetVisualClient(LookUpEditPurpose);
            if (tmpVisualClient != null)
            {
                var tmpGrid = tmpVisualClient.InnerEditor as GridControl;
                if (tmpGrid != null)
                {
                    object obj = tmpGrid.SelectedItem;
                    if (obj == null || !(obj is Booking))
                        return;
                    string _LastSelectedGuid = ((Booking)obj).Guid.ToString();
                    if (string.IsNullOrEmpty(AutoCompleteSelectedGuid) || !string.Equals(_LastSelectedGuid, AutoCompleteSelectedGuid))
                    {
                        AutoCompleteSelectedGuid = _LastSelectedGuid;
                        OnPropertyChanged(nameof(AutoCompleteSelectedGuid));
                    }
                }
            }
        }

        /// <summary>
        /// Popup of the purpose lookup, set on open and cleared on close, so the row-count handler
        /// only touches the popup while it is shown.
        /// </summary>
        private EditorPopupBase _LookupEditPurpose_Popup = null;

        /// <summary>
        /// Each open subscribes the row-count handler to the inner grid and fetches the lookup's
        /// non-public Popup property by reflection; if any step yields null, the captured popup is
        /// left unchanged.
        /// </summary>
        private void LookUpEditPurpose_PopupOpened(object sender, RoutedEventArgs e)
        {
            var tmpVisualClient = LookUpEditHelper.GetVisualClient(LookUpEditPurpose);
            if (tmpVisualClient != null)
            {
                var tmpGrid = tmpVisualClient.InnerEditor as GridControl;
                if (tmpGrid != null)
                {
                    tmpGrid.PropertyChanged += AutoComplete_DataGrid_PropertyChanged;

                    PropertyInfo PopupProperty = LookUpEditPurpose.GetType().GetProperty("Popup", BindingFlags.NonPublic | BindingFlags.Instance);
                    if (PopupProperty != null)
                    {
                        object retrivedPopupProperty = PopupProperty.GetValue(LookUpEditPurpose, null);
                        if (retrivedPopupProperty != null)
                        {
                            var tmpPopup = retrivedPopupProperty as EditorPopupBase;
                            if (tmpPopup != null)
                                _LookupEditPurpose_Popup = tmpPopup;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// A Cancel close, such as Esc, stops right after clearing the popup, without validating or
        /// reporting. For other close modes the selection is validated first, and the handler is
        /// then detached from the grid.
        /// </summary>
        private void LookUpEditPurpose_PopupClosed(object sender, ClosePopupEventArgs e)
        {
            _LookupEditPurpose_Popup = null;

            if (e.CloseMode == PopupCloseMode.Cancel)
                return;

            LookUpEditPurpose_Validate_SelectedItem();

            // unbind property change event
            var tmpVisualClient = LookUpEditHelper.GetVisualClient(LookUpEditPurpose);
            if (tmpVisualClient != null)
            {
                var tmpGrid = tmpVisualClient.InnerEditor as GridControl;
                if (tmpGrid != null)
                    tmpGrid.PropertyChanged -= AutoComplete_DataGrid_PropertyChanged;
            }

            // A new Guid blocks Enter, is remembered, is reported, and starts the timer that
            // releases Enter. Example: last reported "", booking A picked, event raised; picking A
            // again raises nothing.
            if (!string.IsNullOrEmpty(AutoCompleteSelectedGuid) && !string.Equals(AutoCompleteSelectedGuid, _AutoCompleteLastSelectedGuid))
            {
                _PreventEnterAction = true;
                _AutoCompleteLastSelectedGuid = AutoCompleteSelectedGuid;
                RaiseEvent(new RoutedEventArgs(AutoCompleteSelectedIndexChangedEvent));
                AutoCompleteAcceptTimeOut.Start();
            }
        }

        /// <summary>
        /// Switches ImmediatePopup on only with a licence and never switches it off here; the popup
        /// opens only if it is currently closed.
        /// </summary>
        private void ReactivateAutoCompletePopup()
        {
            if (!LookUpEditPurpose.ImmediatePopup.Value)
                LookUpEditPurpose.ImmediatePopup = HasValidLicense;

            if (!LookUpEditPurpose.IsPopupOpen)
                LookUpEditPurpose.ShowPopup();
        }

        private void RepressAutoCompletePopup()
        {
            LookUpEditPurpose.CancelPopup();
        }

        #endregion

        #region Templates

        /// <summary>
        /// Handled so the grid does nothing further with the double click; the template popup then
        /// closes and focus moves to the amount.
        /// </summary>
        private void DataGridCrlView_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            e.Handled = true;
            SelectedTemplate_Changed();
        }

        private void TextBlock_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            PopupTemplates.IsOpen = true;
        }
        /// <summary>
        /// Closes the templates popup and selects the amount text, so a value can be typed over it
        /// straight away.
        /// </summary>
        private void SelectedTemplate_Changed()
        {
            PopupTemplates.IsOpen = false;
            TxtAmount.Focus();
            TxtAmount.SelectAll();
        }

        private void BtnCloseTemplates_Click(object sender, RoutedEventArgs e)
        {
            PopupTemplates.IsOpen = false;
        }

        #endregion

        #region CmbBankAccounts

        /// <summary>
        /// Hides accounts whose ID is zero or less in both combos; it is set from the constructor,
        /// before the window loads.
        /// </summary>
        void SetBankAccountFilterCriteria()
        {
            CmbBankAccounts.FilterCriteria = CriteriaOperator.Parse("[ID]>0");
            CmbOffsetBankAccount.FilterCriteria = CriteriaOperator.Parse("[ID]>0");
        }

        /// <summary>
        /// Clearing SelectedItem leaves the booking without a bank account.
        /// </summary>
        private void ResetBankAccount_Click(object sender, RoutedEventArgs e)
        {
            CmbBankAccounts.SelectedItem = null;
        }

        private void ResetOffsetBankAccount_Click(object sender, RoutedEventArgs e)
        {
            CmbOffsetBankAccount.SelectedItem = null;
        }
        #endregion

        # region Tags

        /// <summary>
        /// Enter inside the tag combo must not save, so the flag is held for as long as the combo
        /// has focus.
        /// </summary>
        public void CmbTags_GotKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
            _PreventEnterAction = true;
        }

        public void CmbTags_LostKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
            _PreventEnterAction = false;
        }

        public void CmbTags_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            // Prevent popup closing if "Esc" is pressed while open and list empty
            if (e.Key == Key.Escape && CmbTags.Items.Count <= 0)
                e.Handled = true;
        }

        private void CmbTags_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            // Open popup when double click is executed
            if (!CmbTags.IsPopupOpen)
                CmbTags.IsPopupOpen = true;
        }

        #endregion
    }
}
