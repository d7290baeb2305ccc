Imports System.Windows

Namespace Finanzmanager.View.Window
''' <summary>
''' Interaction logic for MsgBoxSelectDatabase.xaml
''' </summary>
Partial Public Class MsgBoxSelectDatabase
    Inherits System.Windows.Window

    ''' <summary>
    ''' lbl_Info is Nothing until InitializeComponent has run.
    ''' </summary>
    Public Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
    End Sub
End Class
End Namespace
