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
    Public Property FailureReason As String

    Friend Sub WriteToLog(subject As String, ex As Exception, additionalInfo As String())
        ErrorReporter.ErrorLogger.LogToFile("PubnubSl", subject, ex, additionalInfo, False)
    End Sub
End Module
