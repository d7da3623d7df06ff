''' <summary>
''' State of the practice channel connection, shared by every Subscription in the process, and
''' PubnubSl's file log.
''' </summary>
Public Module Config
    Public Enum Statuses
        Pending
        Initializing
        Listening
        Failed
    End Enum

    Public Property Status As Statuses = Statuses.Pending
    Private _failureReason As String

    ''' <summary>
    ''' Why the connection failed. Subscription.Init reads it to throw it; that sets the status back to
    ''' Pending, so that the next Init (the service's next start attempt) connects again.
    ''' </summary>
    Public Property FailureReason As String
        Get
            If Status = Statuses.Failed Then Status = Statuses.Pending
            Return _failureReason
        End Get
        Set(value As String)
            _failureReason = value
        End Set
    End Property

    Friend Sub WriteToLog(subject As String, ex As Exception, additionalInfo As String())
        ErrorReporter.ErrorLogger.LogToFile("PubnubSl", subject, ex, additionalInfo, False)
    End Sub
End Module
