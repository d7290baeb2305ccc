Namespace Finanzmanager.Special
    ''' <summary>
    ''' The window controller of the older generation's view models: the program's WindowController
    ''' (the view of Finanzmanager.ViewModel.X.Y is Finanzmanager.View.X.Y of the view model's
    ''' assembly; CloseView closes it) under the name these callers use.
    ''' </summary>
    Public Class WindowController
        Inherits Global.Finanzmanager.Classes.Helper.View.WindowController
    End Class
End Namespace
