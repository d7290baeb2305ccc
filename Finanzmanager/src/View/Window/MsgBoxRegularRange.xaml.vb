Namespace Finanzmanager.View.Window
#Region "MsgBoxRegularRange"

    Partial Public Class MsgBoxRegularRange

    End Class

#End Region

End Namespace
