' Code-behind for the database management window, with no added behavior.
Namespace Finanzmanager.View.Window
Public Class ManageDatabase
End Class
End Namespace
