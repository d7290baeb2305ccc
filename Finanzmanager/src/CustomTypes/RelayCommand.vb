Imports System.Windows.Input
Imports System.Windows.Threading

Namespace Finanzmanager.CustomTypes
Public Class RelayCommand
    Implements ICommand
    Implements IDisposable

    Private ReadOnly _execute As Action(Of Object)
    Private ReadOnly _canExecute As Predicate(Of Object)
    ''' <summary>
    ''' Created for every command, but started only when the constructor enables it. A
    ''' DispatcherTimer ticks on the dispatcher of the thread that creates it, so construct commands
    ''' on the UI thread.
    ''' </summary>
    Private InvalidateRequerySuggestedTimer As New DispatcherTimer

    ''' <summary>
    ''' Generischer Konstruktor zum Erstellen eines eigenen Commands
    ''' </summary>
    ''' <param name="execute">Methode, die bei execute ausgführt wird</param>
    ''' <param name="canExecute">Flag, ob das Command ausgeführt werden darf</param>
    ''' <param name="EnableInvalidateRequerySuggested">Flag, ob die CanExecute-Methode durch einen Timer aktualisiert werden soll. ACHTUNG: KANN ERHEBLICHE AUSWIRKUNGEN AUF DIE PERFORMANCE HABEN; BESSER: AUTOMATISCHES AUSLÖSEN (SIEHE DOKUMENTATION)</param>
    Public Sub New(execute As Action(Of Object), Optional canExecute As Predicate(Of Object) = Nothing, Optional EnableInvalidateRequerySuggested As Boolean = False)
        If execute Is Nothing Then
            Throw New ArgumentNullException("execute")
        End If

        _execute = execute
        _canExecute = canExecute

        If EnableInvalidateRequerySuggested Then
            With InvalidateRequerySuggestedTimer
                ' Every 350 ms, all WPF commands, not only this one, re-query CanExecute.
                .Interval = New TimeSpan(0, 0, 0, 0, 350)
                .Start()
                AddHandler .Tick, AddressOf Dispatcher_Tick
            End With
        End If
    End Sub

    Private Sub Dispatcher_Tick(sender As Object, e As System.EventArgs)
        CommandManager.InvalidateRequerySuggested()
    End Sub


    ''' <summary>
    ''' Entscheidet, ob ein Command ausgeführt werden darf
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> _
    Public Overloads Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
        ' Without a predicate the command is always executable.
        Return IsNothing(_canExecute) OrElse _canExecute(parameter)
    End Function

    ''' <summary>
    ''' Forwarded to CommandManager.RequerySuggested, which holds handlers only weakly, so
    ''' subscribers must keep their own reference. Raising this event does nothing; refresh through
    ''' CommandManager.InvalidateRequerySuggested.
    ''' </summary>
    Public Custom Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
        AddHandler(value As EventHandler)
            AddHandler CommandManager.RequerySuggested, value
        End AddHandler
        RemoveHandler(value As EventHandler)
            RemoveHandler CommandManager.RequerySuggested, value
        End RemoveHandler
        RaiseEvent(sender As System.Object, e As System.EventArgs)

        End RaiseEvent
    End Event

    ''' <summary>
    ''' Führt die Methode, die als Command eingestellt wurde
    ''' </summary>
    Public Overloads Sub Execute(parameter As Object) Implements ICommand.Execute
        _execute(parameter)
    End Sub

    Private disposedValue As Boolean

    Protected Overridable Overloads Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If Not IsNothing(InvalidateRequerySuggestedTimer) Then
                    With InvalidateRequerySuggestedTimer
                        .Interval = New TimeSpan(0, 0, 0, 0, 350)
                        .Stop()
                        RemoveHandler .Tick, AddressOf Dispatcher_Tick
                    End With
                    InvalidateRequerySuggestedTimer = Nothing
                End If
            End If
        End If
        ' Set even when disposing is False, so a later Dispose(True) no longer stops the timer.
        Me.disposedValue = True
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
End Namespace
