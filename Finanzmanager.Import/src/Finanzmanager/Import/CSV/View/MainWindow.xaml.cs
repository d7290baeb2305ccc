/*
 * Loads a CSV or text file into a grid, lets the user assign import fields such as date, amount,
 * category or purpose to its columns, and turns the visible rows into ImportBooking objects when
 * the user confirms. On Loaded, the window registers a listener for grid column changes and reads
 * the last used configuration from an XML settings file. It then detects the delimiter and reads
 * the file into CsvDataTable. Whenever the grid's visible columns change, DataGridColumnChanged
 * reorders the columns from the stored configuration and guesses each column's type from that
 * configuration or from the cell contents. Two flags control the flow: _IsOnStartUp stops property
 * setters from re-reading the file before loading has finished, and
 * _ColumnProgrammaticallyReorderInProgress keeps column moves made by the code from being written
 * back to the settings file. Column assignments, positions, the last used configuration and the
 * extended reader switch are all stored in the same XML file.
 */
using DevExpress.Data.Filtering;
using DevExpress.Xpf.Bars;
using DevExpress.Xpf.Core;
using DevExpress.Xpf.Core.FilteringUI;
using DevExpress.Xpf.Editors;
using DevExpress.Xpf.Grid;
using Finanzmanager.Import.CSV.View.Model;
using Finanzmanager.Model;
using Finanzmanager.Utilities;
using Finanzmanager.Utilities.Logging;
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Data.Common;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Xml.Linq;
using Math = System.Math;

namespace Finanzmanager.Import.CSV.View
{
    public partial class MainWindow : ThemedWindow, INotifyPropertyChanged
    {
        #region Constructor

        /// <summary>
        /// Takes the file to show, the UI language and the licence flag. It only wires up handlers
        /// and fills fields. Nothing is read from disk here except the logger setup; file reading
        /// starts in MainWindow_Loaded.
        /// </summary>
        public MainWindow(string FilePath, bool UseEnglishTranslation, bool HasValidLicense)
        {
            this.InitializeComponent();
            // Loading is deferred to the Loaded event so that the grid and its view exist before
            // columns are generated and inspected.
            this.Loaded += MainWindow_Loaded;
            // Routes every row filter decision through DataGrid_CustomRowFilter, which compares
            // typed copies of dates and amounts instead of raw text.
            this.DataGrid.CustomRowFilter += DataGrid_CustomRowFilter;
            // The log file goes into a subfolder of the APPDATA environment path, the same folder
            // SettingsFolder uses for the XML settings.
            this.LogWriter = new Logger(Logger.ELogLevel.All, "1", Path.Combine(Environment.GetEnvironmentVariable("APPDATA"), @"SybeTro\CSV-Import.log"));
            this.UseEnglish = UseEnglishTranslation;
            this.HasValidLicense = HasValidLicense;

            this.DataGridView.ShowGridMenu += DataGridView_ShowGridMenu;
            // Binds the static DeleteCommand to DeleteSelectedRows, so the command and the context
            // menu item remove rows the same way.
            this.CommandBindings.Add(new CommandBinding(MainWindow.DeleteCommand, this.DeleteSelectedRows));
            this.DataGridView.MouseDoubleClick += DataGridView_MouseDoubleClick;

            // These display strings must match the cases handled in the SelectedDelimiter setter
            // and the values its getter returns; otherwise the combo box cannot show the current
            // delimiter.
            this.CmbDelimiter.ItemsSource = this.UseEnglish ? new List<string>() { "Comma (,)", "Semicolon (;)", "Tab" } : new List<string>() { "Komma (,)", "Semikolon (;)", "Tab" };
            // Both languages use the same two entries, because the SelectedEncoding getter and
            // setter compare against exactly these strings.
            this.CmbEncoding.ItemsSource = this.UseEnglish ? new List<string>() { "Ansi (Standard)", "Utf8" } : new List<string>() { "Ansi (Standard)", "Utf8" };
            // The window is its own binding source, so the XAML binds directly to properties such
            // as SelectedDelimiter, SelectedEncoding and CsvDataTable.
            this.DataContext = this;
            // Setting FilePath here does not read the file: _IsOnStartUp is still true, and only
            // ApplyFile in MainWindow_Loaded triggers the first read.
            this.FilePath = FilePath;

            this.ToolTip = this.UseEnglish ? "Allows the use of default values for CSV files stored in a separate file." + Environment.NewLine + "To create a new configuration, typing a name in this field and then press '+'" :
                "Ermöglicht das Verwenden von Voreinstellungen für Csv-Dateien." + Environment.NewLine + "Eine neue Konfiguration erstellen Sie, indem Sie einen Namen eingeben und anschließen auf ‚+‘ klicken.";
        }

        #endregion Constructor

        #region Enum

        /// <summary>
        /// Selects the text encoding used by both DetermineDelimiter and ReadCsvFile: Ansi maps to
        /// Encoding.Default and Utf8 to Encoding.UTF8.
        /// </summary>
        public enum EEncoding
        {
            Ansi = 0, Utf8 = 1
        }

        #endregion Enum

        #region Private Fields

        private string _FilePath = string.Empty;
        private string _Delimiter = string.Empty;
        private string _SelectedConfigName = "Default";

        private const string SETTINGS_CONFIG_FILENAME = "ImportSettings.xml";
        private const double DEFAULT_COLUMN_WIDTH = 140;
        /// <summary>
        /// Compared with &gt;=, so a column or row that reaches exactly 55 percent still counts as
        /// a match in DetermineColumnTypeByRowValues and GetIndexOfDataRowBeginning.
        /// </summary>
        private const int MATCH_PERCENTAGE = 55; //Gibt an, wie viele Prozent (%) der Inhalte einer Spalte mit der Form der Zuordnung übereinstimmen müssen, um als Standard genommen zu werden.
        /// <summary>
        /// Sentinel returned by GetConfigFileColumnPosition when no usable position is stored.
        /// DataGridColumnChanged skips moving a column that gets this value.
        /// </summary>
        private const int NO_COLUMN_VISIBLE_INDEX = -99;
        /// <summary>
        /// Written to ImportBooking.Kind for negative amounts in a combined column, and for every
        /// amount from a column typed as an expenditure.
        /// </summary>
        private const string KIND_EXPENDITURE = "Ausgabe";
        /// <summary>
        /// Written to ImportBooking.Kind for zero or positive amounts in a combined column, and for
        /// every amount from a revenue column.
        /// </summary>
        private const string KIND_REVENUE = "Einnahmen";

        /// <summary>
        /// Backing field of CsvDataTable, the table the grid shows. Rows deleted in the grid are
        /// removed from it directly.
        /// </summary>
        private DataTable _CsvDataTable;
        private EEncoding _FileEncoding;
        private List<string> _ColumnConfigNames;
        /// <summary>
        /// Stays true until MainWindow_Loaded has finished. While it is true, the setters of
        /// FileEncoding, Delimiter, SelectedConfigName and UseExtendedCsvReader neither re-read the
        /// file nor, in the case of SelectedConfigName, write LastUsed to the XML.
        /// </summary>
        private bool _IsOnStartUp = true;
        private bool _ColumnProgrammaticallyReorderInProgress; //Wie ein Semaphore soll dieser die Änderung der Position einer Spalte vergegenwärtigen. Im anderen Fall würde durch das ändern der Spaltenposition durch das Programm die Konfigurationsdatei überschrieben. 

        /// <summary>
        /// Static so that XAML input bindings can refer to it. The handler is attached per window
        /// in the constructor.
        /// </summary>
        public static RoutedCommand DeleteCommand = new RoutedCommand();
        #endregion Private Fields

        #region Public Properties

        /// <summary>
        /// Set to a new list only when the OK button succeeds, so it stays null if the window is
        /// closed any other way.
        /// </summary>
        public List<ImportBooking> ImportedValues { get; set; }

        public bool HasValidLicense { get; set; }

        bool UseEnglish { get; set; }

        private Logger LogWriter;

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Raised by each property setter, sometimes twice, so that a dependent display property
        /// such as SelectedDelimiter refreshes together with its source.
        /// </summary>
        protected void OnPropertyChanged(string PropertyName)
        {
            this.PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(PropertyName));
        }

        /// <summary>
        /// Pfad der zu Importierenden Datei.
        /// </summary>
        public string FilePath
        {
            get { return this._FilePath; }
            set
            {
                this._FilePath = value;
                this.OnPropertyChanged("FilePath");
            }
        }

        /// <summary>
        /// Daten der Csv in Form einer Datentabelle.
        /// </summary>
        public DataTable CsvDataTable
        {
            get { return this._CsvDataTable; }
            set
            {
                this._CsvDataTable = value;
                // Detaches the VisibleIndex listeners from the columns that are still in the grid.
                // DataGridColumnChanged attaches listeners to the regenerated columns afterwards.
                this.UnbindColumnVisibleIndexChanged();

                this.OnPropertyChanged("CsvDataTable");
            }
        }

        /// <summary>
        /// Gibt an, welche Codierung beim einlesen/komponieren verwendet werden soll.
        /// </summary>
        public EEncoding FileEncoding
        {
            get { return this._FileEncoding; }
            set
            {
                this._FileEncoding = value;
                this.OnPropertyChanged("FileEncoding");
                this.OnPropertyChanged("SelectedEncoding");
                // A new encoding can change how characters decode, so the whole file is read again
                // with the current delimiter.
                if (!this._IsOnStartUp) this.CsvDataTable = this.ReadCsvFile(this.FilePath);
            }
        }

        /// <summary>
        /// Zeichenkette der ausgewählten Trennung der Felder (Spalten) der CSV - Datei.
        /// </summary>
        public string SelectedDelimiter
        {
            // Maps the stored delimiter back to the display text. Any value other than a comma or
            // a tab, including an empty string, is shown as semicolon.
            get
            {
                if (this.Delimiter == ",")
                {
                    return this.UseEnglish ? "Comma (,)" : "Komma (,)";
                }
                else if (this.Delimiter == "\t")
                {
                    return "Tab";
                }
                return this.UseEnglish ? "Semicolon (;)" : "Semikolon (;)";
            }
            set
            {
                // Null or empty input from the combo box is ignored, so clearing the selection
                // keeps the current delimiter.
                if (!string.IsNullOrEmpty(value))
                {
                    switch (value)
                    {
                        case "Komma (,)":
                        case "Comma (,)":
                            this.Delimiter = ",";
                            break;

                        case "Tab":
                            this.Delimiter = "\t";
                            break;

                        // Any unrecognised text falls back to a semicolon. Setting Delimiter then
                        // re-reads the file once startup is over.
                        default:
                            this.Delimiter = ";";
                            break;
                    }
                }
            }
        }

        /// <summary>
        /// Zeichenkette der ausgewählten Codierung der CSV - Datei.
        /// </summary>
        public string SelectedEncoding
        {
            get
            {
                // Every value other than Ansi is reported as Utf8, matching the two entries in
                // CmbEncoding.
                return this.FileEncoding == EEncoding.Ansi ? "Ansi (Standard)" : "Utf8";
            }
            set
            {
                if (!string.IsNullOrEmpty(value))
                {
                    // Only the exact text "Ansi (Standard)" selects Ansi; any other non-empty text
                    // selects Utf8 and, through the FileEncoding setter, re-reads the file.
                    if (value == "Ansi (Standard)") this.FileEncoding = EEncoding.Ansi;
                    else this.FileEncoding = EEncoding.Utf8;
                }
            }
        }

        /// <summary>
        /// Trennung / Delimiter der Werte der CSV - Datei. Wie z.B. Semikolon.
        /// </summary>
        public string Delimiter
        {
            get { return this._Delimiter; }
            set
            {
                this._Delimiter = value;
                this.OnPropertyChanged("Delimiter");
                this.OnPropertyChanged("SelectedDelimiter");
                // ApplyFile writes _Delimiter directly instead of going through this setter, so an
                // automatically detected delimiter does not cause a second read of the same file.
                if (!string.IsNullOrEmpty(this._Delimiter) && !this._IsOnStartUp) this.CsvDataTable = this.ReadCsvFile(this.FilePath);
            }
        }

        private string SettingsFolder
        {
            get
            {
                // Both ColumnConfigFilePath and the log path place their files in this folder
                // under APPDATA.
                var Back = Path.Combine(Environment.GetEnvironmentVariable("APPDATA"), "SybeTro");
                return Back;
            }
        }

        /// <summary>
        /// Name der verwendeten Konfiguration / des Settings.
        /// </summary>
        public string SelectedConfigName
        {
            get { return this._SelectedConfigName; }
            set
            {
                this._SelectedConfigName = value;
                this.OnPropertyChanged("SelectedConfigName");
                // Marks the chosen configuration as LastUsed in the XML so the next window opens
                // with it. This is skipped during startup, when the name comes from the file
                // itself.
                if (!this._IsOnStartUp) this.SetConfigFileLastUsed(value);
                // Re-reading the file regenerates the grid columns, so DataGridColumnChanged
                // applies the newly chosen configuration's positions and types.
                if (!string.IsNullOrEmpty(this._SelectedConfigName) && !this._IsOnStartUp) this.CsvDataTable = this.ReadCsvFile(this.FilePath);
            }
        }

        /// <summary>
        /// Pfad der Datei in welcher Inhalt, Einstellungen, Batch-Daten gepsicht werden.
        /// </summary>
        private string ColumnConfigFilePath
        {
            get
            {
                return Path.Combine(SettingsFolder, MainWindow.SETTINGS_CONFIG_FILENAME);
            }
        }

        /// <summary>
        /// Liste der SpaltenKonfigurationen.
        /// </summary>
        public List<string> ColumnConfigNames
        {
            get { return this._ColumnConfigNames; }
            set
            {
                this._ColumnConfigNames = value;
                this.OnPropertyChanged("ColumnConfigNames");
            }
        }

        /// <summary>
        /// Gibt an, ob der "neue" Leser für Csv-Dateien verwendet werden soll.
        /// </summary>
        public bool UseExtendedCsvReader
        {
            // Not cached: every read loads the XML file again through GetConfigExtendedCsvReader.
            get { return this.GetConfigExtendedCsvReader(); }
            set
            {
                this.SetConfigExtendedCsvReader(value);
                this.OnPropertyChanged("UseExtendedCsvReader");
                // The switch changes how multi-line quoted values are split, so the table is
                // rebuilt.
                if (!string.IsNullOrEmpty(this._Delimiter) && !this._IsOnStartUp) this.CsvDataTable = this.ReadCsvFile(this.FilePath);
            }
        }

        #endregion Public Properties

        #region Public Properties - Translatable

        /// <summary>
        /// The translatable properties below are bound from XAML and choose their English or German
        /// text from UseEnglish. They raise no change notification, because the language is fixed
        /// in the constructor.
        /// </summary>
        public string WindowTitle
        {
            get { return this.UseEnglish ? "CSV Configuration" : "CSV Einstellungen"; }
        }

        public string TxtDelimiter
        {
            get { return this.UseEnglish ? "Delimiter:" : "Trennzeichen:"; }
        }

        public string TxtEncoding
        {
            get { return this.UseEnglish ? "File format:" : "Dateiformat:"; }
        }

        public string AssignColumnInfo
        {
            get { return this.UseEnglish ? "After double-click on a column header, you can assign a data field." : "Per Doppelklick auf einen Spaltenkopf können Sie einer Spalte ein Datenfeld zuordnen."; }
        }

        public string NotMatchingConfig
        {
            get { return this.UseEnglish ? "Maybe this config does not fit to this csv file." : "Es scheint, als passt die gespeicherte Konfiguration nicht zu dieser Csv-Datei."; }
        }

        public string TxtSelectCsvConfig
        {
            get { return this.UseEnglish ? "Csv-Config:" : "Einstellung:"; }
        }

        public string AssignColumnMenuItem
        {
            get { return this.UseEnglish ? "Specify data field" : "Spalte zuordnen"; }
        }

        public string TxtUseExtendedCsvReader
        {
            get { return this.UseEnglish ? "Use extended csv read modus?" : "Erweiterten Einlesemodus verwenden?"; }
        }

        #endregion Public Properties - Translatable

        #region Private Methods

        /// <summary>
        /// Ereignis welches ausgelöst wird, sobald diese Seite angezeigt wird / geladen ist.
        /// </summary>
        private void MainWindow_Loaded(object sender, RoutedEventArgs e)
        {
            // Registers the column-change listener before any table is assigned, so the first
            // generated columns are already typed and positioned.
            this.InitializeDataGrid();
            // Fills the configuration combo box. If the file has no named keys, the list still
            // contains Default.
            this.ColumnConfigNames = this.GetAllColumnConfigNames();
            // Runs while _IsOnStartUp is still true, so the setter neither rewrites LastUsed nor
            // reads the file. The single read happens in ApplyFile below.
            this.SelectedConfigName = this.GetConfigFileLastUsed();

            this.ApplyFile(this.FilePath);

            // Cleared only after the first read, so from now on combo box changes re-read the
            // file.
            this._IsOnStartUp = false;
        }

        /// <summary>
        /// Übernimmt die eingegebenen Daten in das DataGrid.
        /// </summary>
        /// <param name="File">Die einzulesende Datei.</param>
        private void ApplyFile(string File)
        {
            // The result is null when detection failed (the error has already been shown) and an
            // empty string when the file does not exist. Any other result is a comma, semicolon or
            // tab.
            var lDelimiter = this.DetermineDelimiter(File);

            // On a detection error, the current table and grid stay as they are.
            if (lDelimiter == null) return;

            if (lDelimiter != this.Delimiter)
            {
                // The backing field is set directly to avoid the Delimiter setter's own re-read.
                // The notifications below still update the combo box.
                this._Delimiter = lDelimiter;
                this.OnPropertyChanged("Delimiter");
            }

            // For a missing file, the delimiter is now empty and ReadCsvFile shows its "not found"
            // message and returns an empty table.
            this.CsvDataTable = this.ReadCsvFile(File);
        }

        /// <summary>
        /// Ausgeführt, sobald der Dateiauswahldialog angezeigt wird.
        /// </summary>
        private void BtnOpenFileEdit_DefaultButtonClick(object sender, RoutedEventArgs e)
        {
            var lDialog = new OpenFileDialog()
            {
                Filter = "CSV oder Textdatei (*.csv, *.txt)|*.csv;*.txt"
            };

            var result = lDialog.ShowDialog();

            // ShowDialog returns a nullable bool; cancelling or closing the dialog gives false,
            // which keeps the current file and table.
            if (result == true)
            {
                this.FilePath = lDialog.FileName;
                this.ApplyFile(this.FilePath);
            }
        }

        /// <summary>
        /// Ausgeführt, sobald der Button (Aktualisieren) gedrückt wird.
        /// </summary>
        private void BtnRefreshFile_Click(object sender, RoutedEventArgs e)
        {
            // The file is checked first so the user sees a specific message. ApplyFile then
            // detects the delimiter again, because the file may have changed.
            if (File.Exists(this.FilePath)) this.ApplyFile(this.FilePath);
            else MessageBox.Show(this.UseEnglish ? "The specified file does not longer exists." : "Die angegebene Datei gibt es nicht mehr.", "Import", MessageBoxButton.OK, MessageBoxImage.Exclamation);
        }

        /// <summary>
        /// Button der Symbolleiste Spaltenauswahl ausgeführt.
        /// </summary>
        private void BarButtonItem_ItemClick(object sender, ItemClickEventArgs e)
        {
            // Column menu items get a GridColumnMenuInfo as their DataContext, which leads to the
            // column the menu was opened on.
            if (sender != null && sender is BarButtonItem)
            {
                var lSender = (BarButtonItem)sender;
                if (lSender.DataContext != null && lSender.DataContext is GridColumnMenuInfo)
                {
                    this.OpenColumnChooser(((GridColumnMenuInfo)lSender.DataContext).Column);
                }
            }
        }

        /// <summary>
        /// Erstellt einen Namen für eine neue SpaltenKonfiguration.
        /// </summary>
        private void BtnAddConfig_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Count() on a string counts its characters, so a name needs at least two
                // characters: "A" is rejected, "AB" is accepted.
                if (!string.IsNullOrEmpty(this.CmbSettingsConfig.DisplayText) && this.CmbSettingsConfig.DisplayText.Count() > 1)
                {
                    // List.Contains compares ordinally and is case sensitive against the names
                    // loaded from the file.
                    if (!this.ColumnConfigNames.Contains(this.CmbSettingsConfig.DisplayText))
                    {
                        var Doc = this.GetConfigFile();
                        // The new key starts with LastUsed set to True, a Columns attribute equal
                        // to the grid's current column count, and an empty Columns element.
                        Doc.Root.Add(this.GetNewConfigKey(this.CmbSettingsConfig.DisplayText));
                        Doc.Save(this.ColumnConfigFilePath);

                        // Switches LastUsed in the XML to the new name and resets it on all other
                        // keys. SelectedConfigName itself is not changed by this handler.
                        this.SetConfigFileLastUsed(this.CmbSettingsConfig.DisplayText);
                        this.ColumnConfigNames = this.GetAllColumnConfigNames();

                        MessageBox.Show(this.UseEnglish ? "Successful" : "Konfiguration wurde angelegt.", "Import", MessageBoxButton.OK, MessageBoxImage.Information);
                    }
                    else
                    {
                        MessageBox.Show(this.UseEnglish ? "Upps, the config name already exists." : "Dieser Name ist bereits vergeben.", "Import", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                    }
                }
                else
                {
                    MessageBox.Show(this.UseEnglish ? "Upps, the config name is too short." : "Dieser Name ist zu kurz.", "Import", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show((this.UseEnglish ? "Upps, an error occurred while saving new config name." : "Leider trat beim Speichern der neuen Konfiguration ein Fehler auf.") + Environment.NewLine + ex.Message, "Import", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                this.LogWriter.WriteLog("Fehler beim Speichern der Konfiguration.", ex);
            }
        }

        /// <summary>
        /// Löscht die gewählte SpaltenKonfiguration.
        /// </summary>
        private void BtnDeleteConfig_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // When the user answers No, the deletion is skipped, but the list and the
                // selection below are still reloaded from the file.
                if (MessageBox.Show(this.UseEnglish ? "Do you really want to delete this configuration?" : "Wollen Sie diese Konfiguration wirklich löschen?", "Import", MessageBoxButton.YesNo) == MessageBoxResult.Yes)
                {
                    var Doc = this.GetConfigFile();
                    // Matches the combo box text case-insensitively against the Name attributes.
                    // Only the first matching key is removed.
                    var Key = Doc.Root.Elements().Cast<XElement>().Where(xKey => xKey.Attribute("Name") != null && xKey.Attribute("Name").Value.Equals(this.CmbSettingsConfig.DisplayText, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault();
                    if (Key != null)
                    {
                        Key.Remove();
                        Doc.Save(this.ColumnConfigFilePath);
                    }
                    else
                    {
                        MessageBox.Show(this.UseEnglish ? "Upps, the config name does not exists." : "Diese Konfiguration gibt es nicht mehr!", "Import", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                    }
                }

                // After a deletion the list may be empty of named keys, in which case
                // GetAllColumnConfigNames supplies Default.
                this.ColumnConfigNames = this.GetAllColumnConfigNames();

                // If the deleted key was marked LastUsed, GetConfigFileLastUsed falls back to the
                // first other key marked True, then to an existing Default key, and otherwise
                // creates Default.
                this.SelectedConfigName = this.GetConfigFileLastUsed();
            }
            catch (Exception ex)
            {
                MessageBox.Show((this.UseEnglish ? "Upps, an error occurred while deleting config name." : "Leider trat beim Löschen der Konfiguration ein Fehler auf.") + Environment.NewLine + ex.Message, "Import", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                this.LogWriter.WriteLog("Fehler beim Löschen der Konfiguration.", ex);
            }
        }

        /// <summary>
        /// Bestätigung des Dateivergleichs / der Auswahl - Ereignis der OK - Button Methode.
        /// </summary>
        private void BtnFileOk_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // A fresh list on every click, so only the rows converted by the latest successful
                // click are returned.
                this.ImportedValues = new List<ImportBooking>();
                // With no visible rows, nothing is converted or saved and the window stays open.
                if (this.DataGrid.VisibleRowCount > 0)
                {
                    // Walks visible rows in display order, so rows hidden by a filter or deleted
                    // from the table are not imported.
                    for (int i = 0; i <= this.DataGrid.VisibleRowCount - 1; i++)
                    {
                        var lBooking = new ImportBooking();
                        var lIsDateNull = true;
                        var lIsAmountNull = true;
                        // Only visible columns take part. A hidden column contributes nothing even
                        // if a type is assigned to it.
                        foreach (GridColumn lGridColumn in this.DataGridView.VisibleColumns)
                        {
                            if (lGridColumn.Tag != null)
                            {
                                var LColumn = lGridColumn.Tag as Column;
                                // Columns tagged NotSet are skipped; OpenColumnChooser can leave
                                // such a tag on a column whose assignment was cleared.
                                if (LColumn != null && LColumn.ColumnType != Column.EColumnType.NotSet)
                                {
                                    var lRowData = this.GetCellValue(i, lGridColumn);
                                    // Empty cells never reach the parsers, so an empty field
                                    // neither overwrites nor adds to values taken from other
                                    // columns.
                                    if (lRowData != null && !string.IsNullOrEmpty(lRowData.ToString()))
                                    {
                                        // Amount columns are handled here and end with continue.
                                        // When a row has several amount columns, the last one that
                                        // parses sets both Kind and Amount.
                                        if (Column.IsAmountColumn(LColumn.ColumnType))
                                        {
                                            try
                                            {
                                                var lAmount = this.ParseAmount(lRowData);
                                                // A cell without any digit, separator or minus sign
                                                // yields null, so it does not count as an amount.
                                                if (!lAmount.HasValue) continue;

                                                if (LColumn.ColumnType == Column.EColumnType.RevenueExpenditure)
                                                {
                                                    // For a combined column the sign decides the kind:
                                                    // "-12.50" becomes an expenditure of 12.50 and
                                                    // "12.50" a revenue of 12.50. Zero counts as
                                                    // revenue.
                                                    lBooking.Kind = lAmount < 0 ? MainWindow.KIND_EXPENDITURE : MainWindow.KIND_REVENUE;
                                                }
                                                else if (LColumn.ColumnType == Column.EColumnType.Revenue)
                                                {
                                                    lBooking.Kind = MainWindow.KIND_REVENUE;
                                                }
                                                else
                                                {
                                                    lBooking.Kind = MainWindow.KIND_EXPENDITURE;
                                                }
                                                // Amounts are stored as absolute values; the
                                                // direction is carried only by Kind.
                                                lBooking.Amount = Math.Abs(lAmount.Value);
                                                lIsAmountNull = false;
                                            }
                                            catch (Exception ex2)
                                            {
                                                // A failed conversion (for example, an unknown
                                                // currency format) is only logged. The row can still
                                                // be imported if another amount column succeeds.
                                                this.LogWriter.WriteLog("Beim Umwandeln des Betrags trat ein Fehler auf -> RowData | " + Convert.ToString(lRowData == null ? string.Empty : lRowData.ToString()) + ".", ex2);
                                            }
                                            continue;
                                        }
                                        switch (LColumn.ColumnType)
                                        {
                                            case Column.EColumnType.Date:
                                                // Values that Common.IsDate rejects are skipped, so
                                                // rows such as a repeated header line get no date
                                                // and are dropped below.
                                                if (!Common.IsDate(lRowData)) continue;
                                                lBooking.Date = Convert.ToDateTime(lRowData);
                                                lIsDateNull = false;
                                                break;

                                            case Column.EColumnType.Category:

                                                // Several category columns are joined with "|":
                                                // "Food" and then "Groceries" give the name
                                                // "Food|Groceries".
                                                if (lBooking.Category == null || string.IsNullOrEmpty(lBooking.Category.Name))
                                                    lBooking.Category = new Category() { Name = lRowData.ToString() };
                                                else
                                                    lBooking.Category.Name += ("|" + lRowData.ToString());
                                                break;

                                            case Column.EColumnType.BankAccount:
                                                // Each bank account column replaces the previous
                                                // one, so the last non-empty one wins.
                                                lBooking.BankAccount = new BankAccount() { Name = lRowData.ToString() };
                                                break;

                                            case Column.EColumnType.Purpose:
                                                // Several purpose columns are joined with a single
                                                // space, in visible column order.
                                                if (!string.IsNullOrEmpty(lBooking.Purpose)) lBooking.Purpose += " ";
                                                lBooking.Purpose += lRowData.ToString();
                                                break;

                                            case Column.EColumnType.Notice:
                                                // Notices and, below, metadata from several columns
                                                // are joined with line breaks instead of spaces.
                                                if (!string.IsNullOrEmpty(lBooking.Notice)) lBooking.Notice += Environment.NewLine;
                                                lBooking.Notice += lRowData.ToString();
                                                break;

                                            case Column.EColumnType.MetaData:
                                                if (!string.IsNullOrEmpty(lBooking.MetaData)) lBooking.MetaData += Environment.NewLine;
                                                lBooking.MetaData += lRowData.ToString();
                                                break;

                                            default:
                                                break;
                                        }
                                    }
                                }
                            }
                        }
                        // Only rows that received both a valid date and an amount are imported.
                        // Header or summary lines are dropped silently this way.
                        if (!lIsDateNull && !lIsAmountNull) this.ImportedValues.Add(lBooking);
                    }
                    // The current column assignments and positions are stored under the selected
                    // configuration before the window closes, so the next import starts from them.
                    this.SaveColumnSettings();
                    this.Close();
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show((this.UseEnglish ? "Sorry, an error occurred while converting csv - values!" : "Beim Umwandeln der Csv-Werte trat leider ein Fehler auf!") + Environment.NewLine + ex.Message, "Import", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                this.LogWriter.WriteLog("Beim Umwandeln der CSV trat ein Fehler auf.", ex);
            }
        }

        /// <summary>
        /// Versucht zu einem gegebenen Werte den Betrag zu ermittelt, indem geprüft wird, ob der Wert ten kompletten Betrag wiedergibt oder ob er einem Währungsformat entspricht.
        /// </summary>
        private decimal? ParseAmount(object RowData)
        {
            var lValue = string.Empty;
            // Null becomes an empty string, so the blank check below also covers null.
            var lRowData = Convert.ToString(RowData == null ? string.Empty : RowData.ToString());

            // Blank input returns 0 rather than null. BtnFileOk_Click never passes blank cells, so
            // this case only matters for other callers.
            if (string.IsNullOrWhiteSpace(lRowData)) return 0;

            // The culture is chosen from the value's own format, so its decimal separator decides
            // which character is kept as the decimal point below.
            var CI = Common.DetectCurrencyFormat(lRowData);
            if (CI == null)
            {
                // The exception reaches the caller; BtnFileOk_Click catches it per cell and logs
                // it.
                throw new Exception("Unable to get culture info of value -> " + lRowData);
            }

            // Keeps only the characters Common.IsNumeric accepts, the culture's currency decimal
            // separator and minus signs, wherever they appear. Thousands separators, currency
            // symbols and spaces are dropped.
            for (int cIndex = 0; cIndex < lRowData.Length; cIndex++)
            {
                var lChar = lRowData[cIndex].ToString();
                if (Common.IsNumeric(lChar)) lValue += lChar;
                if (CI.NumberFormat.CurrencyDecimalSeparator.Equals(lChar)) lValue += lChar;
                if (lChar.Equals("-")) lValue += lChar;
            }
            // Nothing kept means the value held no number at all, which the caller treats as "no
            // amount".
            if (lValue.Length <= 0) return null;

            if (string.IsNullOrWhiteSpace(lValue) || !Common.IsNumeric(lValue)) return 0;
            // Parsed with the detected culture, so a filtered "1234,56" from a culture with ',' as
            // decimal separator gives 1234.56.
            return decimal.Parse(lValue, CI);
        }

        /// <summary>
        /// Liest den Inhalt der angegebenen Csv - File ein.
        /// </summary>
        /// <param name="File">Pfad der Datei.</param>
        private DataTable ReadCsvFile(string File)
        {
            try
            {
                DataTable dtCsv = new DataTable();
                // A missing file gives a message and an empty table instead of an exception, so
                // the grid is cleared.
                if (System.IO.File.Exists(File))
                {
                    // Uses the same encoding choice as DetermineDelimiter, so detection and
                    // reading see the same characters.
                    var lEncoding = (FileEncoding == EEncoding.Ansi) ? Encoding.Default : Encoding.UTF8;
                    using (StreamReader sr = new StreamReader(File, lEncoding))
                    {
                        // Characters trimmed from both ends of every field: double quotes and
                        // spaces.
                        var chars = new char[] { '\"', ' ' };
                        // Read once into a local, because the property loads the XML file on every
                        // access.
                        var lUseExtendedCsvReader = this.UseExtendedCsvReader;
                        // While a quoted value spans several lines, lHasOpenQuotes is set, lGpLine
                        // collects the joined text and lGuidStack holds the placeholders that
                        // stand for the line breaks.
                        String[] Content; bool lHasOpenQuotes = false; var lGpLine = string.Empty; var lGuidStack = new List<string>();
                        while (sr.Peek() != -1)
                        {
                            var lLine = sr.ReadLine();
                            // Empty lines create no row at all, so row indexes in the table do not
                            // match line numbers in the file.
                            if (!string.IsNullOrEmpty(lLine))
                            {
                                if (lUseExtendedCsvReader)
                                {
                                    if (!lHasOpenQuotes)
                                    {
                                        // In extended mode, a line that contains a quote but ends
                                        // neither with a quote nor with the delimiter is taken as
                                        // the start of a quoted value that continues on the next
                                        // lines. It is buffered instead of being turned into a
                                        // row.
                                        if (lLine.Count(f => f == '"') > 0 && !lLine.Last().ToString().Equals("\"") && !lLine.Last().ToString().Equals(this.Delimiter))
                                        {
                                            lHasOpenQuotes = true;
                                            lGpLine = lLine;
                                            continue;
                                        }
                                    }
                                    else
                                    {
                                        //Eine Zeilenumbruch soll möglicherweise verwendet werden, da der Wert in " gefasst ist.
                                        lGuidStack.Add(Guid.NewGuid().ToString());
                                        // Each continuation line is appended after a fresh GUID in
                                        // place of the line break, for example "1;\"a" and "b\""
                                        // become "1;\"a" + guid + "b\"".
                                        lGpLine = string.Format("{0}{1}{2}", lGpLine, lGuidStack.Last(), lLine);
                                        // The record stays open until a line ends with a quote;
                                        // only then is the joined text parsed as one row.
                                        if (!lLine.Last().ToString().Equals("\"")) continue;

                                        lHasOpenQuotes = false;
                                        lLine = lGpLine;
                                    }
                                }

                                // Splits only on delimiters followed by an even number of quotes
                                // up to the end of the line, that is, delimiters outside quoted
                                // text: "a;\"b;c\";d" splits into a, "b;c" and d.
                                var CSVParser = new Regex(String.Format("{0}(?=(?:[^\"]*\"[^\"]*\")*(?![^\"]*\"))", this.Delimiter));
                                // Removes surrounding quotes and spaces from each field and turns
                                // backslash-escaped quotes into plain quotes, so "\"b;c\"" becomes
                                // b;c.
                                Content = CSVParser.Split(lLine).Select(s => s.Trim(chars).Replace("\\\"", "\"")).ToArray();

                                DataRow dr = dtCsv.NewRow();
                                // The row is added before its columns may exist. Columns added
                                // later start as DBNull in earlier, shorter rows.
                                dtCsv.Rows.Add(dr);
                                if (dr != null && Content != null)
                                {
                                    //Spalten erstellen (Falls diese noch nicht im Datensatz gefunden werden konnten.) 
                                    for (int i = 0; i <= Content.Length - 1; i++)
                                    {
                                        // Columns are named by position (A, B, ...), so a line
                                        // with more fields than earlier lines widens the table.
                                        var lColumnName = this.GetColumnName(i);
                                        if (!dtCsv.Columns.Contains(lColumnName))
                                        {
                                            dtCsv.Columns.Add(new DataColumn(lColumnName));
                                        }
                                        //Falls dieser Inhalt einen Zeilenumbruch enthit, würde dieser mit einer Guid ersetzt. Diese wird hier wieder aufgegliedert.
                                        if (lGuidStack.Count > 0)
                                        {
                                            // Every placeholder collected so far in this read is
                                            // turned back into Environment.NewLine in each field.
                                            lGuidStack.ForEach(guid => { Content[i] = Content[i].Replace(guid, Environment.NewLine); });
                                        }
                                        dr[lColumnName] = Content[i];
                                    }
                                }
                            }
                        }
                    }
                }
                else
                {
                    MessageBox.Show(this.UseEnglish ? "Upps, file not found." : "Leider wurde die Csv nicht mehr gefunden.", "Import", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                }

                return dtCsv;
            }
            catch (Exception ex)
            {
                var lErrorMsg = this.UseEnglish ? "Upps, an error occurred while reading your csv file." : "Leider trat beim Einlesen der Csv ein Fehler auf.";
                MessageBox.Show(lErrorMsg + Environment.NewLine + ex.Message, "Import", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                this.LogWriter.WriteLog(lErrorMsg, ex);
                // On any read error the user sees the message and the grid gets an empty table
                // instead of a partial one.
                return new DataTable();
            }
        }

        /// <summary>
        /// Spaltennamen passend zur Gewünschten Spaltenanzahl. A-Z dann AA, AB ... AZ, BA, BB...
        /// </summary>
        private string GetColumnName(int i)
        {
            // Column names follow spreadsheet letters, so GetColumnName(0) is "A" and
            // GetColumnName(25) is "Z".
            List<string> lichstaben = new List<string>() { "A", "B", "C", "D", "E", "F", "G", "H", "I", "J", "K", "L", "M", "N", "O", "P", "Q", "R", "S", "T", "U", "V", "W", "X", "Y", "Z" };
            if (i <= 25)
            {
                return lichstaben[i];
            }
            else
            {
                // For indexes of 26 and above, the first letter comes from i / 26 - 1 and the
                // second from i % 26: 26 gives "AA", 27 gives "AB", 52 gives "BA".
                int index = (i / 26) - 1;
                i = Convert.ToInt32(i % 26);
                if (index < 0)
                    index = 0;
                if (i < 0)
                    i = 0;
                return lichstaben[index] + lichstaben[i];
            }
        }

        /// <summary>
        /// Versucht das benötigte Trennzeichen zu ermitteln.
        /// </summary>
        /// <param name="File">Datei die geprüft werden soll nach dem benötigten Trennzeichen.</param>
        /// <returns>Komma, Semikolon, Tab. 'Leer', falls keine Datei gefunden worden ist, 'Null' im Fehlerfall.</returns>
        private string DetermineDelimiter(string File)
        {
            try
            {
                if (System.IO.File.Exists(File))
                {
                    // Reads the whole file, or until a count passes 10000, with the encoding
                    // currently selected.
                    var lReader = new StreamReader(File, (FileEncoding == EEncoding.Ansi) ? Encoding.Default : Encoding.UTF8);
                    var lComma = 0;
                    var lSemicolon = 0;
                    var lTab = 0;
                    // Count the lines that contain each candidate at least once. These line counts
                    // are the factors used to weight the totals.
                    var lCommaInANewLine = 0;
                    var lSemicolonInANewLine = 0;
                    var lTabInANewLine = 0;
                    while (lReader.Peek() != -1)
                    {
                        var Content = lReader.ReadLine();
                        var lTemp = Content.Count(f => f == ',');
                        if (lTemp > 0)
                        {
                            lComma += lTemp;
                            lCommaInANewLine += 1;
                        }

                        lTemp = Content.Count(f => f == ';');
                        if (lTemp > 0)
                        {
                            lSemicolon += lTemp;
                            lSemicolonInANewLine += 1;
                        }

                        // Counts tab characters by comparing each character's string form with
                        // "\t".
                        lTemp = Content.Count(f => f.ToString().Equals("\t"));
                        if (lTemp > 0)
                        {
                            lTab += lTemp;
                            lTabInANewLine += 1;
                        }
                        //Da bei einer CSV- Datei jede Zeile gleich aufgebaut ist, kann man einen Zeilendurchbruch zu den Trennzeichen addieren.
                        var lPotenzierung = (lCommaInANewLine <= 100 && lTabInANewLine <= 100 && lSemicolonInANewLine <= 100 ? 2 : 1);
                        // Each total is increased by itself times its line count raised to that
                        // exponent, on every line. Two semicolons per line give 2+2*1=4 after the
                        // first line and (4+2)+6*4=30 after the second; a candidate that never
                        // appears stays at 0.
                        lComma += Convert.ToInt32(lComma * Math.Pow(lCommaInANewLine, lPotenzierung));
                        lSemicolon += Convert.ToInt32(lSemicolon * Math.Pow(lSemicolonInANewLine, lPotenzierung));
                        lTab += Convert.ToInt32(lTab * Math.Pow(lTabInANewLine, lPotenzierung));
                        // Because the totals grow on every line, this stop usually ends the scan
                        // after a few lines of a delimited file.
                        if (lComma > 10000 || lSemicolon > 10000 || lTab > 10000) break;
                    }
                    // A comma or tab wins only with a strictly higher total than both others.
                    // Ties, and files without any of the three characters, fall back to semicolon.
                    if (lComma > 0 && lComma > lSemicolon && lComma > lTab) return ",";
                    if (lTab > 0 && lTab > lComma && lTab > lSemicolon) return "\t";
                    return ";";
                }
                // Empty string signals a missing file; ApplyFile then continues and ReadCsvFile
                // reports it.
                return "";
            }
            catch (Exception ex)
            {
                MessageBox.Show((this.UseEnglish ? "An error occurred while getting the delimiter." : "Beim Ermitteln des Trennzeichens trat ein Fehler auf.") + Environment.NewLine + ex.Message, "Import", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                this.LogWriter.WriteLog("Beim Ermitteln des Trennzeichens trat ein Fehler auf.", ex);
                // Null tells ApplyFile to stop without touching the current table.
                return null;
            }
        }

        /// <summary>
        /// Versucht anhand der Spaltenkonfiguration zu ermitteln, welcher Daten - Typ dem Spaltenkopf zugewiesen worden ist.
        /// </summary>
        /// <param name="Column">Die Spalte deren Typ prüft werden soll.</param>
        /// <returns>Spaltentyp.</returns>
        private Column.EColumnType? DetermineColumnType(GridColumn Column)
        {
            try
            {
                Column.EColumnType? lColumnType = null;
                // The configuration key is matched case-insensitively against the selected name.
                var lConfigKey = this.GetConfigFile().Root.Elements().Cast<XElement>().Where(xKey => xKey.Attribute("Name") != null && xKey.Attribute("Name").Value.Equals(this.SelectedConfigName.ToLower(), StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault();
                if (lConfigKey != null)
                {
                    // Each stored column element is matched by its Field attribute against the
                    // grid column's field name, which is the positional letter name from
                    // ReadCsvFile.
                    foreach (XElement lColumnValue in lConfigKey.Element("Columns").Elements())
                    {
                        if (lColumnValue.Attribute("Field").Value.Equals(Column.FieldName))
                        {
                            var lSettingType = Model.Column.EColumnType.NotSet;
                            // An unparseable Type attribute does not stop the search; the loop
                            // moves on to the next stored column.
                            if (Enum.TryParse(lColumnValue.Attribute("Type").Value, out lSettingType))
                            {
                                // For a stored date or amount column, the cell contents are
                                // checked as well, but only while the mismatch note is still
                                // hidden.
                                if (this.TxtNotMatchingConfig.Visibility != Visibility.Visible && (Model.Column.IsAmountColumn(lSettingType) || lSettingType == Model.Column.EColumnType.Date))
                                {
                                    lColumnType = this.DetermineColumnTypeByRowValues(Column);
                                    // The note is shown when no type can be detected from the
                                    // contents, when an amount column does not look numeric, or
                                    // when a stored date column does not look like dates.
                                    if (!lColumnType.HasValue || (Model.Column.IsAmountColumn(lSettingType) && !Model.Column.IsAmountColumn(lColumnType.Value)) || (!Model.Column.IsAmountColumn(lSettingType) && Convert.ToInt32(lColumnType.Value) != Convert.ToInt32(lSettingType)))
                                        this.TxtNotMatchingConfig.Visibility = Visibility.Visible;
                                }

                                // The stored type is returned even when the contents do not fit,
                                // so a saved assignment always wins over detection.
                                return lSettingType;
                            }
                        }
                    }
                }

                // No usable stored entry: the type is guessed from the values alone.
                lColumnType = this.DetermineColumnTypeByRowValues(Column);
                if (lColumnType != null)
                {
                    switch (lColumnType.Value)
                    {
                        case Model.Column.EColumnType.Date:
                            // A guessed date is used only if no column is tagged Date yet.
                            // DataGridColumnChanged handles columns from left to right, so the
                            // first column that looks like dates wins.
                            if (this.DataGrid.Columns.ToList().Find(lColumn => lColumn.Tag != null && lColumn.Tag is Column && ((Column)lColumn.Tag).ColumnType == Model.Column.EColumnType.Date) == null) return Model.Column.EColumnType.Date;
                            else break;

                        case Model.Column.EColumnType.Expenditure:
                        case Model.Column.EColumnType.Revenue:
                        case Model.Column.EColumnType.RevenueExpenditure:
                            // Every numeric guess becomes the combined revenue/expenditure type,
                            // and only for the first such column.
                            if (this.DataGrid.Columns.ToList().Find(lColumn => lColumn.Tag != null && lColumn.Tag is Column && ((Column)lColumn.Tag).ColumnType == Model.Column.EColumnType.RevenueExpenditure) == null) return Model.Column.EColumnType.RevenueExpenditure;
                            break;
                    }
                }

                // Columns that are neither stored nor recognised stay unassigned.
                return Model.Column.EColumnType.NotSet;
            }
            catch (Exception ex)
            {
                MessageBox.Show((this.UseEnglish ? "Could not assign type of column" : "Der Spaltentyp konnte nicht ermittelt werden!") + Environment.NewLine + ex.Message, "Import", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                this.LogWriter.WriteLog("Beim Ermitteln des Spaltentyps trat ein Fehler auf.", ex);
                return null;
            }
        }

        /// <summary>
        /// Versucht zu ermitteln, in welcher Zeile (nach oben hin gesehen) der Datensatz beginnt. Erkennungsprinzip ist, ob Übereinstimmungen innerhalb einer Zeile bezüglich der Anzahl der Felder, welche darin vorkommen, gefunden worden sind.
        /// </summary>
        private int GetIndexOfDataRowBeginning()
        {
            if (this.DataGrid.VisibleRowCount > 0)
            {
                // Returns the first visible row in which filled cells make up at least
                // MATCH_PERCENTAGE of all grid columns. With 10 columns, 6 filled cells give 60
                // and match, 5 give 50 and do not.
                for (int i = 0; i <= this.DataGrid.VisibleRowCount - 1; i++)
                {
                    var lColumnWithContent = 0;
                    foreach (GridColumn lColumn in this.DataGrid.Columns)
                    {
                        var lValue = this.GetCellValue(i, lColumn);
                        if (lValue != null && lValue.ToString() != "")
                        {
                            lColumnWithContent++;
                        }
                    }
                    if (((double)lColumnWithContent / ((double)this.DataGrid.Columns.Count / 100)) >= MATCH_PERCENTAGE)
                    {
                        return i;
                    }
                }
                // No qualifying row: the row count is returned, which
                // DetermineColumnTypeByRowValues resets to 0.
                return this.DataGrid.VisibleRowCount;
            }
            // -1 only when the grid shows no rows; DetermineColumnTypeByRowValues returns before
            // calling this method in that case.
            return -1;
        }

        /// <summary>
        /// Ermittelt anhand der Werte einer Spalte, um welche Art von Daten es sich bei der Spalte handelt. Z.b. Es wird ermittelt, ob die Werte der Spalte zu mehren Prozent dem deutschen Datumsformat entsprechen. Trifft dies zu, so wird der Datentyp Datum für die Spalte zurückgegeben.
        /// </summary>
        /// <param name="Column">Die Spalte, dessen Werte untersucht werden sollen.</param>
        /// <returns>Spaltentyp der Inhalte.</returns>
        private Column.EColumnType? DetermineColumnTypeByRowValues(GridColumn Column)
        {
            if (this.DataGrid.VisibleRowCount > 0)
            {
                // Accepts signs on either side, thousands separators, a decimal point, a currency
                // symbol and surrounding spaces, parsed in the current culture.
                var lNumberStyles = NumberStyles.AllowLeadingWhite | NumberStyles.AllowTrailingWhite | NumberStyles.AllowLeadingSign | NumberStyles.AllowTrailingSign | NumberStyles.AllowDecimalPoint | NumberStyles.AllowThousands | NumberStyles.AllowCurrencySymbol;
                var lCultureInfo = CultureInfo.CurrentCulture;
                var lMatchingNumbers = 0;
                var lMatchingDates = 0;
                var lTotalRows = 0;
                var lIndexRowBeginning = this.GetIndexOfDataRowBeginning(); //Gibt die Datenzeile an, ab welcher der Inhalt beginnt.
                // If no row looks like data, the whole column is scanned from the top.
                if (this.DataGrid.VisibleRowCount == lIndexRowBeginning) lIndexRowBeginning = 0; //Falls dir Datensatz nicht in der oberste (Y) Zeile gefunden worden ist, muss zurüchgestetzt werden.

                for (int i = lIndexRowBeginning; i <= this.DataGrid.VisibleRowCount - 1; i++)
                {
                    var lRowData = this.GetCellValue(i, Column);
                    // Empty and DBNull cells are not counted, so short rows do not lower the
                    // rates.
                    if (!(lRowData is DBNull) && lRowData != null && !string.IsNullOrEmpty(lRowData.ToString()))
                    {
                        lTotalRows += 1;
                        // The date test runs first, so a value that is a date is never also
                        // counted as a number.
                        if (Common.IsDate(lRowData.ToString()))
                        {
                            lMatchingDates += 1;
                        }
                        else
                        {
                            decimal lValue;
                            if (decimal.TryParse(lRowData.ToString(), lNumberStyles, lCultureInfo, out lValue))
                            {
                                lMatchingNumbers += 1;
                            }
                        }
                    }
                }
                if (lTotalRows > 0)
                {
                    // Rates are percentages of the non-empty cells examined.
                    double lNumRate = (double)lMatchingNumbers / ((double)lTotalRows / 100);
                    double lDateRate = (double)lMatchingDates / ((double)lTotalRows / 100);
                    // Only the larger of the two rates is kept. For 20 non-empty cells with 12
                    // numbers (60%) and 3 dates (15%), the date rate is cleared and 60 reaches 55,
                    // giving the combined amount type. On a tie both rates stay and the number
                    // check below wins.
                    if (lNumRate > lDateRate) lDateRate = 0;
                    if (lDateRate > lNumRate) lNumRate = 0;
                    if (lNumRate >= MATCH_PERCENTAGE)
                    {
                        return Model.Column.EColumnType.RevenueExpenditure;
                    }
                    else if (lDateRate >= MATCH_PERCENTAGE)
                    {
                        return Model.Column.EColumnType.Date;
                    }
                }
            }
            // Null means no decision: no rows, no non-empty cells, or neither rate reached
            // MATCH_PERCENTAGE.
            return null;
        }

        /// <summary>
        /// Initiiert das DataGrid und versieht Spalten mit der entsprechende.
        /// </summary>
        private void InitializeDataGrid()
        {
            // Listens to changes of the view's VisibleColumns property, so DataGridColumnChanged
            // runs after the grid changes its visible columns, for example when a new table is
            // bound.
            var lColumnInitializer = DependencyPropertyDescriptor.FromProperty(GridViewBase.VisibleColumnsProperty, typeof(GridViewBase));
            lColumnInitializer.AddValueChanged(this.DataGrid.View, this.DataGridColumnChanged);
        }

        /// <summary>
        /// Wird ausgeführt, sobald sich Spalten der CSV verändert werden.
        /// </summary>
        private void DataGridColumnChanged(object o, EventArgs e)
        {
            // MoveColumnTo below also changes the visible columns; the flag keeps that change from
            // running this method again inside itself.
            if (this._ColumnProgrammaticallyReorderInProgress) return; //Soll eine Veränderung nicht berücksichig werden.

            //Prüfung, ob sich die Ansicht der Spalten durch das Programm geändert hat.
            var lCountConfigColumns = this.GetConfigManagedColumnsCount();
            // A stored column count of 0 disables this check. Any other stored count that differs
            // from the grid's column count shows the mismatch note.
            if (lCountConfigColumns != 0 && this.DataGrid.Columns.Count != lCountConfigColumns)
            {
                this.TxtNotMatchingConfig.Visibility = Visibility.Visible;
            }
            else this.TxtNotMatchingConfig.Visibility = Visibility.Hidden;

            //Sortiert die Spalten anhand des SpaltenKonfiguration.
            for (int i = 0; i <= this.DataGrid.Columns.Count - 1; i++)
            {
                var lColumn = this.DataGrid.Columns[i];

                var lColumnConfigVisibleIndex = this.GetConfigFileColumnPosition(lColumn);
                // A stored position is applied only when the configuration seems to fit and the
                // position is not beyond the column count.
                if (lColumnConfigVisibleIndex != NO_COLUMN_VISIBLE_INDEX && this.TxtNotMatchingConfig.Visibility != Visibility.Visible && this.DataGrid.Columns.Count >= lColumnConfigVisibleIndex)
                {
                    // The flag is set around the move so that ColumnVisibleIndex_Changed does not
                    // store the position the code itself is applying.
                    this._ColumnProgrammaticallyReorderInProgress = true;
                    this.DataGridView.MoveColumnTo(lColumn, lColumnConfigVisibleIndex, HeaderPresenterType.Headers, HeaderPresenterType.Headers, MergeGroupPosition.None);
                    this._ColumnProgrammaticallyReorderInProgress = false;
                }
                //Regristrieren von Eventhandlern für einzelne Spalten
                var lColumnInitializer = DependencyPropertyDescriptor.FromProperty(BaseColumn.VisibleIndexProperty, typeof(GridColumn));
                lColumnInitializer.AddValueChanged(lColumn, this.ColumnVisibleIndex_Changed);

                // The header is cleared on every pass, so a column keeps a caption only if it is
                // typed again below.
                lColumn.Header = ""; //Status zurücksetzen
                lColumn.Width = MainWindow.DEFAULT_COLUMN_WIDTH;
                lColumn.FilterPopupMode = FilterPopupMode.CheckedList;
                //Versucht den Inhalt der Spalte zu ermitteln anhand der Einstellungen und anhand der Werte in der Spalte.
                var Type = this.DetermineColumnType(lColumn).Value;
                if (Type != Column.EColumnType.NotSet)
                {
                    // The tag is set only when no other column with MultiAssign false already has
                    // this type; otherwise the column keeps whatever tag it had.
                    if (this.DataGrid.Columns.ToList().Find(lColumn1 => lColumn1.Tag != null && lColumn1.Tag is Column && ((Column)lColumn1.Tag).MultiAssign == false && ((Column)lColumn1.Tag).ColumnType == Type) == null)
                        lColumn.Tag = new Column() { DxColumn = lColumn, ColumnType = Type };
                    // The caption comes from the field list for the current language, keyed by the
                    // column type.
                    if (lColumn.Tag != null && lColumn.Tag is Column) lColumn.Header = Column.ImportableFields(this.UseEnglish).Find(lField => lField.Key == Type).Value;
                }
                else
                    lColumn.Tag = null;
            }
        }

        private void DataGridView_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            this.DataGridView_MouseAction(sender, e);
        }

        private void DataGridView_MouseAction(object sender, MouseButtonEventArgs e)
        {
            try
            {
                // Double clicks raised from anything other than a table view are ignored.
                if (!(sender is TableView)) return;

                TableViewHitInfo lHitInfo = ((TableView)sender).CalcHitInfo((DependencyObject)e.OriginalSource);
                if (lHitInfo != null)
                {
                    // Only double clicks on a column header open the assignment dialog; clicks on
                    // cells do nothing here.
                    if (lHitInfo.HitTest.ToString() == "ColumnHeader" && lHitInfo.Column != null)
                    {
                        this.OpenColumnChooser(lHitInfo.Column);
                    }
                }
            }
            catch (Exception exc)
            {
                MessageBox.Show((this.UseEnglish ? "Upps, an error occurred." : "Leider trat ein Fehler auf.") + Environment.NewLine + exc.Message, "Import", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                LogWriter.WriteLog("Fehler in [DataGridView_MouseAction].", exc);
            }
        }

        /// <summary>
        /// Ereignismethode, welche aufgerufen wird, sobald eine Spalte anders angeordnet wird.
        /// </summary>
        private void ColumnVisibleIndex_Changed(object o, EventArgs e)
        {
            // Called by the per-column listeners when the user drags a column to a new position.
            if (o is GridColumn)
            {
                //Soll keine Behandlung erfolgen, wenn es eine Reorganisation der Spalten aus dem Programm.
                if (this._ColumnProgrammaticallyReorderInProgress) return;

                var lColumn = (GridColumn)o;
                // Saves the new position immediately, but only for columns that already have an
                // entry in the selected configuration.
                this.SetConfigFileColumnPosition(lColumn);
            }
        }

        /// <summary>
        /// Entfernt die Ereignismehoden von allen SpaltenKöpfen.
        /// </summary>
        private void UnbindColumnVisibleIndexChanged()
        {
            for (int i = 0; i <= this.DataGrid.Columns.Count - 1; i++)
            {
                var lColumn = this.DataGrid.Columns[i];

                var lColumnInitializer = DependencyPropertyDescriptor.FromProperty(BaseColumn.VisibleIndexProperty, typeof(GridColumn));
                // Removes the same handler that DataGridColumnChanged adds, using the same
                // property descriptor.
                lColumnInitializer.RemoveValueChanged(lColumn, this.ColumnVisibleIndex_Changed);
            }
        }

        /// <summary>
        /// Öffnet den Dialog, mit dem der angegebenen Spalte ein Datenfeld zugeordnet wird.
        /// </summary>
        private void OpenColumnChooser(GridColumn Column)
        {
            // Selects every cell of the chosen column from the first to the last visible row, so
            // the user sees which column is being assigned.
            this.DataGrid.SelectedItems.Clear();
            var First = this.DataGrid.GetRowHandleByVisibleIndex(0);
            var Last = this.DataGrid.GetRowHandleByVisibleIndex(this.DataGrid.VisibleRowCount - 1);
            this.DataGridView.SelectCells(First, Column, Last, Column);
            var lColumns = new List<Column>();
            // Starts as an unassigned model for the column; it is replaced below by a copy of the
            // existing tag if the column already has one.
            var ColumnModel = new Column() { DxColumn = Column, ColumnType = Model.Column.EColumnType.NotSet };
            foreach (GridColumn lColumn in this.DataGrid.Columns)
            {
                if (lColumn.Tag != null && lColumn.Tag is Column)
                {
                    lColumns.Add((Column)lColumn.Tag);
                    // A copy is passed to the dialog, so changes made there do not affect the
                    // column's current tag until the user confirms.
                    if (Column.Equals(lColumn)) ColumnModel = new Column((Column)lColumn.Tag);
                }
            }

            // The dialog also receives every assignment already made, together with the model to
            // edit.
            var lWindow = new AssignColumnType(ColumnModel, lColumns, this.UseEnglish);
            lWindow.ShowDialog();
            if (lWindow.WindowCloseOk)
            {
                // On confirmation the edited model becomes the tag, even when it is NotSet; such a
                // column gets an empty header and is ignored on import.
                Column.Tag = ColumnModel;
                if (ColumnModel.ColumnType == Model.Column.EColumnType.NotSet) Column.Header = "";
                else Column.Header = Model.Column.ImportableFields(this.UseEnglish).Find(lField => lField.Key == ColumnModel.ColumnType).Value;

                // The assignment is saved right away, so it survives a later cancel of the window.
                this.SaveColumnSettings();
            }
        }

        /// <summary>
        /// Ereignismethode, welche ausgelöst wird, sobald das Datagrid rechtsklickt.
        /// </summary>
        private void DataGridView_ShowGridMenu(object sender, GridMenuEventArgs e)
        {
            foreach (var lItem in e.Items)
            {
                if (lItem is BarButtonItem)
                {
                    var lBtn = (BarButtonItem)lItem;
                    if (lBtn.Name == "BbiDeleteRow")
                    {
                        // The delete item's caption switches between singular and plural according
                        // to the number of selected rows.
                        lBtn.Content = this.DataGrid.SelectedItems.Count > 1 ? (this.UseEnglish ? "Delete rows" : "Zeilen löschen") : (this.UseEnglish ? "Delete row" : "Zeile löschen");
                    }
                }
            }
        }

        /// <summary>
        /// Ereignismethode, welche ausgeführt wird, sobald die Datenzeile eines Datagrid gelöscht werden soll.
        /// </summary>
        private void BbiDeleteRow_ItemClick(object o, ItemClickEventArgs e)
        {
            this.DeleteSelectedRows(o, e);
        }

        /// <summary>
        /// Ereignismethode, welche ausgeführt wird, sobald die ausgewählten Datenzeile eines Datagrid gelöscht werden soll.
        /// </summary>
        private void DeleteSelectedRows(object o, EventArgs e)
        {
            if (this.DataGrid.SelectedItems.Count > 0)
            {
                // All selected rows are collected before anything is removed, so the handle list
                // is read completely before the table and the grid bound to it change.
                var lSelectedRows = new List<DataRow>();
                foreach (var lRowIndex in this.DataGrid.GetSelectedRowHandles())
                {
                    var lRowData = this.DataGrid.GetRow(lRowIndex);
                    // Only data rows are collected; group rows give no DataRowView and are
                    // skipped.
                    if (lRowData is DataRowView) lSelectedRows.Add(((DataRowView)lRowData).Row);
                }

                foreach (var lRow in lSelectedRows)
                {
                    // Rows are removed from the underlying table, so a later file re-read restores
                    // them.
                    this.CsvDataTable.Rows.Remove(lRow);
                }
            }
        }

        /// <summary>
        /// Gibt eine Zelle / Zellenwert zurück.
        /// </summary>
        /// <param name="Index">Index der Zeile, dessen Werte ausgegeben werden sollen.</param>
        /// <param name="Column">Spalte, dessen Wert ausgegeben werden soll.</param>
        /// <returns>Der Wert der Zelle, welche im DXGrid zu finden ist.</returns>
        private object GetCellValue(int Index, GridColumn Column)
        {
            // Converts the visible position into a row handle, so callers work with what is
            // displayed after sorting and filtering.
            var lHandle = this.DataGrid.GetRowHandleByVisibleIndex(Index);
            if (this.DataGrid.IsGroupRowHandle(lHandle))
            {
                return null; //group row handles don't have a row value.
            }
            // Positions outside the visible rows give null instead of a grid error.
            if (!this.DataGrid.IsValidRowHandle(lHandle))
            {
                return null;
            }
            return this.DataGrid.GetCellValue(lHandle, Column);
        }

        /// <summary>
        /// Klont eine DataTable und wandelt die Werte der Datums- und Betragsspalten in Werte vom Typ DateTime bzw. Double um.
        /// </summary>
        /// <param name="Source">Orginal - Datatable, welche geklonnt werden soll.</param>
        /// <returns>Datatable, welche gefiltert wird.</returns>
        private DataTable CloneDataTable4RowFilter(DataTable Source, RowFilterEventArgs e)
        {
            try
            {
                // Builds a copy of the table with real DateTime and double columns for date and
                // amount columns, so filter comparisons such as greater or less compare values
                // rather than text.
                var lTableReturn = new DataTable();
                foreach (GridColumn lColumn in e.Source.Columns)
                {
                    if (lColumn.Tag == null || !(lColumn.Tag is Column))
                    {
                        // Untagged columns keep the type of the source column, which for tables
                        // built by ReadCsvFile is string.
                        lTableReturn.Columns.Add(new DataColumn(lColumn.FieldName, Source.Columns[lColumn.FieldName].DataType));
                    }
                    else
                    {
                        switch (((Column)lColumn.Tag).ColumnType)
                        {
                            case Column.EColumnType.Date:
                                lTableReturn.Columns.Add(new DataColumn(lColumn.FieldName, typeof(DateTime)));
                                break;

                            case Column.EColumnType.Expenditure:
                            case Column.EColumnType.Revenue:
                            case Column.EColumnType.RevenueExpenditure:
                                lTableReturn.Columns.Add(new DataColumn(lColumn.FieldName, typeof(double)));
                                break;

                            default:
                                lTableReturn.Columns.Add(new DataColumn(lColumn.FieldName, Source.Columns[lColumn.FieldName].DataType));
                                break;
                        }
                    }
                }

                // Rows are copied in source order. The filter handler relies on this order to pair
                // copies with the original rows.
                foreach (DataRow lDataRow in Source.Rows)
                {
                    DataRow lRowData = lTableReturn.NewRow();
                    lTableReturn.Rows.Add(lRowData);
                    foreach (GridColumn lColumn in e.Source.Columns)
                    {
                        if (lColumn.Tag == null || !(lColumn.Tag is Column))
                        {
                            lRowData[lColumn.FieldName] = lDataRow[lColumn.FieldName];
                        }
                        else
                        {
                            switch (((Column)lColumn.Tag).ColumnType)
                            {
                                case Column.EColumnType.Date:
                                    // A value that is not a date is left as DBNull in the copy,
                                    // and the loop moves on to the next column.
                                    if (!Common.IsDate(lDataRow[lColumn.FieldName])) continue;
                                    lRowData[lColumn.FieldName] = DateTime.Parse(lDataRow[lColumn.FieldName].ToString());
                                    break;

                                case Column.EColumnType.Expenditure:
                                case Column.EColumnType.Revenue:
                                case Column.EColumnType.RevenueExpenditure:
                                    // A value that Common.IsNumeric rejects is left as DBNull in
                                    // the copy, so it matches no numeric comparison.
                                    if (!Common.IsNumeric(lDataRow[lColumn.FieldName])) continue;
                                    // double.Parse uses the current culture's separators.
                                    lRowData[lColumn.FieldName] = double.Parse(lDataRow[lColumn.FieldName].ToString());
                                    break;

                                default:
                                    lRowData[lColumn.FieldName] = lDataRow[lColumn.FieldName];
                                    break;
                            }
                        }
                    }
                }
                return lTableReturn;
            }
            catch (Exception ex)
            {
                LogWriter.WriteLog("Fehler in [CloneDataTable4RowFilter].", ex);
                // On failure, null is returned and the filter handler's exception handling takes
                // over.
                return null;
            }
        }

        /// <summary>
        /// Follows a dot-separated property path by reflection, including non-public properties. A
        /// null object or a missing property returns default(T) instead of failing.
        /// </summary>
        private T GetPropValue<T>(object Obj, string Name)
        {
            foreach (String part in Name.Split('.'))
            {
                if (Obj == null) { return default(T); }

                var i = Obj.GetType().GetProperty(part, BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Public);
                if (i == null) { return default(T); }
                Obj = i.GetValue(Obj, null);
            }
            return (T)Obj;
        }

        /// <summary>
        /// Ereignismethode, welche ausgeführt wird, sobalt Datensätze anhand eines Filters dargestellt / gefiltert werden sollen.
        /// </summary>
        private void DataGrid_CustomRowFilter(object sender, RowFilterEventArgs e)
        {
            try
            {
                var lCriteria = e.Source.FilterString;
                // Without a filter, the event is left unhandled and the grid shows the row as
                // usual.
                if (string.IsNullOrEmpty(lCriteria)) return;

                // The typed copy is built again on every call, that is, once for every row the
                // grid filters.
                var lCloneTable = CloneDataTable4RowFilter(this.CsvDataTable, e);
                // Converts the grid's filter criteria into an expression that DataTable.Select
                // understands.
                string lExpression = CriteriaToWhereClauseHelper.GetDataSetWhere(CriteriaOperator.Parse(lCriteria));
                DataRow[] foundRows = lCloneTable.Select(lExpression);
                // The row is visible when some matching copy row has a rowID, read by reflection,
                // equal to ListSourceRowIndex + 1. This pairs copies and source rows by position.
                e.Visible = (((List<DataRow>)foundRows.ToList()).Find(lDataRow => this.GetPropValue<long>((object)lDataRow, "rowID") == (e.ListSourceRowIndex + 1)) != null);
                e.Handled = true;
            }
            catch (Exception ex)
            {
                // On any error e.Handled stays false, so the grid decides the row's visibility
                // itself.
                LogWriter.WriteLog("Fehler in [DataGrid_CustomRowFilter].", ex);
            }
        }

        /// <summary>
        /// Ereignismethode, welche beim ausführen eines Filters ausgeführt wird. Diese sorgt dafür, das den Feldern, die dem Spaltenframe entsprechnen, bestimmte Vergleichswerte 
        /// zugeordnet werden.
        /// </summary>
        private void OnQueryFields(object sender, QueryFieldsEventArgs e)
        {
            // Fields with an empty caption are removed from the filter editor.
            // DataGridColumnChanged gives unassigned columns an empty header.
            var lFindList = e.Fields.FindAll(lField => string.IsNullOrEmpty(lField.Caption.ToString()));
            if (lFindList != null && lFindList.Count > 0)
            {
                lFindList.ForEach(lField => { e.Fields.Remove(lField); });
            }
        }

        /// <summary>
        /// Mit diese Methode werden die Mehrfachauswahlmöglichkeiten der einzelnen Felder definiert.
        /// </summary>
        private void OnQueryOperators(object sender, FilterEditorQueryOperatorsEventArgs e)
        {
            try
            {
                // Despite its name, the flag is also set for date columns, so dates and amounts
                // get the same operators.
                var lIsAmountColumn = false;
                foreach (XElement lKey in this.GetConfigFile().Root.Elements())
                {
                    // Looks up the field's stored type in the selected configuration, matched
                    // case-insensitively by name.
                    if (lKey.Attribute("Name") != null && lKey.Attribute("Name").Value.Equals(this.SelectedConfigName, StringComparison.CurrentCultureIgnoreCase))
                    {
                        if (lKey.Descendants("Columns").Count() > 0)
                        {
                            foreach (XElement lColumn in lKey.Element("Columns").Elements())
                            {
                                if (lColumn.Attribute("Field") != null && lColumn.Attribute("Field").Value.Equals(e.FieldName))
                                {
                                    var lColumnType = lColumn.Attribute("Type") != null ? lColumn.Attribute("Type").Value : "";
                                    lIsAmountColumn = (!string.IsNullOrEmpty(lColumnType) && (lColumnType == Column.EColumnType.Date.ToString() || lColumnType == Column.EColumnType.Expenditure.ToString() || lColumnType == Column.EColumnType.Revenue.ToString() || lColumnType == Column.EColumnType.RevenueExpenditure.ToString()));
                                }
                            }
                        }
                    }
                }

                // Comparison operators are offered for every field.
                e.Operators.Clear();
                e.Operators.Add(new FilterEditorOperatorItem(FilterEditorOperatorType.Equal));
                e.Operators.Add(new FilterEditorOperatorItem(FilterEditorOperatorType.Greater));
                e.Operators.Add(new FilterEditorOperatorItem(FilterEditorOperatorType.GreaterOrEqual));
                e.Operators.Add(new FilterEditorOperatorItem(FilterEditorOperatorType.Less));
                e.Operators.Add(new FilterEditorOperatorItem(FilterEditorOperatorType.LessOrEqual));
                // Text operators are added only for fields without a stored date or amount type.
                if (!lIsAmountColumn)
                {
                    e.Operators.Add(new FilterEditorOperatorItem(FilterEditorOperatorType.BeginsWith));
                    e.Operators.Add(new FilterEditorOperatorItem(FilterEditorOperatorType.AnyOf));
                }
            }
            catch { }
        }

        #endregion Private Methods

        #region Private Methods - XML Configuration

        /// <summary>
        /// Versucht die Namen der SpaltenKonfigurationen zu ermitteln.
        /// </summary>
        private List<string> GetAllColumnConfigNames()
        {
            var Back = new List<string>();
            var Doc = this.GetConfigFile();
            foreach (XElement lKey in Doc.Root.Elements())
            {
                // Every root element with a Name attribute is listed. The Common element has none
                // and is left out.
                if (lKey.Attribute("Name") != null) Back.Add(lKey.Attribute("Name").Value);
            }
            // The fallback Default exists only in the returned list; nothing is written to the
            // file here.
            if (Back.Count() <= 0) Back.Add("Default");
            return Back;
        }

        /// <summary>
        /// Setzt die Konfiguration, welche zuletzt benutzt worden ist, als LastUsed.
        /// </summary>
        /// <param name="Name">Name des Settings welche als LastUsed gesetzt werden soll.</param>
        private void SetConfigFileLastUsed(string Name)
        {
            var Doc = this.GetConfigFile();
            foreach (XElement lKey in Doc.Root.Elements())
            {
                if (lKey.Attribute("Name") != null)
                {
                    // Exactly the keys whose name matches, ignoring case, get True; all other
                    // named keys get False.
                    if (lKey.Attribute("Name").Value.Equals(Name, StringComparison.CurrentCultureIgnoreCase))
                        lKey.Attribute("LastUsed").Value = true.ToString();
                    else
                        lKey.Attribute("LastUsed").Value = false.ToString();
                }
            }
            // The file is saved on every call, which includes every configuration change after
            // startup.
            Doc.Save(this.ColumnConfigFilePath);
        }

        /// <summary>
        /// Setzt die Position der übergebenen Spalte für die angegebene Konfiguration.
        /// </summary>
        /// <param name="Column">Die Spalte deren Position neu gespeichert wird.</param>
        private void SetConfigFileColumnPosition(GridColumn Column)
        {
            var Doc = this.GetConfigFile();
            foreach (XElement lKey in Doc.Root.Elements())
            {
                // Only the selected configuration is searched, and only its existing column
                // entries are updated.
                if (lKey.Attribute("Name") != null && lKey.Attribute("Name").Value.Equals(this.SelectedConfigName, StringComparison.CurrentCultureIgnoreCase))
                {
                    if (lKey.Descendants("Columns").Count() > 0)
                    {
                        foreach (XElement lColumn in lKey.Element("Columns").Elements())
                        {
                            if (lColumn.Attribute("Field") != null && lColumn.Attribute("Field").Value.Equals(Column.FieldName))
                            {
                                // An entry without a position gets the attribute first and is then
                                // set to the real index.
                                if (lColumn.Attribute("VisibleIndex") == null)
                                    lColumn.Add(new XAttribute("VisibleIndex", 0));
                                lColumn.Attribute("VisibleIndex").Value = Column.VisibleIndex.ToString();
                                // Saving and returning after the first match means a drag writes
                                // at most one entry.
                                Doc.Save(this.ColumnConfigFilePath);
                                return;
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Gibt die gepeicherte Position der Spalte für die angegebene Konfiguration zurück.
        /// </summary>
        /// <param name="Column">Die gesuchte Spalte.</param>
        /// <returns>Position der Spalte, falls gespeichert worden ist.</returns>
        private int GetConfigFileColumnPosition(GridColumn Column)
        {
            foreach (XElement lKey in this.GetConfigFile().Root.Elements())
            {
                if (lKey.Attribute("Name") != null && lKey.Attribute("Name").Value.Equals(this.SelectedConfigName, StringComparison.CurrentCultureIgnoreCase))
                {
                    if (lKey.Descendants("Columns").Count() > 0)
                    {
                        foreach (XElement lColumn in lKey.Element("Columns").Elements())
                        {
                            if (lColumn.Attribute("Field") != null && lColumn.Attribute("Field").Value.Equals(Column.FieldName))
                            {
                                // A missing or non-numeric position yields the sentinel, so
                                // DataGridColumnChanged leaves that column where it is.
                                if (lColumn.Attribute("VisibleIndex") != null && Common.IsNumeric(lColumn.Attribute("VisibleIndex").Value))
                                {
                                    return Int32.Parse(lColumn.Attribute("VisibleIndex").Value);
                                }
                                return NO_COLUMN_VISIBLE_INDEX;
                            }
                        }
                    }
                }
            }
            // Also returned when the selected configuration does not exist or stores nothing for
            // this column.
            return NO_COLUMN_VISIBLE_INDEX;
        }

        /// <summary>
        /// Speichert den Inhalt des Datagrid für die angegebene Spaltenkonfiguration in ein XML.
        /// </summary>
        private void SaveColumnSettings()
        {
            try
            {
                var Doc = GetConfigFile();
                // If the selected name has no key yet, it is created with the current column
                // count.
                var Key = Doc.Root.Elements().Cast<XElement>().Where(xKey => xKey.Attribute("Name") != null && xKey.Attribute("Name").Value.Equals(this.SelectedConfigName, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault();
                if (Key == null)
                {
                    Key = GetNewConfigKey(this.SelectedConfigName);
                    Doc.Root.Add(Key);
                }

                foreach (GridColumn Column in this.DataGrid.Columns)
                {
                    bool lIsNewKey = true;
                    // Only tagged columns are written. Entries of columns that are now untagged
                    // stay in the file unchanged.
                    Column lColumn = Column.Tag != null && Column.Tag is Column ? (Column)Column.Tag : null;
                    if (lColumn != null)
                    {
                        // An existing entry is updated in place by field name; otherwise a new
                        // entry is appended below.
                        foreach (XElement lColumnValue in Key.Element("Columns").Elements())
                        {
                            if (lColumnValue.Attribute("Field").Value.Equals(lColumn.DxColumn.FieldName))
                            {
                                if (lColumnValue.Attribute("Type") == null) lColumnValue.Add(new XAttribute("Type", lColumn.ColumnType.ToString()));
                                else lColumnValue.Attribute("Type").Value = lColumn.ColumnType.ToString();
                                if (lColumnValue.Attribute("VisibleIndex") == null) lColumnValue.Add(new XAttribute("VisibleIndex", lColumn.DxColumn.VisibleIndex));
                                else lColumnValue.Attribute("VisibleIndex").Value = lColumn.DxColumn.VisibleIndex.ToString();
                                lIsNewKey = false;
                                break;
                            }
                        }
                        if (lIsNewKey) Key.Element("Columns").Add(new XElement("Column", new XAttribute("Field", lColumn.DxColumn.FieldName), new XAttribute("Type", lColumn.ColumnType.ToString()), new XAttribute("VisibleIndex", lColumn.DxColumn.VisibleIndex)));
                    }
                }
                // Marks this key as LastUsed without resetting the others; that reset is done by
                // SetConfigFileLastUsed.
                Key.Attribute("LastUsed").SetValue(true.ToString());
                // Stores the current column count, which DataGridColumnChanged later compares with
                // the grid to decide whether the configuration fits.
                Key.Attribute("Columns").SetValue(this.DataGrid.Columns.Count);
                Doc.Save(this.ColumnConfigFilePath);
            }
            catch (Exception ex)
            {
                MessageBox.Show((this.UseEnglish ? "Upps, an error occurred while saving settings." : "Leider trat beim Speichern der Einstellungen ein Fehler auf.") + Environment.NewLine + ex.Message, "Import", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                LogWriter.WriteLog("Beim Speichern der Einstellungen trat ein Fehler auf.", ex);
            }
        }

        /// <summary>
        /// Versucht ein XDocument der SpaltenKonfiguration zurückzugeben. Wird dieses nicht gefunden, so wird ein neues erstellt.
        /// </summary>
        /// <returns>XDocument der SpaltenKonfiguration.</returns>
        private XDocument GetConfigFile()
        {
            // The file is created with a Settings root and a Default key on first use.
            if (!File.Exists(this.ColumnConfigFilePath))
            {
                XDocument Doc = new XDocument(new XElement("Settings", GetNewConfigKey("Default")));
                Doc.Save(this.ColumnConfigFilePath);
            }
            // Every call loads the file from disk again, so changes become visible only after a
            // Save.
            return XDocument.Load(this.ColumnConfigFilePath);
        }

        /// <summary>
        /// Erstellt ein neues XElement für die SpaltenKonfigurationsXML.
        /// </summary>
        private XElement GetNewConfigKey(string Name)
        {
            // A key carries its name, a LastUsed flag, the column count as an attribute named
            // Columns, and a child element also named Columns that holds the column entries.
            return new XElement("Key", new XAttribute("Name", Name), new XAttribute("LastUsed", true.ToString()), new XAttribute("Columns", this.DataGrid.Columns.Count), new XElement("Columns"));
        }

        /// <summary>
        /// Ermittelt die Anzahl der Spalten, welche gespeichert worden ist und Matcht diese.
        /// </summary>
        private int GetConfigManagedColumnsCount()
        {
            try
            {
                var lConfigKey = this.GetConfigFile().Root.Elements().Cast<XElement>().Where(xKey => xKey.Attribute("Name") != null && xKey.Attribute("Name").Value.Equals(this.SelectedConfigName, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault();
                // Returns 0 both for a missing key and for an unreadable count; 0 turns off the
                // mismatch check in DataGridColumnChanged.
                if (lConfigKey != null) return Int32.Parse(lConfigKey.Attribute("Columns").Value);
                return 0;
            }
            catch (Exception)
            {
                return 0;
            }
        }

        /// <summary>
        /// Versucht den Schlüssel in der Config-File zu ermitteln, welcher als Zuletzt benutzt markiert ist.
        /// </summary>
        /// <returns>Name der Konfiguration</returns>
        private string GetConfigFileLastUsed()
        {
            var Doc = this.GetConfigFile();
            // Returns the first key in document order whose LastUsed is true; Boolean.Parse
            // accepts "True" and "False" in any case.
            foreach (XElement lKey in Doc.Root.Elements())
            {
                if (lKey.Attribute("Name") != null && lKey.Attribute("LastUsed") != null)
                {
                    if (Boolean.Parse(lKey.Attribute("LastUsed").Value))
                        return lKey.Attribute("Name").Value;
                }
            }

            //Falls kein Key als Last benutzt markiert ist, soll der Schlüssel Deafult zurückgegeben werden.
            foreach (XElement lKey in Doc.Root.Elements())
            {
                // Falls back to an existing Default key, but only if it has a LastUsed attribute.
                if (lKey.Attribute("Name") != null && lKey.Attribute("Name").Value.Equals("Default", StringComparison.InvariantCultureIgnoreCase) && lKey.Attribute("LastUsed") != null)
                {
                    return lKey.Attribute("Name").Value;
                }
            }
            // With no usable key, a new Default key is appended, saved and returned.
            Doc.Root.Add(GetNewConfigKey("Default"));
            Doc.Save(this.ColumnConfigFilePath);
            return "Default";
        }

        /// <summary>
        /// Versucht den Wert der UseExtendedReadCsvFile in der Config-File zu ermitteln.
        /// Sind keine Werte gefunden worden, so wird der Standard (false) zurückgegeben.
        /// </summary>
        private bool GetConfigExtendedCsvReader()
        {
            bool lValue = false;
            foreach (XElement lKey in this.GetConfigFile().Root.Elements())
            {
                // The Common element is found by its lowercased name. Only a parseable value stops
                // the search; otherwise the default false is kept.
                if (lKey.Name.LocalName.ToLower().Equals("common") && lKey.Attribute("UseExtendedCsvReader") != null && bool.TryParse(lKey.Attribute("UseExtendedCsvReader").Value, out lValue))
                {
                    lValue = Boolean.Parse(lKey.Attribute("UseExtendedCsvReader").Value);
                    break;
                }
            }
            return lValue;
        }

        /// <summary>
        /// Speichert den Wert der UseExtendedReadCsvFile in der Config-Datei.
        /// </summary>
        /// <param name="value">Wert der gespeichert werden soll.</param>
        private void SetConfigExtendedCsvReader(bool value)
        {
            var Doc = this.GetConfigFile();
            foreach (XElement lKey in Doc.Root.Elements())
            {
                // The first Common element found is updated or given the attribute, and the file
                // is saved at once.
                if (lKey.Name.LocalName.ToLower().Equals("common"))
                {
                    if (lKey.Attribute("UseExtendedCsvReader") != null)
                        lKey.Attribute("UseExtendedCsvReader").Value = value.ToString();
                    else
                        lKey.Add(new XAttribute("UseExtendedCsvReader", value.ToString()));
                    Doc.Save(this.ColumnConfigFilePath);
                    return;
                }
            }

            // Without a Common element, one is appended to the root holding only this switch.
            Doc.Root.Add(new XElement("Common", new XAttribute("UseExtendedCsvReader", value.ToString())));
            Doc.Save(this.ColumnConfigFilePath);
        }

        #endregion Private Methods - XML Configuration
    }
}
