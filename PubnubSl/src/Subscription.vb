' Turns raw messages from the shared listener reached through Controller into typed T payloads and
' re-raises status and presence updates as this object's own events. Init must run before any
' events arrive, and Dispose detaches the handlers again.
Imports Pubnub

Public Class Subscription(Of T)
    Implements IDisposable


    Public Event MessageReceived(message As T)
    Public Event StatusUpdate(status As String)
    Public Event PresenceUpdate(presence As String)


    Public Sub Init()
        If Config.Status = Config.Statuses.Pending Then
            Controller.Listen()
        End If

        ' Blocks the calling thread, polling every 100 ms, with no timeout while initialization
        ' continues.
        While Config.Status = Config.Statuses.Initializing
            System.Threading.Thread.Sleep(100)
        End While

        ' On failure, no handlers are attached and Connected is never raised.
        If Config.Status = Config.Statuses.Failed Then Throw New Exception(Config.FailureReason)

        AddHandler Controller.PracticeListener.MessageReceived, AddressOf IncomingMessage
        AddHandler Controller.PracticeListener.StatusUpdate, AddressOf StatusUpdated
        AddHandler Controller.PracticeListener.PresenceUpdate, AddressOf PresenceUpdated

        RaiseEvent StatusUpdate("Connected")
    End Sub

    Private Sub IncomingMessage(message As Object)
        Try
            ' A non-String message throws here, but the error is logged below and later messages
            ' still arrive.
            Dim msg As String = DirectCast(message, String)
            Dim p As T = Payload(Of T).FromJson(msg)

            ' Messages that parse to Nothing are dropped without any event.
            If p IsNot Nothing Then
                RaiseEvent MessageReceived(p)
            End If

        Catch ex As Exception
            Config.WriteToLog("IncomingMessage", ex, Nothing)
        End Try
    End Sub

    Private Sub StatusUpdated(s As String)

        RaiseEvent StatusUpdate(s)
    End Sub

    Private Sub PresenceUpdated(presence As String)
        RaiseEvent PresenceUpdate(presence)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Skips detaching when the listener was never created.
        If Controller.PracticeListener IsNot Nothing Then

            RemoveHandler Controller.PracticeListener.MessageReceived, AddressOf IncomingMessage
            RemoveHandler Controller.PracticeListener.StatusUpdate, AddressOf StatusUpdated
            RemoveHandler Controller.PracticeListener.PresenceUpdate, AddressOf PresenceUpdated

        End If
    End Sub
End Class
