/*
 * Declares three ways to show a view model: as a dialog with a nullable bool result, as a popup,
 * or as a window. Each takes an optional Context that defaults to null.
 */
namespace Contracts.WindowController {
    public interface IController {
        bool? ShowDialog( object ViewModel, object Context = null );

        void ShowPopup( object ViewModel, object Context = null );

        void ShowWindow( object ViewModel, object Context = null );
    }
}
