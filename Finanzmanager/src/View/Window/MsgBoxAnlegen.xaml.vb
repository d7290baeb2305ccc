' Code-behind for the message box window, with no added behavior.
Namespace Finanzmanager.View.Window
Public Class MsgBoxAnlegen

End Class
End Namespace
