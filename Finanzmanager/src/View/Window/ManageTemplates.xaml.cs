/*
 * Code-behind for a template-management window that keeps the grid's search panel and the view
 * model's ShowSearchPanel flag in step in both directions. When the data context changes, the flag
 * sets the panel's visibility. After loading, a value-changed hook on ActualShowSearchPanel writes
 * the panel's state back into the view model. Loading also reads a ProgramSetting property by
 * reflection and groups rows by KindTranslated when HasValidLicense is true.
 */
using Finanzmanager.Repositories;
using System;
using System.ComponentModel;
using System.Linq;
using System.Reflection;
using System.Windows;
using Finanzmanager.ViewModel.Window;
using DevExpress.Xpf.Grid;
using DevExpress.Xpf.Core;
using DevExpress.Data;

namespace Finanzmanager.View.Window
{
    /// <summary>
    /// Interaktionslogik für ManageTemplates.xaml
    /// </summary>
    public partial class ManageTemplates : ThemedWindow
    {
        /// <summary>
        /// Yields null when there is no data context or it is another type, so every use checks for
        /// null first.
        /// </summary>
        private ViewModel.Window.ManageTemplates VM { get { return this.DataContext != null ? this.DataContext as ViewModel.Window.ManageTemplates : null; } }

        /// <summary>
        /// Constructor for the template management
        /// </summary>
        public ManageTemplates()
        {
            this.InitializeComponent();

            this.Loaded += new RoutedEventHandler(ManageTemplates_Loaded);
            this.DataContextChanged += new DependencyPropertyChangedEventHandler(ManageTemplates_DataContextChanged);
        }
        public void ManageTemplates_DataContextChanged(Object o, DependencyPropertyChangedEventArgs e)
        {
            // Überwachung auf Änderung der VM.ShowSearchPanel
            if (VM != null)
            {
                // Any value other than true hides the panel.
                if (VM.ShowSearchPanel == true)
                {
                    this.DataGridCrlView.ShowSearchPanel(false);
                }
                else
                {
                    this.DataGridCrlView.HideSearchPanel();
                }
            }
        }

        /// <summary>
        /// If the window is loaded, template will be grouped by type
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        public void ManageTemplates_Loaded(object sender, RoutedEventArgs e)
        {
            // GroupByKind Initialize
            if (this.DataContext != null)
            {
                // Looked up by name, so a data context without ProgramSetting skips the grouping
                // step entirely.
                PropertyInfo pi = this.DataContext.GetType().GetProperty("ProgramSetting");
                if (pi != null)
                {
                    if (((ProgramSetting)pi.GetValue(this.DataContext, null)).HasValidLicense == true) // Group on
                    {
                        this.DataGridCrl.GroupBy(this.DataGridCrl.Columns["KindTranslated"], ColumnSortOrder.Ascending, false);
                    }
                    else // Group off
                    {
                        this.DataGridCrl.Columns["KindTranslated"].Visible = true;
                    }
                }
            }

            // Den Wert des ActualShowSearchPanel auslesen und überwachen.
            DependencyPropertyDescriptor DependencyPropertyDescriptorShowSearchPanel = System.ComponentModel.DependencyPropertyDescriptor.FromProperty(
                DataViewBase.ActualShowSearchPanelProperty,
                typeof(GridViewBase)
            );
            // The hook tracks the view's actual state, so opening or closing the panel by the user
            // reaches the view model too.
            DependencyPropertyDescriptorShowSearchPanel.AddValueChanged(this.DataGridCrlView, delegate (Object lo, System.EventArgs le)
            {
                if (VM != null)
                {
                    // This does not loop back, because the DataContextChanged handler reads the
                    // flag only when the context itself is replaced.
                    VM.ShowSearchPanel = this.DataGridCrlView.ActualShowSearchPanel;
                }
            });
        }
    }
}
