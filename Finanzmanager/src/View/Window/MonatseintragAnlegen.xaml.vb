' Code-behind for the monthly entry window, with no added behavior.
Namespace Finanzmanager.View.Window
Public Class MonatseintragAnlegen

End Class
End Namespace
