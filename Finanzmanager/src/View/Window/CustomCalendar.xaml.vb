Namespace Finanzmanager.View.Window
#Region "CustomCalendar"
    Partial Public Class CustomCalendar

    End Class
#End Region

End Namespace
