// Stand-in for the DevExpress.Mvvm services (DevExpress is not served here): the service container a view model
// reaches through ISupportServices, and the folder browser dialog service it asks for, on the WinForms folder
// dialog. Only the members the application uses.
using System;
using System.Collections.Generic;

namespace DevExpress.Mvvm
{
    public interface IFolderBrowserDialogService
    {
        string StartPath { get; set; }
        string ResultPath { get; }
        bool ShowDialog();
    }

    public interface IServiceContainer
    {
        void RegisterService(string Key, object Service);
        T GetService<T>(string Key) where T : class;
    }

    public interface ISupportServices
    {
        IServiceContainer ServiceContainer { get; }
    }

    /// <summary>
    /// The services of one view model, by key. A service that no view registered is the standard one for its
    /// interface, made on first use.
    /// </summary>
    public class ServiceContainer : IServiceContainer
    {
        private static readonly Dictionary<Type, Func<object>> StandardServices = new Dictionary<Type, Func<object>>
        {
            { typeof(IFolderBrowserDialogService), () => new UI.FolderBrowserDialogService() }
        };

        private readonly Dictionary<string, object> _Services = new Dictionary<string, object>();

        public ServiceContainer(object Owner) { this.Owner = Owner; }

        public object Owner { get; }

        public void RegisterService(string Key, object Service) => _Services[Key ?? string.Empty] = Service;

        public T GetService<T>(string Key) where T : class
        {
            if (_Services.TryGetValue(Key ?? string.Empty, out var lService) && lService is T lTyped) return lTyped;
            if (!StandardServices.TryGetValue(typeof(T), out var lCreate)) return null;
            var lNew = (T)lCreate();
            _Services[Key ?? string.Empty] = lNew;
            return lNew;
        }
    }
}

namespace DevExpress.Mvvm.POCO
{
    public static class ServiceExtensions
    {
        public static T GetService<T>(this ISupportServices ViewModel, string Key) where T : class => ViewModel.ServiceContainer.GetService<T>(Key);
    }
}

namespace DevExpress.Mvvm.UI
{
    /// <summary>Lets the user pick a folder, starting at StartPath.</summary>
    public class FolderBrowserDialogService : IFolderBrowserDialogService
    {
        public string StartPath { get; set; }
        public string ResultPath { get; private set; }

        public bool ShowDialog()
        {
            using (var lDialog = new System.Windows.Forms.FolderBrowserDialog { SelectedPath = StartPath ?? string.Empty })
            {
                if (lDialog.ShowDialog() != System.Windows.Forms.DialogResult.OK) return false;
                ResultPath = lDialog.SelectedPath;
                return true;
            }
        }
    }
}

namespace DevExpress.Mvvm.DataAnnotations
{
    /// <summary>A view model imports this namespace and uses nothing from it.</summary>
    internal static class NamespaceMarker { }
}
