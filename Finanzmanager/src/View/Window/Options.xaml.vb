' Code-behind for the options window, with no added behavior.
Namespace Finanzmanager.View.Window
Public Class Options
End Class
End Namespace
