''' <summary>
''' Delivers typed messages by attaching to the practice listener that Controller exposes, and hands
''' WireUpListener to Controller.OnListenerChanged so that it can re-attach when the listener is
''' replaced; handlers are removed from the old listener before being added to the new one. Init
''' starts listening if Config is still pending, then blocks in 100 ms sleeps while the status is
''' Initializing, and throws with the failure reason if the status ends as Failed. Each incoming
''' message is cast to a string and unwrapped by Payload.FromJson. Messages whose type name doesn't
''' match T are dropped, and messages that fail to parse are dropped after logging. Status text is
''' passed through, and Dispose detaches from the current listener.
''' </summary>
Public Class Subscription(Of T)
    Implements IDisposable

    Public Event MessageReceived(message As T)
    Public Event StatusUpdate(status As String)

    Private _currentListener As Listener

    Public Sub Init()
        Controller.OnListenerChanged(AddressOf WireUpListener)
        If Config.Status = Config.Statuses.Pending Then
            Controller.Listen()
        End If

        Do While Config.Status = Config.Statuses.Initializing
            Threading.Thread.Sleep(100)
        Loop

        If Config.Status = Config.Statuses.Failed Then
            Throw New Exception(Config.FailureReason)
        End If

        If Config.Status = Config.Statuses.Listening Then
            RaiseEvent StatusUpdate("Connected")
        End If

    End Sub

    Friend Sub WireUpListener()
        If Controller.PracticeListener Is Nothing Then
            Return
        End If

        If Controller.PracticeListener Is _currentListener Then
            Return
        End If
        If _currentListener IsNot Nothing Then _
            RemoveHandler _currentListener.MessageReceived, AddressOf IncomingMessage
        If _currentListener IsNot Nothing Then _
            RemoveHandler _currentListener.StatusUpdate, AddressOf StatusUpdated

        _currentListener = Controller.PracticeListener

        AddHandler _currentListener.MessageReceived, AddressOf IncomingMessage
        AddHandler _currentListener.StatusUpdate, AddressOf StatusUpdated

    End Sub

    Private Sub IncomingMessage(ByVal message As Object)
        Try
            Dim strMessage As String = DirectCast(message, String)
            Dim converted As T = Payload(Of T).FromJson(strMessage)
            If converted IsNot Nothing Then
                RaiseEvent MessageReceived(converted)
            End If
        Catch ex As Exception
            Config.WriteToLog("IncomingMessage", ex)
            Return
        End Try


    End Sub

    Private Sub StatusUpdated(ByVal s As String)
        RaiseEvent StatusUpdate(s)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _currentListener IsNot Nothing Then _
            RemoveHandler _currentListener.MessageReceived, AddressOf IncomingMessage
        If _currentListener IsNot Nothing Then _
            RemoveHandler _currentListener.StatusUpdate, AddressOf StatusUpdated
    End Sub
End Class
