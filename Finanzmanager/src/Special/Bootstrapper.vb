' Starts the application through Caliburn.Micro, with ViewModel.Window.MainWindow as the root view
' model shown at startup.
Imports System.Windows
Imports Caliburn.Micro

Namespace Finanzmanager.Special
    Public Class Bootstrapper
        Inherits Caliburn.Micro.Bootstrapper(Of ViewModel.Window.MainWindow)
        Public Sub New()
            MyBase.New()
        End Sub
    End Class
End Namespace
