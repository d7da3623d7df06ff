Imports Newtonsoft.Json
Imports PubnubApi

''' <summary>
''' Send wraps the message in a Payload(Of T) and publishes it on Controller.Channel. If Listen has
''' not yet set Controller.Pubnub, the call throws and ends in the Catch as a PublishError.
''' </summary>
Public Class Publish(Of T)
    Public Event PublishError(ex As Exception)
    Public Event Result(result As String)

    Public Sub Send(ByVal message As T)
        Try
            Dim wrapper As Payload(Of T) = New Payload(Of T)(message)
            Dim json As String = JsonConvert.SerializeObject(wrapper)
            ' Failures are never rethrown to the caller. They are logged and raised as
            ' PublishError.
            Controller.Pubnub.Publish().Channel(Controller.Channel).Message(json).Execute(New PNPublishResultExt(
                Sub(r, s)
                    If s.Error Then
                        ' When the status carries no Throwable, an Exception built from the error
                        ' text is used instead, so PublishError handlers always get an exception
                        ' object.
                        Dim ex = If(s.ErrorData?.Throwable, New Exception(s.ErrorData?.Information))
                        Config.WriteToLog("Publish", ex, Nothing)
                        RaiseEvent PublishError(ex)
                    Else
                        RaiseEvent Result(r.Timetoken.ToString())
                    End If
                End Sub))
        Catch ex As Exception
            Config.WriteToLog("Publish", ex, Nothing)
            RaiseEvent PublishError(ex)
        End Try
    End Sub
End Class
