/*
 * Hosts the backstage program settings view and a separate tool window for editing the
 * autocomplete grid's filter. Clicking the filter button opens that window beside the button, with
 * its size two-way bound to the view model. When the window loads, its grid gets the stored layout
 * and is kept in _AutoCompleteDataGrid. Filter changes made directly in the grid are saved at
 * once, but while the DevExpress filter editor dialog is open only its Apply and OK buttons save.
 * Each save writes the layout, then refreshes autocomplete content for the view model's bookings
 * on a background task.
 */
namespace Finanzmanager.View.Usercontrol.Backstage
{
    using Classes;
    using Classes.Functions;
    using Classes.Helper.View;
    using Controller;
    using DevExpress.Xpf.Bars;
    using DevExpress.Xpf.Core;
    using DevExpress.Xpf.Docking;
    using DevExpress.Xpf.Editors.Filtering;
    using DevExpress.Xpf.Grid;
    using DevExpress.Xpf.Ribbon;
    using Microsoft.Practices.Unity;
    using Model;
    using System;
    using System.IO;
    using System.Linq;
    using System.Reflection;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Data;
    using System.Windows.Media;
    using System.Windows.Threading;
    using System.Threading.Tasks;
    using ViewModel.Usercontrol.Backstage;

    /// <summary>
    /// Interaction logic for ProgramSettings.xaml
    /// </summary>
    public partial class ProgramSettings : UserControl
    {
        /// <summary>
        /// Set while the filter editor dialog is visible and null otherwise; a non-null value is
        /// what defers saving to the Apply and OK buttons.
        /// </summary>
        private DialogControl _AutoCompleteDialogControl;
        /// <summary>
        /// Grid inside the open autocomplete window; it is null when no window is open, which turns
        /// every save into a no-op.
        /// </summary>
        private GridControl _AutoCompleteDataGrid;

        public ProgramSettings()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Handles FilterEditor Event
        /// This Event will be triggered when User click to change Filter for AutoCompleteTable
        /// </summary>
        private void TableView_FilterEditorCreated(object sender, FilterEditorEventArgs e)
        {
            // The dialog's parent chain is not available when the editor is created, so the lookup
            // waits until its control has loaded.
            e.FilterControl.Loaded += new RoutedEventHandler(FilterControl_Loaded);
        }
        private void FilterControl_Loaded(object o, RoutedEventArgs e)
        {
            FilterControl filterControl = (FilterControl)o;
            // Unsubscribing here makes the handler run once per editor instance, so the dialog
            // buttons are never hooked twice.
            filterControl.Loaded -= new RoutedEventHandler(FilterControl_Loaded);
            // A visibility change is treated as the editor closing, and that handler undoes the
            // button hooks made below.
            filterControl.IsVisibleChanged += new DependencyPropertyChangedEventHandler(FilterControlWindow_Closed);
            _AutoCompleteDialogControl = Classes.Helper.View.VisualTreeHelper.FindVisualParent<DialogControl>(filterControl, "root");
            if (_AutoCompleteDialogControl != null)
            {
                _AutoCompleteDialogControl.ApplyButton.Click += new RoutedEventHandler(BtnOkApplyFilterEditor);
                _AutoCompleteDialogControl.OkButton.Click += new RoutedEventHandler(BtnOkApplyFilterEditor);
            }
            else App.ShowMsgBox("Can't find 'DialogControl'. Changes won't be saved!!!", MessageBoxButton.OK, MessageBoxImage.Hand);
        }
        private void FilterControlWindow_Closed(object o, DependencyPropertyChangedEventArgs e)
        {
            FilterControl filterControl = (FilterControl)o;
            filterControl.IsVisibleChanged -= new DependencyPropertyChangedEventHandler(FilterControlWindow_Closed);

            if (_AutoCompleteDialogControl != null)
            {
                _AutoCompleteDialogControl.ApplyButton.Click -= new RoutedEventHandler(BtnOkApplyFilterEditor);
                _AutoCompleteDialogControl.OkButton.Click -= new RoutedEventHandler(BtnOkApplyFilterEditor);
                _AutoCompleteDialogControl = null;
            }
        }
        /// <summary>
        /// With no editor dialog open, a filter change made directly in the grid is saved
        /// immediately.
        /// </summary>
        private void AutoCompleteDataGrid_FilterChanged(object sender, RoutedEventArgs e)
        {
            if (_AutoCompleteDialogControl == null)
                AutoCompleteDataGridLayoutSaveFile();
        }
        private void BtnChangeAutoCompleteFilter_Click(object sender, RoutedEventArgs e)
        {
            // The window content comes from a resource; if the resource is not found, the button
            // does nothing.
            object resValue = TryFindResource("AutocompleteFilterWindow");
            if (resValue != null)
            {
                ThemedWindow window = new ThemedWindow();
                window.Content = resValue;
                window.DataContext = DataContext;
                window.WindowStyle = WindowStyle.ToolWindow;
                window.Owner = Application.Current.MainWindow;
                // TwoWay bindings open the window at the size stored in the view model and write
                // any resized size back to it.
                var boundWidth = new Binding
                {
                    Source = DataContext,
                    Mode = BindingMode.TwoWay,
                    Path = new PropertyPath("AutoCompleteWindowSizeW")
                };
                var boundHeight = new Binding
                {
                    Source = DataContext,
                    Mode = BindingMode.TwoWay,
                    Path = new PropertyPath("AutoCompleteWindowSizeH")
                };
                window.SetBinding(FrameworkElement.WidthProperty, boundWidth);
                window.SetBinding(FrameworkElement.HeightProperty, boundHeight);
                window.Loaded += AutoCompleteWindow_Loaded;
                window.Closed += AutoCompleteWindow_Closed;
                try
                {
                    // p1 is this control's origin in device pixels; dividing by the DPI factor
                    // over 96 turns it into device-independent units before the button's offset p2
                    // is added. At 150 % scaling M11 is 1.5, so 300 px becomes 200; with p2.X at
                    // 20 and a button 80 wide, Left is 20 + 79 + 200 = 299, just right of the
                    // button with one unit of overlap.
                    Point p1 = this.PointToScreen(new Point(0, 0));
                    PresentationSource source = PresentationSource.FromVisual((Visual)sender);
                    Point p2 = ((UIElement)sender).TransformToAncestor(this).Transform(new Point(0, 0));
                    var DpiFactorX = 96.0 * source.CompositionTarget.TransformToDevice.M11;
                    var DpiFactorY = 96.0 * source.CompositionTarget.TransformToDevice.M22;
                    window.Top = p2.Y + p1.Y * 96.0 / DpiFactorY;
                    window.Left = p2.X + ((Button)sender).ActualWidth - 1 + p1.X * 96.0 / DpiFactorX;
                }
                catch (Exception)
                { }
                // Placement errors were swallowed above, so the window still opens at its default
                // position; ShowDialog blocks until the window closes.
                window.ShowDialog();
            }
        }
        private void AutoCompleteWindow_Closed(object o, EventArgs e)
        {
            // The flag is reset through reflection, so a data context without
            // IsAutoCompleteFilterOpen is skipped silently.
            object lDataContext = ((ThemedWindow)o).DataContext;
            if (lDataContext != null)
            {
                PropertyInfo lProperty = lDataContext.GetType().GetProperty("IsAutoCompleteFilterOpen");
                if (lProperty != null) lProperty.SetValue(lDataContext, false);
                ThemedWindow ltmpWindow = (ThemedWindow)o;
                // Copying the actual size into Height and Width pushes the final size through the
                // two-way bindings into the view model.
                lProperty = ltmpWindow.GetType().GetProperty("Height");
                if (lProperty != null) lProperty.SetValue(ltmpWindow, ltmpWindow.ActualHeight);
                lProperty = ltmpWindow.GetType().GetProperty("Width");
                if (lProperty != null) lProperty.SetValue(ltmpWindow, ltmpWindow.ActualWidth);
            }
            ((ThemedWindow)o).Loaded -= new RoutedEventHandler(AutoCompleteWindow_Loaded);
            ((ThemedWindow)o).Closed -= new EventHandler(AutoCompleteWindow_Closed);
            // Clearing the grid makes later saves no-ops until another window loads.
            _AutoCompleteDataGrid = null;
        }
        private void AutoCompleteWindow_Loaded(object o, EventArgs e)
        {
            // Only the first GridControl found in the window is used; if there is none, nothing is
            // applied or saved.
            GridControl lGrid = Classes.Helper.View.VisualTreeHelper.FindVisualChild<GridControl>((ThemedWindow)o);
            if (lGrid != null)
            {
                _AutoCompleteDataGrid = lGrid;
                AutoCompleteDataGridInitialize((ThemedWindow)o, lGrid);
            }
        }
        /// <summary>
        /// Handles event will be triggered when User click Apply or Ok Button
        /// </summary>
        private void BtnOkApplyFilterEditor(object o, RoutedEventArgs e)
        {
            AutoCompleteDataGridLayoutSaveFile();
        }
        private void AutoCompleteDataGridInitialize(ThemedWindow DXThemedWindow, GridControl DataGrid)
        {
            try
            {
                //set switch to notify change autocommplete filter window is open
                if (DXThemedWindow.DataContext != null)
                {
                    PropertyInfo lAutoCompleteFilterOpen = DXThemedWindow.DataContext.GetType().GetProperty("IsAutoCompleteFilterOpen");
                    // Tells the view model the filter window is open; the window shares this
                    // control's DataContext, so both references reach the same object.
                    if (lAutoCompleteFilterOpen != null) lAutoCompleteFilterOpen.SetValue(DataContext, true);
                }
                // Restores the stored layout onto the grid just captured in _AutoCompleteDataGrid.
                App.IUContainer.Resolve<AutoCompleteFilterEditor>().ApplyAutoCompleteDataGridLayout(_AutoCompleteDataGrid);
            }
            catch (Exception ex)
            {
                App.GlobalExceptionHandler(ex, false);
            }
        }
        /// <summary>
        /// Saving Autocomplete DataGrid Layout to file.
        /// after that refresh autocompletion for booking data
        /// </summary>
        private void AutoCompleteDataGridLayoutSaveFile()
        {
            // No open autocomplete window means there is no grid to save.
            if (_AutoCompleteDataGrid == null) return;
            try
            {
                App.IUContainer.Resolve<AutoCompleteFilterEditor>().SaveAutoCompleteDataGridLayout(_AutoCompleteDataGrid);
                //getting the booking which going to relaod background content
                if (DataContext is ViewModel.Usercontrol.Backstage.ProgramSettings)
                {
                    var VM = (ViewModel.Usercontrol.Backstage.ProgramSettings)DataContext;
                    // A missing or empty booking list skips the refresh, although the layout has
                    // already been saved.
                    if (VM.AutoCompleteBookings == null || VM.AutoCompleteBookings.Count <= 0) return;
                    // The refresh runs on a pool thread over a list of the bookings made there;
                    // the surrounding catch covers the save and the scheduling, not the refresh
                    // itself.
                    Task.Factory.StartNew(() =>
                    {
                        App.IUContainer.Resolve<ContentReader>().RefreshAutoCompleteContent(VM.AutoCompleteBookings.ToList());
                    });
                }
            }
            catch (Exception ex)
            {
                App.GlobalExceptionHandler(ex, true);
            }
        }
    }
}
