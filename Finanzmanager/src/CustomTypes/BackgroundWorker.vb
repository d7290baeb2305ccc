' Extends the framework BackgroundWorker so that completion can be held back by wait points.
' Callers open a wait point by setting WorkerWaitForMe to True and release one by setting it to
' False. OnRunWorkerCompleted finishes at once when no point is open; otherwise it starts a
' DispatcherTimer of WaitTimeOut seconds. Completion then runs BackgroundWorker_Completed on the
' completing thread's dispatcher, either when the last point is released or when the timer fires.
' All wait-point state is guarded by locking the _WaitPoints list.
Imports System.Threading
Imports System.Windows.Threading
Imports System.Collections.Concurrent
Namespace Finanzmanager.CustomTypes
Public Class BackgroundWorker
    Inherits Global.System.ComponentModel.BackgroundWorker

    Private _RunWorkerCompletedEventArgs As System.ComponentModel.RunWorkerCompletedEventArgs = Nothing

    Private _WaitTimerStartTime As DateTime = Now
    Private _WaitPoints As New List(Of KeyValuePair(Of Integer, Boolean))
    Private _WorkerDispatcher As Dispatcher
    Private _WorkerWatch As Stopwatch
    Private _TimeOutTimer As DispatcherTimer
    Private _WorkerCompletedRequested As Boolean = False
    Private _STADispatcher As Dispatcher

    Public Sub New()
        WaitTimeOut = 30
        CanWait = True
        _IsBusy = False

        Me.WorkerSupportsCancellation = True
        Me.WorkerReportsProgress = True
    End Sub

    Public Property WaitTimeOut As Integer
    Public Property CanWait As Boolean
    ''' <summary>
    ''' Releasing removes the first open entry. With none open, Find returns a default pair whose
    ''' Value is False; no such pair is ever in the list, so Remove changes nothing.
    ''' </summary>
    Public WriteOnly Property WorkerWaitForMe As Boolean
        Set(value As Boolean)
            Threading.Monitor.Enter(_WaitPoints)
            Try

                If value = False Then
                    Dim FoundWaitPoint As KeyValuePair(Of Integer, Boolean) = _WaitPoints.Find(Function(WaitPoint) WaitPoint.Value)

                    If IsNothing(FoundWaitPoint) = False Then _WaitPoints.Remove(FoundWaitPoint)

                    ' Completion fires here only when the worker has already finished and this
                    ' release closed the last open point.
                    If _WorkerCompletedRequested = True AndAlso _WaitPoints.Count <= 0 Then
                        If IsNothing(_STADispatcher) = False Then _STADispatcher.Invoke(Sub() BackgroundWorker_Completed())
                    End If
                Else
                    _WaitPoints.Add(New KeyValuePair(Of Integer, Boolean)(_WaitPoints.Count, True))
                End If

            Finally
                Threading.Monitor.Exit(_WaitPoints)
            End Try
        End Set
    End Property
    Private _IsBusy As Boolean
    Public ReadOnly Property IsBusy As Boolean
        Get
            Return _IsBusy
        End Get
    End Property

    Public Event RunWorkerCompletedWithWaitPoints(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)
    Private Custom Event WorkerRunCompletedCustom As EventHandler
        AddHandler(value As EventHandler)
        End AddHandler
        RemoveHandler(value As EventHandler)
        End RemoveHandler
        RaiseEvent(sender As Object, e As System.EventArgs)
            ' Adding and removing handlers do nothing, so raising this event only forwards to
            ' RunWorkerCompletedWithWaitPoints with the stored completion arguments.
            RaiseEvent RunWorkerCompletedWithWaitPoints(Me, _RunWorkerCompletedEventArgs)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Runs on the worker thread, so Dispatcher.CurrentDispatcher is that thread's dispatcher,
    ''' which Abort later shuts down.
    ''' </summary>
    Protected Overrides Sub OnDoWork(e As System.ComponentModel.DoWorkEventArgs)
        _WorkerWatch = New Stopwatch
        _WorkerWatch.Start()
        _WorkerDispatcher = Dispatcher.CurrentDispatcher
        _IsBusy = True
        MyBase.OnDoWork(e)
    End Sub

    Protected Overrides Sub OnRunWorkerCompleted(e As System.ComponentModel.RunWorkerCompletedEventArgs)
        SyncLock _WaitPoints
            _WorkerCompletedRequested = True
            _RunWorkerCompletedEventArgs = e

            If _WaitPoints.Count <= 0 Then BackgroundWorker_Completed()

            If _WaitPoints.Count > 0 Then
                _IsBusy = True
                _STADispatcher = Dispatcher.CurrentDispatcher
                _TimeOutTimer = New DispatcherTimer
                ' The arguments are days, hours, minutes and seconds, so the default WaitTimeOut
                ' of 30 gives a 30-second timeout.
                _TimeOutTimer.Interval = New TimeSpan(0, 0, 0, WaitTimeOut)
                _TimeOutTimer.IsEnabled = False
                AddHandler _TimeOutTimer.Tick, AddressOf _TimeOutTimer_Tick
                _TimeOutTimer.Start()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Raises RunWorkerCompletedWithWaitPoints only when CanWait is True, then the base
    ''' RunWorkerCompleted event. After both handlers have run, it rethrows any exception from
    ''' DoWork.
    ''' </summary>
    Private Sub BackgroundWorker_Completed()
        _WorkerCompletedRequested = False
        _WorkerWatch.Stop()
        If IsNothing(_TimeOutTimer) = False Then _TimeOutTimer.Stop()
        If IsNothing(_TimeOutTimer) = False Then RemoveHandler _TimeOutTimer.Tick, AddressOf _TimeOutTimer_Tick
        If CanWait Then RaiseEvent WorkerRunCompletedCustom(Me, _RunWorkerCompletedEventArgs)
        MyBase.OnRunWorkerCompleted(_RunWorkerCompletedEventArgs)
        If IsNothing(_RunWorkerCompletedEventArgs.Error) = False Then Throw _RunWorkerCompletedEventArgs.Error
        _IsBusy = False
    End Sub

    ''' <summary>
    ''' On timeout, drops every open wait point, completes on the stored dispatcher, then cancels
    ''' the worker and shuts down its dispatcher.
    ''' </summary>
    Private Sub _TimeOutTimer_Tick(sender As Object, e As System.EventArgs)
        _TimeOutTimer.Stop()
        SyncLock _WaitPoints
            _WaitPoints.Clear()
        End SyncLock
        If IsNothing(_STADispatcher) = False Then _STADispatcher.Invoke(Sub() BackgroundWorker_Completed())
        Me.Abort()
    End Sub

    ''' <summary>
    ''' Any exception here is discarded, for example when DoWork never ran and no dispatcher was
    ''' captured.
    ''' </summary>
    Public Sub Abort()
        Try
            Me.CancelAsync()
            _WorkerDispatcher.InvokeShutdown()
        Catch ex As Exception

        End Try
    End Sub
End Class
End Namespace
