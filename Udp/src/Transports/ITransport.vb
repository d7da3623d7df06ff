' Contract for a channel that sends events by type with optional id and name/value parameters, and
' reports received events and status text.
Imports System.Collections.Specialized

Namespace Transports
Public Interface ITransport
    Event SlEventReceived(args As SlEventArgs)
    Event StatusChanged(status As String)
    Sub Send(slEventType As SlEventTypes, Optional id As Guid = Nothing, Optional parameters As NameValueCollection = Nothing)
    Sub Close()
End Interface
End Namespace
