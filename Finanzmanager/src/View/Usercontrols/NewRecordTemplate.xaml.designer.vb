Namespace Finanzmanager.View.Usercontrols
Partial Public Class NewRecordTemplate
    Inherits Global.System.Windows.Controls.UserControl
End Class
End Namespace
