Imports Finanzmanager.Classes.ExtendedControls

Namespace Finanzmanager.View.Window

#Region "ExportToExcel"

    ''' <summary>
    ''' Interaction logic for ExportToExcel.xaml
    ''' </summary>
    Partial Public Class ExportToExcel

    End Class
#End Region

End Namespace
