// Stand-in for AttachedCommandBehavior (the CommandBehavior and CommandBehaviorCollection attached properties),
// which is not served here.
using System;
using System.Collections.Specialized;
using System.Reflection;
using System.Windows;
using System.Windows.Data;
using System.Windows.Input;

namespace AttachedCommandBehavior
{
    /// <summary>
    /// Runs Command with CommandParameter when the element raises the event named by Event. An event whose
    /// arguments are already marked handled runs nothing. The parameter's binding is read again when the event
    /// fires, so it gives the value of that moment.
    /// </summary>
    public static class CommandBehavior
    {
        public static readonly DependencyProperty EventProperty = DependencyProperty.RegisterAttached("Event", typeof(string), typeof(CommandBehavior),
            new PropertyMetadata(null, (d, e) => OnEventChanged(d, d, e)));
        public static readonly DependencyProperty CommandProperty = DependencyProperty.RegisterAttached("Command", typeof(ICommand), typeof(CommandBehavior));
        public static readonly DependencyProperty CommandParameterProperty = DependencyProperty.RegisterAttached("CommandParameter", typeof(object), typeof(CommandBehavior));
        private static readonly DependencyProperty HookProperty = DependencyProperty.RegisterAttached("Hook", typeof(Hook), typeof(CommandBehavior));

        public static string GetEvent(DependencyObject Element) => (string)Element.GetValue(EventProperty);
        public static void SetEvent(DependencyObject Element, string Value) => Element.SetValue(EventProperty, Value);
        public static ICommand GetCommand(DependencyObject Element) => (ICommand)Element.GetValue(CommandProperty);
        public static void SetCommand(DependencyObject Element, ICommand Value) => Element.SetValue(CommandProperty, Value);
        public static object GetCommandParameter(DependencyObject Element) => Element.GetValue(CommandParameterProperty);
        public static void SetCommandParameter(DependencyObject Element, object Value) => Element.SetValue(CommandParameterProperty, Value);

        /// <summary>Hooks the element's event anew; Binding holds Command and CommandParameter (the element itself, or a BehaviorBinding).</summary>
        internal static void OnEventChanged(DependencyObject Binding, DependencyObject Element, DependencyPropertyChangedEventArgs e)
        {
            (Binding.GetValue(HookProperty) as Hook)?.Detach();
            Binding.SetValue(HookProperty, Element == null || string.IsNullOrEmpty((string)e.NewValue) ? null : new Hook(Binding, Element, (string)e.NewValue));
        }

        /// <summary>The handler added to the named event of one element.</summary>
        private class Hook
        {
            private readonly DependencyObject _Binding;
            private readonly DependencyObject _Element;
            private readonly EventInfo _Event;
            private readonly Delegate _Handler;

            public Hook(DependencyObject Binding, DependencyObject Element, string EventName)
            {
                _Binding = Binding;
                _Element = Element;
                _Event = Element.GetType().GetEvent(EventName) ?? throw new ArgumentException(string.Format("[{0}] has no event [{1}].", Element.GetType().FullName, EventName));
                _Handler = Delegate.CreateDelegate(_Event.EventHandlerType, this, typeof(Hook).GetMethod(nameof(OnEvent), BindingFlags.NonPublic | BindingFlags.Instance));
                _Event.AddEventHandler(Element, _Handler);
            }

            public void Detach() => _Event.RemoveEventHandler(_Element, _Handler);

            private void OnEvent(object sender, EventArgs e)
            {
                if (e is RoutedEventArgs lRouted && lRouted.Handled) return;
                var lCommand = (ICommand)_Binding.GetValue(CommandProperty);
                if (lCommand == null) return;
                BindingOperations.GetBindingExpressionBase(_Binding, CommandParameterProperty)?.UpdateTarget();
                var lParameter = _Binding.GetValue(CommandParameterProperty);
                if (lCommand.CanExecute(lParameter)) lCommand.Execute(lParameter);
            }
        }
    }

    /// <summary>Several event-to-command bindings on one element.</summary>
    public static class CommandBehaviorCollection
    {
        public static readonly DependencyProperty BehaviorsProperty = DependencyProperty.RegisterAttached("Behaviors", typeof(BehaviorBindingCollection), typeof(CommandBehaviorCollection));

        public static BehaviorBindingCollection GetBehaviors(DependencyObject Element)
        {
            var lBehaviors = (BehaviorBindingCollection)Element.GetValue(BehaviorsProperty);
            if (lBehaviors == null) Element.SetValue(BehaviorsProperty, lBehaviors = new BehaviorBindingCollection(Element));
            return lBehaviors;
        }
    }

    /// <summary>The bindings of one element; each binding added hooks its event on that element.</summary>
    public class BehaviorBindingCollection : FreezableCollection<BehaviorBinding>
    {
        public BehaviorBindingCollection() { }

        internal BehaviorBindingCollection(DependencyObject Owner)
        {
            ((INotifyCollectionChanged)this).CollectionChanged += (o, e) =>
            {
                if (e.NewItems != null) foreach (BehaviorBinding lBinding in e.NewItems) lBinding.Owner = Owner;
            };
        }

        protected override Freezable CreateInstanceCore() => new BehaviorBindingCollection();
    }

    /// <summary>One event-to-command binding, as CommandBehavior makes it.</summary>
    public class BehaviorBinding : Freezable
    {
        public static readonly DependencyProperty EventProperty = DependencyProperty.Register("Event", typeof(string), typeof(BehaviorBinding),
            new PropertyMetadata(null, (d, e) => CommandBehavior.OnEventChanged(d, ((BehaviorBinding)d).Owner, e)));
        public static readonly DependencyProperty CommandProperty = CommandBehavior.CommandProperty.AddOwner(typeof(BehaviorBinding));
        public static readonly DependencyProperty CommandParameterProperty = CommandBehavior.CommandParameterProperty.AddOwner(typeof(BehaviorBinding));

        private DependencyObject _Owner;

        public string Event { get => (string)GetValue(EventProperty); set => SetValue(EventProperty, value); }
        public ICommand Command { get => (ICommand)GetValue(CommandProperty); set => SetValue(CommandProperty, value); }
        public object CommandParameter { get => GetValue(CommandParameterProperty); set => SetValue(CommandParameterProperty, value); }

        internal DependencyObject Owner
        {
            get => _Owner;
            set
            {
                _Owner = value;
                CommandBehavior.OnEventChanged(this, value, new DependencyPropertyChangedEventArgs(EventProperty, null, Event));
            }
        }

        protected override Freezable CreateInstanceCore() => new BehaviorBinding();
    }
}
