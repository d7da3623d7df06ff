' Wraps a message in a Payload, serializes it to JSON and queues it on the practice topic of the
' MQTT client held in Config. Any failure is logged, raised as PublishError and passed to the
' optional error sender.
Imports ErrorReporter
Imports Newtonsoft.Json

Public Class Publish(Of T)
    Public Event PublishError(ex As Exception)
    Public Event Result(result As String)

    Public Sub Send(ByVal message As T)
        Try
            Dim wrapper As Payload(Of T) = New Payload(Of T)(message)
            Dim json As String = JsonConvert.SerializeObject(wrapper)
            Config.MqttClient.QueuePublish(Config.PracticeTopic, json)
        Catch ex As Exception
            Config.WriteToLog("Publish", ex)
            RaiseEvent PublishError(ex)
            Config.ErrorSender?.SendError("MQTT Publish", ex)
        End Try
    End Sub
End Class
