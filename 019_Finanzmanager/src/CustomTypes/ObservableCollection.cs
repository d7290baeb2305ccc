namespace Finanzmanager.CustomTypes
{
    /// <summary>
    /// The WPF observable collection under the name the view models use; it is one, so it can be
    /// handed wherever a System.Collections.ObjectModel.ObservableCollection is expected.
    /// </summary>
    public class ObservableCollection<T> : System.Collections.ObjectModel.ObservableCollection<T>
    {
    }
}
