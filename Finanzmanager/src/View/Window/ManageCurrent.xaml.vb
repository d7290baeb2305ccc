Namespace Finanzmanager.View.Window

#Region "ManageCurrent"
    ''' <summary>
    ''' Interaction logic for ManageCurrent.xaml
    ''' </summary>
    Partial Public Class ManageCurrent


    End Class
#End Region

End Namespace
