Imports PubnubApi

''' <summary>
''' Receives the practice channel and raises each message (a JSON string) and connection change.
''' </summary>
Friend Class Listener
    Public Event MessageReceived(message As Object)
    Public Event StatusUpdate(status As String)
    Public Event PresenceUpdate(presence As String)

    Private ReadOnly _connected As New Threading.ManualResetEventSlim(False)
    Private _lastError As String

    ''' <summary>
    ''' Subscribes and waits up to 15 s for the first connection.
    ''' </summary>
    Friend Sub Init(pubnub As Pubnub, channel As String)
        pubnub.AddListener(New SubscribeCallbackExt(
            Sub(pn, m) RaiseEvent MessageReceived(m.Message),
            Sub(pn, s) OnStatus(s)))
        pubnub.Subscribe(Of String)().Channels({channel}).Execute()
        If Not _connected.Wait(TimeSpan.FromSeconds(15)) Then
            Throw New Exception($"Pubnub channel '{channel}' did not connect: {_lastError}")
        End If
    End Sub

    Private Sub OnStatus(s As PNStatus)
        If s.Error Then
            _lastError = s.ErrorData?.Information
            Config.WriteToLog("Status", s.ErrorData?.Throwable, {s.Category.ToString()})
            RaiseEvent StatusUpdate("Disconnected")
        Else
            _connected.Set()
            RaiseEvent StatusUpdate("Connected")
        End If
    End Sub
End Class
