' Carries SlEventArgs events over a PubnubSl publish/subscribe pair. Outgoing sends are wrapped in
' SlEventArgsString before publishing. Incoming messages are rebuilt from their string data and
' re-raised as SlEventReceived, and subscription status updates pass through as StatusChanged. The
' subscription is initialized in the constructor and disposed by Close. Publish errors and
' incoming messages that fail to convert are logged to file rather than thrown.
Imports System.Collections.Specialized
Imports [Event]

Namespace Transports
    Public Class PubnubTransport
        Implements ITransport

        Public Event SlEventReceived(args As SlEventArgs) Implements ITransport.SlEventReceived
        Public Event StatusChanged(status As String) Implements ITransport.StatusChanged

        Private WithEvents _subSlEvent As PubnubSl.Subscription(Of SlEventArgsString)
        Private WithEvents _pubSlEvent As PubnubSl.Publish(Of SlEventArgsString)

        Public Sub New()
            _subSlEvent = New PubnubSl.Subscription(Of SlEventArgsString)
            _subSlEvent.Init()

            _pubSlEvent = New PubnubSl.Publish(Of SlEventArgsString)
        End Sub

#Region "Subscription Events - SlEvents"

        Private Sub _subSlEvent_StatusUpdate(status As String) Handles _subSlEvent.StatusUpdate
            RaiseEvent StatusChanged(status)
        End Sub

#End Region

        ''' <summary>
        ''' An omitted id arrives as Guid.Empty, because Nothing for a Guid structure is its default
        ''' value.
        ''' </summary>
        Public Sub Send(slEventType As SlEventTypes, Optional ByVal id As Guid = Nothing, Optional ByVal parameters As NameValueCollection = Nothing) Implements ITransport.Send
            Dim ea As New SlEventArgs(slEventType, id, parameters)
            Send(ea)
        End Sub

        Private Sub Send(args As SlEventArgs)
            Dim slEventArgsString As New SlEventArgsString(args)
            _pubSlEvent.Send(slEventArgsString)
        End Sub

#Region "Publish Events"

        Private Sub _pubSlEvent_Result(result As String) Handles _pubSlEvent.Result
        End Sub

        Private Sub _pubSlEvent_PublishError(ex As Exception) Handles _pubSlEvent.PublishError
            LogExToFile("PubNubTransport - PublishError", ex, Nothing)
        End Sub

#End Region

        Private Sub _subSlEvent_MessageReceived(msg As SlEventArgsString) Handles _subSlEvent.MessageReceived
            ' The Try stops an exception from rebuilding the args, or from a SlEventReceived
            ' handler, from reaching the subscription's event raiser. The exception is logged
            ' instead.
            Try
                Dim args As New SlEventArgs(msg.StringData)
                RaiseEvent SlEventReceived(args)
            Catch ex As Exception
                LogExToFile("PubnubTransport - _subSlEvent_MessageReceived", ex, Nothing)
            End Try
        End Sub

        Public Sub Close() Implements ITransport.Close
            ' The null-conditional call does nothing if the subscription is Nothing.
            _subSlEvent?.Dispose()
        End Sub
    End Class
End Namespace
