Namespace Finanzmanager.Special
    ''' <summary>
    ''' The command of the older generation's view models: the program's RelayCommand (Finanzmanager.Utilities) under the
    ''' name these view models use.
    ''' </summary>
    Public Class RelayCommand
        Inherits Global.Finanzmanager.Utilities.CustomTypes.RelayCommand

        Public Sub New(execute As Action(Of Object), Optional canExecute As Predicate(Of Object) = Nothing)
            MyBase.New(execute, canExecute)
        End Sub
    End Class
End Namespace
