''' <summary>
''' Connects the shared MQTT client held in Config, subscribes to the practice topic, and raises
''' MessageReceived for each incoming payload unless the same payload text arrived within the last
''' 500 ms. Connection changes are logged and reported through StatusUpdate. The duplicate list, its
''' lock and the check counter are Shared, so every Listener instance uses one common window. Init
''' must run before anything is received, and Unsubscribe disconnects the client.
''' </summary>
Class Listener

    ''' <summary>
    ''' Pairs a payload with its arrival time so IsDupe can expire it after MaxAgeMs.
    ''' </summary>
    Private Class MqttMessage
        Public Property Json As String
        Public Property Created As Date

        Public Sub New(json As String)
            Me.Json = json
            Created = Now
        End Sub
    End Class

    Private Shared ReadOnly MqttMessages As New List(Of MqttMessage)
    Private Shared ReadOnly _sync As New Object
    ''' <summary>
    ''' An identical payload counts as new once its earlier copy is older than this.
    ''' </summary>
    Private Const MaxAgeMs As Integer = 500
    Private Shared _dedupCheckCount As Integer

    Public Event MessageReceived(message As Object)
    Public Event StatusUpdate(status As String)

    Public Sub Init()

        AddHandler Config.MqttClient.Connected, Sub()
                                                    Config.WriteToLog("Status", "Connected")
                                                    RaiseEvent StatusUpdate("Connected")
                                                End Sub
        AddHandler Config.MqttClient.Disconnected, Sub(reason As String)
                                                       Config.WriteToLog("Status", $"Disconnected: {reason}")
                                                       RaiseEvent StatusUpdate("Disconnected")
                                                   End Sub
        AddHandler Config.MqttClient.MessageReceived, Sub(topic As String, payload As String)
                                                          ' Any failure in the duplicate check, logging or a
                                                          ' MessageReceived subscriber is logged here and does
                                                          ' not leave the handler.
                                                          Try

                                                              ' check to see if it's a dup
                                                              If IsDupe(payload) Then
                                                                  Return
                                                              Else
                                                                  LogPayload(payload)
                                                              End If

                                                              RaiseEvent MessageReceived(payload)
                                                          Catch ex As Exception
                                                              Config.WriteToLog("MessageReceived", ex)
                                                          End Try
                                                      End Sub

        ' Both calls block until they finish, so the subscription is only made after the
        ' connection completes.
        Task.Run(Function() Config.MqttClient.ConnectAsync()).GetAwaiter().GetResult()
        Task.Run(Function() Config.MqttClient.SubscribeAsync(Config.PracticeTopic)).GetAwaiter().GetResult()

    End Sub

    Private Sub LogPayload(json As String)
        Try
            ' For example, {"dataType":"X",...} loses its braces and quotes, splits to
            ' "dataType:X", and data2 becomes "X".
            Dim rgm() As String = json.Replace("{", "").Replace("""", "").Split(CChar(","))
            Dim data As String = rgm(0)
            Dim rgd() = data.Split(CChar(":"))
            Dim data2 As String = rgd(1)

            ' keep presence from filling up the log
            If IsLingoPresence(json) = False Then
                Config.WriteToLog("Message", $"Payload: {data2}")
            End If

        Catch ex As Exception
            ' Reached when the first field has no colon, so rgd(1) is out of range; the whole raw
            ' payload is logged instead.
            Dim msg As String = "Payload (parse failed)"
            Dim errList As String() = {$"Payload: {json}"}
            Config.WriteToLog("Message", msg, errList)
        End Try
    End Sub

    Public Sub Unsubscribe()
        Config.WriteToLog("Unsubscribe", "")
        Try
            Task.Run(Function() Config.MqttClient.DisconnectAsync()).GetAwaiter().GetResult()
        Catch ex As Exception
            Config.WriteToLog("Unsubscribe", ex)
        End Try
    End Sub

    Public Function IsDupe(json As String) As Boolean

        SyncLock _sync

            ' purge stale entries before checking for the current one
            MqttMessages.RemoveAll(Function(m) Now - m.Created > TimeSpan.FromMilliseconds(MaxAgeMs))

            _dedupCheckCount += 1
            If _dedupCheckCount Mod 100 = 0 Then
                Config.WriteToLog("DeDup", $"List size: {MqttMessages.Count}, checks: {_dedupCheckCount}")
            End If

            ' Only the first copy is stored, and repeats do not refresh its time, so the window
            ' runs from the first arrival.
            If Not MqttMessages.Any(Function(m) m.Json = json) Then
                MqttMessages.Add(New MqttMessage(json))
                Return False
            Else
                If IsLingoPresence(json) = False Then
                    Config.WriteToLog("IncomingMessage", "Ignored dup :(")
                End If
                Return True
            End If

        End SyncLock


    End Function

    Private Function IsLingoPresence(json As String) As Boolean
        ' Matches by exact text prefix, so a change in key order or spacing is not recognised.
        Return json.Contains("{""dataType"":""SlEventArgsString"",""data"":{""StringData"":""11")
    End Function


End Class
