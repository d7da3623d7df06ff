Imports System.Collections.Specialized
Imports Udp.Transports

''' <summary>
''' The practice-wide event bus of this process: Send broadcasts an event to every process of the
''' practice (this one included) and SlEventReceived raises each event that arrives. It owns the
''' transport that carries the events.
''' </summary>
Public Class SlEventsService
    Public Shared Property SharedSlEventsService As SlEventsService

    Public Event SlEventReceived(args As SlEventArgs)

    Private WithEvents _transport As ITransport

    Public Sub New()
        _transport = New PubnubTransport()
    End Sub

    Public Sub Send(type As SlEventTypes, Optional id As Guid = Nothing, Optional parameters As NameValueCollection = Nothing)
        _transport.Send(type, id, parameters)
    End Sub

    Public Sub Close()
        _transport.Close()
    End Sub

    Private Sub _transport_SlEventReceived(args As SlEventArgs) Handles _transport.SlEventReceived
        RaiseEvent SlEventReceived(args)
    End Sub
End Class

Public Module SlEvents
    ''' <summary>
    ''' Creates the shared events service once, at the program's start.
    ''' </summary>
    Public Sub InitSlEventsSrvc()
        If SlEventsService.SharedSlEventsService Is Nothing Then SlEventsService.SharedSlEventsService = New SlEventsService()
    End Sub

    Public Sub LogExToFile(subject As String, ex As Exception, additionalInfo As String())
        ErrorReporter.ErrorLogger.LogToFile("Udp", subject, ex, additionalInfo, False)
    End Sub
End Module
