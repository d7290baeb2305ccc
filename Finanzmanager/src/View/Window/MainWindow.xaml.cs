/*
 * Code-behind for the main themed window. It keeps the window size in the view model and shows or
 * hides the extended search panel. The panel toggles on Ctrl+F and on a button, and it closes
 * after a 400 ms delay once the view model's isInExtendedSearch flag turns false, or when the
 * workspace changes. When the workspace content is the bookings view model, it enables the booking
 * ribbon group and rebinds its buttons to that view model's Commands dictionary by Tag. Print and
 * export clicks are forwarded by reflection to the bookings control. Other handlers switch users,
 * open the database folder and copy balances to the clipboard.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using DevExpress.Xpf.Bars;
using DevExpress.Xpf.Core;
using DevExpress.Xpf.Editors;
using DevExpress.Xpf.Ribbon;
using Finanzmanager.Classes.Helper.View;
using Finanzmanager.Model;
using Finanzmanager.Utilities.CustomTypes;
using Finanzmanager.View.Usercontrol.Workspace;
using Finanzmanager.ViewModel.Window;

namespace Finanzmanager.View.Window
{
    /// <summary>
    /// Interaktionslogik für MainWindow.xaml
    /// </summary>
    public partial class MainWindow : ThemedWindow
    {
        #region Constructor
        public MainWindow()
        {
            this.InitializeComponent();

            // IsEnabled = true starts the timer at once. Its first tick stops it again and does
            // nothing, because the search flag is still false. After that it only runs when
            // DataContext_PropertyChanged starts it.
            this.TimerHideSearch = new System.Windows.Threading.DispatcherTimer { IsEnabled = true, Interval = new TimeSpan(0, 0, 0, 0, 400) };
            // Starts collapsed so the expander matches the default false value of
            // IsExtendedSearchShown, which ShowHideSearch toggles against.
            this.ExtendedSearchExpander.IsExpanded = false;

            this.Loaded += this.MainWindow_Loaded;
            this.SizeChanged += this.MainWindow_SizeChanged;
            this.PreviewKeyUp += this.MainWindow_PreviewKeyUp;

            // Event - Handler - Verknüpfung
            this.TimerHideSearch.Tick += this.TimerHideSearch_Tick;
            // The handler attaches DataContext_PropertyChanged, which drives the delayed hiding of
            // the search panel.
            this.DataContextChanged += this.MainWindow_DataContextChanged;
        }

        #endregion

        #region Property

        private System.Windows.Threading.DispatcherTimer TimerHideSearch { get; set; }
        private bool IsExtendedSearchShown { get; set; }

        /// <summary>
        /// Gibt wahr zurück, wenn der ViewModell-Wert "isInExtendedSearch" wahr ist.
        /// </summary>
        private bool IsModelInExtendedSearch { get { return (this.DataContext == null) ? false : (this.DataContext as ViewModel.Window.MainWindow).isInExtendedSearch; } }

        #endregion

        #region Eventhandler

        #region Window

        private void MainWindow_Loaded(object sender, RoutedEventArgs e)
        {
            this.Activate();
        }

        /// <summary>
        /// Speichert die Fensterbreite / -höhe im VM.
        /// </summary>
        private void MainWindow_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            #region Recovers - Window - Size

            // Maximized or minimized sizes are not stored, so the view model keeps the last normal
            // size.
            if (this.WindowState == WindowState.Normal) // Größenänderung nur für nicht maximierte Fenster zulassen
            {
                if (this.DataContext != null) // ViewModel vorhanden
                {
                    ViewModel.Window.MainWindow viewModel = (this.DataContext as ViewModel.Window.MainWindow);

                    if (viewModel != null) // ViewModel vorhanden
                    {
                        // Clamped to the minimum: a height of 500 is stored as 625, while 700 is
                        // stored unchanged. The width is handled the same way with 840.
                        viewModel.WindowSizeH = this.Height < 625 ? 625 : this.Height; // 625 = minimale Fensterhöhe
                        viewModel.WindowSizeW = this.Width < 840 ? 840 : this.Width; // 840 = minimale Fensterbreite
                    }
                }
            }

            #endregion
        }

        /// <summary>
        /// Runs when the workspace binding target updates. The work is deferred to Render priority
        /// so the new content is in place before the ribbon is adjusted.
        /// </summary>
        private void WorkspaceControl_TargetUpdated(object sender, DataTransferEventArgs e)
        {
            // Event soll nachdem rendern ausgeführt werden!
            this.Dispatcher.BeginInvoke(new Action(() =>
            {
                ContentControl control_workspace = (ContentControl)sender;

                if (control_workspace.Content == null)
                    return;

                // The booking tools are only usable for the bookings view model, so their commands
                // are rebound each time that workspace appears.
                if (control_workspace.Content is ViewModel.Usercontrol.Workspace.Bookings) // workspace = Buchungen
                {
                    this.RibbonPageGroupBookingTools.IsEnabled = true;
                    this.BookingTools_ButtonBinding();
                }
                else
                {
                    this.RibbonPageGroupBookingTools.IsEnabled = false;
                }

                // Closes a still-open search panel on a workspace switch unless the view model is
                // itself in extended search.
                if (this.IsExtendedSearchShown && !this.IsModelInExtendedSearch)
                    this.ShowHideSearch(this, null);
            }), System.Windows.Threading.DispatcherPriority.Render);
        }

        #endregion

        #region Ribbon

        /// <summary>
        /// After a user is picked from the gallery, the popup is closed and the Home ribbon page is
        /// selected again, whether or not the item carried a User.
        /// </summary>
        private void Gallery_ItemChecked(object sender, GalleryItemEventArgs e)
        {
            if (e.Item.DataContext != null)
            {
                User user = e.Item.DataContext as User;

                if (user != null)
                    this.SwitchUser(user);
            }

            // Schließt das Popup
            this.BiSwitchUser.PopupControl.ClosePopup();

            this.RibbonPageHome.IsSelected = true;
        }

        private void MainWindow_DataContextChanged(object o, DependencyPropertyChangedEventArgs e)
        {
            if (this.DataContext == null)
                return;

            if (!(this.DataContext is INotifyPropertyChanged))
                return;

            ((INotifyPropertyChanged)this.DataContext).PropertyChanged += new PropertyChangedEventHandler(DataContext_PropertyChanged);
        }

        /// <summary>
        /// Convert.ToInt32 rounds the value, so 0.4 gives 0 and hides the bar, while 0.6 gives 1
        /// and shows it.
        /// </summary>
        private void ReadProgressBar_ValueChanged(object sender, EditValueChangedEventArgs e)
        {
            if (Convert.ToInt32(e.NewValue) > 0)
                ((DevExpress.Xpf.Editors.ProgressBarEdit)sender).Visibility = Visibility.Visible;

            if (Convert.ToInt32(e.NewValue) <= 0)
                ((DevExpress.Xpf.Editors.ProgressBarEdit)sender).Visibility = Visibility.Hidden;
        }

        private void BarItemUser_ItemClick(object sender, DevExpress.Xpf.Bars.ItemClickEventArgs e)
        {
            if (e.Item.DataContext != null)
            {
                User user = e.Item.DataContext as User;

                if (user != null)
                    this.SwitchUser(user);
            }
        }

        /// <summary>
        /// Calls the view model only when the chosen user's ID differs from the current user's, so
        /// picking the active user does nothing.
        /// </summary>
        private void SwitchUser(User User)
        {
            if (this.DataContext != null) // ViewModel vorhanden
            {
                if (this.DataContext is ViewModel.Window.MainWindow)
                {
                    if (User.ID != (this.DataContext as ViewModel.Window.MainWindow).ProgramInfo.CurrentUser.ID)
                        (this.DataContext as ViewModel.Window.MainWindow).SwitchUser(User);
                }
            }
        }

        /// <summary>
        /// Öffnet den Datenbankordner im Explorer.
        /// </summary>
        private void BiDatabasePath_ItemClick(object sender, ItemClickEventArgs e)
        {
            // The button's content holds a database file path, and the folder containing that file
            // is opened.
            string dbPath = (((BarButtonItem)sender).Content).ToString();

            if (!String.IsNullOrEmpty(dbPath) && System.IO.File.Exists(dbPath))
            {
                Process p = new Process();
                FileInfo f = new FileInfo(dbPath);

                p.StartInfo.FileName = "explorer.exe";
                // The directory is quoted so that paths containing spaces reach Explorer as a
                // single argument.
                p.StartInfo.Arguments = "\"" + f.DirectoryName + "\"";
                p.Start();
            }
        }

        private void RibbonPageGroup_CaptionButtonClick(object sender, RibbonCaptionButtonClickEventArgs e)
        {
            // Anchors the shared context menu at the clicked caption button before opening it.
            this.RibbonCommonGroupContextMenu.PlacementTarget = (UIElement)e.CaptionButton;
            this.RibbonCommonGroupContextMenu.IsOpen = true;
        }

        /// <summary>
        /// Toggles the extended search panel after rendering. The new expander state is taken from
        /// the old flag, and the flag is flipped afterwards. Focus and text selection are applied
        /// on every toggle, including when the panel is hidden.
        /// </summary>
        private void ShowHideSearch(object sender, ItemClickEventArgs e)
        {
            // Event soll nachdem rendern ausgeführt werden!
            this.Dispatcher.BeginInvoke(new Action(() =>
            {
                #region Show / Hide Extended Search

                this.ExtendedSearchExpander.IsExpanded = !this.IsExtendedSearchShown;
                this.ExtendedSearchTextBox.Focus();
                this.ExtendedSearchTextBox.SelectAll();

                this.IsExtendedSearchShown = !this.IsExtendedSearchShown;

                #endregion

            }), System.Windows.Threading.DispatcherPriority.Render);
        }

        private void TimerHideSearch_Tick(object sender, EventArgs e)
        {
            // Stopped first so each Start leads to exactly one hide attempt.
            this.TimerHideSearch.Stop();

            if (this.IsExtendedSearchShown)
                this.ShowHideSearch(this, null);
        }

        private void BtnHideSearch_Click(object sender, RoutedEventArgs e)
        {
            if (this.IsExtendedSearchShown)
                this.ShowHideSearch(this, null);
        }

        private void DataContext_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // When the view model leaves extended search, the panel is closed after the 400 ms
            // timer interval rather than at once.
            if(e.PropertyName == "isInExtendedSearch" && !this.IsModelInExtendedSearch)
                this.TimerHideSearch.Start();
        }

        // zeigt die Suchfunktion bei Control + f
        private void MainWindow_PreviewKeyUp(object sender, KeyEventArgs e)
        {
            // An exact comparison: Ctrl+Shift+F does not match, only Ctrl+F does.
            if (Keyboard.Modifiers == ModifierKeys.Control && e.Key == Key.F)
            {
                // Marked handled so other controls do not also react to the key.
                e.Handled = true;
                this.ShowHideSearch(this, null);
            }
        }

        /// <summary>
        /// BindToCommands der SymbolBar Elemente im DataTemplate.Booking; setzt explizit nur im Ribbon zu findene Elemente
        /// vordefinierte Events/Commands in ViewModel.Usercontrol.
        /// </summary>
        private void BookingTools_ButtonBinding()
        {
            if (!(WorkspaceControl.Content is ViewModel.Usercontrol.Workspace.Bookings))
                return;

            // Commands is read by reflection, and its value is cast to a dictionary keyed by the
            // strings used as button Tags.
            var bookingCommands = WorkspaceControl.Content.GetType().GetProperty("Commands");

            if (bookingCommands == null)
                return;

            Dictionary<string, Command> commands = (Dictionary<string, Command>)bookingCommands.GetValue(WorkspaceControl.Content, null);

            // Only BarButtonItems whose Tag is a key get a new Command and Parameter; any other
            // button keeps whatever command it had before.
            foreach (var item in BarManager.Items)
            {
                if (item is BarButtonItem)
                {
                    BarButtonItem button = (BarButtonItem)item;

                    if (button.Tag != null && commands.Keys.Contains(button.Tag.ToString()))
                    {
                        button.Command = null;
                        button.CommandParameter = null;
                        button.Command = commands[button.Tag.ToString()].Action;
                        button.CommandParameter = commands[button.Tag.ToString()].Parameter;
                    }
                }
            }
        }

        private void BarButtonItemPrint_Click(object sender, RoutedEventArgs e)
        {
            // The ContentControl is searched for below WorkspaceControl. It must be the Bookings
            // user control, otherwise the click is ignored.
            ContentControl workspace = VisualTreeHelper.FindVisualChild<ContentControl>(this.WorkspaceControl);
            if (workspace == null) return;
            if (workspace is Bookings == false) return;

            // The handler is looked up by name, including non-public members, and invoked without
            // arguments. If no such method exists, nothing happens.
            MethodInfo methodInfo = workspace.GetType().GetMethod("RibbonBtnPrint_Click", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.NonPublic);

            if (methodInfo != null)
                methodInfo.Invoke(workspace, null);
        }

        private void BarButtonItemExportToExcel_Click(object sender, RoutedEventArgs e)
        {
            ContentControl workspace = VisualTreeHelper.FindVisualChild<ContentControl>(this.WorkspaceControl);
            if (workspace == null) return;
            if (workspace is Bookings == false) return;

            // Same forwarding as printing, targeting the Excel export handler of the Bookings
            // control.
            MethodInfo methodInfo = workspace.GetType().GetMethod("RibbonMenuItemExportExcel_Click", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.NonPublic);

            if (methodInfo != null)
                methodInfo.Invoke(workspace, null);
        }

        private void BarButtonItemExportToPDF_Click(object sender, RoutedEventArgs e)
        {
            ContentControl workspace = VisualTreeHelper.FindVisualChild<ContentControl>(this.WorkspaceControl);
            if (workspace == null) return;
            if (workspace is Bookings == false) return;

            // Same forwarding as printing, targeting the PDF export handler of the Bookings
            // control.
            MethodInfo methodInfo = workspace.GetType().GetMethod("RibbonMenuItemExportPDF_Click", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.NonPublic);

            if (methodInfo != null)
                methodInfo.Invoke(workspace, null);
        }

        private void BankAccountBalance_ItemDoubleClick(object o, DevExpress.Xpf.Bars.ItemClickEventArgs e)
        {
            try
            {
                if (this.DataContext == null)
                    return;

                if (!(o is BarStaticItem))
                    return;

                // The item named BiCurrentBankAccountBalance copies the selected account's
                // balance; any other static item copies the total balance.
                string propertyName = "SelectedBankAccountBalance";

                if (((BarStaticItem)o).Name != "BiCurrentBankAccountBalance")
                    propertyName = "TotalBankAccountBalance";

                // The property is read by name from the data context. If the data context has no
                // such property, nothing is copied.
                PropertyInfo prop = this.DataContext.GetType().GetProperty(propertyName);

                if (prop == null)
                    return;

                object value = prop.GetValue(this.DataContext);

                if (value != null)
                {
                    // The value's ToString result is copied, so its formatting comes from the
                    // property's type.
                    Clipboard.SetText(value.ToString());
                }
            }
            catch (Exception ex)
            {
                // Any failure, such as the clipboard being unavailable, is shown in a message box
                // instead of propagating.
                App.ShowMsgBox(ex.Message, MessageBoxButton.OK, MessageBoxImage.Exclamation);
            }
        }
        
        #endregion

        #endregion
    }
}
