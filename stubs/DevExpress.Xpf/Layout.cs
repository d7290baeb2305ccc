// Stand-in for the DevExpress WPF docking, navigation bar, chart, printing, property grid and document viewer
// libraries (DevExpress.Xpf.Docking, .Docking.Base, .NavBar, .Charts, .Printing, .PropertyGrid,
// .DocumentViewer.Reports.Native; DevExpress is not served here): layout items as plain WPF panels, the
// navigation bar as expanders, empty chart and preview controls, a property grid listing the selected object's
// properties. Only the members the application uses.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Drawing.Printing;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Markup;
using DevExpress.Xpf.Bars;

[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/docking", "DevExpress.Xpf.Docking")]
[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/navbar", "DevExpress.Xpf.NavBar")]
[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/charts", "DevExpress.Xpf.Charts")]
[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/printing", "DevExpress.Xpf.Printing")]
[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/propertygrid", "DevExpress.Xpf.PropertyGrid")]

namespace DevExpress.Xpf.Docking
{
    public enum DockOperation { Dock, Float, Hide, Close, Restore }
    public enum DockType { None, Left, Right, Top, Bottom, Fill }

    public abstract class BaseLayoutItem : ContentControl
    {
        public bool IsActive { get; set; }
    }

    public class LayoutPanel : BaseLayoutItem { }

    /// <summary>Lays its items out side by side or one below the other, each taking an equal share.</summary>
    [ContentProperty("Items")]
    public class LayoutGroup : BaseLayoutItem
    {
        public LayoutGroup() { Items.CollectionChanged += (o, e) => Arrange(); }

        public ObservableCollection<BaseLayoutItem> Items { get; } = new ObservableCollection<BaseLayoutItem>();
        public Orientation Orientation { get; set; } = Orientation.Horizontal;

        private void Arrange()
        {
            var lPanel = new UniformGrid();
            if (Orientation == Orientation.Vertical) lPanel.Columns = 1; else lPanel.Rows = 1;
            Content = null;
            foreach (var lItem in Items)
            {
                (lItem.Parent as Panel)?.Children.Remove(lItem);
                lPanel.Children.Add(lItem);
            }
            Content = lPanel;
        }
    }

    public class AutoHideGroup : LayoutGroup
    {
        public AutoHideGroup() { Orientation = Orientation.Vertical; }
        public DockType DockType { get; set; } = DockType.Left;
    }

    public interface IDockController
    {
        void Dock(BaseLayoutItem Item, BaseLayoutItem Target, DockType Type);
    }

    /// <summary>Shows the auto-hide groups docked at their side and the layout root beside them.</summary>
    public class DockLayoutManager : Control, IDockController
    {
        public static readonly RoutedEvent DockOperationCompletedEvent = EventManager.RegisterRoutedEvent("DockOperationCompleted", RoutingStrategy.Bubble, typeof(Base.DockOperationCompletedEventHandler), typeof(DockLayoutManager));

        private readonly DockPanel _Panel = new DockPanel();

        public DockLayoutManager()
        {
            var lFactory = new FrameworkElementFactory(typeof(ContentPresenter));
            lFactory.SetValue(ContentPresenter.ContentProperty, _Panel);
            Template = new ControlTemplate { VisualTree = lFactory };
            Loaded += (o, e) =>
            {
                if (_Panel.Children.Count > 0) return;
                foreach (var lGroup in AutoHideGroups)
                {
                    DockPanel.SetDock(lGroup, lGroup.DockType == DockType.Right ? System.Windows.Controls.Dock.Right : lGroup.DockType == DockType.Top ? System.Windows.Controls.Dock.Top
                                            : lGroup.DockType == DockType.Bottom ? System.Windows.Controls.Dock.Bottom : System.Windows.Controls.Dock.Left);
                    _Panel.Children.Add(lGroup);
                }
                if (LayoutRoot != null) _Panel.Children.Add(LayoutRoot);
            };
        }

        public ObservableCollection<AutoHideGroup> AutoHideGroups { get; } = new ObservableCollection<AutoHideGroup>();
        public LayoutGroup LayoutRoot { get; set; }
        public IDockController DockController => this;

        public event Base.DockOperationCompletedEventHandler DockOperationCompleted { add => AddHandler(DockOperationCompletedEvent, value); remove => RemoveHandler(DockOperationCompletedEvent, value); }

        /// <summary>The stand-in shows the auto-hide groups docked already, so docking changes nothing on screen.</summary>
        void IDockController.Dock(BaseLayoutItem Item, BaseLayoutItem Target, DockType Type) { }
    }
}

namespace DevExpress.Xpf.Docking.Base
{
    public delegate void DockOperationCompletedEventHandler(object sender, DockOperationCompletedEventArgs e);

    public class DockOperationCompletedEventArgs : RoutedEventArgs
    {
        public DockOperationCompletedEventArgs(DockOperation DockOperation) : base(DockLayoutManager.DockOperationCompletedEvent) { this.DockOperation = DockOperation; }
        public DockOperation DockOperation { get; }
    }
}

namespace DevExpress.Xpf.NavBar
{
    public enum DisplaySource { Items, Content }

    /// <summary>A group of the navigation bar: an expander around its content.</summary>
    public class NavBarGroup : Expander
    {
        public NavBarGroup() { IsExpanded = true; }
        public DisplaySource DisplaySource { get; set; }
    }

    /// <summary>Shows its groups one below the other.</summary>
    public class NavBarControl : Control
    {
        private readonly StackPanel _Panel = new StackPanel();

        public NavBarControl()
        {
            var lFactory = new FrameworkElementFactory(typeof(ContentPresenter));
            lFactory.SetValue(ContentPresenter.ContentProperty, _Panel);
            Template = new ControlTemplate { VisualTree = lFactory };
            Groups.CollectionChanged += (o, e) =>
            {
                if (e.NewItems != null) foreach (UIElement lGroup in e.NewItems) _Panel.Children.Add(lGroup);
                if (e.OldItems != null) foreach (UIElement lGroup in e.OldItems) _Panel.Children.Remove(lGroup);
            };
        }

        public ObservableCollection<NavBarGroup> Groups { get; } = new ObservableCollection<NavBarGroup>();
    }
}

namespace DevExpress.Xpf.Charts
{
    /// <summary>The stand-in draws no chart.</summary>
    public class ChartControl : Control { }
}

namespace DevExpress.Xpf.PropertyGrid
{
    public delegate void CustomExpandEventHandler(object sender, CustomExpandEventArgs args);

    public class CustomExpandEventArgs : EventArgs
    {
        public bool IsExpanded { get; set; }
    }

    /// <summary>Shows the readable properties of SelectedObject, one "name: value" line each.</summary>
    public class PropertyGridControl : Control
    {
        public static readonly DependencyProperty SelectedObjectProperty = DependencyProperty.Register("SelectedObject", typeof(object), typeof(PropertyGridControl),
            new PropertyMetadata(null, (d, e) => ((PropertyGridControl)d)._Lines.ItemsSource = e.NewValue == null ? null
                : System.ComponentModel.TypeDescriptor.GetProperties(e.NewValue).Cast<System.ComponentModel.PropertyDescriptor>().Select(p => p.DisplayName + ": " + p.GetValue(e.NewValue)).ToList()));

        private readonly ItemsControl _Lines = new ItemsControl();

        public PropertyGridControl() { Template = DevExpress.Xpf.Ribbon.RibbonControl.Decorate(_Lines); }

        public object SelectedObject { get => GetValue(SelectedObjectProperty); set => SetValue(SelectedObjectProperty, value); }

        public event CustomExpandEventHandler CustomExpand;
    }
}

namespace DevExpress.Xpf.Printing
{
    public class DocumentCommandProvider
    {
        public ObservableCollection<IControllerAction> RibbonActions { get; } = new ObservableCollection<IControllerAction>();
    }

    /// <summary>The stand-in shows no document; it keeps the export formats to hide and the ribbon actions.</summary>
    public class DocumentPreviewControl : Control
    {
        public ICollection<object> HiddenExportFormats { get; } = new List<object>();
        public bool AutoShowDocumentMap { get; set; } = true;
        public DocumentCommandProvider CommandProvider { get; } = new DocumentCommandProvider();
    }

    /// <summary>A printable document of a grid view. The stand-in creates no pages and exports no files.</summary>
    public class PrintableControlLink : IDisposable
    {
        public PrintableControlLink(Grid.DataViewBase View) { this.View = View; }

        public Grid.DataViewBase View { get; }
        public bool Landscape { get; set; }
        public PaperKind PaperKind { get; set; }
        public object VerticalContentSplitting { get; set; }

        public event EventHandler<EventArgs> CreateDocumentFinished;

        public void CreateDocument(bool InBackground) => CreateDocumentFinished?.Invoke(this, EventArgs.Empty);

        public void ExportToPdf(string FilePath) => throw new NotSupportedException("Der PDF-Export ist in dieser Ausgabe nicht verfügbar.");

        public void Dispose() { }
    }
}

namespace DevExpress.Xpf.DocumentViewer.Reports.Native
{
    /// <summary>Some views import this namespace and use nothing from it.</summary>
    internal static class NamespaceMarker { }
}
