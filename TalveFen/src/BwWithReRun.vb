' Wraps a BackgroundWorker so that a start requested during a run is deferred instead of rejected,
' and carried out once that run completes. The inner worker's DoWork, ProgressChanged and
' RunWorkerCompleted events are raised again with this wrapper as sender, so callers subscribe
' only here. RunWorkerAsync and the completion handler share the pending flag and argument.
Imports System.ComponentModel

Public Class BwWithReRun
    Private WithEvents _worker As New BackgroundWorker
    Private _reloadRequested As Boolean = False
    Private _reloadArg As Object
    Public Event DoWork As DoWorkEventHandler
    Public Event ProgressChanged As ProgressChangedEventHandler
    Public Event RunWorkerCompleted As RunWorkerCompletedEventHandler
    Public Sub New()
        WorkerReportsProgress = False
        WorkerSupportsCancellation = False
    End Sub
    Public Property WorkerReportsProgress As Boolean
        Get
            Return _worker.WorkerReportsProgress
        End Get
        Set(value As Boolean)
            _worker.WorkerReportsProgress = value
        End Set
    End Property
    Public Property WorkerSupportsCancellation As Boolean
        Get
            Return _worker.WorkerSupportsCancellation
        End Get
        Set(value As Boolean)
            _worker.WorkerSupportsCancellation = value
        End Set
    End Property
    ''' <summary>
    ''' Requests made while busy collapse into one: each overwrites the stored argument, so three
    ''' calls during a run give a single rerun with the third argument.
    ''' </summary>
    Public Sub RunWorkerAsync(arg As Object)
        If _worker.IsBusy Then
            _reloadRequested = True
            _reloadArg = arg
        Else
            _worker.RunWorkerAsync(arg)
        End If
    End Sub
    Public Sub ReportProgress(percentProgress As Integer, Optional userState As Object = Nothing)
        If _worker.WorkerReportsProgress Then
            _worker.ReportProgress(percentProgress, userState)
        End If
    End Sub
    Private Sub worker_DoWork(sender As Object, e As DoWorkEventArgs) Handles _worker.DoWork
        RaiseEvent DoWork(Me, e)
    End Sub
    Private Sub worker_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles _worker.ProgressChanged
        RaiseEvent ProgressChanged(Me, e)
    End Sub
    Private Sub worker_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles _worker.RunWorkerCompleted
        RaiseEvent RunWorkerCompleted(Me, e)
        ' The rerun starts only after subscribers have handled the finished run's completion.
        If _reloadRequested Then
            _reloadRequested = False
            _worker.RunWorkerAsync(_reloadArg)
        End If
    End Sub
End Class
