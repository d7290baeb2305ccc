/*
 * Adapts a pair of delegates to WPF's ICommand. Execute forwards to the action, CanExecute
 * forwards to the optional predicate, and CanExecuteChanged is wired straight to
 * CommandManager.RequerySuggested. When the constructor flag is set, a DispatcherTimer fires every
 * 350 ms and calls CommandManager.InvalidateRequerySuggested, which makes bound controls query
 * CanExecute again even without user input. Dispose stops that timer and detaches its handler.
 */
using System;
using System.CodeDom;
using System.Diagnostics;
using System.Windows.Input;
using System.Windows.Threading;

namespace Finanzmanager.Utilities.CustomTypes
{
    // This class can be used for binding Commands to Buttons in the GUI.
    public class RelayCommand : ICommand, IDisposable
    {
        #region Fields
        readonly Action<object> _execute;
        readonly Predicate<object> _canExecute;
        #endregion // Fields

        #region Constructor
        /// <summary>
        /// Created for every instance on the constructing thread's dispatcher, but only started
        /// when the constructor flag is true.
        /// </summary>
        DispatcherTimer InvalidateRequerySuggestedTimer = new DispatcherTimer();
        /// <param name="EnableInvalidateRequerySuggested">Enables triggering of Interface updates to reevaluate the CanExecuteStatus of the command</param>
        public RelayCommand(Action<object> execute, Predicate<object> canExecute = null, bool EnableInvalidateRequerySuggested = false)
        {
            // A command without an action is rejected at once, so Execute never has to check for
            // null.
            if (execute == null)
                throw new ArgumentNullException("execute");

            _execute = execute;
            _canExecute = canExecute;

            if (EnableInvalidateRequerySuggested)
            {
                InvalidateRequerySuggestedTimer.Interval = new TimeSpan(0, 0, 0, 0, 350);
                InvalidateRequerySuggestedTimer.Start();
                InvalidateRequerySuggestedTimer.Tick += Dispatcher_Tick;
            }
        }

        private void Dispatcher_Tick(object sender, EventArgs e)
        {
            CommandManager.InvalidateRequerySuggested();
        }
        #endregion // Constructors

        #region ICommand Members

        [DebuggerStepThrough]
        public bool CanExecute(object parameter)
        {
            // A missing predicate means the command is always enabled.
            return _canExecute == null ? true : _canExecute(parameter);
        }

        public event EventHandler CanExecuteChanged
        {
            // Handlers are not stored on this object but on the global RequerySuggested event, so
            // they fire whenever WPF, or the timer above, asks all commands to re-query.
            add { CommandManager.RequerySuggested += value; }
            remove { CommandManager.RequerySuggested -= value; }
        }
        public void CanExecuteChanged_RaiseEvent(object sender, EventArgs e)
        {
        }

        public void Execute(object parameter)
        {
            _execute(parameter);
        }
        #endregion // ICommand Members

        #region IDisposable Support
        private bool disposedValue = false; // Dient zur Erkennung redundanter Aufrufe.

        protected virtual void Dispose(bool disposing)
        {
            // The flag turns repeated Dispose calls into no-ops, and the timer is only torn down
            // on the first call with disposing set.
            if (!disposedValue)
            {
                if (disposing)
                {
                    if (InvalidateRequerySuggestedTimer != null)
                    {
                        InvalidateRequerySuggestedTimer.Interval = new TimeSpan(0, 0, 0, 0, 350);
                        InvalidateRequerySuggestedTimer.Stop();
                        InvalidateRequerySuggestedTimer.Tick -= Dispatcher_Tick;
                        InvalidateRequerySuggestedTimer = null;
                    }
                }

                disposedValue = true;
            }
        }

        // Dieser Code wird hinzugefügt, um das Dispose-Muster richtig zu implementieren.
        public void Dispose()
        {
            // Ändern Sie diesen Code nicht. Fügen Sie oben in Dispose (bool disposing) Bereinigungscode ein.
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion
    }
}
