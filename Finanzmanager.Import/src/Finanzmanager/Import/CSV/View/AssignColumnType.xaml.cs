/*
 * Dialog that lets the user choose a column type for one imported CSV column, with its texts in
 * German or English. The constructor binds the window to itself and keeps the column being edited.
 * Each change of SelectedColumnType is written straight into that column. The OK command is
 * enabled only when the chosen type may be used, and after OK the caller reads WindowCloseOk to
 * see how the window was closed.
 */
using System;
using System.Windows;
using System.Windows.Input;
using System.Collections.Generic;
using System.ComponentModel;
using DevExpress.Xpf.Core;

namespace Finanzmanager.Import.CSV.View
{
    /// <summary>
    /// Interaktionslogik für AssignColumnType.xaml
    /// </summary>
    public partial class AssignColumnType : ThemedWindow, INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        public static RoutedCommand OkCommand = new RoutedCommand ();

        protected void OnPropertyChanged (string PropertyName)
        {
            PropertyChanged?.Invoke (this, new PropertyChangedEventArgs (PropertyName));
        }

        #region Configurable properties

        /// <summary>
        /// Builds a fresh list from Model.Column on every read, in the language chosen in the
        /// constructor.
        /// </summary>
        public List<KeyValuePair<Model.Column.EColumnType, string>> ImportableFields
        {
            get { return Model.Column.ImportableFields(UseEnglish); }
        }

        #endregion

        private bool UseEnglish { get; set; } = false;

        private Model.Column.EColumnType _SelectedColumnType;
        public Model.Column.EColumnType SelectedColumnType
        {
            get { return this._SelectedColumnType; }
            // The column is changed at once, so a type picked here stays on the column even if the
            // window is closed without OK.
            set
            {
                this._SelectedColumnType = value;
                this.RepresentedColumn.ColumnType = value;
                OnPropertyChanged ("SelectedColumnType");
            }
        }

        public bool WindowCloseOk { get; set; } = false;

        private Model.Column RepresentedColumn;
        private List<Model.Column> OtherUsedColumnTypes { get; set; }

        public AssignColumnType (Model.Column Column, List<Model.Column> AssignedColumns, bool UseEnglishTranslation)
        {
            // Set before InitializeComponent so that bindings to the translated texts read the
            // chosen language on their first evaluation.
            this.UseEnglish = UseEnglishTranslation;
            this.InitializeComponent ();
            this.DataContext = this;

            // Must come before SelectedColumnType is assigned, because that setter writes into
            // RepresentedColumn and would otherwise dereference null.
            this.RepresentedColumn = Column;
            this.SelectedColumnType = Column.ColumnType;
            this.OtherUsedColumnTypes = AssignedColumns;
            
            this.CommandBindings.Add (new CommandBinding (OkCommand, BtnOk_Clicked, CanExecuteBtnOk));
        }

        #region Translation

        public string AssignColumnInfo { get { return this.UseEnglish == false ? "Ordnen Sie dieser Spalte ein Feld zu." : "Please specify a data field."; } }
        public string AssignCaption { get { return this.UseEnglish == false ? "Spalte zuordnen" : "Assign CSV-Field"; } }
        public string AssignErrorMessage { get { return this.UseEnglish == false ? "Dieser Spaltentyp wurde bereits schon einmal vergeben." : "This column type is already used."; } }

        #endregion

        #region CommandRouting

        /// <summary>
        /// Shows the error text whenever OK is disabled, so the hint follows every requery of the
        /// command.
        /// </summary>
        private void CanExecuteBtnOk (object sender, CanExecuteRoutedEventArgs e)
        {
            e.CanExecute = CanUseThisColumnType(SelectedColumnType);
            TxtAssignError.Visibility = e.CanExecute ? Visibility.Hidden : Visibility.Visible;
        }

        private bool CanUseThisColumnType (Model.Column.EColumnType ColumnType)
        {
            // A type marked as multi-assignable is always allowed; any other type is allowed only
            // if no entry in the passed list matches it under this test.
            return (Model.Column.CanMultiAssign(ColumnType) || OtherUsedColumnTypes.Find(lItem => lItem.ColumnType == ColumnType && !lItem.Equals(this.RepresentedColumn.DxColumn)) == null);
        }

        private void BtnOk_Clicked (object o, ExecutedRoutedEventArgs e)
        {
            // Removes the OK binding before closing, so the command is no longer routed to this
            // window.
            this.CommandBindings.Clear ();
            this.WindowCloseOk = true;
            this.Close ();
        }
        #endregion
    }
}
