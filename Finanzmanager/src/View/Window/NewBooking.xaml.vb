' Window whose code-behind only builds the controls declared in its XAML, in the constructor.
Imports System.Windows.Controls
Imports System.Windows
Imports Finanzmanager.Model
Imports Finanzmanager.Model.Misc
Imports Finanzmanager.ViewModel
Imports Finanzmanager.Model.EventArgs
Imports Finanzmanager.View.Tag
Imports Finanzmanager.View.Templates

Namespace Finanzmanager.View.Window
''' <summary>
''' Interaction logic for newBooking.xaml
''' </summary>
Partial Public Class NewBooking
    Inherits System.Windows.Window

    ''' <summary>
    ''' InitializeComponent must run before any named XAML element is used.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub
End Class
End Namespace
