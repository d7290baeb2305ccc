/*
 * Base class for view models: it raises property change notifications on the UI thread, resolves
 * shared services from a Unity container on each access, and owns the command dictionaries and the
 * close workflow. A view closes either through the CloseView setter, which records a dialog
 * result, or through WindowClosingBehavior when the window closes by itself; both raise
 * RequestClose and dispose. It also writes and reads settings XML values, creating missing nodes
 * on write, and computes a default booking date from the selected year and month.
 */
namespace Finanzmanager.ViewModel
{
    using Classes;
    using Classes.Functions;
    using Classes.Helper.View;
    using Controller;
    using Contracts.Repository;
    using CustomTypes;
    using DataAccess;
    using DevExpress.Xpf.Core;
    using Microsoft.Practices.Unity;
    using Repositories;
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.IO;
    using System.Windows;
    using Utilities.CustomTypes;

    public class ViewModelBase : INotifyPropertyChanged, IDisposable
    {
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// The name defaults to the calling member through CallerMemberName, so property setters
        /// can call this without arguments.
        /// </summary>
        protected void OnPropertyChanged([System.Runtime.CompilerServices.CallerMemberName] string PropertyName = null)
        {
            if (!Application.Current.Dispatcher.CheckAccess())
            {
                // From a background thread the call is queued to the dispatcher and re-entered
                // there, so the event fires later and the caller does not wait for it.
                Application.Current.Dispatcher.BeginInvoke(new Action(() => OnPropertyChanged(PropertyName)));
            }
            else
            {
                try { PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(PropertyName)); }
                catch (StackOverflowException sOex) { Console.WriteLine("StackOverFlow:", sOex); }
                catch (Exception) { throw; }
            }
        }

        /// <summary>
        /// Null is accepted; the resolving properties below then fail when read, and only the
        /// constructor's subscription and Dispose check for null.
        /// </summary>
        public IUnityContainer IUContainer { get; private set; } = null;
        /// <summary>
        /// Each of these properties resolves from the container on every access instead of caching
        /// the instance.
        /// </summary>
        public ILngRepository lng { get { return IUContainer.Resolve<ILngRepository>(); } }
        public Dictionary<string, Dictionary<string, string>> lngDict { get { return lng.Dictionary; } }
        public DatabaseInfo DatabaseInfo { get { return IUContainer.Resolve<DatabaseInfo>(); } }
        public ProgramInfo ProgramInfo { get { return IUContainer.Resolve<ProgramInfo>(); } }
        public Repositories.ProgramSetting ProgramSetting { get { return IUContainer.Resolve<Repositories.ProgramSetting>(); } }
        protected T Resolve<T>(params ResolverOverride[] overrides) { return IUContainer.Resolve<T>(overrides); }

        /// <summary>
        /// ViewModel constructor
        /// </summary>
        /// <param name="name">Name of viewmodel. It will represent the Title of the View in TabControl Header</param>
        public ViewModelBase(string name, IUnityContainer unityContainer)
        {
            Title = name;
            IUContainer = unityContainer;
            Commands = new Dictionary<string, Command>();
            AttachedCommands = new Dictionary<string, AttachedCommandBehavior.SimpleCommand>();
            // Subscribed only when a container is given; Dispose unsubscribes under the same
            // check.
            if (IUContainer != null) lng.LanguageChanged += LanguageChanged;
        }
        private void LanguageChanged(object o, System.EventArgs e)
        {
            // Notifying lngDict makes bindings re-read translated text after a language switch.
            OnPropertyChanged("lngDict");
        }

        // *********************  FUNCTIONS  ****************************************

        public void WriteValueToXml(string Path, string Element, string Value, string FilePath = null)
        {
            try
            {
                // Without an explicit file, the settings XML file of the program settings
                // controller is used.
                if (string.IsNullOrEmpty(FilePath)) FilePath = IUContainer.Resolve<Controller.ProgramSetting>().XmlSettingsFile;
                // remove last char if it's char value '/'
                if (Path.EndsWith("/")) Path = Path.Substring(0, Path.Length - 1);

                // Walks the path one segment at a time and creates each missing node under its
                // parent. For "Settings/Window/" the trailing slash is cut, "Settings" is created
                // at the root if absent, then "Window" under "Settings", and the value is written
                // to Element under "Settings/Window".
                string lNodePath = string.Empty;
                foreach (string s in Path.Split('/'))
                {
                    // An empty segment after the first one, as in "a//b", ends the call without
                    // writing anything.
                    if (string.IsNullOrEmpty(s) && !string.IsNullOrEmpty(lNodePath)) return;
                    // A failed node creation also ends the call without writing the value.
                    if (!IUContainer.Resolve<Contracts.Xml.IXml>().NodeExists(FilePath, (string.IsNullOrEmpty(lNodePath) ? s : lNodePath + "/" + s)))
                        if (!IUContainer.Resolve<Contracts.Xml.IXml>().CreateNode(FilePath, lNodePath, s)) return;
                    lNodePath = (string.IsNullOrEmpty(lNodePath) ? s : lNodePath + "/" + s);
                }
                IUContainer.Resolve<Contracts.Xml.IXml>().WriteValue(FilePath, lNodePath, Element, Value);
            }
            catch (Exception exp)
            {
                App.GlobalExceptionHandler(Common.CreateNewException("Class [ViewModelBase] Function[WriteValueToXml]", exp), true);
            }
        }
        public string ReadValueFromXml(string Path, string Element, string FilePath = null)
        {
            try
            {
                // Uses the same default settings file as WriteValueToXml.
                if (string.IsNullOrEmpty(FilePath)) FilePath = IUContainer.Resolve<Controller.ProgramSetting>().XmlSettingsFile;
                return IUContainer.Resolve<Contracts.Xml.IXml>().ReadValue(FilePath, Path, Element);
            }
            catch (Exception exp)
            {
                App.GlobalExceptionHandler(Common.CreateNewException("Class [ViewModelBase] Function[ReadValueFromXml]", exp), true);
                // Null signals a failed read after the error has been reported.
                return null;
            }
        }

        /// <summary>
        /// Default date for a new booking: today in the current month,
        /// the last day of a past month, the first day of a future month.
        /// </summary>
        protected DateTime GetDate4NewBooking()
        {
            int lSelectedYear = Convert.ToInt32(ProgramInfo.SelectedYear);
            DateTime lFirstDay = new DateTime(lSelectedYear, (int)ProgramInfo.SelectedMonth, 1);
            // When the selected month is the current one, the current date and time are returned.
            if (lFirstDay.Year == DateTime.Now.Year && lFirstDay.Month == DateTime.Now.Month)
                return DateTime.Now;
            // For a past month, one month forward minus one day gives its last day, for example
            // the 29th for February of a leap year; a future month falls through to its 1st.
            if (lSelectedYear < DateTime.Now.Year || (lSelectedYear == DateTime.Now.Year && ProgramInfo.SelectedMonth < DateTime.Now.Month))
                return lFirstDay.AddMonths(1).AddDays(-1);
            return lFirstDay;
        }

        // *********************  MESSENGER  ****************************************

        public Dictionary<string, Command> Commands { get; }
        public Dictionary<string, AttachedCommandBehavior.SimpleCommand> AttachedCommands { get; }

        public string Title { get { return _Title; } set { _Title = value; OnPropertyChanged("Title"); } }
        private string _Title = string.Empty;

        /// <summary>
        /// Builds a new dictionary, loading the XAML, on every access.
        /// </summary>
        protected ResourceDictionary VisifireResources { get { return new ResourceDictionary { Source = new Uri("/Finanzmanager;component/Resources/Dictionaries/Office2013LightGray/Visifire.xaml", UriKind.RelativeOrAbsolute) }; } }

        public bool? ViewDialogResult { get; private set; }
        /// <summary>
        /// Write-only: setting it records the result, notifies the view, asks it to close and
        /// disposes; the recorded result later tells WindowIsClosing that the close was already
        /// handled.
        /// </summary>
        public bool? CloseView
        {
            set
            {
                ViewDialogResult = value;
                OnPropertyChanged("ViewDialogResult");
                RequestClose?.Invoke(this, new CustomTypes.EventArgs());
                Dispose();
            }
        }
        /// <summary>
        /// A new command is created on every read.
        /// </summary>
        public RelayCommand WindowClosingBehavior { get { return new RelayCommand(WindowIsClosing); } }
        private void WindowIsClosing(object sender)
        {
            // Skips a close already handled by CloseView, so RequestClose is raised and Dispose
            // runs only once.
            if (ViewDialogResult.HasValue) return;
            RequestClose?.Invoke(this, new CustomTypes.EventArgs());
            Dispose();
        }
        public event EventHandler RequestClose;


        // *********************  IDisposable  ***************************************

        private bool disposedValue = false; // receives redundant calls

        protected virtual void Dispose(bool disposing)
        {
            // This guard turns repeated calls into no-ops.
            if (!disposedValue)
            {
                // Only explicit disposal removes the language handler and disposes the commands;
                // each command's Action is cast to IDisposable and disposed before both
                // dictionaries are cleared.
                if (disposing)
                {
                    // Free any other managed objects here.
                    if (IUContainer != null) lng.LanguageChanged -= LanguageChanged;
                    // Clear Commands Dictionary
                    ObservableCollectionForEach.ForEach<KeyValuePair<string, Command>>(Commands, lCommand => ((IDisposable)(object)lCommand.Value.Action).Dispose());
                    Commands.Clear();
                    AttachedCommands.Clear();
                }
            }
            // The flag is set on either path, so a call with disposing false also marks the
            // instance as disposed.
            disposedValue = true;
        }

#pragma warning disable CA1063 // Implementieren Sie IDisposable korrekt
        public void Dispose()
#pragma warning restore CA1063 // Implementieren Sie IDisposable korrekt
        {
#pragma warning disable CA1816 // "CodeQuality", "CA1816:Dispose-Methoden müssen SuppressFinalize aufrufen", Justification="<Ausstehend>"
            Dispose(true);
#pragma warning restore CA1816 // "CodeQuality", "CA1816:Dispose-Methoden müssen SuppressFinalize aufrufen", Justification="<Ausstehend>"
            // Dispose(true) has already released the managed resources, so finalization is
            // suppressed.
            GC.SuppressFinalize(this);
        }
    }
}
