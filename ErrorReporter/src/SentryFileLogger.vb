Imports Sentry
Imports Sentry.Infrastructure

''' <summary>
''' Sentry's own diagnostics from minLevel up, written to the "ErrorReporter.Sentry" file log. The
''' base class filters by level and formats each entry.
''' </summary>
Public Class SentryFileLogger
    Inherits DiagnosticLogger

    Public Sub New(minLevel As SentryLevel)
        MyBase.New(minLevel)
    End Sub

    Protected Overrides Sub LogMessage(message As String)
        ErrorLogger.LogToFile("ErrorReporter.Sentry", message, Nothing, False, 0)
    End Sub
End Class
