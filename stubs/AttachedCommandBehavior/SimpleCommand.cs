// Stand-in for AttachedCommandBehavior (SimpleCommand), which is not served here.
using System;
using System.Windows.Input;

namespace AttachedCommandBehavior
{
    /// <summary>A command that runs ExecuteDelegate when CanExecuteDelegate (if set) allows it.</summary>
    public class SimpleCommand : ICommand
    {
        public Predicate<object> CanExecuteDelegate { get; set; }

        public Action<object> ExecuteDelegate { get; set; }

        public bool CanExecute(object parameter)
        {
            return CanExecuteDelegate == null || CanExecuteDelegate(parameter);
        }

        public event EventHandler CanExecuteChanged
        {
            add { CommandManager.RequerySuggested += value; }
            remove { CommandManager.RequerySuggested -= value; }
        }

        public void Execute(object parameter)
        {
            ExecuteDelegate?.Invoke(parameter);
        }
    }
}
