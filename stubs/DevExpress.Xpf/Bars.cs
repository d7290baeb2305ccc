// Stand-in for the DevExpress WPF bars and ribbon library (DevExpress.Xpf.Bars, DevExpress.Xpf.Ribbon; DevExpress
// is not served here): bar items drawn as plain WPF buttons, combo boxes and text, the ribbon as a tab control,
// popup menus as plain popups, with only the members the application uses.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Markup;
using System.Windows.Media;
using DevExpress.Xpf.Editors.Settings;

[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/bars", "DevExpress.Xpf.Bars")]
[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/ribbon", "DevExpress.Xpf.Ribbon")]

namespace DevExpress.Xpf.Bars
{
    public delegate void ItemClickEventHandler(object sender, ItemClickEventArgs e);
    public delegate void GalleryItemEventHandler(object sender, GalleryItemEventArgs e);

    public class ItemClickEventArgs : RoutedEventArgs
    {
        public ItemClickEventArgs(BarItem Item) { this.Item = Item; }
        public BarItem Item { get; }
    }

    public class GalleryItemEventArgs : RoutedEventArgs
    {
        public GalleryItemEventArgs(GalleryItem Item) { this.Item = Item; }
        public GalleryItem Item { get; }
    }

    public interface IPopupControl { void ClosePopup(); }

    public interface IControllerAction { }

    /// <summary>Takes the element of the given name out of a bar or ribbon.</summary>
    public class RemoveAction : DependencyObject, IControllerAction
    {
        /// <summary>
        /// Nothing in this stub reads ElementName or carries the action out, so the named element
        /// stays in the bar or ribbon; in DevExpress a RemoveAction takes that element out when the
        /// bar customizations are applied.
        /// </summary>
        public string ElementName { get; set; }
    }

    /// <summary>A command of a bar, a ribbon or a menu; each place it is linked to shows it as a plain WPF element.</summary>
    public abstract class BarItem : FrameworkContentElement
    {
        public static readonly DependencyProperty ContentProperty = DependencyProperty.Register("Content", typeof(object), typeof(BarItem));
        public static readonly DependencyProperty CommandProperty = DependencyProperty.Register("Command", typeof(ICommand), typeof(BarItem));
        public static readonly DependencyProperty CommandParameterProperty = DependencyProperty.Register("CommandParameter", typeof(object), typeof(BarItem));
        public static readonly DependencyProperty IsVisibleProperty = DependencyProperty.Register("IsVisible", typeof(bool), typeof(BarItem), new PropertyMetadata(true));
        public static readonly DependencyProperty HintProperty = DependencyProperty.Register("Hint", typeof(object), typeof(BarItem));

        public object Content { get => GetValue(ContentProperty); set => SetValue(ContentProperty, value); }
        public ICommand Command { get => (ICommand)GetValue(CommandProperty); set => SetValue(CommandProperty, value); }
        public object CommandParameter { get => GetValue(CommandParameterProperty); set => SetValue(CommandParameterProperty, value); }
        public bool IsVisible { get => (bool)GetValue(IsVisibleProperty); set => SetValue(IsVisibleProperty, value); }
        /// <summary>Shown as the tool tip of the item.</summary>
        public object Hint { get => GetValue(HintProperty); set => SetValue(HintProperty, value); }

        public event ItemClickEventHandler ItemClick;

        /// <summary>Raises ItemClick and runs the command, as a click on the item does.</summary>
        public void PerformClick()
        {
            ItemClick?.Invoke(this, new ItemClickEventArgs(this));
            if (Command != null && Command.CanExecute(CommandParameter)) Command.Execute(CommandParameter);
        }

        /// <summary>The WPF element that shows the item.</summary>
        public virtual FrameworkElement CreateVisual()
        {
            var lButton = new Button { Margin = new Thickness(2), Padding = new Thickness(6, 2, 6, 2) };
            BindCommon(lButton);
            lButton.Click += (o, e) => OnVisualClick(lButton);
            return lButton;
        }

        protected virtual void OnVisualClick(FrameworkElement Visual) => PerformClick();

        protected void BindCommon(FrameworkElement Visual)
        {
            if (Visual is ContentControl) Visual.SetBinding(ContentControl.ContentProperty, new Binding("Content") { Source = this, TargetNullValue = Name });
            Visual.SetBinding(UIElement.IsEnabledProperty, new Binding("IsEnabled"));
            Visual.SetBinding(UIElement.VisibilityProperty, new Binding("IsVisible") { Source = this, Converter = new BooleanToVisibilityConverter() });
            Visual.SetBinding(FrameworkElement.ToolTipProperty, new Binding("Hint") { Source = this });
        }

        public override string ToString() => Content?.ToString() ?? Name;
    }

    public class BarButtonItem : BarItem { }

    /// <summary>A sub menu; the stand-in shows the items made from ItemLinksSource in place of it, as a link container does.</summary>
    public class BarSubItem : BarLinkContainerItem { }

    /// <summary>A group of items shown in place of the container: the items made from ItemLinksSource by ItemTemplate.</summary>
    public class BarLinkContainerItem : BarItem
    {
        public static readonly DependencyProperty ItemLinksSourceProperty = DependencyProperty.Register("ItemLinksSource", typeof(IEnumerable), typeof(BarLinkContainerItem));
        public static readonly DependencyProperty ItemTemplateProperty = DependencyProperty.Register("ItemTemplate", typeof(DataTemplate), typeof(BarLinkContainerItem));

        private readonly List<object> _Generated = new List<object>();

        public IEnumerable ItemLinksSource { get => (IEnumerable)GetValue(ItemLinksSourceProperty); set => SetValue(ItemLinksSourceProperty, value); }
        public DataTemplate ItemTemplate { get => (DataTemplate)GetValue(ItemTemplateProperty); set => SetValue(ItemTemplateProperty, value); }

        /// <summary>
        /// The items for the present source, made anew on each call. Each template root becomes a logical child of the
        /// container, so bindings in the template can reach the elements around it.
        /// </summary>
        public IList<BarItem> CreateItems()
        {
            foreach (var lOld in _Generated) RemoveLogicalChild(lOld);
            _Generated.Clear();
            var lItems = new List<BarItem>();
            if (ItemLinksSource == null || ItemTemplate == null) return lItems;
            foreach (var lData in ItemLinksSource)
            {
                var lRoot = ItemTemplate.LoadContent();
                if (lRoot is FrameworkElement lElement) lElement.DataContext = lData;
                AddLogicalChild(lRoot);
                _Generated.Add(lRoot);
                var lItem = lRoot as BarItem ?? (lRoot as ContentControl)?.Content as BarItem;
                if (lItem != null) lItems.Add(lItem);
            }
            return lItems;
        }

        public override FrameworkElement CreateVisual()
        {
            var lPanel = new StackPanel();
            foreach (var lItem in CreateItems()) lPanel.Children.Add(lItem.CreateVisual());
            return lPanel;
        }
    }

    public class BarStaticItem : BarItem
    {
        public event ItemClickEventHandler ItemDoubleClick;

        public override FrameworkElement CreateVisual()
        {
            var lLabel = new Label { Margin = new Thickness(2), Padding = new Thickness(4, 2, 4, 2) };
            BindCommon(lLabel);
            lLabel.MouseDoubleClick += (o, e) => ItemDoubleClick?.Invoke(this, new ItemClickEventArgs(this));
            return lLabel;
        }
    }

    /// <summary>A button whose click opens its popup.</summary>
    public class BarSplitButtonItem : BarButtonItem
    {
        public static readonly DependencyProperty PopupControlProperty = DependencyProperty.Register("PopupControl", typeof(IPopupControl), typeof(BarSplitButtonItem));
        public IPopupControl PopupControl { get => (IPopupControl)GetValue(PopupControlProperty); set => SetValue(PopupControlProperty, value); }

        /// <summary>
        /// One click on the visual both raises ItemClick (and runs the command) and opens the
        /// popup, and the popup opens only when PopupControl is a WPF Popup; the DevExpress split
        /// button instead has a separate arrow part that opens the popup while the main part only
        /// raises ItemClick.
        /// </summary>
        protected override void OnVisualClick(FrameworkElement Visual)
        {
            PerformClick();
            if (PopupControl is Popup lPopup)
            {
                lPopup.PlacementTarget = Visual;
                lPopup.Placement = PlacementMode.Bottom;
                lPopup.IsOpen = true;
            }
        }
    }

    /// <summary>An editor in a bar: a combo box or a progress bar, after its settings.</summary>
    public class BarEditItem : BarItem
    {
        public static readonly DependencyProperty EditValueProperty = DependencyProperty.Register("EditValue", typeof(object), typeof(BarEditItem),
            new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault));
        public static readonly DependencyProperty EditSettingsProperty = DependencyProperty.Register("EditSettings", typeof(BaseEditSettings), typeof(BarEditItem));
        public static readonly DependencyProperty EditWidthProperty = DependencyProperty.Register("EditWidth", typeof(double), typeof(BarEditItem), new PropertyMetadata(double.NaN));

        public object EditValue { get => GetValue(EditValueProperty); set => SetValue(EditValueProperty, value); }
        public BaseEditSettings EditSettings { get => (BaseEditSettings)GetValue(EditSettingsProperty); set => SetValue(EditSettingsProperty, value); }
        public double EditWidth { get => (double)GetValue(EditWidthProperty); set => SetValue(EditWidthProperty, value); }

        public override FrameworkElement CreateVisual()
        {
            var lPanel = new StackPanel { Orientation = Orientation.Horizontal, Margin = new Thickness(2) };
            lPanel.SetBinding(UIElement.IsEnabledProperty, new Binding("IsEnabled"));
            if (Content != null || BindingOperations.IsDataBound(this, ContentProperty))
            {
                var lLabel = new Label { VerticalAlignment = VerticalAlignment.Center };
                lLabel.SetBinding(ContentControl.ContentProperty, new Binding("Content"));
                lPanel.Children.Add(lLabel);
            }
            var lEditor = EditSettings != null ? EditSettings.CreateEditor(this) : new TextBox();
            if (lEditor is TextBox) lEditor.SetBinding(TextBox.TextProperty, new Binding("EditValue"));
            lEditor.MinWidth = 80;
            if (!double.IsNaN(EditWidth)) lEditor.Width = EditWidth;
            lPanel.Children.Add(lEditor);
            return lPanel;
        }
    }

    /// <summary>Names the item (by its x:Name in the bar manager) that a bar, ribbon group or menu shows.</summary>
    public abstract class BarItemLink : FrameworkContentElement
    {
        public string BarItemName { get; set; }
    }

    public class BarButtonItemLink : BarItemLink { }
    public class BarEditItemLink : BarItemLink { }
    public class BarStaticItemLink : BarItemLink { }
    public class BarSplitButtonItemLink : BarItemLink { }
    public class BarLinkContainerItemLink : BarItemLink { }
    public class BarSubItemLink : BarItemLink { }

    public class BarItemLinkCollection : ObservableCollection<BarItemLink> { }

    public class BarItemCollection : ObservableCollection<BarItem> { }

    /// <summary>Holds the bar items of a window and shows its content.</summary>
    public class BarManager : Decorator
    {
        public BarManager()
        {
            Items.CollectionChanged += (o, e) =>
            {
                if (e.OldItems != null) foreach (var lItem in e.OldItems) RemoveLogicalChild(lItem);
                if (e.NewItems != null) foreach (var lItem in e.NewItems) AddLogicalChild(lItem);
            };
        }

        public BarItemCollection Items { get; } = new BarItemCollection();

        protected override IEnumerator LogicalChildren
        {
            get
            {
                var lChildren = new List<object>(Items);
                if (Child != null) lChildren.Add(Child);
                return lChildren.GetEnumerator();
            }
        }

        /// <summary>The item a link names, looked up in the bar managers around the element.</summary>
        public static BarItem FindItem(DependencyObject Element, string Name)
        {
            for (var lParent = Element; lParent != null; lParent = Parent(lParent))
            {
                if (lParent is BarManager lManager)
                {
                    var lItem = lManager.Items.FirstOrDefault(i => i.Name == Name);
                    if (lItem != null) return lItem;
                }
            }
            return null;
        }

        /// <summary>The parent in the visual tree, else in the logical tree, else the element a popup is placed at.</summary>
        internal static DependencyObject Parent(DependencyObject Element)
        {
            var lParent = Element is Visual ? VisualTreeHelper.GetParent(Element) : null;
            if (lParent == null) lParent = LogicalTreeHelper.GetParent(Element);
            if (lParent == null && Element is Popup lPopup) lParent = lPopup.PlacementTarget;
            return lParent;
        }

        /// <summary>The value a binding of the given property gives in the given data context.</summary>
        internal static object BoundValue(DependencyObject Target, DependencyProperty Property, object DataContext)
        {
            var lBinding = BindingOperations.GetBindingBase(Target, Property);
            if (lBinding == null) return Target.GetValue(Property);
            var lHelper = new FrameworkElement { DataContext = DataContext };
            lHelper.SetBinding(FrameworkElement.TagProperty, lBinding);
            return lHelper.Tag;
        }

        /// <summary>The WPF elements for a list of links, in a panel.</summary>
        public static Panel CreateLinkPanel(DependencyObject Owner, IEnumerable<BarItemLink> Links, Orientation Orientation)
        {
            var lPanel = new StackPanel { Orientation = Orientation };
            foreach (var lLink in Links)
            {
                var lItem = FindItem(Owner, lLink.BarItemName);
                if (lItem != null) lPanel.Children.Add(lItem.CreateVisual());
            }
            return lPanel;
        }
    }

    /// <summary>A popup listing its item links (or the items made from ItemLinksSource by ItemTemplate).</summary>
    public class PopupMenu : Popup, IPopupControl
    {
        public static readonly DependencyProperty ItemLinksSourceProperty = DependencyProperty.Register("ItemLinksSource", typeof(IEnumerable), typeof(PopupMenu));
        public static readonly DependencyProperty ItemTemplateProperty = DependencyProperty.Register("ItemTemplate", typeof(DataTemplate), typeof(PopupMenu));

        public PopupMenu()
        {
            StaysOpen = false;
            Placement = PlacementMode.Bottom;
        }

        protected override void OnPropertyChanged(DependencyPropertyChangedEventArgs e)
        {
            // The content is built each time the popup opens, so that it shows the current items.
            if (e.Property == IsOpenProperty && (bool)e.NewValue)
                Child = new Border { Background = SystemColors.MenuBrush, BorderBrush = SystemColors.ActiveBorderBrush, BorderThickness = new Thickness(1), Padding = new Thickness(2), Child = CreateContent() };
            base.OnPropertyChanged(e);
        }

        /// <summary>The data context of the element the popup opens at.</summary>
        protected object TargetDataContext => (PlacementTarget as FrameworkElement)?.DataContext ?? DataContext;

        public BarItemLinkCollection ItemLinks { get; } = new BarItemLinkCollection();
        public IEnumerable ItemLinksSource { get => (IEnumerable)GetValue(ItemLinksSourceProperty); set => SetValue(ItemLinksSourceProperty, value); }
        public DataTemplate ItemTemplate { get => (DataTemplate)GetValue(ItemTemplateProperty); set => SetValue(ItemTemplateProperty, value); }

        public void ClosePopup() => IsOpen = false;

        protected virtual UIElement CreateContent()
        {
            var lPanel = BarManager.CreateLinkPanel(PlacementTarget ?? this, ItemLinks, Orientation.Vertical);
            var lSource = BarManager.BoundValue(this, ItemLinksSourceProperty, TargetDataContext) as IEnumerable;
            if (lSource != null && ItemTemplate != null)
            {
                foreach (var lData in lSource)
                {
                    var lItem = TemplatedItem<BarItem>(ItemTemplate, lData);
                    if (lItem != null) lPanel.Children.Add(lItem.CreateVisual());
                }
            }
            foreach (var lChild in lPanel.Children.OfType<ButtonBase>()) lChild.Click += (o, e) => ClosePopup();
            return lPanel;
        }

        /// <summary>Builds the template for a data item and gives back the element of type T it holds.</summary>
        internal static T TemplatedItem<T>(DataTemplate Template, object Data) where T : class
        {
            var lRoot = Template.LoadContent();
            if (lRoot is FrameworkElement lElement) lElement.DataContext = Data;
            if (lRoot is T lDirect) return lDirect;
            return (lRoot as ContentControl)?.Content as T;
        }
    }

    public enum GalleryItemCheckMode { None, Single, Multiple }

    public class GalleryItem : FrameworkContentElement
    {
        public static readonly DependencyProperty CaptionProperty = DependencyProperty.Register("Caption", typeof(object), typeof(GalleryItem));
        public object Caption { get => GetValue(CaptionProperty); set => SetValue(CaptionProperty, value); }
    }

    public class GalleryItemGroup : DependencyObject
    {
        public static readonly DependencyProperty ItemsSourceProperty = DependencyProperty.Register("ItemsSource", typeof(IEnumerable), typeof(GalleryItemGroup));
        public IEnumerable ItemsSource { get => (IEnumerable)GetValue(ItemsSourceProperty); set => SetValue(ItemsSourceProperty, value); }
        public DataTemplate ItemTemplate { get; set; }
    }

    public class Gallery : DependencyObject
    {
        public ObservableCollection<GalleryItemGroup> Groups { get; } = new ObservableCollection<GalleryItemGroup>();
        public GalleryItemCheckMode ItemCheckMode { get; set; }
        public event GalleryItemEventHandler ItemChecked;

        internal void RaiseItemChecked(GalleryItem Item) => ItemChecked?.Invoke(this, new GalleryItemEventArgs(Item));
    }

    /// <summary>A popup listing the items of its gallery; a click checks the item.</summary>
    public class GalleryDropDownPopupMenu : PopupMenu
    {
        public Gallery Gallery { get; set; }

        protected override UIElement CreateContent()
        {
            var lPanel = new StackPanel();
            if (Gallery == null) return lPanel;
            foreach (var lGroup in Gallery.Groups)
            {
                // The group's ItemsSource binds in the data context of the element the popup opens at.
                var lSource = BarManager.BoundValue(lGroup, GalleryItemGroup.ItemsSourceProperty, TargetDataContext) as IEnumerable;
                if (lSource == null) continue;
                foreach (var lData in lSource)
                {
                    var lItem = lGroup.ItemTemplate != null ? TemplatedItem<GalleryItem>(lGroup.ItemTemplate, lData) : null;
                    if (lItem == null) lItem = new GalleryItem { Caption = lData, DataContext = lData };
                    var lButton = new Button { Content = lItem.Caption ?? lData, Margin = new Thickness(2), HorizontalContentAlignment = HorizontalAlignment.Left };
                    lButton.Click += (o, e) => { ClosePopup(); Gallery.RaiseItemChecked(lItem); };
                    lPanel.Children.Add(lButton);
                }
            }
            return lPanel;
        }
    }
}

namespace DevExpress.Xpf.Ribbon
{
    using DevExpress.Xpf.Bars;

    public delegate void RibbonCaptionButtonClickEventHandler(object sender, RibbonCaptionButtonClickEventArgs e);

    public class RibbonCaptionButtonClickEventArgs : RoutedEventArgs
    {
        public RibbonCaptionButtonClickEventArgs(UIElement CaptionButton) { this.CaptionButton = CaptionButton; }
        public UIElement CaptionButton { get; }
    }

    [ContentProperty("ItemLinks")]
    public class RibbonPageGroup : FrameworkContentElement
    {
        public static readonly DependencyProperty CaptionProperty = DependencyProperty.Register("Caption", typeof(string), typeof(RibbonPageGroup));
        public string Caption { get => (string)GetValue(CaptionProperty); set => SetValue(CaptionProperty, value); }
        public bool ShowCaptionButton { get; set; }
        public BarItemLinkCollection ItemLinks { get; } = new BarItemLinkCollection();
        public event RibbonCaptionButtonClickEventHandler CaptionButtonClick;

        internal FrameworkElement CreateVisual(DependencyObject Owner)
        {
            var lHeader = new StackPanel { Orientation = Orientation.Horizontal };
            lHeader.Children.Add(new TextBlock { Text = Caption, VerticalAlignment = VerticalAlignment.Center });
            if (ShowCaptionButton)
            {
                var lButton = new Button { Content = "↘", Margin = new Thickness(4, 0, 0, 0), Padding = new Thickness(2, 0, 2, 0) };
                lButton.Click += (o, e) => CaptionButtonClick?.Invoke(this, new RibbonCaptionButtonClickEventArgs(lButton));
                lHeader.Children.Add(lButton);
            }
            var lGroupBox = new GroupBox { Header = lHeader, Margin = new Thickness(2), Content = BarManager.CreateLinkPanel(Owner, ItemLinks, Orientation.Horizontal) };
            lGroupBox.SetBinding(UIElement.IsEnabledProperty, new Binding("IsEnabled") { Source = this });
            return lGroupBox;
        }
    }

    [ContentProperty("Groups")]
    public class RibbonPage : FrameworkContentElement
    {
        public static readonly DependencyProperty IsSelectedProperty = DependencyProperty.Register("IsSelected", typeof(bool), typeof(RibbonPage),
            new FrameworkPropertyMetadata(false, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault));
        public string Caption { get; set; }
        public bool IsSelected { get => (bool)GetValue(IsSelectedProperty); set => SetValue(IsSelectedProperty, value); }
        public ObservableCollection<RibbonPageGroup> Groups { get; } = new ObservableCollection<RibbonPageGroup>();
    }

    [ContentProperty("Pages")]
    public class RibbonPageCategory : FrameworkContentElement
    {
        // The pages are logical children, so that their bindings work in the ribbon's data context.
        public RibbonPageCategory() { Pages.CollectionChanged += (o, e) => { if (e.NewItems != null) foreach (RibbonPage lPage in e.NewItems) AddLogicalChild(lPage); }; }

        public string Caption { get; set; }
        public ObservableCollection<RibbonPage> Pages { get; } = new ObservableCollection<RibbonPage>();
    }

    public class RibbonDefaultPageCategory : RibbonPageCategory { }

    /// <summary>The ribbon as a tab control: one tab per page, one group box per page group.</summary>
    [ContentProperty("Categories")]
    public class RibbonControl : Control
    {
        private readonly TabControl _Tabs = new TabControl();

        public RibbonControl()
        {
            Template = Decorate(_Tabs);
            Loaded += (o, e) => Build();
            Categories.CollectionChanged += (o, e) => { if (e.NewItems != null) foreach (RibbonPageCategory lCategory in e.NewItems) AddLogicalChild(lCategory); };
        }

        public ObservableCollection<RibbonPageCategory> Categories { get; } = new ObservableCollection<RibbonPageCategory>();

        /// <summary>
        /// The tabs are built once, on the first Loaded, and the early return keeps them; pages,
        /// groups or categories added afterwards never show in this stub, unlike the DevExpress
        /// ribbon, which shows changes to its collections.
        /// </summary>
        private void Build()
        {
            if (_Tabs.Items.Count > 0) return;
            foreach (var lCategory in Categories)
            {
                foreach (var lPage in lCategory.Pages)
                {
                    var lGroups = new StackPanel { Orientation = Orientation.Horizontal };
                    foreach (var lGroup in lPage.Groups) lGroups.Children.Add(lGroup.CreateVisual(this));
                    var lHeader = lCategory is RibbonDefaultPageCategory || string.IsNullOrEmpty(lCategory.Caption) ? lPage.Caption : lCategory.Caption + ": " + lPage.Caption;
                    var lTab = new TabItem { Header = lHeader, Content = lGroups };
                    lTab.SetBinding(TabItem.IsSelectedProperty, new Binding("IsSelected") { Source = lPage, Mode = BindingMode.TwoWay });
                    _Tabs.Items.Add(lTab);
                }
            }
            if (_Tabs.SelectedIndex < 0 && _Tabs.Items.Count > 0) _Tabs.SelectedIndex = 0;
        }

        /// <summary>A template that shows just the given element.</summary>
        internal static ControlTemplate Decorate(UIElement Element)
        {
            var lFactory = new FrameworkElementFactory(typeof(ContentPresenter));
            lFactory.SetValue(ContentPresenter.ContentProperty, Element);
            return new ControlTemplate { VisualTree = lFactory };
        }
    }

    /// <summary>The status bar: the left and right item links in a dock panel.</summary>
    public class RibbonStatusBarControl : Control
    {
        private readonly DockPanel _Panel = new DockPanel { LastChildFill = false, Background = SystemColors.ControlBrush };

        public RibbonStatusBarControl()
        {
            Template = RibbonControl.Decorate(_Panel);
            Loaded += (o, e) =>
            {
                // The two link panels are built only on the first Loaded, so links added to
                // LeftItemLinks or RightItemLinks later are not shown in this stub, unlike the
                // DevExpress status bar.
                if (_Panel.Children.Count > 0) return;
                var lLeft = BarManager.CreateLinkPanel(this, LeftItemLinks, Orientation.Horizontal);
                var lRight = BarManager.CreateLinkPanel(this, RightItemLinks, Orientation.Horizontal);
                DockPanel.SetDock(lLeft, Dock.Left);
                DockPanel.SetDock(lRight, Dock.Right);
                _Panel.Children.Add(lLeft);
                _Panel.Children.Add(lRight);
            };
        }

        public BarItemLinkCollection LeftItemLinks { get; } = new BarItemLinkCollection();
        public BarItemLinkCollection RightItemLinks { get; } = new BarItemLinkCollection();
    }
}
