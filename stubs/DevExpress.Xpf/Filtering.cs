// Stand-in for the DevExpress WPF filter editors (DevExpress.Xpf.Core.FilteringUI, DevExpress.Xpf.Editors.Filtering;
// DevExpress is not served here): the filter is edited as criteria text, beside a list of the fields (as the
// QueryFields event leaves them) and their operators (as QueryOperators gives them). Only the members the
// application uses.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Markup;
using DevExpress.Xpf.Grid;

[assembly: XmlnsDefinition("http://schemas.devexpress.com/winfx/2008/xaml/core/filteringui", "DevExpress.Xpf.Core.FilteringUI")]

namespace DevExpress.Xpf.Core.FilteringUI
{
    public enum FilterEditorOperatorType { Equal, NotEqual, Greater, GreaterOrEqual, Less, LessOrEqual, BeginsWith, Contains, AnyOf }

    public class FilterEditorOperatorItem
    {
        public FilterEditorOperatorItem(FilterEditorOperatorType OperatorType) { this.OperatorType = OperatorType; }
        public FilterEditorOperatorType OperatorType { get; }
        public override string ToString() => OperatorType.ToString();
    }

    public class FilterField
    {
        public string FieldName { get; set; }
        public object Caption { get; set; }
    }

    public delegate void QueryFieldsEventHandler(object sender, QueryFieldsEventArgs e);
    public delegate void FilterEditorQueryOperatorsEventHandler(object sender, FilterEditorQueryOperatorsEventArgs e);

    public class QueryFieldsEventArgs : EventArgs
    {
        public List<FilterField> Fields { get; } = new List<FilterField>();
    }

    public class FilterEditorQueryOperatorsEventArgs : EventArgs
    {
        public FilterEditorQueryOperatorsEventArgs(string FieldName) { this.FieldName = FieldName; }
        public string FieldName { get; }
        /// <summary>
        /// Every field is offered every value of the enum, whatever its type, unlike DevExpress,
        /// which offers the operators that fit the field's data type.
        /// </summary>
        public List<FilterEditorOperatorItem> Operators { get; } = new List<FilterEditorOperatorItem>(
            Enum.GetValues(typeof(FilterEditorOperatorType)).Cast<FilterEditorOperatorType>().Select(o => new FilterEditorOperatorItem(o)));
    }

    /// <summary>Edits the filter of the grid its Context comes from.</summary>
    public class FilterEditorControl : Control
    {
        public static readonly DependencyProperty ContextProperty = DependencyProperty.Register("Context", typeof(object), typeof(FilterEditorControl),
            new PropertyMetadata(null, (d, e) => ((FilterEditorControl)d).Build()));

        private readonly ContentPresenter _Presenter = new ContentPresenter();

        public FilterEditorControl()
        {
            var lFactory = new FrameworkElementFactory(typeof(ContentPresenter));
            lFactory.SetValue(ContentPresenter.ContentProperty, _Presenter);
            Template = new ControlTemplate { VisualTree = lFactory };
        }

        public object Context { get => GetValue(ContextProperty); set => SetValue(ContextProperty, value); }

        public event QueryFieldsEventHandler QueryFields;
        public event FilterEditorQueryOperatorsEventHandler QueryOperators;

        private void Build()
        {
            var lContext = Context as FilterEditorContext;
            if (lContext == null) { _Presenter.Content = null; return; }
            var lFields = new QueryFieldsEventArgs();
            lFields.Fields.AddRange(lContext.Columns.Select(c => new FilterField { FieldName = c.FieldName, Caption = c.Header ?? c.FieldName ?? string.Empty }));
            QueryFields?.Invoke(this, lFields);
            var lLines = lFields.Fields.Select(f =>
            {
                var lOperators = new FilterEditorQueryOperatorsEventArgs(f.FieldName);
                QueryOperators?.Invoke(this, lOperators);
                return $"[{f.FieldName}] {f.Caption}: {string.Join(", ", lOperators.Operators)}";
            });
            _Presenter.Content = Editors.Filtering.FilterControl.CreateEditor(lContext, lLines);
        }
    }
}

namespace DevExpress.Xpf.Editors.Filtering
{
    /// <summary>Edits the filter of the grid its Context comes from.</summary>
    public class FilterControl : Control
    {
        private readonly ContentPresenter _Presenter = new ContentPresenter();

        public FilterControl()
        {
            var lFactory = new FrameworkElementFactory(typeof(ContentPresenter));
            lFactory.SetValue(ContentPresenter.ContentProperty, _Presenter);
            Template = new ControlTemplate { VisualTree = lFactory };
            Loaded += (o, e) => { if (Context != null) _Presenter.Content = CreateEditor(Context, Context.Columns.Select(c => $"[{c.FieldName}] {c.Header}")); };
        }

        public FilterEditorContext Context { get; set; }

        /// <summary>A text box for the criteria above the list of the fields.</summary>
        internal static FrameworkElement CreateEditor(FilterEditorContext Context, IEnumerable<string> FieldLines)
        {
            // The criteria are typed as text and written to the context as they are typed; the
            // grid's filter changes only when Apply runs. The DevExpress FilterControl instead
            // builds the criteria as a tree of conditions.
            var lText = new TextBox { AcceptsReturn = false, Margin = new Thickness(0, 0, 0, 6) };
            lText.SetBinding(TextBox.TextProperty, new Binding("FilterText") { Source = Context, UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged });
            var lPanel = new DockPanel();
            DockPanel.SetDock(lText, Dock.Top);
            lPanel.Children.Add(lText);
            lPanel.Children.Add(new ListBox { ItemsSource = FieldLines.ToList() });
            return lPanel;
        }
    }
}
