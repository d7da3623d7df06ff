Imports System.Configuration

''' <summary>
''' State of the practice topic connection, shared by every Subscription and Publish in the process,
''' and MqttSl's file log. The broker's endpoint (host:port), user name, password and the practice
''' topic come from the appSettings MqttEndpoint, MqttUsername, MqttPassword and MqttPracticeTopic.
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
    ''' <summary>
    ''' Where MQTT failures are reported; the host program sets it, and nothing is reported while it
    ''' is Nothing.
    ''' </summary>
    Public Property ErrorSender As ErrorReporter.ErrorReporter
    Friend Property MqttClient As MqttWsClient

    Friend ReadOnly Property PracticeTopic As String
        Get
            Return Setting("MqttPracticeTopic")
        End Get
    End Property

    Friend Function Setting(name As String) As String
        Dim value = ConfigurationManager.AppSettings(name)
        If value Is Nothing Then Throw New ConfigurationErrorsException($"Setting {name} is missing")
        Return value
    End Function

    Friend Sub WriteToLog(subject As String, ex As Exception)
        ErrorReporter.ErrorLogger.LogToFile("MqttSl", subject, ex, Nothing, False)
    End Sub

    Friend Sub WriteToLog(subject As String, message As String)
        ErrorReporter.ErrorLogger.LogToFile("MqttSl", subject, message, Nothing, False)
    End Sub

    Friend Sub WriteToLog(subject As String, message As String, additionalInfo As String())
        ErrorReporter.ErrorLogger.LogToFile("MqttSl", subject, message, additionalInfo, False)
    End Sub
End Module
