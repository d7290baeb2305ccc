// Stand-in for the DevExpress WPF editors library (DevExpress.Xpf.Editors with .Settings, .Popups, .Native,
// .Filtering, .DateNavigator; DevExpress is not served here): the editors on the nearest WPF controls (TextBox,
// ComboBox, CheckBox, DatePicker), their EditValue kept in step with the WPF value, and their buttons drawn
// beside the text (Themes/Generic.xaml), with only the members the application uses.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Markup;
using DevExpress.Data.Filtering;

[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/editors", "DevExpress.Xpf.Editors")]
[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/editors", "DevExpress.Xpf.Editors.Settings")]

namespace DevExpress.Xpf.Editors
{
    public delegate void EditValueChangedEventHandler(object sender, EditValueChangedEventArgs e);
    public delegate void ClosePopupEventHandler(object sender, ClosePopupEventArgs e);
    public delegate void ProcessNewValueEventHandler(DependencyObject sender, ProcessNewValueEventArgs e);

    public class EditValueChangedEventArgs : RoutedEventArgs
    {
        public EditValueChangedEventArgs(object OldValue, object NewValue) : base(BaseEdit.EditValueChangedEvent) { this.OldValue = OldValue; this.NewValue = NewValue; }
        public object OldValue { get; }
        public object NewValue { get; }
    }

    public enum PopupCloseMode { Normal, Cancel }

    public class ClosePopupEventArgs : RoutedEventArgs
    {
        public ClosePopupEventArgs(PopupCloseMode CloseMode) : base(BaseEdit.PopupClosedEvent) { this.CloseMode = CloseMode; }
        public PopupCloseMode CloseMode { get; }
    }

    public class ProcessNewValueEventArgs : RoutedEventArgs
    {
        public ProcessNewValueEventArgs(string DisplayText) { this.DisplayText = DisplayText; }
        public string DisplayText { get; }
    }

    /// <summary>Owner of the properties and events the editors share; each editor takes them over (AddOwner).</summary>
    public class BaseEdit : Control
    {
        /// <summary>
        /// No editor in this stub derives from BaseEdit. TextEditBase, LookUpEditBase, CheckEdit,
        /// DateEdit, PasswordBoxEdit and ProgressBarEdit derive from the nearest WPF controls; they
        /// only share EditValue through AddOwner and raise BaseEdit's routed events. A test such as
        /// "is BaseEdit", or a cast to BaseEdit, therefore fails on them here, whereas in
        /// DevExpress each of these editors is a BaseEdit.
        /// </summary>
        public static readonly DependencyProperty EditValueProperty = DependencyProperty.Register("EditValue", typeof(object), typeof(BaseEdit),
            new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault));
        public static readonly RoutedEvent EditValueChangedEvent = EventManager.RegisterRoutedEvent("EditValueChanged", RoutingStrategy.Bubble, typeof(EditValueChangedEventHandler), typeof(BaseEdit));
        public static readonly RoutedEvent PopupClosedEvent = EventManager.RegisterRoutedEvent("PopupClosed", RoutingStrategy.Bubble, typeof(ClosePopupEventHandler), typeof(BaseEdit));
        public static readonly RoutedEvent PopupOpenedEvent = EventManager.RegisterRoutedEvent("PopupOpened", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(BaseEdit));
        public static readonly DependencyProperty IsTextEditableProperty = DependencyProperty.Register("IsTextEditable", typeof(bool), typeof(BaseEdit), new PropertyMetadata(true));
        public static readonly DependencyProperty NullTextProperty = DependencyProperty.Register("NullText", typeof(string), typeof(BaseEdit));

        public object EditValue { get => GetValue(EditValueProperty); set => SetValue(EditValueProperty, value); }

        /// <summary>Registers the shared EditValue for an editor type, with the callback that carries it to the WPF value.</summary>
        internal static void AddEditValueOwner(Type Owner, PropertyChangedCallback Changed)
            => EditValueProperty.AddOwner(Owner, new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, (d, e) =>
            {
                Changed(d, e);
                ((UIElement)d).RaiseEvent(new EditValueChangedEventArgs(e.OldValue, e.NewValue));
            }));
    }

    public enum GlyphKind { None, Regular, Refresh, Plus, Minus, Cancel }

    public enum SpinStyle { Vertical, Horizontal }

    public abstract class ButtonInfoBase : FrameworkContentElement { }

    /// <summary>A button beside an editor's text; its click raises Click (the sender is the button drawn in the editor) and runs Command.</summary>
    public class ButtonInfo : ButtonInfoBase
    {
        public static readonly DependencyProperty CommandProperty = DependencyProperty.Register("Command", typeof(ICommand), typeof(ButtonInfo));
        public static readonly DependencyProperty CommandParameterProperty = DependencyProperty.Register("CommandParameter", typeof(object), typeof(ButtonInfo));

        public ButtonInfo()
        {
            ClickCommand = new RelayCommand(lVisual =>
            {
                Click?.Invoke(lVisual ?? this, new RoutedEventArgs(ButtonBase.ClickEvent, this));
                if (Command != null && Command.CanExecute(CommandParameter)) Command.Execute(CommandParameter);
            });
        }

        public GlyphKind GlyphKind { get; set; }
        public ICommand Command { get => (ICommand)GetValue(CommandProperty); set => SetValue(CommandProperty, value); }
        public object CommandParameter { get => GetValue(CommandParameterProperty); set => SetValue(CommandParameterProperty, value); }
        public ICommand ClickCommand { get; }
        public string GlyphText
        {
            get
            {
                switch (GlyphKind)
                {
                    case GlyphKind.Refresh: return "↻";
                    case GlyphKind.Plus: return "+";
                    case GlyphKind.Minus: return "−";
                    case GlyphKind.Cancel: return "✕";
                    default: return "…";
                }
            }
        }

        public event RoutedEventHandler Click;
    }

    public class SpinButtonInfo : ButtonInfoBase
    {
        public SpinStyle SpinStyle { get; set; }
    }

    /// <summary>The buttons of an editor; each button is a logical child of the editor, so its bindings see the editor's data context.</summary>
    public class ButtonInfoCollection : ObservableCollection<ButtonInfoBase>
    {
        internal ButtonInfoCollection(Action<object> AddLogicalChild) { CollectionChanged += (o, e) => { if (e.NewItems != null) foreach (var lButton in e.NewItems) AddLogicalChild(lButton); }; }
    }

    internal class RelayCommand : ICommand
    {
        private readonly Action<object> _Execute;
        public RelayCommand(Action<object> Execute) { _Execute = Execute; }
        public event EventHandler CanExecuteChanged { add { } remove { } }
        public bool CanExecute(object parameter) => true;
        public void Execute(object parameter) => _Execute(parameter);
    }

    /// <summary>A text box whose EditValue is its text, with optional buttons on the right.</summary>
    public class TextEditBase : TextBox
    {
        static TextEditBase()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(TextEditBase), new FrameworkPropertyMetadata(typeof(TextEditBase)));
            BaseEdit.AddEditValueOwner(typeof(TextEditBase), (d, e) => ((TextEditBase)d).OnEditValueChanged(e.NewValue));
            BaseEdit.IsTextEditableProperty.AddOwner(typeof(TextEditBase), new PropertyMetadata(true, (d, e) => ((TextBox)d).IsReadOnly = !(bool)e.NewValue));
        }

        public static readonly DependencyProperty NullTextProperty = BaseEdit.NullTextProperty.AddOwner(typeof(TextEditBase));

        private bool _Syncing;

        public TextEditBase() { Buttons = new ButtonInfoCollection(AddLogicalChild); }

        public object EditValue { get => GetValue(BaseEdit.EditValueProperty); set => SetValue(BaseEdit.EditValueProperty, value); }
        public bool IsTextEditable { get => (bool)GetValue(BaseEdit.IsTextEditableProperty); set => SetValue(BaseEdit.IsTextEditableProperty, value); }
        public string NullText { get => (string)GetValue(NullTextProperty); set => SetValue(NullTextProperty, value); }
        public ButtonInfoCollection Buttons { get; }
        public string DisplayText => Text;

        public event EditValueChangedEventHandler EditValueChanged { add => AddHandler(BaseEdit.EditValueChangedEvent, value); remove => RemoveHandler(BaseEdit.EditValueChangedEvent, value); }

        protected virtual void OnEditValueChanged(object NewValue)
        {
            if (_Syncing) return;
            _Syncing = true;
            Text = NewValue == null ? string.Empty : Convert.ToString(NewValue);
            _Syncing = false;
        }

        protected override void OnTextChanged(TextChangedEventArgs e)
        {
            base.OnTextChanged(e);
            if (_Syncing) return;
            _Syncing = true;
            EditValue = Text;
            _Syncing = false;
        }
    }

    public class TextEdit : TextEditBase { }

    /// <summary>
    /// Here PopupCalcEdit is a plain text edit with no calculator popup, and its EditValue is the
    /// typed text as a string through TextEditBase. DevExpress's PopupCalcEdit opens a calculator
    /// and holds a decimal value.
    /// </summary>
    public class PopupCalcEdit : TextEdit { }

    /// <summary>A text edit with a default button ("…") that raises DefaultButtonClick.</summary>
    public class ButtonEdit : TextEdit
    {
        public static readonly RoutedEvent DefaultButtonClickEvent = EventManager.RegisterRoutedEvent("DefaultButtonClick", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(ButtonEdit));

        public ButtonEdit()
        {
            var lDefault = new ButtonInfo();
            lDefault.Click += (o, e) => RaiseEvent(new RoutedEventArgs(DefaultButtonClickEvent, this));
            Buttons.Add(lDefault);
        }

        public event RoutedEventHandler DefaultButtonClick { add => AddHandler(DefaultButtonClickEvent, value); remove => RemoveHandler(DefaultButtonClickEvent, value); }
    }

    /// <summary>
    /// This SpinEdit's EditValue is the typed text as a string, taken from
    /// TextEditBase.OnTextChanged, whereas DevExpress's SpinEdit holds a decimal value. Code that
    /// casts EditValue to a number gets a string here.
    /// </summary>
    public class SpinEdit : TextEdit
    {
        public ObservableCollection<ButtonInfoBase> ActualButtons { get; } = new ObservableCollection<ButtonInfoBase> { new SpinButtonInfo() };
    }

    /// <summary>A password box; EditValue is the password.</summary>
    public class PasswordBoxEdit : Control
    {
        private readonly PasswordBox _Box = new PasswordBox();

        static PasswordBoxEdit() => BaseEdit.AddEditValueOwner(typeof(PasswordBoxEdit), (d, e) =>
        {
            var lEdit = (PasswordBoxEdit)d;
            if (lEdit._Box.Password != (string)e.NewValue) lEdit._Box.Password = (string)e.NewValue ?? string.Empty;
        });

        public PasswordBoxEdit()
        {
            Template = new ControlTemplate { VisualTree = new FrameworkElementFactory(typeof(ContentPresenter)) };
            Template.VisualTree.SetValue(ContentPresenter.ContentProperty, _Box);
            _Box.PasswordChanged += (o, e) => EditValue = _Box.Password;
        }

        public object EditValue { get => GetValue(BaseEdit.EditValueProperty); set => SetValue(BaseEdit.EditValueProperty, value); }
    }

    /// <summary>A check box whose EditValue is its check state.</summary>
    public class CheckEdit : CheckBox
    {
        static CheckEdit() => BaseEdit.AddEditValueOwner(typeof(CheckEdit), (d, e) =>
        {
            var lEdit = (CheckEdit)d;
            var lChecked = e.NewValue == null ? (bool?)null : Convert.ToBoolean(e.NewValue);
            if (lEdit.IsChecked != lChecked) lEdit.IsChecked = lChecked;
        });

        public CheckEdit()
        {
            Checked += (o, e) => EditValue = true;
            Unchecked += (o, e) => EditValue = false;
            Indeterminate += (o, e) => EditValue = null;
        }

        public object EditValue { get => GetValue(BaseEdit.EditValueProperty); set => SetValue(BaseEdit.EditValueProperty, value); }
    }

    /// <summary>A progress bar whose EditValue is its value.</summary>
    public class ProgressBarEdit : ProgressBar
    {
        static ProgressBarEdit() { BaseEdit.AddEditValueOwner(typeof(ProgressBarEdit), (d, e) => ((ProgressBar)d).Value = Convert.ToDouble(e.NewValue)); }

        public object EditValue { get => GetValue(BaseEdit.EditValueProperty); set => SetValue(BaseEdit.EditValueProperty, value); }

        public event EditValueChangedEventHandler EditValueChanged { add => AddHandler(BaseEdit.EditValueChangedEvent, value); remove => RemoveHandler(BaseEdit.EditValueChangedEvent, value); }
    }

    /// <summary>A combo box whose EditValue is the selected value (or item), with optional buttons on the right.</summary>
    public class LookUpEditBase : ComboBox
    {
        public static readonly RoutedEvent SelectedIndexChangedEvent = EventManager.RegisterRoutedEvent("SelectedIndexChanged", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(LookUpEditBase));
        public static readonly RoutedEvent ProcessNewValueEvent = EventManager.RegisterRoutedEvent("ProcessNewValue", RoutingStrategy.Bubble, typeof(ProcessNewValueEventHandler), typeof(LookUpEditBase));
        public static readonly DependencyProperty FilterCriteriaProperty = DependencyProperty.Register("FilterCriteria", typeof(CriteriaOperator), typeof(LookUpEditBase),
            new PropertyMetadata(null, (d, e) => ((LookUpEditBase)d).ApplyFilter()));
        public static readonly DependencyProperty ImmediatePopupProperty = DependencyProperty.Register("ImmediatePopup", typeof(bool?), typeof(LookUpEditBase), new PropertyMetadata(false));
        public static readonly DependencyProperty StyleSettingsProperty = DependencyProperty.Register("StyleSettings", typeof(BaseEditStyleSettings), typeof(LookUpEditBase),
            new PropertyMetadata(null, (d, e) => ((LookUpEditBase)d).OnStyleSettingsChanged()));

        static LookUpEditBase()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(LookUpEditBase), new FrameworkPropertyMetadata(typeof(LookUpEditBase)));
            BaseEdit.AddEditValueOwner(typeof(LookUpEditBase), (d, e) => ((LookUpEditBase)d).OnEditValueChanged(e.NewValue));
            BaseEdit.IsTextEditableProperty.AddOwner(typeof(LookUpEditBase), new PropertyMetadata(false, (d, e) => ((ComboBox)d).IsEditable = (bool)e.NewValue));
        }

        private bool _Syncing;

        public LookUpEditBase() { Buttons = new ButtonInfoCollection(AddLogicalChild); }

        public object EditValue { get => GetValue(BaseEdit.EditValueProperty); set => SetValue(BaseEdit.EditValueProperty, value); }
        public bool IsTextEditable { get => (bool)GetValue(BaseEdit.IsTextEditableProperty); set => SetValue(BaseEdit.IsTextEditableProperty, value); }
        public CriteriaOperator FilterCriteria { get => (CriteriaOperator)GetValue(FilterCriteriaProperty); set => SetValue(FilterCriteriaProperty, value); }
        public bool? ImmediatePopup { get => (bool?)GetValue(ImmediatePopupProperty); set => SetValue(ImmediatePopupProperty, value); }
        public BaseEditStyleSettings StyleSettings { get => (BaseEditStyleSettings)GetValue(StyleSettingsProperty); set => SetValue(StyleSettingsProperty, value); }
        public string DisplayMember { get => DisplayMemberPath; set => DisplayMemberPath = value; }
        public string ValueMember { get => SelectedValuePath; set => SelectedValuePath = value; }
        public bool IsPopupOpen { get => IsDropDownOpen; set => IsDropDownOpen = value; }
        public string DisplayText => Text;
        public ButtonInfoCollection Buttons { get; }

        public event RoutedEventHandler SelectedIndexChanged { add => AddHandler(SelectedIndexChangedEvent, value); remove => RemoveHandler(SelectedIndexChangedEvent, value); }
        public event EditValueChangedEventHandler EditValueChanged { add => AddHandler(BaseEdit.EditValueChangedEvent, value); remove => RemoveHandler(BaseEdit.EditValueChangedEvent, value); }
        public event RoutedEventHandler PopupOpened { add => AddHandler(BaseEdit.PopupOpenedEvent, value); remove => RemoveHandler(BaseEdit.PopupOpenedEvent, value); }
        public event ClosePopupEventHandler PopupClosed { add => AddHandler(BaseEdit.PopupClosedEvent, value); remove => RemoveHandler(BaseEdit.PopupClosedEvent, value); }
        public event ProcessNewValueEventHandler ProcessNewValue { add => AddHandler(ProcessNewValueEvent, value); remove => RemoveHandler(ProcessNewValueEvent, value); }

        /// <summary>The editor the popup shows its items in, if it has one of its own.</summary>
        internal virtual FrameworkElement PopupContent => null;

        public void ShowPopup() => IsDropDownOpen = true;
        /// <summary>
        /// This closes the drop-down like any other close. OnDropDownClosed then raises PopupClosed
        /// with PopupCloseMode.Normal, whereas DevExpress's CancelPopup reports
        /// PopupCloseMode.Cancel, so handlers here cannot tell a cancel from an accepted close.
        /// </summary>
        public void CancelPopup() => IsDropDownOpen = false;
        public void SelectAll() => (GetTemplateChild("PART_EditableTextBox") as TextBox)?.SelectAll();

        /// <summary>Shows only the items that meet FilterCriteria.</summary>
        private void ApplyFilter()
        {
            if (Items.CanFilter) Items.Filter = Grid.CriteriaFilter.Create(FilterCriteria, null);
        }

        protected override void OnItemsSourceChanged(IEnumerable oldValue, IEnumerable newValue)
        {
            base.OnItemsSourceChanged(oldValue, newValue);
            if (!ReferenceEquals(FilterCriteria, null)) ApplyFilter();
            if (EditValue != null && SelectedItem == null) OnEditValueChanged(EditValue);
        }

        #region Tokens

        /// <summary>With TokenComboBoxStyleSettings EditValue is the list of tokens: the text holds them separated by ';'.</summary>
        private bool IsTokenEditor => StyleSettings is TokenComboBoxStyleSettings;

        private void OnStyleSettingsChanged()
        {
            if (!IsTokenEditor) return;
            IsEditable = true;
            IsTextSearchEnabled = false;
        }

        private static List<object> TokenList(object Value) => Value is IEnumerable lTokens && !(Value is string) ? lTokens.Cast<object>().ToList() : new List<object>();

        /// <summary>The typed tokens become EditValue; a token that names an item is that item.</summary>
        private void CommitTokens()
        {
            var lTokens = new List<object>();
            foreach (var lText in Text.Split(';').Select(t => t.Trim()).Where(t => t.Length > 0))
            {
                var lToken = Items.Cast<object>().FirstOrDefault(i => Convert.ToString(i) == lText) ?? lText;
                if (!lTokens.Contains(lToken)) lTokens.Add(lToken);
            }
            _Syncing = true;
            EditValue = lTokens;
            _Syncing = false;
        }

        private void ShowTokens(List<object> Tokens)
        {
            SelectedIndex = -1;
            Text = string.Join("; ", Tokens);
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);
            if (IsTokenEditor && e.Key == Key.Enter) CommitTokens();
        }

        #endregion Tokens

        private void OnEditValueChanged(object NewValue)
        {
            if (_Syncing) return;
            _Syncing = true;
            if (IsTokenEditor) ShowTokens(TokenList(NewValue));
            else if (string.IsNullOrEmpty(SelectedValuePath)) SelectedItem = NewValue;
            else SelectedValue = NewValue;
            if (SelectedIndex < 0 && IsEditable && !IsTokenEditor) Text = NewValue == null ? string.Empty : Convert.ToString(NewValue);
            _Syncing = false;
        }

        protected override void OnSelectionChanged(SelectionChangedEventArgs e)
        {
            base.OnSelectionChanged(e);
            if (!_Syncing && IsTokenEditor && SelectedItem != null)
            {
                // A picked item is added to the tokens.
                var lTokens = TokenList(EditValue);
                if (!lTokens.Contains(SelectedItem)) lTokens.Add(SelectedItem);
                _Syncing = true;
                EditValue = lTokens;
                ShowTokens(lTokens);
                _Syncing = false;
            }
            else if (!_Syncing && !IsTokenEditor)
            {
                _Syncing = true;
                EditValue = string.IsNullOrEmpty(SelectedValuePath) ? SelectedItem : SelectedValue;
                _Syncing = false;
            }
            RaiseEvent(new RoutedEventArgs(SelectedIndexChangedEvent, this));
        }

        protected override void OnDropDownOpened(EventArgs e)
        {
            base.OnDropDownOpened(e);
            RaiseEvent(new RoutedEventArgs(BaseEdit.PopupOpenedEvent, this));
        }

        protected override void OnDropDownClosed(EventArgs e)
        {
            base.OnDropDownClosed(e);
            RaiseEvent(new ClosePopupEventArgs(PopupCloseMode.Normal));
        }

        /// <summary>A text typed into an editable box that is no item is offered through ProcessNewValue.</summary>
        protected override void OnLostKeyboardFocus(KeyboardFocusChangedEventArgs e)
        {
            base.OnLostKeyboardFocus(e);
            if (IsTokenEditor && !IsKeyboardFocusWithin) CommitTokens();
            else if (IsEditable && SelectedIndex < 0 && !string.IsNullOrEmpty(Text) && !IsKeyboardFocusWithin)
                RaiseEvent(new ProcessNewValueEventArgs(Text) { RoutedEvent = ProcessNewValueEvent });
        }
    }

    public class ComboBoxEdit : LookUpEditBase { }

    /// <summary>Describes how an editor shows and takes its value.</summary>
    public abstract class BaseEditStyleSettings : DependencyObject { }

    /// <summary>The combo box takes several values (tokens), picked from its items or typed.</summary>
    public class TokenComboBoxStyleSettings : BaseEditStyleSettings { }

    /// <summary>A date picker whose EditValue is the selected date.</summary>
    public class DateEdit : DatePicker
    {
        static DateEdit() => BaseEdit.AddEditValueOwner(typeof(DateEdit), (d, e) =>
        {
            var lEdit = (DateEdit)d;
            var lDate = e.NewValue == null ? (DateTime?)null : Convert.ToDateTime(e.NewValue);
            if (lEdit.SelectedDate != lDate) lEdit.SelectedDate = lDate;
        });

        public DateEdit()
        {
            SelectedDateChanged += (o, e) => { if (!Equals(EditValue, SelectedDate)) EditValue = SelectedDate; };
            CalendarOpened += (o, e) => RaiseEvent(new RoutedEventArgs(BaseEdit.PopupOpenedEvent, this));
            CalendarClosed += (o, e) => RaiseEvent(new ClosePopupEventArgs(PopupCloseMode.Normal));
        }

        public object EditValue { get => GetValue(BaseEdit.EditValueProperty); set => SetValue(BaseEdit.EditValueProperty, value); }
        /// <summary>
        /// This flag is only stored: nothing in the stub reads it, so the calendar closes as WPF's
        /// DatePicker closes it whatever the value. In DevExpress, setting it to false keeps the
        /// popup open when focus leaves the editor.
        /// </summary>
        public bool ClosePopupOnLostFocus { get; set; } = true;

        public event EditValueChangedEventHandler EditValueChanged { add => AddHandler(BaseEdit.EditValueChangedEvent, value); remove => RemoveHandler(BaseEdit.EditValueChangedEvent, value); }
        public event ClosePopupEventHandler PopupClosed { add => AddHandler(BaseEdit.PopupClosedEvent, value); remove => RemoveHandler(BaseEdit.PopupClosedEvent, value); }
    }

    /// <summary>One entry of a date part list (day, month or year) of the date time picker.</summary>
    public class DateTimePickerData
    {
        public DateTime Value { get; set; }
        public override string ToString() => Value.ToShortDateString();
    }

    public class DateTimePickerItem : ContentControl
    {
        public static readonly DependencyProperty IsFakeProperty = DependencyProperty.Register("IsFake", typeof(bool), typeof(DateTimePickerItem),
            new PropertyMetadata(false, (d, e) => ((UIElement)d).IsEnabled = !(bool)e.NewValue));
        public bool IsFake { get => (bool)GetValue(IsFakeProperty); set => SetValue(IsFakeProperty, value); }
    }

    /// <summary>A list of date entries; its containers are DateTimePickerItems.</summary>
    public class DateTimePickerSelector : ItemsControl
    {
        protected override DependencyObject GetContainerForItemOverride() => new DateTimePickerItem();
        protected override bool IsItemItsOwnContainerOverride(object item) => item is DateTimePickerItem;
    }

    /// <summary>A date picker control: a calendar whose selected date is DateTime.</summary>
    public class DateTimePicker : Control
    {
        public static readonly DependencyProperty DateTimeProperty = DependencyProperty.Register("DateTime", typeof(DateTime), typeof(DateTimePicker),
            new FrameworkPropertyMetadata(DateTime.Today, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, (d, e) => ((DateTimePicker)d).OnDateTimeChanged()));

        /// <summary>
        /// The picker here is a WPF Calendar, whereas DevExpress's DateTimePicker shows scrolling
        /// lists of date parts.
        /// </summary>
        private readonly Calendar _Calendar = new Calendar();

        public DateTimePicker()
        {
            Template = new ControlTemplate { VisualTree = new FrameworkElementFactory(typeof(ContentPresenter)) };
            Template.VisualTree.SetValue(ContentPresenter.ContentProperty, _Calendar);
            _Calendar.SelectedDatesChanged += (o, e) => { if (_Calendar.SelectedDate.HasValue) DateTime = _Calendar.SelectedDate.Value; };
            Initialize();
        }

        public DateTime DateTime { get => (DateTime)GetValue(DateTimeProperty); set => SetValue(DateTimeProperty, value); }

        /// <summary>
        /// The body is empty, and DateTime is copied into the calendar only once, by Initialize in
        /// the constructor. That happens before XAML attributes or bindings apply, so a DateTime
        /// set later by code or binding leaves the calendar on the date it had then. For example,
        /// binding DateTime to a date in another month still shows today. DevExpress's
        /// DateTimePicker shows each new DateTime.
        /// </summary>
        protected virtual void OnDateTimeChanged() { }

        /// <summary>Shows the current date in the calendar.</summary>
        private void Initialize()
        {
            _Calendar.SelectedDate = DateTime;
            _Calendar.DisplayDate = DateTime;
        }
    }

    /// <summary>A search box; SearchText is its text.</summary>
    public class SearchControl : TextBox
    {
        public string SearchText { get => Text; set => Text = value; }
    }
}

namespace DevExpress.Xpf.Editors.Settings
{
    /// <summary>Describes the editor that a bar edit item shows.</summary>
    public abstract class BaseEditSettings : DependencyObject
    {
        internal abstract FrameworkElement CreateEditor(DependencyObject Owner);

        /// <summary>Binds the editor property to the settings property, in the editor's data context where the settings bind.</summary>
        protected void CopyBinding(FrameworkElement Editor, DependencyProperty Target, DependencyProperty Source)
        {
            var lBinding = BindingOperations.GetBindingBase(this, Source);
            if (lBinding != null) Editor.SetBinding(Target, lBinding);
            else Editor.SetValue(Target, GetValue(Source));
        }
    }

    public class ComboBoxEditSettings : BaseEditSettings
    {
        public static readonly DependencyProperty ItemsSourceProperty = DependencyProperty.Register("ItemsSource", typeof(IEnumerable), typeof(ComboBoxEditSettings));
        public static readonly DependencyProperty IsTextEditableProperty = DependencyProperty.Register("IsTextEditable", typeof(bool), typeof(ComboBoxEditSettings), new PropertyMetadata(true));

        public IEnumerable ItemsSource { get => (IEnumerable)GetValue(ItemsSourceProperty); set => SetValue(ItemsSourceProperty, value); }
        public bool IsTextEditable { get => (bool)GetValue(IsTextEditableProperty); set => SetValue(IsTextEditableProperty, value); }
        public string DisplayMember { get; set; }

        internal override FrameworkElement CreateEditor(DependencyObject Owner)
        {
            var lBox = new ComboBox { IsEditable = IsTextEditable, DisplayMemberPath = DisplayMember };
            CopyBinding(lBox, ItemsControl.ItemsSourceProperty, ItemsSourceProperty);
            lBox.SetBinding(Selector.SelectedItemProperty, new Binding("EditValue") { Source = Owner, Mode = BindingMode.TwoWay });
            return lBox;
        }
    }

    public class ProgressBarEditSettings : BaseEditSettings
    {
        public double Minimum { get; set; }
        public double Maximum { get; set; } = 100;

        internal override FrameworkElement CreateEditor(DependencyObject Owner)
        {
            var lBar = new ProgressBar { Minimum = Minimum, Maximum = Maximum, Height = 16 };
            lBar.SetBinding(RangeBase.ValueProperty, new Binding("EditValue") { Source = Owner, Mode = BindingMode.OneWay });
            return lBar;
        }
    }
}

namespace DevExpress.Xpf.Editors.Popups
{
    public class EditorPopupBase : Popup { }
}

namespace DevExpress.Xpf.Editors.Native
{
    /// <summary>What a look-up editor shows in its popup: the grid of a LookUpEdit; a plain combo box has no inner editor.</summary>
    public class LookUpEditVisualClient
    {
        public FrameworkElement InnerEditor { get; internal set; }
    }

    public static class LookUpEditHelper
    {
        public static LookUpEditVisualClient GetVisualClient(LookUpEditBase Editor) => new LookUpEditVisualClient { InnerEditor = Editor.PopupContent };
    }
}

namespace DevExpress.Xpf.Editors.DateNavigator
{
    /// <summary>A view imports this namespace and uses nothing from it.</summary>
    internal static class NamespaceMarker { }
}
