' Raises RestartIxmenex when input has been idle for over two hours at 22:00 or later, or when a
' suspend spans a change of calendar day. A nested message filter, added application-wide in the
' constructor, reports left-clicks and key presses, which refresh the last-activity time and set a
' read-once flag. The idle rule is only tested when the owner calls DoInactivityCheck. Dispose
' removes both the filter and the power-mode handler.
Imports Microsoft.Win32


Public Class ActivityWatcher
    Implements IDisposable
    'Represents a message filter that determines whether user interface activity occurs within the application
    Public Event RestartIxmenex()

    Private _isActivityDetected As Boolean

    ''' <summary>
    ''' 7,200,000 milliseconds is two hours, compared with TotalMilliseconds in DoInactivityCheck.
    ''' </summary>
    Private Const InactivityThreshold As Long = 7200000L
    Private _lastActivity As Date = Now
    Private _suspendTime As Date = Date.MinValue
    Private WithEvents _activityMessageFilter As New ActivityMessageFilter

    Private Class ActivityMessageFilter
        Implements IMessageFilter

        Public Event ActivityDetected As EventHandler

        Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage

            Dim IsActivity As Action(Of Object) = Sub(msg As Object)
                                                      RaiseEvent ActivityDetected(Me, EventArgs.Empty)
                                                  End Sub

            ' Check for mouse or keyboard activity
            Select Case m.Msg
                Case &H201 'WM_LBUTTONDOWN
                    IsActivity("WM_LBUTTONDOWN")
                Case &H100 'WM_KEYDOWN
                    IsActivity("WM_KEYDOWN")
            End Select
            ' Returning False passes every message on to its window, so the filter only observes
            ' input.
            Return False
        End Function

    End Class

    Public Sub New()
        Application.AddMessageFilter(_activityMessageFilter)
        AddHandler SystemEvents.PowerModeChanged, New PowerModeChangedEventHandler(AddressOf OnPowerModeChanged)

    End Sub

    Public Sub DoInactivityCheck()
        _isActivityDetected = False
        Dim msSinceLastActivity As Double = (Now - _lastActivity).TotalMilliseconds

        ' Example: last activity at 20:30 and a check at 22:31 give about 7,260,000 ms and hour
        ' 22, so the event fires.
        Dim exceeded As Boolean = msSinceLastActivity > InactivityThreshold
        Dim lateEvening As Boolean = Now.Hour >= 22

        ' Have we had enough inactivity and is it late in the evening?
        If exceeded And lateEvening Then
            RaiseEvent RestartIxmenex()
        End If
    End Sub

    Private Sub _activityMessageFilter_ActivityDetected(sender As Object, e As EventArgs) Handles _activityMessageFilter.ActivityDetected
        _isActivityDetected = True
        _lastActivity = Now
    End Sub

    ''' <summary>
    ''' Returns True once after any activity, then False until new input arrives.
    ''' </summary>
    Public Function WasActivityDetected() As Boolean
        Dim ret As Boolean = _isActivityDetected
        _isActivityDetected = False
        Return ret
    End Function

    Private Sub OnPowerModeChanged(sender As Object, e As PowerModeChangedEventArgs)
        Try
            If e.Mode = PowerModes.Suspend Then
                _suspendTime = Now
            ElseIf e.Mode = PowerModes.Resume Then
                CheckMissedMidnight()
            End If
        Catch ex As Exception
            Logging.ReportError("ActivityWatcher - OnPowerModeChanged", ex, Nothing)

        End Try
    End Sub

    Private Sub CheckMissedMidnight()
        Try
            If _suspendTime <> Date.MinValue Then
                ' Only dates are compared: a suspend at 23:50 with a resume at 00:10 raises the
                ' event, while hours asleep within one day do not.
                If _suspendTime.Date < Now.Date Then
                    RaiseEvent RestartIxmenex
                End If
                _suspendTime = Date.MinValue
            End If
        Catch ex As Exception
            Logging.ReportError("ActivityWatcher - CheckMissedMidnight", ex, Nothing)

        End Try
    End Sub

    Public Sub Dispose() Implements System.IDisposable.Dispose
        Try
            Application.RemoveMessageFilter(_activityMessageFilter)
            ' A new delegate still unsubscribes, because delegates to the same method on the same
            ' instance compare equal.
            RemoveHandler SystemEvents.PowerModeChanged, New PowerModeChangedEventHandler(AddressOf OnPowerModeChanged)

        Catch ex As Exception
            Logging.ReportError("ActivityWatcher - Dispose", ex, Nothing)
        End Try
    End Sub
End Class
