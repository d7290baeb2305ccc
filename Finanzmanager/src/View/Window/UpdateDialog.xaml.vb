Namespace Finanzmanager.View.Window
    Partial Public Class UpdateDialog

    End Class
End Namespace
