Imports System.Diagnostics.CodeAnalysis

Public Class ztpEventLog

    Public Shared Sub WriteToFileLog(message As String, Optional additionalInfo() As String = Nothing)
        ErrorReporter.ErrorLogger.LogToFile("VelbeDex", message, "", additionalInfo, False)
    End Sub

    Public Shared Sub WriteToFileLog(subject As String, ex As Exception, Optional additionalInfo() As String = Nothing)
        ErrorReporter.ErrorLogger.LogToFile("VelbeDex", subject, ex, additionalInfo, False)
    End Sub

    ''' <summary>
    ''' Writes the specified message to the event log and a log file
    ''' </summary>
    ''' <param name="message">The error message</param>
    ''' <param name="type">The message type</param>
    Public Shared Sub WriteToEventAndFileLogs(message As String, type As EventLogEntryType)
        ' Every entry shares event ID 1000 and category 12, so entries differ only by text and
        ' type.
        WriteToEvent(message, "VelbeDex", type, "VelbeDex", 1000, 12)
        WriteToFileLog(message)
    End Sub

    ''' <summary>
    ''' Writes the specified message to the event log and a log file
    ''' </summary>
    ''' <param name="subject">The message subject or error location</param>
    ''' <param name="ex">The exception that has been thrown</param>
    Public Shared Sub WriteToEventAndFileLogs(subject As String, ex As Exception)
        ' ex must not be Nothing, since ex.Message is read before anything is written.
        WriteToEvent(String.Format("{0} - {1}", subject, ex.Message), "VelbeDex", EventLogEntryType.Error, "VelbeDex", 1000, 12)
        WriteToFileLog(subject, ex, Nothing)
    End Sub

    ''' <summary>
    ''' Writes the specified message to the event log and a log file, and sends an email alert
    ''' </summary>
    ''' <param name="subject">The error location</param>
    ''' <param name="ex">The exception that has been thrown</param>
    Public Shared Sub LogAndReportException(subject As String, ex As Exception, ParamArray additionalInfo() As String)
        ' The event log gets only ex.Message, without the subject. Both logs are written before
        ' the email is attempted.
        WriteToEvent(ex.Message, "VelbeDex", EventLogEntryType.Error, "VelbeDex", 1000, 12)
        ErrorReporter.ErrorLogger.LogToFile("VelbeDex", subject, ex, additionalInfo, False)
        ErrorSender.SendError(subject, ex, additionalInfo)
    End Sub

    ''' <summary>
    ''' CA1031 is suppressed because the catch-all below is deliberate.
    ''' </summary>
    <SuppressMessage("Microsoft.Design", "CA1031")> _
    Private Shared Sub WriteToEvent(entry As String, source As String, eventType As EventLogEntryType, logName As String, eventID As Integer, categoryID As Short)
        ' Any failure here, such as lacking rights to create the source, is swallowed so the file
        ' log and email steps that follow still run.
        Try
            ' The source is created on first use and bound to the "VelbeDex" log.
            If (Not (EventLog.SourceExists(source))) Then
                EventLog.CreateEventSource(source, logName)
            End If
            Using objLog As EventLog = New EventLog
                objLog.Source = source
                objLog.WriteEntry(entry, eventType, eventID, categoryID)
            End Using
        Catch ex As Exception
            'Do nothing
        End Try
    End Sub
End Class
