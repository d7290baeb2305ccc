/*
 * Code-behind for a bookings workspace built around a DevExpress grid. It saves and restores the
 * grid layout as XML files in the roaming profile and keeps a summary item on the view model in
 * step with the visible or selected rows. It also handles printing, Excel and PDF export, tag
 * filtering, mouse gestures and bulk edits. Grid and view model events pass through two 100 ms
 * dispatcher timers, so a burst of changes causes one refresh or one summary recalculation. Much
 * of the work on the view model is done by reflection, calling members such as
 * CalculateGridSummary, ChangeMultipleBookings and the gesture methods by name, so renaming those
 * members on the view model quietly turns the feature off.
 */
namespace Finanzmanager.View.Usercontrol.Workspace {
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Drawing.Printing;
    using System.IO;
    using System.Linq;
    using System.Reflection;
    using System.Text.RegularExpressions;
    using System.Threading.Tasks;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Threading;
    using System.Xml.Linq;
    using DevExpress.Data.Filtering;
    using DevExpress.Xpf.Core;
    using DevExpress.Xpf.Grid;
    using DevExpress.Xpf.Printing;
    using Finanzmanager.Classes.Helper.View;
    using Finanzmanager.Model;
    using Finanzmanager.Utilities;
    using Microsoft.Win32;
    using EventArgs = CustomTypes.EventArgs;

    /// <summary>Interaction logic for Bookings.xaml.</summary>
    public partial class Bookings : WorkspaceBase {

        /// <summary>
        /// Restarted on every ShownBookings change from the view model; its tick refreshes the grid
        /// once the changes have paused for 100 ms.
        /// </summary>
        private DispatcherTimer _RefreshDataTimer;
        /// <summary>
        /// Debounce timer for the summary recalculation, restarted by VisibleRowCount and selection
        /// changes; see StartUpdateSummaryItem_Tick.
        /// </summary>
        private DispatcherTimer _StartUpdateSummaryItem;
        /// <summary>
        /// Read by UpdateSummaryItem: while true, the flag passed to the view model's summary
        /// calculation is false.
        /// </summary>
        private bool _SearchInProgress;
        /// <summary>
        /// Holds the CreateDocumentFinished handler built in CreateDocument, so
        /// CreateDocumentFinished can unsubscribe the same delegate instance; a lambda written out
        /// again would not match it.
        /// </summary>
        private EventHandler<System.EventArgs> _CreateDocumentFinishedAction;
        /// <summary>
        /// True when no user layout file could be loaded; the first VisibleRowCount change with
        /// rows then best-fits the columns once and clears it.
        /// </summary>
        private bool _UseBestFitForColumns;
        /// <summary>
        /// True when the last summary was computed from a multi-row selection, so that dropping
        /// back to one selected row triggers a recalculation over the visible rows.
        /// </summary>
        private bool _UpdatedSummaryBySelection;
        /// <summary>
        /// Set once the first row has been focused for the current quick search text; cleared again
        /// when the search box is emptied.
        /// </summary>
        private bool _ScrolledDataGridToTop;
        /// <summary>
        /// Time of the last executed mouse gesture; DataGridCrlView_ShowGridMenu suppresses the row
        /// cell menu for 500 ms after it.
        /// </summary>
        private DateTime _LastMouseGestureDetected;

        /// <summary>Initializes a new instance of the <see cref="Bookings" /> class.</summary>
        public Bookings() {

            // InitializeComponent must run first, because every handler below is attached to
            // controls created by the XAML.
            this.InitializeComponent();

            this.DataContextChanged += this.Bookings_DataContextChanged;
            this.DataGridCrlView.Loaded += this.DataGridCrlView_Loaded;

            this.DataGridCrl.PropertyChanged += this.DataGridCrl_PropertyChanged;
            this.DataGridCrl.SelectionChanged += this.DataGridCrl_SelectionChanged;

            // Both timers use 100 ms and each tick handler stops its own timer first, so a tick
            // runs at most once per burst instead of repeating.
            this._StartUpdateSummaryItem = new DispatcherTimer() { Interval = new TimeSpan(0, 0, 0, 0, 100) };
            this._RefreshDataTimer = new DispatcherTimer() { Interval = new TimeSpan(0, 0, 0, 0, 100) };
            this._StartUpdateSummaryItem.Tick += this.StartUpdateSummaryItem_Tick;
            this._RefreshDataTimer.Tick += this.RefreshDataTimer_Tick;

            // Order matters: the default layout file is written from the grid as defined in XAML
            // before the user layout is restored over it, otherwise the default would capture the
            // user's changes.
            this.DataGridLayoutInitializeDefault();
            // A missing or unreadable user layout makes the load return false, which arms the
            // one-time best fit of the columns.
            this._UseBestFitForColumns = !this.DataGridLayoutLoadFile(Bookings.UserLayoutFile);
        }

        /// <summary>
        /// Null when no data context is set or when it is not a ViewModelBase, so callers must
        /// check for null before use.
        /// </summary>
        private ViewModel.ViewModelBase DataContextViewModel {
            get { return (this.DataContext != null && this.DataContext is ViewModel.ViewModelBase) ? (ViewModel.ViewModelBase)this.DataContext : null; }
        }

        /// <summary>
        /// Proxy for the group panel setting in the view model's program settings; it reads false
        /// and ignores writes while no view model is attached.
        /// </summary>
        private Boolean ShowGroupPanel {
            get {
                if (this.DataContextViewModel == null) {
                    return false;
                }
                return this.DataContextViewModel.ProgramSetting.ShowGroupPanel;
            }
            set {
                if (this.DataContextViewModel != null) {
                    this.DataContextViewModel.ProgramSetting.ShowGroupPanel = value;
                }
            }
        }

        /// <summary>
        /// Both layout files are kept in a "SybeTro" folder under the roaming application data path.
        /// </summary>
        private static String UserLayoutFile {
            get { return Path.Combine(Path.Combine(Environment.GetEnvironmentVariable("APPDATA"), "SybeTro"), "Bookings.ms"); }
        }
        /// <summary>
        /// Sits beside the user layout file and holds the grid's XAML layout, stamped with the
        /// application version by DataGridLayoutInitializeDefault.
        /// </summary>
        private static String DefaultLayoutFile {
            get { return Path.Combine(Path.Combine(Environment.GetEnvironmentVariable("APPDATA"), "SybeTro"), "Default-Bookings.ms"); }
        }
        #region Methods:Public
        /// <summary>Handles the Loaded event of the DataGridCrlView control.</summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="RoutedEventArgs" /> instance containing the event data.</param>
        public void DataGridCrlView_Loaded(Object sender, RoutedEventArgs e) {
            // Gestures are wired only after the view has loaded, so the grid exists when the
            // gesture manager attaches to it.
            this.AssignMouseGesutures();
        }

        /// <summary>Handles the DataContextChanged event of the Bookings control.</summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="DependencyPropertyChangedEventArgs" /> instance containing the event data.</param>
        public void Bookings_DataContextChanged(Object sender, DependencyPropertyChangedEventArgs e) {

            // Only a bookings view model gets the search and property handlers; other
            // ViewModelBase types are accepted as data context but nothing is subscribed on them.
            if (this.DataContext != null && this.DataContext is ViewModel.ViewModelBase) {

                if ((this.DataContextViewModel as ViewModel.Usercontrol.Workspace.Bookings) is ViewModel.Usercontrol.Workspace.Bookings mGrid) {
                    // Removing before adding keeps exactly one subscription per handler when the
                    // same view model is assigned again.
                    mGrid.SearchCompleted -= this.Search_Completed;
                    mGrid.SearchCompleted += this.Search_Completed;

                    mGrid.PropertyChanged -= this.ViewModel_PropertyChanged;
                    mGrid.PropertyChanged += this.ViewModel_PropertyChanged;
                }
            }
        }

        private void ViewModel_PropertyChanged(Object o, PropertyChangedEventArgs e) {
            // A null or empty property name, which stands for all properties changed, is ignored
            // here.
            if (String.IsNullOrEmpty(e.PropertyName)) {
                return;
            }
            if (e.PropertyName == "ShownBookings") {
                // Stop then Start restarts the 100 ms wait, so five ShownBookings notifications 20
                // ms apart cause a single RefreshData 100 ms after the last one.
                this._RefreshDataTimer.Stop();
                this._RefreshDataTimer.Start();
            }
        }

        private void RefreshDataTimer_Tick(Object o, System.EventArgs e) {
            // Stopped before refreshing so the refresh runs once per burst rather than every 100
            // ms.
            this._RefreshDataTimer.Stop();
            this.DataGridCrl.RefreshData();
        }

        private void Search_Completed(Object o, System.EventArgs e) {
            // Arms a one-shot handler: the next VisibleRowCount change after a search, when the
            // grid shows the results, focuses the first row and detaches the handler.
            this.DataGridCrl.PropertyChanged += this.DataGridPropertyChanged_AfterSearchCompleted;
        }

        private void DataGridPropertyChanged_AfterSearchCompleted(Object o, PropertyChangedEventArgs e) {
            if (e.PropertyName == "VisibleRowCount") {
                this.DataGridCrl.PropertyChanged -= this.DataGridPropertyChanged_AfterSearchCompleted;
                // Focusing row handle 0 puts the first result row in focus.
                this.DataGridCrlView.FocusedRowHandle = 0;
            }
        }
        /// <summary>
        /// Restores the grid layout from the given file, then hides every grid column whose Name is
        /// not listed in the Columns section of the layout XML. Returns false when the file is
        /// missing (after clearing the sort) or when the restore throws. The column pass returns
        /// false when an XML section is missing, but its own exceptions are ignored and the result
        /// is still true.
        /// </summary>
        private Boolean DataGridLayoutLoadFile(String File) {
            try {
                if (!System.IO.File.Exists(File)) {
                    this.DataGridCrl.SortInfo.Clear();
                    return false;
                }

                // The file is copied into memory, and the memory stream's position is reset to 0
                // so the grid reads the layout from the start.
                FileStream mFS = new FileStream(File, FileMode.Open, FileAccess.Read, FileShare.Read);
                MemoryStream mMemStream = new MemoryStream();
                mFS.CopyTo(mMemStream);
                mMemStream.Position = 0;

                this.DataGridCrl.RestoreLayoutFromStream(mMemStream);
                mFS.Close();

                #region Custom Columns
                // For the column pass, the user layout file takes precedence whenever it exists,
                // even when a different file was passed in; otherwise the passed file is read.
                try {
                    if (System.IO.File.Exists(Bookings.UserLayoutFile)) {
                        File = Bookings.UserLayoutFile;
                    }
                    if (String.IsNullOrEmpty(File)) {
                        File = Bookings.DefaultLayoutFile;
                    }

                    // The layout XML is expected to have a root child whose value attribute is
                    // GridControl, and under it a child named Columns with one element per column,
                    // each holding property elements identified by a name attribute.
                    XDocument mDoc = XDocument.Load(File);
                    if (mDoc == null || mDoc.Root == null) {
                        return false;
                    }

                    // Grid Control
                    XElement mGridControl = mDoc.Root.Elements().Where(lElement => lElement.HasAttributes && lElement.Attribute("value") != null && lElement.Attribute("value").Value == "GridControl").FirstOrDefault();
                    if (mGridControl == null) {
                        return false;
                    }

                    // Properties
                    XElement mProperties = mGridControl.Elements().Where(lElement => lElement.HasAttributes && lElement.Attribute("name") != null && lElement.Attribute("name").Value == "Columns").FirstOrDefault();
                    if (mProperties == null) {
                        return false;
                    }
                    // A column counts as found once any column element has a Name property equal
                    // to its Name, ignoring case. The break only leaves the inner loop, so the
                    // remaining column elements are still scanned. Example: a grid column whose
                    // Name has no matching entry in the file is set invisible.
                    foreach (GridColumn mCol in this.DataGridCrl.Columns) {
                        Boolean mFound = false;
                        foreach (XElement mProps in mProperties.Elements()) {
                            foreach (XElement mProp in mProps.Elements()) {
                                if (mProp.HasAttributes && mProp.Attribute("name") != null) {
                                    if (mProp.Attribute("name").Value == "Name" || mProp.Attribute("name").Value == "Visible" || mProp.Attribute("name").Value == "VisibleIndex") {
                                        if (mProp.Attribute("name").Value == "Name" && String.Equals(mProp.Value, mCol.Name, StringComparison.InvariantCultureIgnoreCase)) {
                                            mFound = true; break;
                                        }
                                    }
                                }
                            }
                        }
                        if (!mFound) {
                            mCol.Visible = false;
                        }
                    }
                }
                catch (Exception) { }
                #endregion
                return true;
            }
            catch (Exception exc) {
                // Failures in opening the file or restoring the layout go to the global exception
                // handler, and the false result makes the constructor treat the user layout as
                // absent.
                App.GlobalExceptionHandler(exc, false);
                return false;
            }
        }

        /// <summary>Handles the ItemClick event of the BiCmSaveLayout control.</summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="DevExpress.Xpf.Bars.ItemClickEventArgs" /> instance containing the event data.</param>
        private void BiCmSaveLayout_ItemClick(Object sender, DevExpress.Xpf.Bars.ItemClickEventArgs e) {
            // Writes the grid's current layout to the user layout file, truncating an existing
            // file or creating a new one; if the SybeTro folder does not exist, opening the stream
            // throws and the error goes to the exception handler.
            try {
                FileStream mFS = null;
                if (System.IO.File.Exists(Bookings.UserLayoutFile)) {
                    mFS = new FileStream(Bookings.UserLayoutFile, FileMode.Truncate, FileAccess.Write, FileShare.Read);
                }
                else {
                    mFS = new FileStream(Bookings.UserLayoutFile, FileMode.CreateNew, FileAccess.ReadWrite, FileShare.ReadWrite);
                }

                MemoryStream mMemStream = new MemoryStream();
                // The layout is serialized to memory first and then copied into the file in one
                // write.
                this.DataGridCrl.SaveLayoutToStream(mMemStream);
                mMemStream.WriteTo(mFS);
                mFS.Close();

                App.ShowMsgBox("Layout erfolgreich gespeichert.", MessageBoxButton.OK, MessageBoxImage.Asterisk);
            }
            catch (Exception exc) {
                App.GlobalExceptionHandler(exc, true);
            }
        }

        /// <summary>Handles the ItemClick event of the BiCmResetLayout control.</summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="DevExpress.Xpf.Bars.ItemClickEventArgs" /> instance containing the event data.</param>
        private void BiCmResetLayout_ItemClick(Object sender, DevExpress.Xpf.Bars.ItemClickEventArgs e) {
            try {
                // The reset goes ahead only after a Yes. The prompt text comes from the view
                // model's language table with a German default text, so without a view model the
                // lookup throws and ends in the exception handler.
                if (App.ShowMsgBox(this.DataContextViewModel.lng.GetValue("Bookings", "MsgResetLayout", "Möchten Sie das Layout wirklich auf Standardeinstellungen zurücksetzen?"), MessageBoxButton.YesNo, MessageBoxImage.Question) != MessageBoxResult.Yes) {
                    return;
                }
                // Without a user layout file there is nothing to reset, and the grid is left as it
                // is.
                if (!System.IO.File.Exists(Bookings.UserLayoutFile)) {
                    return;
                }

                System.IO.File.Delete(Bookings.UserLayoutFile);
                if (!System.IO.File.Exists(Bookings.DefaultLayoutFile)) {
                    return;
                }
                // After the user file is deleted, the default layout written at startup is
                // restored and the columns are best-fitted to their content.
                this.DataGridLayoutLoadFile(Bookings.DefaultLayoutFile);

                this.DataGridCrlView.BestFitMode = BestFitMode.Smart;
                this.DataGridCrlView.BestFitColumns();
            }
            catch (Exception exc) {
                App.GlobalExceptionHandler(exc, true);
            }
        }

        /// <summary>Saves the data grid layout to the default layout file..</summary>
        private void DataGridLayoutInitializeDefault() {
            try {
                Boolean mDoInitializeDefault = false;
                if (!System.IO.File.Exists(Bookings.DefaultLayoutFile)) {
                    mDoInitializeDefault = true;
                }
                if (System.IO.File.Exists(Bookings.DefaultLayoutFile)) {
                    Version mFileVersion = this.DataGridLayoutGetFileVersion(Bookings.DefaultLayoutFile);
                    if (mFileVersion == null) {
                        mDoInitializeDefault = true;
                    }

                    Version mAppVersion = App.AppAssemblyName.Version;
                    if (mFileVersion != null && !mFileVersion.Equals(mAppVersion)) {
                        mDoInitializeDefault = true;
                    }
                }
                if (mDoInitializeDefault) {
                    // Löschen des Layout-File.
                    if (System.IO.File.Exists(Bookings.DefaultLayoutFile)) {
                        System.IO.File.Delete(Bookings.DefaultLayoutFile);
                    }

                    // Sorting is cleared before saving so that the default layout carries no sort
                    // order.
                    this.DataGridCrl.SortInfo.Clear();
                    FileStream mFS = new FileStream(Bookings.DefaultLayoutFile, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite);
                    MemoryStream mMemStream = new MemoryStream();

                    this.DataGridCrl.SaveLayoutToStream(mMemStream);
                    mMemStream.WriteTo(mFS);
                    mFS.Close();

                    // The version is stamped afterwards by reloading the saved XML and adding an
                    // attribute to its root; if stamping fails, the next start finds no version
                    // and regenerates the file.
                    this.DataGridLayoutSetFileVersion(Bookings.DefaultLayoutFile, App.AppAssemblyName.Version);
                }
            }
            catch (Exception) { }
        }

        /// <summary>Datas the grid layout get file version.</summary>
        /// <param name="File">The file.</param>
        /// <returns></returns>
        private Version DataGridLayoutGetFileVersion(String File) {
            // Reads the data-fm-app-version attribute from the layout XML root and parses it with
            // Version.TryParse; a missing file, unreadable XML, a missing attribute or unparsable
            // text all give null rather than an exception.
            try {
                if (!System.IO.File.Exists(File)) {
                    return null;
                }
                XDocument mDoc = XDocument.Load(File);
                if (mDoc == null || mDoc.Root == null) {
                    return null;
                }
                XAttribute mAttrs = mDoc.Root.Attribute("data-fm-app-version");
                if (mAttrs == null || mAttrs.Value == null) {
                    return null;
                }
                Version mFileVersion;
                if (!Version.TryParse(mAttrs.Value, out mFileVersion)) {
                    return null;
                }
                return mFileVersion;
            }
            catch (Exception) {
                return null;
            }
        }

        /// <summary>Datas the grid layout set file version.</summary>
        /// <param name="File">The file.</param>
        /// <param name="Version">The version.</param>
        /// <returns></returns>
        private Boolean DataGridLayoutSetFileVersion(String File, Version Version) {
            // Overwrites or adds the version attribute on the root and saves the whole document
            // back to the same path; returns false if the file is missing or any load or save step
            // throws.
            try {
                if (!System.IO.File.Exists(File)) {
                    return false;
                }
                XDocument mDoc = XDocument.Load(File);
                if (mDoc == null || mDoc.Root == null) {
                    return false;
                }
                if (mDoc.Root.Attribute("data-fm-app-version") != null) {
                    mDoc.Root.Attribute("data-fm-app-version").SetValue(Version);
                    mDoc.Save(File);
                }
                else {
                    mDoc.Root.Add(new XAttribute("data-fm-app-version", Version));
                    mDoc.Save(File);
                }
                return true;
            }
            catch (System.Exception) {
                return false;
            }
        }

        /// <summary>Gibt den Wert für die Sichtbarkeit der Spalte im Layout-File aus.</summary>
        /// <param name="Name">Name</param>
        /// <returns></returns>
        internal static Boolean? IsColumnVisible(String Name) {
            // Looks up whether a column, identified by its FieldName, is visible according to the
            // user layout file or, when that does not exist, the default layout file. Returns null
            // when the file, the GridControl or Columns section, or a matching column is not
            // found, and also on any exception.
            try {
                String mFile = String.Empty;
                if (System.IO.File.Exists(Bookings.UserLayoutFile)) {
                    mFile = Bookings.UserLayoutFile;
                }
                if (String.IsNullOrEmpty(mFile)) {
                    mFile = Bookings.DefaultLayoutFile;
                }

                XDocument mDoc = XDocument.Load(mFile);
                if (mDoc == null || mDoc.Root == null) {
                    return null;
                }

                // Grid Control
                XElement mGridControl = mDoc.Root.Elements().Where(lElement => lElement.HasAttributes && lElement.Attribute("value") != null && lElement.Attribute("value").Value == "GridControl").FirstOrDefault();
                if (mGridControl == null) {
                    return null;
                }

                // Properties der Spalten
                XElement mColumns = mGridControl.Elements().Where(lElement => lElement.HasAttributes && lElement.Attribute("name") != null && lElement.Attribute("name").Value == "Columns").FirstOrDefault();
                if (mColumns == null) {
                    return null;
                }
                // Each child of Columns describes one column. Its property elements are scanned in
                // document order, and the FieldName check decides whether this is the column asked
                // for. The flags are declared fresh for each column.
                foreach (XElement mProperties in mColumns.Elements()) {

                    Boolean mFoundName = false,
                            mFoundVisible = false,
                            mFoundFieldName = false,
                            mVisible = false;
                    foreach (XElement mProperty in mProperties.Elements()) {
                        if (mProperty.HasAttributes && mProperty.Attribute("name") != null) {
                            // A FieldName that differs from the requested name breaks out of this
                            // column at once, discarding whatever Visible or VisibleIndex values
                            // were read before it.
                            if (mProperty.Attribute("name").Value == "FieldName" || mProperty.Attribute("name").Value == "Visible" || mProperty.Attribute("name").Value == "VisibleIndex") {
                                if (mProperty.Attribute("name").Value == "FieldName") {
                                    if (!String.Equals(mProperty.Value, Name, StringComparison.InvariantCultureIgnoreCase)) {
                                        break;
                                    }
                                    mFoundFieldName = true;
                                    if (mFoundVisible && mFoundFieldName) {
                                        // Returns as soon as both the matching FieldName and an
                                        // explicit Visible value have been seen, in either order.
                                        return mVisible;
                                    }
                                    continue;
                                }

                                if (mProperty.Attribute("name").Value == "Visible") {
                                    // A Visible value that does not parse as true or false ends
                                    // the whole lookup with false, not null.
                                    if (!Boolean.TryParse(mProperty.Value, out mVisible)) {
                                        return false;
                                    }
                                    mFoundVisible = true;
                                    if (mFoundVisible && mFoundFieldName) {
                                        return mVisible;
                                    }
                                    continue;
                                }

                                // An index of 0 or more counts as visible, so "2" gives true and
                                // "-1" gives false. When both Visible and VisibleIndex appear,
                                // whichever was read last before the return point sets the result.
                                // A value that Common.IsNumeric rejects ends the lookup with
                                // false.
                                if (mProperty.Attribute("name").Value == "VisibleIndex") {
                                    if (!Common.IsNumeric(mProperty.Value)) {
                                        return false;
                                    }
                                    mVisible = int.Parse(mProperty.Value) >= 0;
                                    mFoundName = true;
                                    continue;
                                }
                            }
                        }
                    }

                    // Reached when the column had a matching FieldName and a VisibleIndex but no
                    // Visible property, so the visibility comes from the index alone.
                    if (mFoundName && mFoundFieldName) {
                        return mVisible;
                    }
                }
                return null;
            }
            catch (System.Exception) {
                return null;
            }
        }

        /// <summary>Print documents.</summary>
        protected void RibbonBtnPrint_Click() {
            // Builds the print document with preview on; the preview dialog opens from
            // CreateDocumentFinished once the document has been built.
            try {
                this.CreateDocument(true, new EventArgs());
            }
            catch (System.Exception exc) {
                App.ShowMsgBox(exc.Message, MessageBoxButton.OK, MessageBoxImage.Exclamation);
            }
        }

        /// <summary>Ribbons the menu item export excel click.</summary>
        protected void RibbonMenuItemExportExcel_Click() {
            try {
                // For the Excel export, the first grid column is hidden and listed in the column
                // chooser meanwhile, and PrintAutoWidth is off while the WYSIWYG export runs and
                // turned back on afterwards.
                SaveFileDialog SvDlg = new SaveFileDialog() { Filter = "Microsoft Excel (*.xlsx)|*.xlsx" };
                Boolean? mSvDlgResult = SvDlg.ShowDialog();
                if (mSvDlgResult.HasValue && mSvDlgResult.Value == true) {
                    this.DataGridCrl.Columns[0].Visible = false;
                    this.DataGridCrl.Columns[0].ShowInColumnChooser = true;
                    this.DataGridCrlView.PrintAutoWidth = false;
                    this.DataGridCrlView.ExportToXlsx(SvDlg.FileName, new DevExpress.XtraPrinting.XlsxExportOptionsEx { ExportType = DevExpress.Export.ExportType.WYSIWYG });
                    this.DataGridCrlView.PrintAutoWidth = true;

                    // The exported file is opened with its associated application on a worker
                    // task, so the handler does not wait for the process start; errors there are
                    // passed to App.ShowMsgBox.
                    Task.Factory.StartNew(() => {
                        try {
                            System.Diagnostics.Process mProc = new System.Diagnostics.Process();
                            mProc.StartInfo = new System.Diagnostics.ProcessStartInfo(SvDlg.FileName);
                            mProc.Start();
                        }
                        catch (Exception exc) {
                            App.ShowMsgBox(exc.Message, MessageBoxButton.OK, MessageBoxImage.Exclamation);
                        }
                    });
                }
            }
            catch (System.Exception exc) {
                App.ShowMsgBox(exc.Message, MessageBoxButton.OK, MessageBoxImage.Exclamation);
            }
            finally {
                // Runs on every exit, including a cancelled dialog or a failed export; the first
                // column is restored only if it is hidden, so a cancelled dialog changes nothing.
                if (!this.DataGridCrl.Columns[0].Visible) {
                    this.DataGridCrl.Columns[0].Visible = true;
                    this.DataGridCrl.Columns[0].ShowInColumnChooser = false;
                }
            }
        }

        /// <summary>Ribbons the menu item export PDF click.</summary>
        protected void RibbonMenuItemExportPDF_Click() {
            try {
                // The PDF export reuses the print path: the file type and name travel as key/value
                // pairs in the custom EventArgs to CreateDocumentFinished, which writes and opens
                // the file and restores the first column.
                SaveFileDialog mSvDlg = new SaveFileDialog() { Filter = "Adobe Acrobat PDF (*.pdf)|*.pdf" };
                Boolean? mSvDlgResult = mSvDlg.ShowDialog();
                if (mSvDlgResult.HasValue && mSvDlgResult.Value == true) {
                    this.DataGridCrl.Columns[0].Visible = false;
                    this.DataGridCrl.Columns[0].ShowInColumnChooser = true;
                    this.CreateDocument(false, new EventArgs() {
                        EventArgument = new List<KeyValuePair<String, Object>>() {
                            new KeyValuePair<String, Object>("Filetype", "pdf"),
                            new KeyValuePair<String, Object>("Filename", mSvDlg.FileName)
                        }
                    });
                }
            }
            catch (System.Exception exc) {
                App.ShowMsgBox(exc.Message, MessageBoxButton.OK, MessageBoxImage.Exclamation);
            }
        }

        /// <summary>Creates the document.</summary>
        /// <param name="ShowInDocumentPreview">if set to <c>true</c> [show in document preview].</param>
        /// <param name="e">The <see cref="CustomTypes.EventArgs" /> instance containing the event data.</param>
        private void CreateDocument(Boolean ShowInDocumentPreview, CustomTypes.EventArgs e) {
            try {
                // The link prints the grid view. Its finished handler puts the link itself under
                // the key PrintableControlLink and appends the caller's pairs, so
                // CreateDocumentFinished gets everything in one list.
                PrintableControlLink link = new PrintableControlLink(this.DataGridCrlView);
                if (link != null) {
                    // The lambda captures ShowInDocumentPreview and the caller's EventArgs, and it
                    // is stored in a field so that the same instance can later be removed from the
                    // link's event.
                    this._CreateDocumentFinishedAction = (sender, devE) => {
                        var mEvents = new EventArgs() {
                            EventArgument = new List<KeyValuePair<String, Object>>() {
                                new KeyValuePair<String, Object>("PrintableControlLink", sender)
                            }
                        };
                        if (e.EventArgument is List<KeyValuePair<String, Object>>) {
                            ((List<KeyValuePair<String, Object>>)mEvents.EventArgument).AddRange((List<KeyValuePair<String, Object>>)e.EventArgument);
                        }
                        this.CreateDocumentFinished(ShowInDocumentPreview, mEvents);
                    };
                    link.CreateDocumentFinished += this._CreateDocumentFinishedAction;

                    // Documents are A4 landscape, with smart vertical content splitting for
                    // content wider than a page.
                    link.Landscape = true;
                    link.PaperKind = PaperKind.A4;
                    link.VerticalContentSplitting = DevExpress.XtraPrinting.VerticalContentSplitting.Smart;
                    // The first column is hidden here as well, because printing reaches this
                    // method without going through the export handlers; CreateDocumentFinished
                    // restores it.
                    this.DataGridCrl.Columns[0].Visible = false;
                    this.DataGridCrl.Columns[0].ShowInColumnChooser = true;
                    link.CreateDocument(true);
                }
            }
            catch (System.Exception exc) {
                App.ShowMsgBox(exc.Message, MessageBoxButton.OK, MessageBoxImage.Exclamation);
            }
        }

        /// <summary>Creates the document finished.</summary>
        /// <param name="ShowInDocumentPreview">if set to <c>true</c> [show in document preview].</param>
        /// <param name="e">The <see cref="EventArgs" /> instance containing the event data.</param>
        private void CreateDocumentFinished(Boolean ShowInDocumentPreview, CustomTypes.EventArgs e) {
            // Runs only when the arguments are a key/value list. Keys are matched
            // case-insensitively, so "filename" and "Filename" both work. With no link in the
            // list, nothing is shown or exported and only the first column is restored.
            if (e.EventArgument is List<KeyValuePair<String, Object>>) {
                PrintableControlLink link = null;
                String mFileType = String.Empty, mFileName = String.Empty;
                foreach (var mArg in ((List<KeyValuePair<String, Object>>)e.EventArgument)) {
                    if (mArg.Key.ToLower() == "PrintableControlLink".ToLower()) {
                        link = (PrintableControlLink)mArg.Value;
                    }
                    else if (mArg.Key.ToLower() == "Filetype".ToLower()) {
                        mFileType = mArg.Value.ToString();
                    }
                    else if (mArg.Key.ToLower() == "Filename".ToLower()) {
                        mFileName = mArg.Value.ToString();
                    }
                }

                if (link != null) {
                    // Detaches the handler stored by CreateDocument so the link no longer calls
                    // back into this control.
                    link.CreateDocumentFinished -= this._CreateDocumentFinishedAction;

                    // The license flag from the program settings is passed to the preview window;
                    // without a ViewModelBase data context it stays false.
                    Boolean mHasValidLicense = false;
                    if (this.DataContext != null && this.DataContext is ViewModel.ViewModelBase) {
                        mHasValidLicense = ((ViewModel.ViewModelBase)this.DataContext).ProgramSetting.HasValidLicense;
                    }
                    // The preview window is shown with ShowDialog, so the link is disposed only
                    // after the dialog closes.
                    if (ShowInDocumentPreview) {
                        new Finanzmanager.View.Window.DocumentPreview() { Model = link, HasValidLicense = mHasValidLicense }.ShowDialog();
                        link.Dispose();
                    }
                    // The file is written only when the type is pdf, but any non-empty name and
                    // type pair leads to an attempt to open the named file.
                    if (!String.IsNullOrEmpty(mFileName) && !String.IsNullOrEmpty(mFileType)) {
                        if (mFileType.ToLower() == "pdf") {
                            link.ExportToPdf(mFileName);
                        }
                        Task.Factory.StartNew(() => {
                            try {
                                System.Diagnostics.Process mProc = new System.Diagnostics.Process();
                                mProc.StartInfo = new System.Diagnostics.ProcessStartInfo(mFileName);
                                mProc.Start();
                            }
                            catch (Exception exc) {
                                App.ShowMsgBox(exc.Message, MessageBoxButton.OK, MessageBoxImage.Exclamation);
                            }
                        });
                    }
                    link.Dispose();
                }
                // Restores the first column hidden by CreateDocument or the PDF export, for both
                // printing and export.
                if (!this.DataGridCrl.Columns[0].Visible) {
                    this.DataGridCrl.Columns[0].Visible = true;
                    this.DataGridCrl.Columns[0].ShowInColumnChooser = false;
                }
            }
        }

        /// <summary>Updates the summary item.</summary>
        private void UpdateSummaryItem() {
            // Builds the summary source: with more than one selected row, the selected bookings;
            // otherwise every visible data row in display order, skipping group rows. The list and
            // a flag go to the view model's non-public CalculateGridSummary, and a non-null result
            // is stored in its public GridSummaryItem. Any exception is swallowed and leaves the
            // previous summary.
            try {
                List<Model.Booking> mBookings = new List<Model.Booking>();
                Boolean mHasGroupedRows = false,
                        mUseGridFilter = true;

                // A single selected row counts as no selection, so clicking one row still
                // summarizes the whole visible list.
                if (this.DataGridCrl.SelectedItems != null && this.DataGridCrl.SelectedItems.Count > 1) {
                    mUseGridFilter = false;
                    this._UpdatedSummaryBySelection = true;
                    foreach (var mBooking in this.DataGridCrl.SelectedItems) {
                        mBookings.Add(((ViewModel.Control.BookingDataRow)mBooking).Booking);
                    }
                }
                else {
                    this._UpdatedSummaryBySelection = false;
                    // Visible indexes run from 0 to VisibleRowCount - 1, so with VisibleRowCount 5
                    // the loop reads indexes 0 through 4, turning each into a row handle before
                    // checking for a group row.
                    for (int i = 0; i <= this.DataGridCrl.VisibleRowCount - 1; i++) {
                        int mHandle = this.DataGridCrl.GetRowHandleByVisibleIndex(i);
                        if (this.DataGridCrl.IsGroupRowHandle(mHandle)) {
                            mHasGroupedRows = true;
                            continue;
                        }
                        else if (this.DataGridCrl.IsValidRowHandle(mHandle)) {
                            var mRow = this.DataGridCrl.GetRow(mHandle);
                            if (mRow != null && mRow is ViewModel.Control.BookingDataRow && ((ViewModel.Control.BookingDataRow)mRow).Booking != null) {
                                mBookings.Add(((ViewModel.Control.BookingDataRow)mRow).Booking);
                            }
                        }
                    }
                    // The flag passed along is true only when the grid has no filter string, no
                    // search is flagged and no group rows were met; with a selection it is always
                    // false.
                    mUseGridFilter = String.IsNullOrEmpty(this.DataGridCrl.FilterString) && !this._SearchInProgress && !mHasGroupedRows;
                }

                if (this.DataContext != null) {
                    // Reflection binds by name and visibility: if CalculateGridSummary is renamed
                    // or made public, GetMethod returns null, and if its parameters change, Invoke
                    // throws. In both cases the summary stays unchanged.
                    MethodInfo mCalculateGridItem = this.DataContext.GetType().GetMethod("CalculateGridSummary", BindingFlags.NonPublic | BindingFlags.Instance);
                    if (mCalculateGridItem != null) {
                        var mCalculatedItem = mCalculateGridItem.Invoke(this.DataContext, new Object[] { mBookings, mUseGridFilter });
                        if (mCalculatedItem != null) {
                            PropertyInfo mGridSummaryItem = this.DataContext.GetType().GetProperty("GridSummaryItem", BindingFlags.Public | BindingFlags.Instance);
                            if (mGridSummaryItem != null) {
                                mGridSummaryItem.SetValue(this.DataContext, mCalculatedItem, null);
                            }
                        }
                    }
                }
            }
            catch (Exception) { }
        }

        /// <summary>Handles the PropertyChanged event of the DataGridCrl control.</summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="PropertyChangedEventArgs" /> instance containing the event data.</param>
        public void DataGridCrl_PropertyChanged(Object sender, PropertyChangedEventArgs e) {
            // Every change in the visible row count restarts the summary timer, so the
            // recalculation runs once the count has settled.
            if (e.PropertyName == "VisibleRowCount") {
                this._StartUpdateSummaryItem.Stop();
                this._StartUpdateSummaryItem.Start();

                // The one-time best fit waits until the grid has at least one visible row, then
                // clears its flag so it never repeats.
                if (this._UseBestFitForColumns && this.DataGridCrl.VisibleRowCount > 0) {
                    this.DataGridCrlView.BestFitMode = BestFitMode.Smart;
                    this.DataGridCrlView.BestFitColumns();
                    this._UseBestFitForColumns = false;
                }
            }
        }

        /// <summary>
        /// Stopped first so that one burst of changes gives one recalculation.
        /// </summary>
        private void StartUpdateSummaryItem_Tick(Object sender, System.EventArgs e) {
            this._StartUpdateSummaryItem.Stop();

            // Clearing the quick search re-arms the jump to the top. The next non-empty search
            // text focuses row 0 once, and later ticks with the same or changed text do not
            // refocus until the box has been emptied again.
            if (String.IsNullOrEmpty(this.TxtQuickSearch.SearchText) && this._ScrolledDataGridToTop) {
                this._ScrolledDataGridToTop = false;
            }
            if (!this._ScrolledDataGridToTop && !String.IsNullOrEmpty(this.TxtQuickSearch.SearchText)) {
                this._ScrolledDataGridToTop = true;
                this.DataGridCrl.View.FocusedRowHandle = 0;
            }
            this.UpdateSummaryItem();
        }

        /// <summary>Handles the SelectionChanged event of the DataGridCrl control.</summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="GridSelectionChangedEventArgs" /> instance containing the event data.</param>
        public void DataGridCrl_SelectionChanged(Object sender, GridSelectionChangedEventArgs e) {
            // Multi-row selections always restart the summary timer. A change down to one or no
            // selected rows does so only if the current summary came from a selection, so plain
            // row clicks cause no recalculation.
            if (e.Source != null && e.OriginalSource is DataControlBase) {
                if (((DataControlBase)e.OriginalSource).SelectedItems != null && ((DataControlBase)e.OriginalSource).SelectedItems.Count > 1) {
                    this._StartUpdateSummaryItem.Stop();
                    this._StartUpdateSummaryItem.Start();
                }
                else {
                    if (this._UpdatedSummaryBySelection) {
                        this._StartUpdateSummaryItem.Stop();
                        this._StartUpdateSummaryItem.Start();
                    }
                }
            }
        }

        /// <summary>Assigns the mouse gesutures.</summary>
        private void AssignMouseGesutures() {
            // Maps a right and a left swipe to commands that call, by name, the view model's
            // non-public methods SwipeRightMousebuttonRight and SwipeRightMousebuttonLeft.
            Dictionary<System.Windows.Input.ICommand, List<SimpleMouseGestures.EGestureDirections>> mCommands = new Dictionary<System.Windows.Input.ICommand, List<SimpleMouseGestures.EGestureDirections>>() {
                { new Finanzmanager.Utilities.CustomTypes.RelayCommand(o => this.ExecuteMouseGesture("SwipeRightMousebuttonRight"), null, false), new List<SimpleMouseGestures.EGestureDirections> { SimpleMouseGestures.EGestureDirections.right } },
                { new Finanzmanager.Utilities.CustomTypes.RelayCommand(o => this.ExecuteMouseGesture("SwipeRightMousebuttonLeft"), null, false), new List<SimpleMouseGestures.EGestureDirections> { SimpleMouseGestures.EGestureDirections.left } },
            };
            // Constructing the gesture manager with the grid and the command map is all the wiring
            // done here.
            SimpleMouseGestures mGestureMgr = new SimpleMouseGestures(this.DataGridCrl, mCommands);
        }

        /// <summary>Executes the mouse gesture.</summary>
        /// <param name="MethodName">Name of the method.</param>
        private void ExecuteMouseGesture(String MethodName) {
            // The method is looked up on the current data context each time, so a view model
            // assigned later is used. Nothing happens if the method is missing, and the gesture
            // time is recorded only when a method is invoked.
            var mMethod = this.DataContext.GetType().GetMethod(MethodName, BindingFlags.NonPublic | BindingFlags.Instance);
            if (mMethod != null) {
                this._LastMouseGestureDetected = DateTime.Now;
                mMethod.Invoke(this.DataContext, null);
            }
        }

        /// <summary>Handles the ShowGridMenu event of the DataGrid view control.</summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="GridMenuEventArgs" /> instance containing the event data.</param>
        private void DataGridCrlView_ShowGridMenu(Object sender, GridMenuEventArgs e) {
            // Row cell menus requested within 500 ms of an executed gesture are marked handled, so
            // finishing a gesture does not also open the menu. Example: after a gesture at t = 0
            // ms, a menu at 450 ms is suppressed and one at 600 ms is shown.
            if (e.MenuType.Equals(GridMenuType.RowCell)) {
                DateTime mLastGestureDetected = this._LastMouseGestureDetected;
                if ((DateTime.Now - mLastGestureDetected) <= new TimeSpan(0, 0, 0, 0, 500)) {
                    e.Handled = true;
                }
            }
        }

        /// <summary>Handles the CustomRowFilter event of GridControl.</summary>
        /// <param name="sender">GridControl.</param>
        /// <param name="e">The <see cref="DevExpress.Xpf.Grid.RowFilterEventArgs" /> instance containing the event data.</param>
        private void DataGridCrl_CustomRowFilter(object sender, DevExpress.Xpf.Grid.RowFilterEventArgs e) {
            // Takes over row filtering only when the filter string mentions [Booking.Tags]; for
            // other filters it returns without setting Handled and leaves the row to the grid.
            try {
                String mFilter = ((GridControl)e.Source).FilterString;
                String mCheck = "[Booking.Tags]";
                if (!mFilter.Contains(mCheck)) {
                    return;
                }

                // Without an ICollection items source the row is marked handled without setting
                // Visible.
                List<Object> mDataSource = this.GetDataGridItems();
                if (mDataSource == null) {
                    e.Handled = true;
                    return;
                }

                String mCheckClean = mCheck.Replace("[", "");
                mCheckClean = mCheckClean.Replace("]", "");

                // A new Booking is filled from the row's booking via RefreshObject, and its Tags
                // are then replaced, so the test values are set on this new object rather than on
                // the row item; ListSourceRowIndex indexes the items source list.
                Model.Booking mBooking = new Model.Booking();
                mBooking.RefreshObject(this.GetPropValue<Model.Booking>(mDataSource[e.ListSourceRowIndex], "Booking"));

                List<Model.Tag> mValue = this.GetPropValue<List<Tag>>(mDataSource[e.ListSourceRowIndex], mCheckClean);
                Finanzmanager.CustomTypes.List<Tag> mNewValue = new Finanzmanager.CustomTypes.List<Tag>(true, ",");
                mNewValue.AddRange(mValue);
                mBooking.Tags = mNewValue;

                // "Booking." is removed from the whole filter so that field paths compile against
                // Model.Booking itself; for example "[Booking.Tags] In ('A', 'B')" becomes "[Tags]
                // In ('A', 'B')". The In check is made before the removal.
                Boolean mMultipleChecks = mFilter.Contains(mCheck + " In (");
                mFilter = mFilter.Replace("Booking.", "");
                Func<Object, Object> mCompiledFilter = CriteriaCompiler.ToUntypedDelegate(CriteriaOperator.Parse(mFilter), CriteriaCompilerDescriptor.Get<Model.Booking>());

                // For an In list, each tag is tested alone on the new booking, and the row is
                // shown at the first tag for which the compiled filter returns true. If none does,
                // Visible keeps the last tested result. With tags Rent and Food, Rent is tested
                // first, then Food. A null compiled filter counts as true.
                if (mMultipleChecks) {
                    foreach (Model.Tag mToTest in mNewValue) {
                        Finanzmanager.CustomTypes.List<Tag> mNewValueTest = new Finanzmanager.CustomTypes.List<Tag>(true, ",") { mToTest };
                        mBooking.Tags = mNewValueTest;
                        Object mTestResult = mCompiledFilter == null ? true : mCompiledFilter(mBooking);
                        if (mTestResult != null && mTestResult is Boolean) {
                            e.Visible = Convert.ToBoolean(mTestResult);
                            if (e.Visible) {
                                break;
                            }
                        }
                    }
                    // Rows without any tag are shown when the filter contains 'Empty', the edit
                    // value that DataGridCrlView_ShowFilterPopup gives its empty entry.
                    if (Regex.IsMatch(mFilter, "('Empty')+") && mNewValue.Count <= 0) {
                        e.Visible = true;
                    }
                }
                else {
                    // Other tag filters are evaluated once against the booking with its full tag
                    // list; a non-Boolean result leaves Visible unchanged.
                    Object mTestResult = mCompiledFilter == null ? true : mCompiledFilter(mBooking);
                    if (mTestResult != null && mTestResult is Boolean) {
                        e.Visible = Convert.ToBoolean(mTestResult);
                    }
                }

                // Handled makes the grid use the Visible value set here; an exception skips this
                // line and leaves the row to the grid.
                e.Handled = true;
            }
            catch (Exception) { }
        }

        /// <summary>Handles the ShowFilterPopup event of GridView.</summary>
        /// <param name="sender">GridView.</param>
        /// <param name="e">The <see cref="DevExpress.Xpf.Grid.FilterPopupEventArgs" /> instance containing the event data.</param>
        private void DataGridCrlView_ShowFilterPopup(object sender, DevExpress.Xpf.Grid.FilterPopupEventArgs e) {
            // Replaces the filter popup for the tags column with one entry per distinct tag found
            // in any row, plus a leading empty entry whose EditValue "Empty" is what
            // DataGridCrl_CustomRowFilter looks for.
            if (e.Column.FieldName == "Booking.Tags") {
                String mCheck = "[Booking.Tags]";
                ICollection mDataSource = this.GetDataGridItems();
                if (mDataSource == null) {
                    e.Handled = true;
                    return;
                }

                List<Model.Tag> mTags = new List<Model.Tag>();
                String mCheckClean = mCheck.Replace("[", "");
                mCheckClean = mCheckClean.Replace("]", "");

                // Duplicates are dropped with List.Contains, so which tags count as the same
                // depends on how Tag compares for equality.
                foreach (Object lItem in mDataSource) {
                    foreach (Model.Tag mTag in this.GetPropValue<List<Tag>>(lItem, mCheckClean)) {
                        if (!mTags.Contains(mTag)) {
                            mTags.Add(mTag);
                        }
                    }
                }

                List<CustomComboBoxItem> PopupItems = new List<CustomComboBoxItem>();
                // Needs an attached view model for the localized label, which is looked up with a
                // German default text.
                String mEmptyLngText = this.DataContextViewModel.lng.GetValue("Global", "FilterEmpty", "(Leer)");
                PopupItems.Add(new CustomComboBoxItem() { DisplayValue = mEmptyLngText, EditValue = "Empty" });
                mTags.ForEach(lTag => {
                    PopupItems.Add(new CustomComboBoxItem() { DisplayValue = lTag.Name, EditValue = lTag.Name });
                });
                e.ComboBoxEdit.ItemsSource = PopupItems;
            }
        }

        /// <summary>
        /// Returns the items source as a new list in enumeration order, or null when there is no
        /// source or it does not implement ICollection.
        /// </summary>
        private List<Object> GetDataGridItems() {
            if (this.DataGridCrl.ItemsSource != null) {
                ICollection mDataGridItems = this.DataGridCrl.ItemsSource as ICollection;
                if (mDataGridItems != null) {
                    return mDataGridItems.Cast<Object>().ToList();
                }
            }
            return null;
        }

        /// <summary>
        /// Follows a dotted property path by reflection: Booking.Tags reads Booking from the row,
        /// then Tags from that. A null step or a missing public property returns default(T), and
        /// the final value is cast to T.
        /// </summary>
        private T GetPropValue<T>(Object Obj, String Name) {
            foreach (String mValue in Name.Split('.')) {
                if (Obj == null) {
                    return default(T);
                }
                System.Reflection.PropertyInfo mPropInfo = Obj.GetType().GetProperty(mValue);
                if (mPropInfo == null) {
                    return default(T);
                }
                Obj = mPropInfo.GetValue(Obj, null);
            }
            return (T)Obj;
        }

        private void DataGridCrlView_FilterEditorCreated(Object sender, DevExpress.Xpf.Grid.FilterEditorEventArgs e) {
        }
        #endregion

        #region Methods:Multiple-Change
        /// <summary>Handles the ItemClick event of the BbiChangeCategory control.</summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="DevExpress.Xpf.Bars.ItemClickEventArgs" /> instance containing the event data.</param>
        private void BbiChangeCategory_ItemClick(Object sender, DevExpress.Xpf.Bars.ItemClickEventArgs e) {
            // Each bulk-change button shows only its own editor in the shared popup, and
            // BtnMultipleChangesOk_Click decides what to apply from which editor is visible.
            this.MultiChangeCmbSelectBankAccount.Visibility = Visibility.Collapsed;
            this.MultiChangeCmbSelectCategory.Visibility = Visibility.Visible;
            this.MultiChangeTxtPurpose.Visibility = Visibility.Collapsed;
            this.MultipleChangePopup.IsOpen = true;
        }

        /// <summary>Handles the ItemClick event of the BbiChangeBankAccount control.</summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="DevExpress.Xpf.Bars.ItemClickEventArgs" /> instance containing the event data.</param>
        private void BbiChangeBankAccount_ItemClick(Object sender, DevExpress.Xpf.Bars.ItemClickEventArgs e) {
            this.MultiChangeCmbSelectBankAccount.Visibility = Visibility.Visible;
            this.MultiChangeCmbSelectCategory.Visibility = Visibility.Collapsed;
            this.MultiChangeTxtPurpose.Visibility = Visibility.Collapsed;
            this.MultipleChangePopup.IsOpen = true;
        }

        /// <summary>Handles the ItemClick event of the BbiChangePurpose control.</summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="DevExpress.Xpf.Bars.ItemClickEventArgs" /> instance containing the event data.</param>
        private void BbiChangePurpose_ItemClick(Object sender, DevExpress.Xpf.Bars.ItemClickEventArgs e) {
            this.MultiChangeCmbSelectBankAccount.Visibility = Visibility.Collapsed;
            this.MultiChangeCmbSelectCategory.Visibility = Visibility.Collapsed;
            this.MultiChangeTxtPurpose.Visibility = Visibility.Visible;
            // The purpose text box is cleared and focused so the new text can be typed right away.
            this.MultiChangeTxtPurpose.Text = "";
            this.MultipleChangePopup.IsOpen = true;
            this.MultiChangeTxtPurpose.Focus();
        }

        /// <summary>Handles the Click event of the BtnMultipleChangesAbort control.</summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="RoutedEventArgs" /> instance containing the event data.</param>
        private void BtnMultipleChangesAbort_Click(Object sender, RoutedEventArgs e) {
            // Closing without applying leaves the selection and the editors as they are.
            this.MultipleChangePopup.IsOpen = false;
        }

        /// <summary>Handles the Click event of the BtnMultipleChangesOk control.</summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="RoutedEventArgs" /> instance containing the event data.</param>
        private void BtnMultipleChangesOk_Click(Object sender, RoutedEventArgs e) {
            // Applies the visible editor's value to all selected rows through the view model's
            // public ChangeMultipleBookings, called by reflection with the row list and the value.
            // Without a data context or such a method nothing happens and the popup stays open.
            if (this.DataContext == null) {
                return;
            }
            MethodInfo mChangeObjects = this.DataContext.GetType().GetMethod("ChangeMultipleBookings");
            if (mChangeObjects == null) {
                return;
            }

            // Category and bank account pass the selected combo item as it is, and the purpose is
            // wrapped in an anonymous object with Identifier "Purpose" and the text as Value. If
            // no editor is visible, null is passed.
            Object mValueToSet = null;
            if (this.MultiChangeCmbSelectCategory.Visibility == Visibility.Visible) {
                mValueToSet = this.MultiChangeCmbSelectCategory.SelectedItem;
            }
            if (this.MultiChangeCmbSelectBankAccount.Visibility == Visibility.Visible) {
                mValueToSet = this.MultiChangeCmbSelectBankAccount.SelectedItem;
            }
            if (this.MultiChangeTxtPurpose.Visibility == Visibility.Visible) {
                mValueToSet = new { Identifier = "Purpose", Value = this.MultiChangeTxtPurpose.Text };
            }

            List<Object> mObjects = new List<Object>();
            // GetRow maps each selected handle to its row object, the same row objects
            // UpdateSummaryItem casts to BookingDataRow, and they are passed in the order of the
            // selected handles.
            foreach (Int32 mRowHandle in this.DataGridCrl.GetSelectedRowHandles()) {
                mObjects.Add(this.DataGridCrl.GetRow(mRowHandle));
            }
            mChangeObjects.Invoke(this.DataContext, new Object[] { mObjects, mValueToSet });

            this.MultipleChangePopup.IsOpen = false;
        }
        #endregion
    }
}
