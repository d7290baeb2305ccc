// Stand-in for the DevExpress WPF grid library (DevExpress.Xpf.Grid with .LookUp and .TreeList, and the column
// group interval of DevExpress.XtraGrid; DevExpress is not served here): the grid control keeps its rows in the
// order and filter it is given, row handles are the visible row positions, and its view shows them in a plain
// WPF DataGrid with context menus made from the menu customizations. Only the members the application uses.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Markup;
using System.Windows.Media;
using System.Xml.Linq;
using DevExpress.Data;
using DevExpress.Data.Filtering;
using DevExpress.Xpf.Bars;
using DevExpress.Xpf.Core;
using DevExpress.Xpf.Editors.Filtering;
using DevExpress.XtraGrid;

[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/grid", "DevExpress.Xpf.Grid")]
[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/grid", "DevExpress.Xpf.Grid.LookUp")]
[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/grid", "DevExpress.Xpf.Grid.TreeList")]

namespace DevExpress.XtraGrid
{
    public enum ColumnGroupInterval { Default, Value, Date, DateMonth, DateYear }
}

namespace DevExpress.Xpf.Grid
{
    public enum AutoGenerateColumnsMode { None, AddNew, RemoveOld, KeepOld }
    public enum MultiSelectMode { None, Row, MultipleRow, Cell }
    public enum GridViewNavigationStyle { None, Row, Cell }
    public enum HeaderPresenterType { Headers, ColumnChooser, GroupPanel }
    public enum MergeGroupPosition { None, Left, Right, Top, Bottom }
    public enum FilterPopupMode { Default, List, CheckedList }
    public enum GridMenuType { Column, RowCell }
    public enum TableViewHitTest { None, ColumnHeader, RowCell, Row }
    public enum UnboundColumnType { Bound, String, Integer, Decimal, DateTime, Boolean, Object }

    public delegate void RowFilterEventHandler(object sender, RowFilterEventArgs e);
    public delegate void ItemsSourceChangedEventHandler(object sender, ItemsSourceChangedEventArgs e);
    public delegate void GridSelectionChangedEventHandler(object sender, GridSelectionChangedEventArgs e);
    public delegate void CustomGroupDisplayTextEventHandler(object sender, CustomGroupDisplayTextEventArgs e);
    public delegate void RowDoubleClickEventHandler(object sender, RowDoubleClickEventArgs e);
    public delegate void GridMenuEventHandler(object sender, GridMenuEventArgs e);
    public delegate void FilterPopupEventHandler(object sender, FilterPopupEventArgs e);
    public delegate void FilterEditorEventHandler(object sender, FilterEditorEventArgs e);

    /// <summary>Asks whether the source row ListSourceRowIndex is shown; a handler that decides sets Handled.</summary>
    public class RowFilterEventArgs : RoutedEventArgs
    {
        public RowFilterEventArgs(DataControlBase Source, int ListSourceRowIndex) : base(null, Source) { this.ListSourceRowIndex = ListSourceRowIndex; }
        public new GridControl Source => base.Source as GridControl;
        public int ListSourceRowIndex { get; }
        public bool Visible { get; set; } = true;
    }

    public class ItemsSourceChangedEventArgs : RoutedEventArgs
    {
        public ItemsSourceChangedEventArgs(object OldItemsSource, object NewItemsSource) { this.OldItemsSource = OldItemsSource; this.NewItemsSource = NewItemsSource; }
        public object OldItemsSource { get; }
        public object NewItemsSource { get; }
    }

    public class GridSelectionChangedEventArgs : RoutedEventArgs { }

    public class CustomGroupDisplayTextEventArgs : RoutedEventArgs
    {
        public ColumnBase Column { get; set; }
        public object Value { get; set; }
        public string DisplayText { get; set; }
    }

    public class RowDoubleClickEventArgs : RoutedEventArgs
    {
        public RowDoubleClickEventArgs(int RowHandle) { this.RowHandle = RowHandle; }
        public int RowHandle { get; }
    }

    public class GridCellData
    {
        public object Row { get; internal set; }
        public ColumnBase Column { get; internal set; }
    }

    public class RowData
    {
        public object Row { get; internal set; }
    }

    /// <summary>The cell a context menu was opened on.</summary>
    public class CellEditorBase : DependencyObject
    {
        public GridCellData CellData { get; internal set; }
    }

    public class GridColumnMenuInfo
    {
        public GridColumnMenuInfo(GridColumn Column) { this.Column = Column; }
        public GridColumn Column { get; }
    }

    public class GridMenuEventArgs : RoutedEventArgs
    {
        public GridMenuType MenuType { get; internal set; }
        public IList<BarItem> Items { get; internal set; }
        public DependencyObject TargetElement { get; internal set; }
    }

    public class FilterPopupEventArgs : RoutedEventArgs
    {
        public ColumnBase Column { get; internal set; }
        public Editors.ComboBoxEdit ComboBoxEdit { get; internal set; }
    }

    public class FilterEditorEventArgs : RoutedEventArgs
    {
        public FilterControl FilterControl { get; internal set; }
    }

    public class TableViewHitInfo
    {
        public TableViewHitTest HitTest { get; internal set; }
        public GridColumn Column { get; internal set; }
        public int RowHandle { get; internal set; } = DataControlBase.InvalidRowHandle;
    }

    public class CustomComboBoxItem
    {
        public object DisplayValue { get; set; }
        public object EditValue { get; set; }
        public override string ToString() => Convert.ToString(DisplayValue);
    }

    /// <summary>A column: which field of the rows it shows, and where.</summary>
    public class BaseColumn : FrameworkContentElement
    {
        public static readonly DependencyProperty VisibleIndexProperty = Register("VisibleIndex", typeof(int), -1);
        public static readonly DependencyProperty FieldNameProperty = Register("FieldName", typeof(string), null);
        public static readonly DependencyProperty HeaderProperty = Register("Header", typeof(object), null);
        public static readonly DependencyProperty VisibleProperty = Register("Visible", typeof(bool), true);
        public static readonly DependencyProperty WidthProperty = Register("Width", typeof(double), double.NaN);
        public static readonly DependencyProperty CellTemplateProperty = Register("CellTemplate", typeof(DataTemplate), null);

        private static DependencyProperty Register(string Name, Type Type, object DefaultValue)
            => DependencyProperty.Register(Name, Type, typeof(BaseColumn), new PropertyMetadata(DefaultValue, (d, e) => ((BaseColumn)d).Owner?.OnColumnChanged()));

        public int VisibleIndex { get => (int)GetValue(VisibleIndexProperty); set => SetValue(VisibleIndexProperty, value); }
        public string FieldName { get => (string)GetValue(FieldNameProperty); set => SetValue(FieldNameProperty, value); }
        public object Header { get => GetValue(HeaderProperty); set => SetValue(HeaderProperty, value); }
        public bool Visible { get => (bool)GetValue(VisibleProperty); set => SetValue(VisibleProperty, value); }
        public double Width { get => (double)GetValue(WidthProperty); set => SetValue(WidthProperty, value); }
        public DataTemplate CellTemplate { get => (DataTemplate)GetValue(CellTemplateProperty); set => SetValue(CellTemplateProperty, value); }
        public bool ShowInColumnChooser { get; set; } = true;
        public FilterPopupMode FilterPopupMode { get; set; }
        public ColumnSortOrder SortOrder { get; set; }
        public ColumnGroupInterval GroupInterval { get; set; }
        public UnboundColumnType UnboundType { get; set; }

        public DataControlBase Owner { get; internal set; }
        public DataViewBase View => Owner?.View;

        /// <summary>The header text: the header, else the field name.</summary>
        internal string Caption => Header != null ? Convert.ToString(Header) : FieldName;
    }

    public class ColumnBase : BaseColumn { }

    public class GridColumn : ColumnBase { }

    public class TreeListColumn : ColumnBase { }

    /// <summary>Columns of a grid; the string indexer finds a column by its field name.</summary>
    public class GridColumnCollection<T> : ObservableCollection<T> where T : ColumnBase
    {
        public T this[string FieldName] => this.FirstOrDefault(c => c.FieldName == FieldName) ?? this.FirstOrDefault(c => c.Name == FieldName);

        protected override void ClearItems()
        {
            while (Count > 0) RemoveAt(Count - 1);
        }
    }

    public class GridColumnCollection : GridColumnCollection<GridColumn> { }

    public class TreeListColumnCollection : GridColumnCollection<TreeListColumn> { }

    public class GridSortInfoCollection : ObservableCollection<string> { }

    /// <summary>
    /// The data of a grid: the rows of its ItemsSource (a DataTable shows its DataRowViews), kept to those that
    /// pass the filter (CustomRowFilter, the search text) and ordered by the grouped columns. A row handle is
    /// the position of a row among the visible rows.
    /// </summary>
    public abstract class DataControlBase : Control, INotifyPropertyChanged
    {
        public const int InvalidRowHandle = int.MinValue;

        public static readonly DependencyProperty ItemsSourceProperty = DependencyProperty.Register("ItemsSource", typeof(object), typeof(DataControlBase),
            new PropertyMetadata(null, (d, e) => ((DataControlBase)d).OnItemsSourceChanged(e.OldValue, e.NewValue)));
        public static readonly DependencyProperty ViewProperty = DependencyProperty.Register("View", typeof(DataViewBase), typeof(DataControlBase),
            new PropertyMetadata(null, (d, e) => ((DataControlBase)d).OnViewChanged((DataViewBase)e.OldValue, (DataViewBase)e.NewValue)));
        public static readonly DependencyProperty SelectedItemProperty = DependencyProperty.Register("SelectedItem", typeof(object), typeof(DataControlBase),
            new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, (d, e) => ((DataControlBase)d).View?.SelectRow(e.NewValue)));
        public static readonly DependencyProperty FilterStringProperty = DependencyProperty.Register("FilterString", typeof(string), typeof(DataControlBase),
            new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, (d, e) => ((DataControlBase)d).OnFilterChanged()));
        public static readonly DependencyProperty FilterCriteriaProperty = DependencyProperty.Register("FilterCriteria", typeof(CriteriaOperator), typeof(DataControlBase),
            new PropertyMetadata(null, (d, e) => ((DataControlBase)d).OnFilterChanged()));
        public static readonly DependencyProperty SelectionModeProperty = DependencyProperty.Register("SelectionMode", typeof(MultiSelectMode), typeof(DataControlBase),
            new PropertyMetadata(MultiSelectMode.None, (d, e) => ((DataControlBase)d).View?.RebuildColumns()));
        public static readonly DependencyProperty AutoGenerateColumnsProperty = DependencyProperty.Register("AutoGenerateColumns", typeof(AutoGenerateColumnsMode), typeof(DataControlBase));
        /// <summary>A list bound here is kept equal to the selected rows.</summary>
        public static readonly DependencyProperty SelectedItemsProperty = DependencyProperty.Register("SelectedItems", typeof(IList), typeof(DataControlBase));
        public static readonly RoutedEvent FilterChangedEvent = EventManager.RegisterRoutedEvent("FilterChanged", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(DataControlBase));

        private readonly ContentPresenter _Presenter = new ContentPresenter();
        private List<object> _SourceRows = new List<object>();
        private List<object> _VisibleRows = new List<object>();
        private readonly List<ColumnBase> _GroupColumns = new List<ColumnBase>();
        private bool _Generating;

        /// <summary>A right click selects the row under the mouse before anything else handles it, so that what acts on the selected row means that row.</summary>
        static DataControlBase() => EventManager.RegisterClassHandler(typeof(DataControlBase), PreviewMouseRightButtonDownEvent,
            new MouseButtonEventHandler((o, e) => ((DataControlBase)o).View?.SelectRowAt(e.OriginalSource as DependencyObject)));

        protected DataControlBase()
        {
            var lFactory = new FrameworkElementFactory(typeof(ContentPresenter));
            lFactory.SetValue(ContentPresenter.ContentProperty, _Presenter);
            Template = new ControlTemplate { VisualTree = lFactory };
            Loaded += (o, e) => { if (View == null) View = CreateDefaultView(); };
        }

        public object ItemsSource { get => GetValue(ItemsSourceProperty); set => SetValue(ItemsSourceProperty, value); }
        public DataViewBase View { get => (DataViewBase)GetValue(ViewProperty); set => SetValue(ViewProperty, value); }
        public object SelectedItem { get => GetValue(SelectedItemProperty); set => SetValue(SelectedItemProperty, value); }
        public string FilterString { get => (string)GetValue(FilterStringProperty); set => SetValue(FilterStringProperty, value); }
        public CriteriaOperator FilterCriteria { get => (CriteriaOperator)GetValue(FilterCriteriaProperty); set => SetValue(FilterCriteriaProperty, value); }
        public MultiSelectMode SelectionMode { get => (MultiSelectMode)GetValue(SelectionModeProperty); set => SetValue(SelectionModeProperty, value); }
        public AutoGenerateColumnsMode AutoGenerateColumns { get => (AutoGenerateColumnsMode)GetValue(AutoGenerateColumnsProperty); set => SetValue(AutoGenerateColumnsProperty, value); }
        public bool AutoExpandAllGroups { get; set; }
        public GridSortInfoCollection SortInfo { get; } = new GridSortInfoCollection();

        public int VisibleRowCount => _VisibleRows.Count;
        public IList SelectedItems { get => View?.SelectedRows ?? new ArrayList(); set => SetValue(SelectedItemsProperty, value); }
        internal IList<object> VisibleRows => _VisibleRows;
        internal abstract IList<ColumnBase> ColumnList { get; }

        public event PropertyChangedEventHandler PropertyChanged;
        public event RowFilterEventHandler CustomRowFilter;
        public event ItemsSourceChangedEventHandler ItemsSourceChanged;
        public event GridSelectionChangedEventHandler SelectionChanged;
        public event CustomGroupDisplayTextEventHandler CustomGroupDisplayText;
        public event RoutedEventHandler FilterChanged { add => AddHandler(FilterChangedEvent, value); remove => RemoveHandler(FilterChangedEvent, value); }

        protected abstract DataViewBase CreateDefaultView();
        protected abstract ColumnBase CreateColumn();

        #region Rows

        public bool IsValidRowHandle(int RowHandle) => RowHandle >= 0 && RowHandle < _VisibleRows.Count;
        /// <summary>
        /// No handle this stub gives out is negative other than InvalidRowHandle, as it makes no
        /// group rows, so this is true only for handles passed in from outside.
        /// </summary>
        public bool IsGroupRowHandle(int RowHandle) => RowHandle < 0 && RowHandle != InvalidRowHandle;
        public int GetRowHandleByVisibleIndex(int VisibleIndex) => IsValidRowHandle(VisibleIndex) ? VisibleIndex : InvalidRowHandle;
        public int GetRowHandleByListIndex(int ListIndex) => ListIndex >= 0 && ListIndex < _SourceRows.Count && _VisibleRows.Contains(_SourceRows[ListIndex]) ? _VisibleRows.IndexOf(_SourceRows[ListIndex]) : InvalidRowHandle;
        public object GetRow(int RowHandle) => IsValidRowHandle(RowHandle) ? _VisibleRows[RowHandle] : null;
        public object GetCellValue(int RowHandle, ColumnBase Column) => IsValidRowHandle(RowHandle) ? GetRowValue(_VisibleRows[RowHandle], Column) : null;
        public int[] GetSelectedRowHandles() => SelectedItems.Cast<object>().Select(r => _VisibleRows.IndexOf(r)).Where(h => h >= 0).OrderBy(h => h).ToArray();

        /// <summary>The value a column shows for a row: the field (a path, for objects), or what CustomUnboundColumnData gives.</summary>
        internal object GetRowValue(object Row, ColumnBase Column)
        {
            if (Column.UnboundType != UnboundColumnType.Bound && View != null) return View.GetUnboundValue(Row, Column);
            return GetFieldValue(Row, Column.FieldName);
        }

        internal static object GetFieldValue(object Row, string FieldName)
        {
            if (Row == null || string.IsNullOrEmpty(FieldName)) return null;
            if (Row is DataRowView lDataRow) return lDataRow.Row.Table.Columns.Contains(FieldName) ? lDataRow[FieldName] : null;
            object lValue = Row;
            foreach (var lPart in FieldName.Split('.'))
            {
                if (lValue == null) return null;
                var lProperty = TypeDescriptor.GetProperties(lValue)[lPart];
                if (lProperty == null) return null;
                lValue = lProperty.GetValue(lValue);
            }
            return lValue;
        }

        public void RefreshData() => UpdateVisibleRows();

        private void OnItemsSourceChanged(object OldValue, object NewValue)
        {
            var lOld = OldValue is DataTable lOldTable ? lOldTable.DefaultView : OldValue;
            if (lOld is INotifyCollectionChanged lOldCollection) lOldCollection.CollectionChanged -= Source_CollectionChanged;
            if (lOld is IBindingList lOldList) lOldList.ListChanged -= Source_ListChanged;
            var lList = NewValue is DataTable lTable ? lTable.DefaultView : NewValue;
            if (lList is INotifyCollectionChanged lCollection) lCollection.CollectionChanged += Source_CollectionChanged;
            else if (lList is IBindingList lBindingList) lBindingList.ListChanged += Source_ListChanged;
            ReadSourceRows();
            UpdateVisibleRows();
            GenerateColumns();
            ItemsSourceChanged?.Invoke(this, new ItemsSourceChangedEventArgs(OldValue, NewValue));
        }

        /// <summary>Shows the rows anew; a change made on another thread is shown on the grid's thread.</summary>
        internal void Source_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            if (!Dispatcher.CheckAccess()) { Dispatcher.BeginInvoke(new Action(() => Source_CollectionChanged(sender, e))); return; }
            ReadSourceRows();
            UpdateVisibleRows();
        }
        private void Source_ListChanged(object sender, ListChangedEventArgs e) { ReadSourceRows(); UpdateVisibleRows(); }

        private void ReadSourceRows()
        {
            var lSource = ItemsSource is DataTable lTable ? lTable.DefaultView : ItemsSource as IEnumerable;
            _SourceRows = lSource == null ? new List<object>() : lSource.Cast<object>().ToList();
            // A tree list with a child path shows every node, each after its parent.
            if (View is TreeListView lTree && !string.IsNullOrEmpty(lTree.ChildNodesPath)) _SourceRows = lTree.WithChildNodes(_SourceRows);
        }

        private void OnFilterChanged()
        {
            UpdateVisibleRows();
            RaiseEvent(new RoutedEventArgs(FilterChangedEvent, this));
            OnPropertyChanged("FilterString");
        }

        /// <summary>
        /// Keeps the source rows that pass the filter and orders them by the grouped columns. CustomRowFilter is asked
        /// for every row (row handles are the source positions meanwhile); a row it does not decide (Handled) passes
        /// when it meets FilterCriteria, else the FilterString, and contains the search text.
        /// </summary>
        internal void UpdateVisibleRows()
        {
            var lPredicate = CriteriaFilter.Create(FilterCriteria ?? CriteriaFilter.Parse(FilterString), ItemsSource);
            var lSearch = View?.SearchText;
            _VisibleRows = new List<object>(_SourceRows);
            var lRows = new List<object>();
            for (int i = 0; i < _SourceRows.Count; i++)
            {
                var lArgs = new RowFilterEventArgs(this, i);
                CustomRowFilter?.Invoke(this, lArgs);
                if (lArgs.Handled ? !lArgs.Visible : (lPredicate != null && !lPredicate(_SourceRows[i]))) continue;
                if (!string.IsNullOrEmpty(lSearch) && !ColumnList.Any(c => Convert.ToString(GetRowValue(_SourceRows[i], c), CultureInfo.CurrentCulture).IndexOf(lSearch, StringComparison.CurrentCultureIgnoreCase) >= 0)) continue;
                lRows.Add(_SourceRows[i]);
            }
            if (_GroupColumns.Count > 0)
            {
                IOrderedEnumerable<object> lOrdered = null;
                foreach (var lColumn in _GroupColumns)
                {
                    Func<object, object> lKey = r => GetRowValue(r, lColumn);
                    var lDescending = lColumn.SortOrder == ColumnSortOrder.Descending;
                    lOrdered = lOrdered == null ? (lDescending ? lRows.OrderByDescending(lKey, Comparer<object>.Default) : lRows.OrderBy(lKey, Comparer<object>.Default))
                                                : (lDescending ? lOrdered.ThenByDescending(lKey, Comparer<object>.Default) : lOrdered.ThenBy(lKey, Comparer<object>.Default));
                }
                lRows = lOrdered.ToList();
            }
            _VisibleRows = lRows;
            View?.ShowRows();
            OnPropertyChanged("VisibleRowCount");
        }

        #endregion Rows

        #region Grouping

        /// <summary>
        /// Grouping here only orders the visible rows by the grouped columns; no group rows appear.
        /// DevExpress instead shows a group row for each group value, with the data rows beneath
        /// it.
        /// </summary>
        public void GroupBy(ColumnBase Column, ColumnSortOrder SortOrder) => GroupBy(Column, SortOrder, true);

        public void GroupBy(ColumnBase Column, ColumnSortOrder SortOrder, bool Refresh)
        {
            if (Column == null) return;
            Column.SortOrder = SortOrder;
            if (!_GroupColumns.Contains(Column)) _GroupColumns.Add(Column);
            UpdateVisibleRows();
        }

        public void GroupBy(string FieldName, bool Refresh)
        {
            var lColumn = ColumnList.FirstOrDefault(c => c.FieldName == FieldName);
            if (lColumn != null) GroupBy(lColumn, lColumn.SortOrder == ColumnSortOrder.Descending ? ColumnSortOrder.Descending : ColumnSortOrder.Ascending, Refresh);
        }

        public void ClearGrouping()
        {
            _GroupColumns.Clear();
            UpdateVisibleRows();
        }

        #endregion Grouping

        #region Columns

        internal void OnColumnChanged() => View?.RebuildColumns();

        protected void Columns_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            if (e.OldItems != null) foreach (ColumnBase lColumn in e.OldItems) { lColumn.Owner = null; RemoveLogicalChild(lColumn); }
            if (e.NewItems != null) foreach (ColumnBase lColumn in e.NewItems) { lColumn.Owner = this; AddLogicalChild(lColumn); }
            if (_Generating) return;
            if (View != null) View.RebuildColumns(); else NumberColumns();
        }

        /// <summary>Gives the visible columns the visible indexes 0, 1, … in their present order.</summary>
        internal void NumberColumns()
        {
            var lIndex = 0;
            foreach (var lColumn in ColumnList.Where(c => c.Visible).OrderBy(c => c.VisibleIndex < 0 ? int.MaxValue : c.VisibleIndex).ThenBy(c => ColumnList.IndexOf(c)).ToList())
                if (lColumn.VisibleIndex != lIndex++) lColumn.VisibleIndex = lIndex - 1;
        }

        /// <summary>Makes columns for the fields of the rows, as AutoGenerateColumns says.</summary>
        private void GenerateColumns()
        {
            if (AutoGenerateColumns == AutoGenerateColumnsMode.None) return;
            if (AutoGenerateColumns == AutoGenerateColumnsMode.KeepOld && ColumnList.Count > 0) return;
            var lSource = ItemsSource is DataTable lTable ? lTable.DefaultView : ItemsSource;
            PropertyDescriptorCollection lFields = null;
            if (lSource is ITypedList lTyped) lFields = lTyped.GetItemProperties(null);
            else if (_SourceRows.Count > 0) lFields = TypeDescriptor.GetProperties(_SourceRows[0]);
            _Generating = true;
            if (AutoGenerateColumns == AutoGenerateColumnsMode.RemoveOld) ColumnList.Clear();
            if (lFields != null)
            {
                foreach (PropertyDescriptor lField in lFields)
                {
                    if (ColumnList.Any(c => c.FieldName == lField.Name)) continue;
                    var lColumn = CreateColumn();
                    lColumn.FieldName = lField.Name;
                    ColumnList.Add(lColumn);
                }
            }
            _Generating = false;
            if (View != null) View.RebuildColumns(); else NumberColumns();
        }

        #endregion Columns

        #region Layout

        /// <summary>Writes the filter and the columns' place, visibility and width as XML.</summary>
        public void SaveLayoutToStream(Stream Stream)
        {
            // Only the filter and these three column properties are written. The DevExpress layout
            // also holds sorting and grouping, which this stub neither saves nor restores.
            var lGrid = new XElement("property", new XAttribute("name", "GridControl"), new XAttribute("value", "GridControl"),
                new XElement("property", new XAttribute("name", "FilterString"), FilterString ?? string.Empty));
            foreach (var lColumn in ColumnList)
                lGrid.Add(new XElement("property", new XAttribute("name", "Column"), new XAttribute("value", lColumn.FieldName ?? lColumn.Name ?? string.Empty),
                    new XElement("property", new XAttribute("name", "Visible"), lColumn.Visible),
                    new XElement("property", new XAttribute("name", "VisibleIndex"), lColumn.VisibleIndex),
                    new XElement("property", new XAttribute("name", "Width"), lColumn.Width.ToString(CultureInfo.InvariantCulture))));
            new XDocument(new XElement("XtraSerializer", lGrid)).Save(Stream);
        }

        /// <summary>Reads what SaveLayoutToStream wrote back into the filter and the columns.</summary>
        public void RestoreLayoutFromStream(Stream Stream)
        {
            var lGrid = XDocument.Load(Stream).Root.Elements("property").FirstOrDefault(p => (string)p.Attribute("value") == "GridControl");
            if (lGrid == null) return;
            string Value(XElement Parent, string Name) => Parent.Elements("property").FirstOrDefault(p => (string)p.Attribute("name") == Name)?.Value;
            foreach (var lSaved in lGrid.Elements("property").Where(p => (string)p.Attribute("name") == "Column"))
            {
                var lName = (string)lSaved.Attribute("value");
                var lColumn = ColumnList.FirstOrDefault(c => (c.FieldName ?? c.Name) == lName);
                if (lColumn == null) continue;
                lColumn.Visible = bool.Parse(Value(lSaved, "Visible") ?? "True");
                lColumn.VisibleIndex = int.Parse(Value(lSaved, "VisibleIndex") ?? "-1");
                lColumn.Width = double.Parse(Value(lSaved, "Width") ?? "NaN", CultureInfo.InvariantCulture);
            }
            var lFilter = Value(lGrid, "FilterString");
            FilterString = string.IsNullOrEmpty(lFilter) ? null : lFilter;
        }

        #endregion Layout

        private void OnViewChanged(DataViewBase OldView, DataViewBase NewView)
        {
            if (OldView != null) OldView.DataControl = null;
            if (NewView != null) NewView.DataControl = this;
            _Presenter.Content = NewView;
            ReadSourceRows();
            UpdateVisibleRows();
            NewView?.RebuildColumns();
            NewView?.ShowRows();
        }

        internal void OnSelectionChanged(object Item)
        {
            if (!Equals(SelectedItem, Item)) SelectedItem = Item;
            if (GetValue(SelectedItemsProperty) is IList lBound)
            {
                lBound.Clear();
                foreach (var lRow in SelectedItems) lBound.Add(lRow);
            }
            SelectionChanged?.Invoke(this, new GridSelectionChangedEventArgs());
        }

        protected void OnPropertyChanged(string PropertyName) => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(PropertyName));
    }

    public abstract class GridDataControlBase : DataControlBase { }

    /// <summary>Turns criteria into a test of rows: DataRowViews through DataTable.Select, objects through the criteria compiler.</summary>
    internal static class CriteriaFilter
    {
        /// <summary>The parsed filter string; null for none or an invalid one.</summary>
        internal static CriteriaOperator Parse(string Filter)
        {
            try { return string.IsNullOrWhiteSpace(Filter) ? null : CriteriaOperator.Parse(Filter); }
            catch (Exception) { return null; }
        }

        internal static Predicate<object> Create(CriteriaOperator Criteria, object Source)
        {
            if (ReferenceEquals(Criteria, null)) return null;
            var lTable = Source is DataTable lSourceTable ? lSourceTable : (Source as DataView)?.Table;
            if (lTable != null)
            {
                HashSet<DataRow> lFound;
                try { lFound = new HashSet<DataRow>(lTable.Select(CriteriaToWhereClauseHelper.GetDataSetWhere(Criteria))); }
                catch (Exception) { return null; }
                return lRow => !(lRow is DataRowView lView) || lFound.Contains(lView.Row);
            }
            var lCompiled = new Dictionary<Type, Func<object, object>>();
            return lRow =>
            {
                if (lRow == null) return false;
                if (!lCompiled.TryGetValue(lRow.GetType(), out var lTest))
                {
                    var lDescriptor = typeof(CriteriaCompilerDescriptor).GetMethod("Get", Type.EmptyTypes).MakeGenericMethod(lRow.GetType()).Invoke(null, null);
                    lCompiled[lRow.GetType()] = lTest = CriteriaCompiler.ToUntypedDelegate(Criteria, (CriteriaCompilerDescriptor)lDescriptor);
                }
                try { return lTest == null || true.Equals(lTest(lRow)); }
                catch (Exception) { return true; }
            };
        }
    }

    [ContentProperty("Columns")]
    public class GridControl : GridDataControlBase
    {
        public GridControl() { Columns.CollectionChanged += Columns_CollectionChanged; }

        public GridColumnCollection Columns { get; } = new GridColumnCollection();
        internal override IList<ColumnBase> ColumnList => new ListAdapter<GridColumn>(Columns);

        protected override DataViewBase CreateDefaultView() => new TableView();
        protected override ColumnBase CreateColumn() => new GridColumn();
    }

    [ContentProperty("Columns")]
    public class TreeListControl : GridDataControlBase
    {
        public TreeListControl() { Columns.CollectionChanged += Columns_CollectionChanged; }

        public TreeListColumnCollection Columns { get; } = new TreeListColumnCollection();
        internal override IList<ColumnBase> ColumnList => new ListAdapter<TreeListColumn>(Columns);

        protected override DataViewBase CreateDefaultView() => new TreeListView();
        protected override ColumnBase CreateColumn() => new TreeListColumn();
    }

    /// <summary>A typed column list seen as a list of ColumnBase.</summary>
    internal class ListAdapter<T> : Collection<ColumnBase> where T : ColumnBase
    {
        private readonly IList<T> _Inner;
        public ListAdapter(IList<T> Inner) : base(Inner.Cast<ColumnBase>().ToList()) { _Inner = Inner; }
        protected override void InsertItem(int index, ColumnBase item) { base.InsertItem(index, item); _Inner.Insert(index, (T)item); }
        protected override void RemoveItem(int index) { base.RemoveItem(index); _Inner.RemoveAt(index); }
        protected override void ClearItems() { base.ClearItems(); _Inner.Clear(); }
        protected override void SetItem(int index, ColumnBase item) { base.SetItem(index, item); _Inner[index] = (T)item; }
    }

    /// <summary>
    /// Shows the rows of its grid in a WPF DataGrid: one DataGrid column per visible grid column, context menus from
    /// the menu customizations (raising ShowGridMenu first), a simple filter editor and a search box.
    /// </summary>
    public abstract class DataViewBase : Control
    {
        public static readonly DependencyProperty ActualShowSearchPanelProperty = DependencyProperty.Register("ActualShowSearchPanel", typeof(bool), typeof(DataViewBase),
            new PropertyMetadata(false, (d, e) => ((DataViewBase)d).OnShowSearchPanelChanged()));
        public static readonly DependencyProperty VisibleColumnsProperty = DependencyProperty.Register("VisibleColumns", typeof(IList<ColumnBase>), typeof(DataViewBase),
            new PropertyMetadata(new List<ColumnBase>()));
        public static readonly DependencyProperty FocusedRowHandleProperty = DependencyProperty.Register("FocusedRowHandle", typeof(int), typeof(DataViewBase),
            new FrameworkPropertyMetadata(DataControlBase.InvalidRowHandle, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, (d, e) => ((DataViewBase)d).FocusRow((int)e.NewValue)));

        /// <summary>
        /// A header click never sorts here, unlike DevExpress, which sorts by the column on a
        /// header click; SortOrder takes effect only through grouping.
        /// </summary>
        internal readonly DataGrid _Grid = new DataGrid { AutoGenerateColumns = false, IsReadOnly = true, CanUserSortColumns = false, CanUserAddRows = false, CanUserDeleteRows = false, HeadersVisibility = DataGridHeadersVisibility.Column };
        private readonly TextBox _SearchBox = new TextBox { Visibility = Visibility.Collapsed, Margin = new Thickness(0, 0, 0, 2) };
        private readonly Dictionary<DataGridColumn, ColumnBase> _ColumnMap = new Dictionary<DataGridColumn, ColumnBase>();
        private bool _Updating;

        protected DataViewBase()
        {
            var lPanel = new DockPanel();
            DockPanel.SetDock(_SearchBox, Dock.Top);
            lPanel.Children.Add(_SearchBox);
            lPanel.Children.Add(_Grid);
            var lFactory = new FrameworkElementFactory(typeof(ContentPresenter));
            lFactory.SetValue(ContentPresenter.ContentProperty, lPanel);
            Template = new ControlTemplate { VisualTree = lFactory };

            _SearchBox.TextChanged += (o, e) => DataControl?.UpdateVisibleRows();
            _Grid.SelectionChanged += (o, e) => OnGridSelectionChanged();
            _Grid.SelectedCellsChanged += (o, e) => { if (_Grid.SelectionUnit != DataGridSelectionUnit.FullRow) OnGridSelectionChanged(); };
            _Grid.ColumnReordered += (o, e) => TakeColumnOrder();
            _Grid.ColumnHeaderStyle = new Style(typeof(DataGridColumnHeader)) { Setters = { new Setter(ContextMenuProperty, new ContextMenu()) } };
            _Grid.ContextMenu = new ContextMenu();
            _Grid.ContextMenuOpening += Grid_ContextMenuOpening;
            _Grid.MouseDoubleClick += Grid_MouseDoubleClick;
            // The row menu items take the view's data context, so their bindings work before a menu is opened.
            RowCellMenuCustomizations.CollectionChanged += (o, e) => { if (e.NewItems != null) foreach (FrameworkContentElement lItem in e.NewItems) AddLogicalChild(lItem); };
        }

        public DataControlBase DataControl { get; internal set; }
        public bool ActualShowSearchPanel { get => (bool)GetValue(ActualShowSearchPanelProperty); private set => SetValue(ActualShowSearchPanelProperty, value); }
        public IList<ColumnBase> VisibleColumns => (IList<ColumnBase>)GetValue(VisibleColumnsProperty);
        /// <summary>The stand-in edits no cells as text; the editors of cell templates stay usable.</summary>
        public bool AllowEditing { get; set; } = true;
        /// <summary>
        /// Setting it selects the row and scrolls to it, but moving through the rows in the
        /// DataGrid does not change it. In DevExpress it follows the focused row.
        /// </summary>
        public int FocusedRowHandle { get => (int)GetValue(FocusedRowHandleProperty); set => SetValue(FocusedRowHandleProperty, value); }
        public GridViewNavigationStyle NavigationStyle { get; set; }
        /// <summary>The row menu: items, and links that name items of the bar manager (a link container stands for the items it makes).</summary>
        public ObservableCollection<FrameworkContentElement> RowCellMenuCustomizations { get; } = new ObservableCollection<FrameworkContentElement>();
        public ObservableCollection<BarItem> ColumnMenuCustomizations { get; } = new ObservableCollection<BarItem>();
        public DataTemplate FilterEditorTemplate { get; set; }

        public event RowDoubleClickEventHandler RowDoubleClick;
        public event GridMenuEventHandler ShowGridMenu;
        /// <summary>
        /// Never raised in this stub, as its headers have no filter buttons; DevExpress raises it
        /// before showing a column's filter drop-down.
        /// </summary>
        public event FilterPopupEventHandler ShowFilterPopup;
        public event FilterEditorEventHandler FilterEditorCreated;

        internal string SearchText => ActualShowSearchPanel ? _SearchBox.Text : null;

        public void ShowSearchPanel(bool MoveFocus)
        {
            ActualShowSearchPanel = true;
            if (MoveFocus) _SearchBox.Focus();
        }

        public void HideSearchPanel() => ActualShowSearchPanel = false;

        private void OnShowSearchPanelChanged()
        {
            _SearchBox.Visibility = ActualShowSearchPanel ? Visibility.Visible : Visibility.Collapsed;
            DataControl?.UpdateVisibleRows();
        }

        #region Rows and columns

        internal IList SelectedRows
        {
            get
            {
                if (_Grid.SelectionUnit == DataGridSelectionUnit.FullRow) return _Grid.SelectedItems;
                return new CellRows(_Grid);
            }
        }

        /// <summary>The rows of the selected cells; clearing it clears the cell selection.</summary>
        private class CellRows : Collection<object>
        {
            private readonly DataGrid _Owner;
            public CellRows(DataGrid Owner) : base(Owner.SelectedCells.Select(c => c.Item).Distinct().ToList()) { _Owner = Owner; }
            protected override void ClearItems() { base.ClearItems(); _Owner.UnselectAllCells(); }
        }

        internal virtual void ShowRows()
        {
            _Grid.ItemsSource = DataControl?.VisibleRows.ToList();
        }

        internal void SelectRow(object Row)
        {
            if (_Updating) return;
            if (Row == null) _Grid.UnselectAll();
            else if (_Grid.SelectionUnit == DataGridSelectionUnit.FullRow) _Grid.SelectedItem = Row;
        }

        private void FocusRow(int RowHandle)
        {
            var lRow = DataControl?.GetRow(RowHandle);
            if (lRow == null) return;
            SelectRow(lRow);
            _Grid.ScrollIntoView(lRow);
        }

        private void OnGridSelectionChanged()
        {
            if (DataControl == null) return;
            _Updating = true;
            var lRow = _Grid.SelectionUnit == DataGridSelectionUnit.FullRow ? _Grid.SelectedItem : _Grid.CurrentCell.Item;
            DataControl.OnSelectionChanged(lRow);
            _Updating = false;
        }

        /// <summary>Makes the DataGrid's columns anew from the visible grid columns.</summary>
        internal void RebuildColumns()
        {
            if (DataControl == null || _Updating) return;
            _Updating = true;
            DataControl.NumberColumns();
            _Grid.Columns.Clear();
            _ColumnMap.Clear();
            var lVisible = DataControl.ColumnList.Where(c => c.Visible).OrderBy(c => c.VisibleIndex).ToList();
            foreach (var lColumn in lVisible)
            {
                DataGridColumn lGridColumn;
                if (lColumn.CellTemplate != null) lGridColumn = new EditorTemplateColumn { CellTemplate = lColumn.CellTemplate, FieldName = lColumn.FieldName };
                else
                {
                    var lBinding = lColumn.UnboundType != UnboundColumnType.Bound ? new Binding { Converter = new UnboundConverter(this, lColumn) }
                                 : new Binding(string.IsNullOrEmpty(lColumn.FieldName) ? "." : lColumn.FieldName) { Mode = BindingMode.OneWay };
                    lGridColumn = new DataGridTextColumn { Binding = lBinding };
                }
                lGridColumn.Header = lColumn.Caption;
                if (!double.IsNaN(lColumn.Width)) lGridColumn.Width = lColumn.Width;
                _ColumnMap[lGridColumn] = lColumn;
                _Grid.Columns.Add(lGridColumn);
            }
            var lMode = DataControl.SelectionMode;
            _Grid.SelectionUnit = lMode == MultiSelectMode.Cell ? DataGridSelectionUnit.CellOrRowHeader : DataGridSelectionUnit.FullRow;
            _Grid.SelectionMode = lMode == MultiSelectMode.None ? DataGridSelectionMode.Single : DataGridSelectionMode.Extended;
            _Updating = false;
            SetVisibleColumns(lVisible);
        }

        /// <summary>VisibleColumns changes only when the visible columns or their order change.</summary>
        private void SetVisibleColumns(List<ColumnBase> Columns)
        {
            if (!VisibleColumns.SequenceEqual(Columns)) SetValue(VisibleColumnsProperty, Columns);
        }

        /// <summary>Takes a column order that the user dragged in the DataGrid into the visible indexes.</summary>
        private void TakeColumnOrder()
        {
            _Updating = true;
            foreach (var lPair in _ColumnMap) lPair.Value.VisibleIndex = lPair.Key.DisplayIndex;
            _Updating = false;
            SetVisibleColumns(DataControl.ColumnList.Where(c => c.Visible).OrderBy(c => c.VisibleIndex).ToList());
        }

        internal object GetUnboundValue(object Row, ColumnBase Column) => OnCustomUnboundColumnData(Row, Column);

        protected virtual object OnCustomUnboundColumnData(object Row, ColumnBase Column) => null;

        /// <summary>A template column whose editor named PART_Editor edits the column's field, through EditValue.</summary>
        private class EditorTemplateColumn : DataGridTemplateColumn
        {
            public string FieldName { get; set; }

            protected override FrameworkElement GenerateElement(DataGridCell cell, object dataItem)
            {
                var lElement = base.GenerateElement(cell, dataItem);
                if (lElement is ContentPresenter lPresenter && !string.IsNullOrEmpty(FieldName))
                {
                    lPresenter.Loaded += (o, e) =>
                    {
                        lPresenter.ApplyTemplate();
                        if (CellTemplate.FindName("PART_Editor", lPresenter) is DependencyObject lEditor && BindingOperations.GetBinding(lEditor, Editors.BaseEdit.EditValueProperty) == null)
                            BindingOperations.SetBinding(lEditor, Editors.BaseEdit.EditValueProperty, new Binding(FieldName) { Mode = BindingMode.TwoWay, UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged });
                    };
                }
                return lElement;
            }
        }

        private class UnboundConverter : IValueConverter
        {
            private readonly DataViewBase _View;
            private readonly ColumnBase _Column;
            public UnboundConverter(DataViewBase View, ColumnBase Column) { _View = View; _Column = Column; }
            public object Convert(object value, Type targetType, object parameter, CultureInfo culture) => _View.GetUnboundValue(value, _Column);
            public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture) => Binding.DoNothing;
        }

        /// <summary>Moves a column to a visible index; the other columns close up behind it.</summary>
        public void MoveColumnTo(ColumnBase Column, int NewVisibleIndex, HeaderPresenterType MoveFrom, HeaderPresenterType MoveTo, MergeGroupPosition Position)
        {
            if (DataControl == null) return;
            var lOrder = DataControl.ColumnList.Where(c => c.Visible).OrderBy(c => c.VisibleIndex).ToList();
            lOrder.Remove(Column);
            lOrder.Insert(Math.Max(0, Math.Min(NewVisibleIndex, lOrder.Count)), Column);
            _Updating = true;
            for (int i = 0; i < lOrder.Count; i++) if (lOrder[i].VisibleIndex != i) lOrder[i].VisibleIndex = i;
            _Updating = false;
            RebuildColumns();
        }

        public void BestFitColumns()
        {
            foreach (var lColumn in _Grid.Columns) lColumn.Width = DataGridLength.Auto;
        }

        #endregion Rows and columns

        #region Hit test, menus, double click

        /// <summary>What lies at an element of the view: a column header, a cell or a row.</summary>
        public TableViewHitInfo CalcHitInfo(DependencyObject Element)
        {
            var lInfo = new TableViewHitInfo();
            for (var lParent = Element; lParent != null && lParent != _Grid; lParent = lParent is Visual ? VisualTreeHelper.GetParent(lParent) : LogicalTreeHelper.GetParent(lParent))
            {
                if (lParent is DataGridColumnHeader lHeader && lHeader.Column != null)
                {
                    lInfo.HitTest = TableViewHitTest.ColumnHeader;
                    lInfo.Column = MapColumn(lHeader.Column) as GridColumn;
                    return lInfo;
                }
                if (lParent is DataGridCell lCell)
                {
                    lInfo.HitTest = TableViewHitTest.RowCell;
                    lInfo.Column = MapColumn(lCell.Column) as GridColumn;
                }
                if (lParent is DataGridRow lRow)
                {
                    if (lInfo.HitTest == TableViewHitTest.None) lInfo.HitTest = TableViewHitTest.Row;
                    lInfo.RowHandle = DataControl?.VisibleRows.IndexOf(lRow.Item) ?? DataControlBase.InvalidRowHandle;
                    return lInfo;
                }
            }
            return lInfo;
        }

        private ColumnBase MapColumn(DataGridColumn Column) => Column != null && _ColumnMap.TryGetValue(Column, out var lColumn) ? lColumn : null;

        private void Grid_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            var lInfo = CalcHitInfo(e.OriginalSource as DependencyObject);
            if (lInfo.HitTest == TableViewHitTest.RowCell || lInfo.HitTest == TableViewHitTest.Row)
            {
                var lArgs = new RowDoubleClickEventArgs(lInfo.RowHandle);
                RowDoubleClick?.Invoke(this, lArgs);
                e.Handled = lArgs.Handled;
            }
        }

        /// <summary>Fills the context menu of a header or a cell from the menu customizations, after ShowGridMenu.</summary>
        private void Grid_ContextMenuOpening(object sender, ContextMenuEventArgs e)
        {
            var lInfo = CalcHitInfo(e.OriginalSource as DependencyObject);
            var lMenu = (e.OriginalSource as DependencyObject) is DependencyObject lSource ? FindMenu(lSource) : null;
            if (lMenu == null || DataControl == null) { e.Handled = true; return; }
            var lArgs = new GridMenuEventArgs();
            lMenu.Items.Clear();
            if (lInfo.HitTest == TableViewHitTest.ColumnHeader)
            {
                lArgs.MenuType = GridMenuType.Column;
                lArgs.Items = ColumnMenuCustomizations.ToList();
                foreach (var lItem in lArgs.Items) lItem.DataContext = new GridColumnMenuInfo(lInfo.Column);
            }
            else
            {
                var lRow = DataControl.GetRow(lInfo.RowHandle);
                if (lRow == null) { e.Handled = true; return; }
                if (!SelectedRows.Contains(lRow)) SelectRow(lRow);
                lArgs.MenuType = GridMenuType.RowCell;
                lArgs.Items = MenuItems(RowCellMenuCustomizations);
                lArgs.TargetElement = new CellEditorBase { CellData = new GridCellData { Row = lRow, Column = lInfo.Column } };
            }
            ShowGridMenu?.Invoke(this, lArgs);
            if (lArgs.Handled) { e.Handled = true; return; }
            // Only the customization items are shown, plus one filter item on a header. DevExpress
            // grid menus also hold built-in items, such as sorting and grouping commands.
            foreach (var lItem in lArgs.Items)
            {
                var lMenuItem = new MenuItem { Header = lItem.Content ?? lItem.Name, IsEnabled = lItem.IsEnabled, Visibility = lItem.IsVisible ? Visibility.Visible : Visibility.Collapsed };
                var lClicked = lItem;
                lMenuItem.Click += (o, a) => lClicked.PerformClick();
                lMenu.Items.Add(lMenuItem);
            }
            if (lInfo.HitTest == TableViewHitTest.ColumnHeader)
            {
                var lFilter = new MenuItem { Header = "Filter bearbeiten…" };
                lFilter.Click += (o, a) => ShowFilterEditor();
                lMenu.Items.Add(lFilter);
            }
            if (lMenu.Items.Count == 0) e.Handled = true;
        }

        private List<BarItem> MenuItems(IEnumerable<FrameworkContentElement> Customizations)
        {
            var lItems = new List<BarItem>();
            foreach (var lEntry in Customizations)
            {
                var lItem = lEntry as BarItem ?? (lEntry is BarItemLink lLink ? BarManager.FindItem(this, lLink.BarItemName) : null);
                if (lItem is BarLinkContainerItem lContainer) lItems.AddRange(lContainer.CreateItems());
                else if (lItem != null) lItems.Add(lItem);
            }
            return lItems;
        }

        /// <summary>Selects the row at the element, unless it is selected already.</summary>
        internal void SelectRowAt(DependencyObject Element)
        {
            var lRow = DataControl?.GetRow(CalcHitInfo(Element).RowHandle);
            if (lRow != null && !SelectedRows.Contains(lRow)) SelectRow(lRow);
        }

        private static ContextMenu FindMenu(DependencyObject Element)
        {
            for (var lParent = Element; lParent != null; lParent = lParent is Visual ? VisualTreeHelper.GetParent(lParent) : LogicalTreeHelper.GetParent(lParent))
                if (lParent is FrameworkElement lElement && lElement.ContextMenu != null) return lElement.ContextMenu;
            return null;
        }

        /// <summary>
        /// Opens the filter editor for the grid's filter: the FilterEditorTemplate (its data context holds Context)
        /// or a FilterControl, in a dialog whose OK and Apply buttons set the filter.
        /// </summary>
        public void ShowFilterEditor()
        {
            if (DataControl == null) return;
            var lContext = new FilterEditorContext(DataControl);
            FilterControl lFilterControl = null;
            object lContent;
            if (FilterEditorTemplate != null) lContent = new ContentControl { Content = new FilterEditorContextHolder(lContext), ContentTemplate = FilterEditorTemplate };
            else lContent = lFilterControl = new FilterControl { Context = lContext };
            var lDialog = new DialogControl { Name = "root", DialogContent = lContent };
            var lWindow = new Window { Title = "Filter", Content = lDialog, Width = 500, Height = 300, Owner = Window.GetWindow(this), WindowStartupLocation = WindowStartupLocation.CenterOwner };
            lDialog.ApplyButton.Click += (o, e) => lContext.Apply();
            lDialog.OkButton.Click += (o, e) => { lContext.Apply(); lWindow.Close(); };
            if (lFilterControl != null) FilterEditorCreated?.Invoke(this, new FilterEditorEventArgs { FilterControl = lFilterControl });
            lWindow.ShowDialog();
        }

        #endregion Hit test, menus, double click
    }

    /// <summary>What a filter editor works on: the grid, its columns and the filter text being edited.</summary>
    public class FilterEditorContext
    {
        public FilterEditorContext(DataControlBase Grid) { this.Grid = Grid; FilterText = Grid.FilterString; }
        public DataControlBase Grid { get; }
        public string FilterText { get; set; }
        public IEnumerable<ColumnBase> Columns => Grid.ColumnList;
        public void Apply() => Grid.FilterString = string.IsNullOrWhiteSpace(FilterText) ? null : FilterText;
    }

    /// <summary>The data context of a FilterEditorTemplate: {Binding Context} gives the filter editor context.</summary>
    public class FilterEditorContextHolder
    {
        public FilterEditorContextHolder(FilterEditorContext Context) { this.Context = Context; }
        public FilterEditorContext Context { get; }
    }

    public abstract class GridDataViewBase : DataViewBase { }

    public abstract class GridViewBase : GridDataViewBase
    {
        public static new readonly DependencyProperty VisibleColumnsProperty = DataViewBase.VisibleColumnsProperty;
        /// <summary>
        /// No group panel is shown whatever this holds, unlike DevExpress, where true shows the
        /// panel that columns are dragged onto to group by them.
        /// </summary>
        public bool ShowGroupPanel { get; set; } = true;
    }

    public class TableView : GridViewBase
    {
        public BestFitMode BestFitMode { get; set; }
        public bool PrintAutoWidth { get; set; } = true;

        /// <summary>Selects the cells from one row and column to another.</summary>
        public void SelectCells(int StartRowHandle, GridColumn StartColumn, int EndRowHandle, GridColumn EndColumn)
        {
            if (DataControl == null || _Grid.SelectionUnit == DataGridSelectionUnit.FullRow) return;
            var lFrom = Math.Min(StartColumn.VisibleIndex, EndColumn.VisibleIndex);
            var lTo = Math.Max(StartColumn.VisibleIndex, EndColumn.VisibleIndex);
            _Grid.UnselectAllCells();
            for (int lHandle = Math.Max(0, Math.Min(StartRowHandle, EndRowHandle)); lHandle <= Math.Max(StartRowHandle, EndRowHandle) && DataControl.IsValidRowHandle(lHandle); lHandle++)
                foreach (var lColumn in _Grid.Columns.Where(c => c.DisplayIndex >= lFrom && c.DisplayIndex <= lTo))
                    _Grid.SelectedCells.Add(new DataGridCellInfo(DataControl.GetRow(lHandle), lColumn));
        }

        /// <summary>The stand-in writes no Excel files.</summary>
        public void ExportToXlsx(string FilePath, object Options) => throw new NotSupportedException("Der Excel-Export der Tabelle ist in dieser Ausgabe nicht verfügbar.");
    }

    public delegate void TreeListUnboundColumnDataEventHandler(object sender, TreeList.TreeListUnboundColumnDataEventArgs e);

    /// <summary>Shows the rows of a tree list; each row is a node.</summary>
    public class TreeListView : GridDataViewBase
    {
        /// <summary>
        /// The nodes form a flat list without child nodes, and rows under ChildNodesPath are always
        /// shown after their parent. DevExpress instead shows a tree whose collapsed nodes hide
        /// their children.
        /// </summary>
        private TreeList.TreeListNodeCollection _Nodes = new TreeList.TreeListNodeCollection();

        /// <summary>The nodes, one per row the grid shows.</summary>
        public TreeList.TreeListNodeCollection Nodes => _Nodes;

        /// <summary>The property of a row that holds its child rows.</summary>
        public string ChildNodesPath { get; set; }

        private readonly List<INotifyCollectionChanged> _WatchedChildren = new List<INotifyCollectionChanged>();

        /// <summary>The rows, each followed by its child rows; a change of any child list shows the rows anew.</summary>
        internal List<object> WithChildNodes(IEnumerable<object> Rows)
        {
            foreach (var lList in _WatchedChildren) lList.CollectionChanged -= Children_CollectionChanged;
            _WatchedChildren.Clear();
            return AddChildNodes(Rows);
        }

        private List<object> AddChildNodes(IEnumerable<object> Rows)
        {
            var lRows = new List<object>();
            foreach (var lRow in Rows)
            {
                lRows.Add(lRow);
                if (!(DataControlBase.GetFieldValue(lRow, ChildNodesPath) is IEnumerable lChildren)) continue;
                if (lChildren is INotifyCollectionChanged lWatched)
                {
                    lWatched.CollectionChanged += Children_CollectionChanged;
                    _WatchedChildren.Add(lWatched);
                }
                lRows.AddRange(AddChildNodes(lChildren.Cast<object>()));
            }
            return lRows;
        }

        private void Children_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e) => DataControl?.Source_CollectionChanged(sender, e);

        public void ExpandAllNodes()
        {
            // Only the flag changes; every row is already shown, so nothing is expanded on screen
            // as it would be in DevExpress.
            foreach (var lNode in _Nodes) lNode.IsExpanded = true;
        }

        public event TreeListUnboundColumnDataEventHandler CustomUnboundColumnData;

        internal override void ShowRows()
        {
            _Nodes = new TreeList.TreeListNodeCollection();
            if (DataControl != null) _Nodes.AddRange(DataControl.VisibleRows.Select(r => new TreeList.TreeListNode(r)));
            base.ShowRows();
        }

        protected override object OnCustomUnboundColumnData(object Row, ColumnBase Column)
        {
            var lArgs = new TreeList.TreeListUnboundColumnDataEventArgs(_Nodes.FirstOrDefault(n => Equals(n.Content, Row)) ?? new TreeList.TreeListNode(Row), Column, true);
            CustomUnboundColumnData?.Invoke(this, lArgs);
            return lArgs.Value;
        }
    }
}

namespace DevExpress.Xpf.Grid.TreeList
{
    public class TreeListNodeCollection : List<TreeListNode> { }

    public class TreeListNode
    {
        public TreeListNode(object Content) { this.Content = Content; }
        public object Content { get; }
        public bool IsExpanded { get; set; }
    }

    public class TreeListUnboundColumnDataEventArgs : EventArgs
    {
        public TreeListUnboundColumnDataEventArgs(TreeListNode Node, ColumnBase Column, bool IsGetData) { this.Node = Node; this.Column = Column; this.IsGetData = IsGetData; }
        public TreeListNode Node { get; }
        public ColumnBase Column { get; }
        public bool IsGetData { get; }
        public object Value { get; set; }
    }
}

namespace DevExpress.Xpf.Grid.LookUp
{
    /// <summary>
    /// A look-up editor; the stand-in shows its items in a plain drop-down list and keeps a grid of the same rows
    /// whose selected row is the chosen item, as the popup grid of the editor.
    /// </summary>
    public class LookUpEdit : Editors.LookUpEditBase
    {
        private readonly GridControl _Grid = new GridControl();

        internal override FrameworkElement PopupContent => _Grid;

        protected override void OnItemsSourceChanged(IEnumerable oldValue, IEnumerable newValue)
        {
            base.OnItemsSourceChanged(oldValue, newValue);
            _Grid.ItemsSource = newValue;
        }

        protected override void OnSelectionChanged(SelectionChangedEventArgs e)
        {
            _Grid.SelectedItem = SelectedItem;
            base.OnSelectionChanged(e);
        }
    }
}
