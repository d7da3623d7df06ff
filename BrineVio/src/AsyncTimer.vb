' Runs a set of registered async tick handlers on a background loop at a fixed interval, and can
' also fire a tick on demand. Start launches RunAsync with a fresh cancellation token. The loop
' waits on a semaphore for whatever is left of the interval, so a release from TickNow wakes it
' early. Each tick takes a snapshot of the handlers, runs them all at once and waits for every one
' to finish. Stop cancels the token, awaits the loop and then installs a new token source so Start
' can run again.
Imports System.Threading
Imports System.Threading.Tasks

Public Class AsyncTimer
    Private ReadOnly _intervalMs As Double
    Private _isRunning As Boolean
    ''' <summary>
    ''' Set after each tick ends, so ticks are spaced one interval from the end of the previous
    ''' tick, not from its start.
    ''' </summary>
    Private _lastWaitStart As DateTime
    Private ReadOnly _tickHandlers As New List(Of Func(Of Object, EventArgs, Task))()
    Private _cts As CancellationTokenSource
    Private _timerTask As Task
    Private ReadOnly _lock As New Object()
    Private _triggerImmediateTick As Boolean
    ''' <summary>
    ''' Starts with no count. TickNow adds at most one, so repeated calls during a single wait cause
    ''' only one early wakeup.
    ''' </summary>
    Private ReadOnly _tickSignal As New SemaphoreSlim(0)

    Public Sub New(intervalMs As Double)
        _intervalMs = intervalMs
        _cts = New CancellationTokenSource()
    End Sub

    Public Sub AddTickHandler(handler As Func(Of Object, EventArgs, Task))
        ' The handler list has its own lock, separate from _lock, so adding or removing handlers
        ' never waits on Start, Stop or TickNow.
        SyncLock _tickHandlers
            _tickHandlers.Add(handler)
        End SyncLock
    End Sub

    Public Sub RemoveTickHandler(handler As Func(Of Object, EventArgs, Task))
        SyncLock _tickHandlers
            _tickHandlers.Remove(handler)
        End SyncLock
    End Sub

    Public Sub Start()
        SyncLock _lock
            If _isRunning Then Return
            _isRunning = True

            ' Reset CTS and delay tracking for new timer cycle
            _cts?.Dispose()
            _cts = New CancellationTokenSource()
            _lastWaitStart = DateTime.UtcNow
            _triggerImmediateTick = False

            ' Start the timer task and handle any exceptions
            _timerTask = RunAsync(_cts.Token).ContinueWith(
                Sub(t)
                    If t.IsFaulted Then
                        Debug.WriteLine($"Timer task faulted: {t.Exception?.InnerException?.Message}")
                    End If
                End Sub)
        End SyncLock
    End Sub

    Public Function IsRunning() As Boolean
        SyncLock _lock
            Return _isRunning
        End SyncLock
    End Function

    Public Async Function [Stop]() As Task
        Dim taskToAwait As Task = Nothing
        Dim stoppedCts As CancellationTokenSource = Nothing

        SyncLock _lock
            If Not _isRunning Then Return
            _isRunning = False
            _triggerImmediateTick = False
            ' The state change and the cancel happen under the lock, but the await happens after
            ' the lock is released, because SyncLock cannot hold an Await.
            _cts.Cancel()
            stoppedCts = _cts

            taskToAwait = _timerTask
            _timerTask = Nothing
        End SyncLock

        If taskToAwait IsNot Nothing Then
            Try
                Await taskToAwait.ConfigureAwait(False)
            Catch ex As OperationCanceledException
                ' Expected cancellation
            Catch ex As Exception
                Debug.WriteLine($"Error awaiting timer task in Stop: {ex.Message}")
            End Try
        End If

        SyncLock _lock
            ' If Start ran during the await, it has already installed a live source, and disposing
            ' that source would break the new run.
            If _cts Is stoppedCts Then
                _cts?.Dispose()
                _cts = New CancellationTokenSource()
            End If
        End SyncLock
    End Function

    Private Async Function RunAsync(token As CancellationToken) As Task
        Try
            While _isRunning AndAlso Not token.IsCancellationRequested
                ' Check if TickNow() was called to trigger an immediate event
                If _triggerImmediateTick Then
                    SyncLock _lock
                        _triggerImmediateTick = False
                    End SyncLock

                    Await ProcessTickAsync(token).ConfigureAwait(False)
                    _lastWaitStart = DateTime.UtcNow
                Else
                    ' With a 1000 ms interval and 300 ms elapsed, the wait is 700 ms. If elapsed
                    ' is past the interval, Math.Max clamps the wait to 0 and the tick runs at
                    ' once.
                    Dim elapsed = CInt((DateTime.UtcNow - _lastWaitStart).TotalMilliseconds)
                    Dim remainingDelay = Math.Max(0, CInt(_intervalMs) - elapsed)
                    ' True means TickNow released the semaphore, and the next pass runs the tick
                    ' through the flag branch.
                    If Await _tickSignal.WaitAsync(remainingDelay, token).ConfigureAwait(False) Then Continue While

                    ' Stop may have cleared the flag while the loop was waiting.
                    If _isRunning AndAlso Not token.IsCancellationRequested Then
                        Await ProcessTickAsync(token).ConfigureAwait(False)
                        _lastWaitStart = DateTime.UtcNow
                    End If
                End If
            End While
        Catch ex As OperationCanceledException
            ' Expected cancellation when stopping
        Catch ex As Exception
            Debug.WriteLine($"Unexpected error in RunAsync: {ex.Message}")
            Throw
        End Try
    End Function

    Private Async Function ProcessTickAsync(token As CancellationToken) As Task
        Try
            Dim handlersCopy As Func(Of Object, EventArgs, Task)()
            SyncLock _tickHandlers
                handlersCopy = _tickHandlers.ToArray()
            End SyncLock

            If handlersCopy.Length > 0 Then
                ' Each handler catches its own errors, so one failure is logged and the other
                ' handlers still run. WhenAll holds the next interval until the slowest handler
                ' finishes.
                Dim tasks = handlersCopy.Select(Function(handler) Task.Run(Async Function()
                                                                               Try
                                                                                   Await handler(Me, EventArgs.Empty).ConfigureAwait(False)
                                                                               Catch ex As Exception
                                                                                   Debug.WriteLine($"Error in Tick handler: {ex.Message}")
                                                                               End Try
                                                                           End Function, token))
                Await Task.WhenAll(tasks).ConfigureAwait(False)
            End If
        Catch ex As Exception
            Debug.WriteLine($"Unexpected error in ProcessTickAsync: {ex.Message}")
            Throw
        End Try
    End Function

    Public Sub TickNow()
        SyncLock _lock
            ' Start is called while _lock is held, which is allowed because the lock is
            ' re-entrant. The loop's first tick comes only after a full interval, so an extra tick
            ' is run now. Both tasks are combined so that Stop awaits them together.
            If Not _isRunning Then
                Start()
                _timerTask = Task.WhenAll(_timerTask, Task.Run(Async Function()
                                          Await ProcessTickAsync(_cts.Token).ConfigureAwait(False)
                                          _lastWaitStart = DateTime.UtcNow
                                      End Function) _
                    .ContinueWith(Sub(t)
                                      If t.IsFaulted Then
                                          Debug.WriteLine($"Immediate tick faulted: {t.Exception?.InnerException?.Message}")
                                      End If
                                  End Sub))
            Else
                ' When the timer is already running, the flag plus a capped release make the
                ' waiting loop tick right away.
                _triggerImmediateTick = True
                If _tickSignal.CurrentCount = 0 Then _tickSignal.Release()
            End If
        End SyncLock
    End Sub
End Class
