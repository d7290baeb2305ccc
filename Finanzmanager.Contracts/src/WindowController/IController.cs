namespace Finanzmanager.Contracts.WindowController
{
    /// <summary>
    /// Schnittstelle für den ViewController
    /// </summary>
    public interface IController
    {
        /// <summary>
        /// Zeigt ein Dialogfenster zum Viewmodel
        /// </summary>
        /// <param name="ViewModel">Viewmodelinstanz</param>
        /// <param name="Context">Kontextinstanz (default = null)</param>
        /// <returns>DialogResult true/false</returns>
        bool? ShowDialog(object ViewModel, object Context = null);
        /// <summary>
        /// Zeigt ein Popup zum Viewmodel
        /// </summary>
        /// <param name="ViewModel">Viewmodelinstanz</param>
        /// <param name="Context">Kontextinstanz (default = null)</param>
        void ShowPopup(object ViewModel, object Context = null);
        /// <summary>
        /// Zeigt ein Window zum Viewmodel
        /// </summary>
        /// <param name="ViewModel">Viewmodelinstanz</param>
        /// <param name="Context">Kontextinstanz (default = null)</param>
        void ShowWindow(object ViewModel, object Context = null);
    }
}
