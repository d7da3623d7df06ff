' Routes errors and messages from the mail and SMS code to two sinks: a file log under the product
' name and a remote error reporter. LogAndReportError and ReportOrLog decide for each exception
' whether it goes to the reporter, filtering by SMTP status or by known message phrases, and then
' write it to the log in every case. The reporter kept in _errorSender is created lazily by
' GetAddInfo, so the reporter calls go through that function first. System settings are read
' through a cache on each access.
Imports DAL.Models

Module Config
    Private Const ProductName As String = "EmailSms"
    ''' <summary>
    ''' Stays Nothing until GetAddInfo first runs; ReportError and ReportMessage rely on that call
    ''' coming before their use of it.
    ''' </summary>
    Private _errorSender As ErrorReporter.ErrorReporter

    Public ReadOnly Property SystemSettings As DAL.Models.SystemSettings
        Get
            ' Goes through the settings cache on every read instead of holding the settings in the
            ' module.
            Return DAL.Models.SystemSettings.GetCachedSystemSettings(10)
        End Get
    End Property

    ''' <summary>
    ''' Unlike the overload below, this fetches the singleton directly, so it works before
    ''' _errorSender has been set.
    ''' </summary>
    Public Sub ReportError(source As String, ex As Exception, Optional additionalInfo As String() = Nothing)
        ErrorReporter.ErrorReporterSingleton.GetInstance().SendError(source, ex, additionalInfo)
    End Sub

    Public Sub LogAndReportError(ex As Exception, Optional additionalInfo As List(Of String) = Nothing)
        ' Nothing when ex is not an SMTP command failure, which sends it on to the phrase check
        ' below.
        Dim smtpEx As MailKit.Net.Smtp.SmtpCommandException = TryCast(ex, MailKit.Net.Smtp.SmtpCommandException)

        'transient (4xx) SMTP failures and rejected messages or senders are only logged
        If smtpEx IsNot Nothing AndAlso ((smtpEx.StatusCode >= 400 AndAlso smtpEx.StatusCode < 500) OrElse smtpEx.ErrorCode = MailKit.Net.Smtp.SmtpErrorCode.MessageNotAccepted OrElse smtpEx.ErrorCode = MailKit.Net.Smtp.SmtpErrorCode.SenderNotAccepted) Then
            LogError(ex, additionalInfo, 5)
            Return
        End If

        ' Reports only when the ignore check matches none of these phrases; every exception that
        ' gets this far is logged on the next line anyway, so a 'The operation has timed out'
        ' failure is logged but not reported.
        If Not ErrorReporter.ErrorLogUtil.IgnoreExceptions(ex, New String() {"Patient email is not valid (blank)", "To email is not valid (blank)", "CC email is not valid (blank)", "BCC email is not valid (blank)", "User email is not valid (blank)", "Invalid Mobile Number:", "recipient rejected", "Recipient address rejected", "Patient email is not valid", "To email is not valid", "CC email is not valid", "BCC email is not valid", "User email is not valid", "connected party did not properly respond after a period of time", "did not match the name given in the server's SSL certificate", "SMTP server has unexpectedly disconnected", "Mail server temporarily rejected message", "Username and Password not accepted", "authentication failed", "Authentication unsuccessful", "does not support authentication", "establish an SSL or TLS connection", "The operation has timed out", "The network location cannot be reached", "The network path was not found", "The network name is no longer available", "The specified network name is no longer available", "Temporary System Problem", "Rendavio server unavailable", "Unable to connect to Rendavio server", "Problem connecting to Rendavio server", "Rendavio has no default SMS number - in Rendavio, go to Communication > Call settings and set the default SMS caller ID", "Microsoft Word stopped responding while converting", "Microsoft Word could not be started on this computer", "Word has a dialog box open"}) Then ReportError(ex, additionalInfo, 5)
        LogError(ex, additionalInfo, 5)
    End Sub

    Public Sub ReportError(ex As Exception, Optional additionalInfo As List(Of String) = Nothing, Optional skipFrames As Integer = 4)
        ' Must come first, because GetAddInfo creates _errorSender when it is still Nothing.
        Dim addInfo As String() = GetAddInfo(additionalInfo)
        _errorSender.SendError(ex, addInfo, skipFrames)
    End Sub

    Public Sub ReportOrLog(ex As Exception, ParamArray items As String())
        ' The caller supplies the phrases to ignore, in place of the fixed list used by
        ' LogAndReportError.
        If Not ErrorReporter.ErrorLogUtil.IgnoreExceptions(ex, items) Then
            ReportError(ex)
        End If
        LogError(ex) 'always do this at the end
    End Sub

    Public Sub ReportMessage(msg As String, Optional additionalInfo As List(Of String) = Nothing, Optional skipFrames As Integer = 4)
        Dim addInfo As String() = GetAddInfo(additionalInfo)
        _errorSender.SendMessage(msg, addInfo, skipFrames)
    End Sub
    Private Function GetAddInfo(additionalInfo As List(Of String)) As String()
        If _errorSender Is Nothing Then _errorSender = ErrorReporter.ErrorReporterSingleton.GetInstance
        ' A Nothing list stays Nothing and does not become an empty array.
        Return If(additionalInfo Is Nothing, Nothing, additionalInfo.ToArray)
    End Function

    Public Sub LogError(ex As Exception, Optional additionalInfo As List(Of String) = Nothing, Optional skipFrames As Integer = 4)
        Dim addInfo As String() = If(additionalInfo Is Nothing, Nothing, additionalInfo.ToArray)
        ' Only whether skipFrames is non-zero is passed on, not the count itself, so the default
        ' of 4 gives True.
        ErrorReporter.ErrorLogger.LogToFile(ProductName, ex, addInfo, skipFrames <> Nothing, 3)
    End Sub
    Public Sub LogMessage(msg As String, Optional additionalInfo As List(Of String) = Nothing, Optional skipFrames As Integer = 4)
        Dim addInfo As String() = If(additionalInfo Is Nothing, Nothing, additionalInfo.ToArray)
        ErrorReporter.ErrorLogger.LogToFile(ProductName, msg, addInfo, skipFrames <> Nothing, 3)
    End Sub

End Module
