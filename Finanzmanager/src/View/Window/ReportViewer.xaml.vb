Namespace Finanzmanager.View.Window
''' <summary>
''' Interaction logic for ReportViewer.xaml
''' </summary>
Partial Public Class ReportViewer
    Inherits System.Windows.Window

    ''' <summary>
    ''' FlowDocPreview is Nothing until InitializeComponent has run.
    ''' </summary>
    Public Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

End Class
End Namespace
