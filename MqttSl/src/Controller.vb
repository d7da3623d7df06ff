''' <summary>
''' Opens the one connection to the practice topic and tells the subscriptions when its listener
''' changes.
''' </summary>
Friend Module Controller
    Private ReadOnly _sync As New Object
    Private ReadOnly _listenerChanged As New List(Of Action)

    Friend Property PracticeListener As Listener

    ''' <summary>
    ''' Registers a callback run whenever PracticeListener changes, and at once when one is
    ''' already there.
    ''' </summary>
    Friend Sub OnListenerChanged(callback As Action)
        SyncLock _sync
            _listenerChanged.Add(callback)
        End SyncLock
        If PracticeListener IsNot Nothing Then callback()
    End Sub

    Friend Sub Listen()
        SyncLock _sync
            If Config.Status <> Config.Statuses.Pending Then Return
            Config.Status = Config.Statuses.Initializing
        End SyncLock
        Try
            Config.MqttClient = New MqttWsClient(Config.Setting("MqttEndpoint"),
                                                 $"{Environment.MachineName}-{Process.GetCurrentProcess().Id}",
                                                 Config.Setting("MqttUsername"),
                                                 Config.Setting("MqttPassword"))
            Dim l As New Listener
            l.Init()
            PracticeListener = l
            Dim callbacks As Action()
            SyncLock _sync
                callbacks = _listenerChanged.ToArray()
            End SyncLock
            For Each c In callbacks
                c()
            Next
            Config.Status = Config.Statuses.Listening
        Catch ex As Exception
            Config.FailureReason = ex.Message
            Config.WriteToLog("Listen", ex)
            Config.Status = Config.Statuses.Failed
        End Try
    End Sub
End Module
