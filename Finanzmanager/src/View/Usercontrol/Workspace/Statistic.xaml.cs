/*
 * Keeps the statistic view's docking layout and chart option controls consistent with each other.
 * When the DataContext is a ViewModelBase, a public AutoHidePanels property is looked up on it by
 * reflection. That property is read on Loaded to decide whether the auto-hide group is docked, and
 * written after each dock or hide operation. Changing the chart type or Y-axis group runs
 * Verifiy_YAxisValues, which filters the selectable chart and value types and calls
 * Verify_StackedChartConfig. A dictionary keeps the label and negative-value checkbox states so
 * they can be restored when the chart is no longer a stacked column.
 */
using System;
using System.Reflection;
using System.Windows;
using Modul = Finanzmanager.Properties.Settings;
using DevExpress.Xpf.Docking;
using DevExpress.Xpf.Docking.Base;
using Finanzmanager.ViewModel;

namespace Finanzmanager.View.Usercontrol.Workspace
{
    /// <summary>
    /// Interaktionslogik für Statistic.xaml
    /// </summary>
    public partial class Statistic
    {
        /// <summary>
        /// Set only in DataContextChanged and only for a ViewModelBase context, so until then it
        /// stays null.
        /// </summary>
        private PropertyInfo AutoHidePanelsProperty { get; set; }

        private bool? AutoHidePanels
        {
            get
            {
                // Yields null when no property was found; otherwise the cast expects the property
                // to hold a bool.
                return (bool?)AutoHidePanelsProperty?.GetValue(DataContext, null);
            }
        }

        /// <summary>
        /// Saved checkbox states keyed by control name, starting at false and overwritten on Loaded
        /// with the controls' real states.
        /// </summary>
        private System.Collections.Generic.Dictionary<string, Object> _PreviousStackedColumn = new System.Collections.Generic.Dictionary<string, object>() { { "ChbNegativeValues", false }, { "ChbShowLabels", false } };

        public Statistic()
        {
            InitializeComponent();

            Loaded += Statistic_Loaded;
            DataGridCrlView.Loaded += DataGridCrlView_Loaded;

            DataContextChanged += Statistic_DataContextChanged;
        }

        void DataGridCrlView_Loaded(object sender, RoutedEventArgs e)
        {
            // Sizing the columns to their content only works once the grid has loaded.
            DataGridCrlView.BestFitMode = DevExpress.Xpf.Core.BestFitMode.Smart;
            DataGridCrlView.BestFitColumns();
        }

        private void Statistic_DataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (DataContext != null && DataContext is ViewModelBase)
            {
                // The name comes from the settings property, so the view model needs a public
                // instance property of that exact name; otherwise GetProperty returns null.
                AutoHidePanelsProperty = DataContext.GetType().GetProperty(nameof(Modul.Default.AutoHidePanels), BindingFlags.Public | BindingFlags.Instance);
            }
        }

        private void Statistic_Loaded(object sender, RoutedEventArgs e)
        {
            VerifyAutoHideGroup_DockState();

            // Takes the loaded states as the values that Verifiy_YAxisValues restores outside
            // StackedColumn.
            _PreviousStackedColumn["ChbShowLabels"] = ChbShowLabels.IsChecked;
            _PreviousStackedColumn["ChbNegativeValues"] = ChbNegativeValues.EditValue;
        }

        private void LayoutGroup_Expanded(object sender, EventArgs e)
        {
            TreeListAccounts.ExpandAllNodes();
        }

        private void PropertyGridControl_CustomExpand(object sender, DevExpress.Xpf.PropertyGrid.CustomExpandEventArgs args)
        {
            args.IsExpanded = true;
        }

        private void DockLayoutManager_DockOperationCompleted(object sender, DockOperationCompletedEventArgs e)
        {
            // Setting Content to null and then back to ChartControl re-hosts the chart in
            // ChartLayout after each dock operation.
            ChartLayout.Content = null;
            ChartLayout.Content = ChartControl;

            // Docking stores false and hiding stores true; any other operation leaves the stored
            // value unchanged.
            if (e.DockOperation is DockOperation.Dock)
                AutoHidePanelsProperty.SetValue(DataContext, false);
            else if (e.DockOperation is DockOperation.Hide)
                AutoHidePanelsProperty.SetValue(DataContext, true);
        }

        private void VerifyAutoHideGroup_DockState()
        {
            var _DockType = AutoHideGroup.DockType;

            // Only an explicit false docks the group to the layout root with its current dock type
            // and activates the toolbox; null or true keep the auto-hide layout.
            if (AutoHidePanels != null)
                if (AutoHidePanels == false)
                {
                    DockLayoutManager.DockController.Dock(AutoHideGroup, DockLayoutManager.LayoutRoot, _DockType);
                    AutoHideToolbox.IsActive = true;
                }
        }

        private void NavBarControl_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            if (e.HeightChanged)
            {
                // A 500-high nav bar gives the user and bank account panel 350 and the category
                // and tag panels 330 each; a result below a panel's MinHeight leaves that panel's
                // height as it was.
                if (e.NewSize.Height - 150d >= DockPanelUserAndBankAccounts.MinHeight)
                    DockPanelUserAndBankAccounts.Height = e.NewSize.Height - 150d;

                var _Delta = 170;
                if (e.NewSize.Height - _Delta >= DockPanelCategories.MinHeight)
                    DockPanelCategories.Height = e.NewSize.Height - _Delta;

                if (e.NewSize.Height - _Delta >= DockPanelTags.MinHeight)
                    DockPanelTags.Height = e.NewSize.Height - _Delta;
            }
        }

        private void CmbChartType_SelectedIndexChanged(object sender, RoutedEventArgs e)
        {
            Verifiy_YAxisValues();
        }

        private void CmbYAxisValueGroup_SelectedIndexChanged(object sender, RoutedEventArgs e)
        {
            Verifiy_YAxisValues();
        }

        private void CmbYAxisValueType_SelectedIndexChanged(object sender, RoutedEventArgs e)
        {
            Verify_StackedChartConfig();
        }

        /// <summary>
        /// Acts only on a StackedColumn chart grouped by Revenue/Expenditure or Categories: it
        /// turns labels off, and for the Revenue/Expenditure value type it saves the negative-value
        /// state and then checks the box.
        /// </summary>
        private void Verify_StackedChartConfig()
        {
            if (CmbYAxisValueGroup.EditValue != null)
                if (CmbYAxisValueGroup.EditValue.ToString() == "Revenue/Expenditure" ||
                    CmbYAxisValueGroup.EditValue.ToString() == "Categories")
                {
                    // Convert.ToString turns a null chart type into an empty string, so the method
                    // returns here in that case too.
                    if (Convert.ToString(CmbChartType.EditValue) != "StackedColumn") return;

                    var _RevenueExpenditure = "Revenue/Expenditure";

                    ChbShowLabels.IsChecked = false;

                    if (CmbYAxisValueType.EditValue != null &&
                        CmbYAxisValueType.EditValue.ToString() == _RevenueExpenditure)
                    {
                        _PreviousStackedColumn["ChbNegativeValues"] = ChbNegativeValues.EditValue;

                        ChbNegativeValues.IsChecked = true;
                    }
                }
        }

        /// <summary>
        /// Prevents the combination of revenue_expenditure and categories
        /// </summary>
        private void Verifiy_YAxisValues()
        {
            var _RevenueExpenditure = "Revenue/Expenditure";
            // Pie charts cannot show negative values, so the option is disabled and cleared; a
            // null chart type enables it.
            if (Convert.ToString(CmbChartType.EditValue) != "Pie") ChbNegativeValues.IsEnabled = true;
            else
            {
                ChbNegativeValues.IsEnabled = false;
                ChbNegativeValues.EditValue = false;
            }

            // StackedColumn is offered only when the group is null, Categories or
            // Revenue/Expenditure; in those cases the filter is cleared and the stacked rules are
            // applied.
            if (CmbYAxisValueGroup.EditValue != null &&
                CmbYAxisValueGroup.EditValue.ToString() != "Categories" &&
                CmbYAxisValueGroup.EditValue.ToString() != _RevenueExpenditure)
                CmbChartType.FilterCriteria = DevExpress.Data.Filtering.CriteriaOperator.Parse("[Key] != 'StackedColumn'");
            else
            {
                CmbChartType.FilterCriteria = null;

                Verify_StackedChartConfig();
            }

            // A pie grouped by Categories may not use Revenue/Expenditure as its value type.
            if (CmbChartType.EditValue != null &&
                CmbChartType.EditValue.ToString() == "Pie" &&
                CmbYAxisValueGroup.EditValue != null &&
                CmbYAxisValueGroup.EditValue.ToString() == "Categories")
            {
                if (CmbYAxisValueType.EditValue != null &&
                    CmbYAxisValueType.EditValue.ToString() == _RevenueExpenditure)
                {
                    CmbYAxisValueType.SelectedItem = null;  // Better to reset combobox item first.

                    // Selects the first KeyValuePair<string, string> item whose key is not
                    // Revenue/Expenditure, so with that key first the second item is chosen; a
                    // null or other-typed item ends the loop with nothing selected.
                    if (CmbYAxisValueType.ItemsSource is System.Collections.IEnumerable enumerable)
                    {
                        var _enumerator = enumerable.GetEnumerator();
                        var _Item = _enumerator.MoveNext() ? _enumerator.Current : null;

                        while (CmbYAxisValueType.SelectedItem == null && _Item != null && _Item is System.Collections.Generic.KeyValuePair<string, string>)
                        {
                            if (((System.Collections.Generic.KeyValuePair<string, string>)_Item).Key != _RevenueExpenditure)
                            {
                                CmbYAxisValueType.SelectedItem = _Item;
                            }

                            _Item = _enumerator.MoveNext() ? _enumerator.Current : null;
                        }
                    }
                }

                // While Pie with Categories holds, this hides Revenue/Expenditure from the value
                // type list; the else branch removes the filter again.
                CmbYAxisValueType.FilterCriteria = DevExpress.Data.Filtering.CriteriaOperator.Parse("[Key] != '" + _RevenueExpenditure + "'");
            }
            else CmbYAxisValueType.FilterCriteria = null;

            // Outside StackedColumn the saved checkbox values are restored (negative values not
            // for Pie); a null saved value turns into false.
            if (Convert.ToString(CmbChartType.EditValue) != "StackedColumn")
            {
                ChbShowLabels.EditValue = Convert.ToBoolean(_PreviousStackedColumn["ChbShowLabels"]);
                if (Convert.ToString(CmbChartType.EditValue) != "Pie")
                    ChbNegativeValues.EditValue = Convert.ToBoolean(_PreviousStackedColumn["ChbNegativeValues"]);
            }
        }
    }
}
