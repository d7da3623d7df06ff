Imports System.Configuration
Imports System.Runtime.CompilerServices
Imports DAL
Imports DAL.Models
Imports MailKit.Net.Smtp
Imports MailKit.Security
Imports MimeKit

''' <summary>
''' Builds and sends one e-mail for the set Subject and Body, saving an EmailSmsItem record whose status tracks each
''' step. ~Field~ tokens are merged for the patient. The message's Message-ID is stored as the item's MessageId, which
''' the SES status feed echoes. A failure is recorded as an Error status, logged, and thrown to the caller.
''' </summary>
Public Class Email
    Public Enum FromOptions
        Practice
        Billing
        Accounts
    End Enum

    Public Property Subject As String
    Public Property Body As String
    Public Property PatientId As Guid
    Public Property From As FromOptions
    Public Property GeneratedBy As String
    Public Property CcToPractice As Boolean
    Public Property EmailType As SmtpServer.EmailTypes

    ''' <summary>
    ''' The system servers are named by their SES region. The setting "SmtpHost.{ServerName}" (host or host:port)
    ''' points any server name at another host.
    ''' </summary>
    Private Shared ReadOnly SesSmtpHosts As New Dictionary(Of String, String) From {
        {"APSoutheast2", "email-smtp.ap-southeast-2.amazonaws.com"},
        {"EUWest1", "email-smtp.eu-west-1.amazonaws.com"}}

    ''' <summary>
    ''' Sends to the patient's e-mail address.
    ''' </summary>
    Public Function Send(emailType As SmtpServer.EmailTypes,
                         <CallerMemberName> Optional memberName As String = "",
                         Optional batchId As Guid = Nothing) As EmailSmsItem
        Return DoSend(Function()
                          Dim patient = ObjectCrud(Of Patient).GetOneById(PatientId)
                          If patient Is Nothing Then Throw New Exception("Invalid PatientId")
                          Return ToMailbox("Patient Email", patient.FullName, patient.Email)
                      End Function, emailType, memberName, batchId)
    End Function

    Public Function Send([to] As String, emailType As SmtpServer.EmailTypes,
                         <CallerMemberName> Optional memberName As String = "",
                         Optional batchId As Guid = Nothing) As EmailSmsItem
        Return DoSend(Function() ToMailbox("To email", [to], [to]), emailType, memberName, batchId)
    End Function

    Public Function Send([to] As EmailAddress, emailType As SmtpServer.EmailTypes,
                         <CallerMemberName> Optional memberName As String = "",
                         Optional batchId As Guid = Nothing) As EmailSmsItem
        Return DoSend(Function() ToMailbox("To email", [to].Name, [to].Email), emailType, memberName, batchId)
    End Function

    Public Function Send([to] As MailboxAddress, emailType As SmtpServer.EmailTypes,
                         <CallerMemberName> Optional memberName As String = "",
                         Optional batchId As Guid = Nothing) As EmailSmsItem
        Return DoSend(Function() [to], emailType, memberName, batchId)
    End Function

    ''' <summary>
    ''' Sends to the practice's own address through the server for EmailType.
    ''' </summary>
    Public Function SendToPractice(<CallerMemberName> Optional memberName As String = "",
                                   Optional batchId As Guid = Nothing) As EmailSmsItem
        Return DoSend(Function() ToMailbox("To email", Config.SystemSettings.PracticeName, Config.SystemSettings.PracticeEmail), EmailType, memberName, batchId)
    End Function

    ''' <summary>
    ''' Broadcasts that an item's status changed, the same way rendered documents are announced.
    ''' </summary>
    Public Shared Sub NotifyEsiChanges(esi As EmailSmsItem)
        Dim attrs As New Specialized.NameValueCollection From {{"Collection", "EmailSmsItem"}, {"Id", esi.EmailSmsItemID.ToString}}
        Udp.SlEventsService.SharedSlEventsService.Send(Udp.SlEventTypes.EmailSmsItem, esi.PatientID, attrs)
    End Sub

    Private Function DoSend(getTo As Func(Of MailboxAddress), emailType As SmtpServer.EmailTypes, memberName As String, batchId As Guid) As EmailSmsItem
        Dim ss As DAL.Models.SystemSettings = Config.SystemSettings
        Dim item As New EmailSmsItem

        ' The record is saved as Created before anything can fail, so every failure updates a stored row.
        With item
            .SetMessageCategory(emailType)
            .SetMessageType(EmailSmsItem.MessageTypes.Email)
            .GeneratedBy = If(String.IsNullOrWhiteSpace(GeneratedBy), memberName, GeneratedBy)
            .SetStatus(EmailSmsItemState.Statuses.Created, $"By {.GeneratedBy}")
            .PatientID = PatientId
            .SetBatchId(batchId)
            .From = If(ss.PracticeEmail, "")
            .To = ""
            .SetSubject(Subject)
            .Save(True)
        End With

        Try
            Dim toAddress As MailboxAddress = getTo()
            Dim templateMerge As New Merge With {.PatientId = PatientId}
            Dim message As New MimeMessage With {
                .Subject = templateMerge.CreateFromTemplate(If(Subject, "")),
                .Body = New TextPart("plain") With {.Text = templateMerge.CreateFromTemplate(If(Body, ""))},
                .MessageId = MimeKit.Utils.MimeUtils.GenerateMessageId()
            }
            message.From.Add(ToMailbox("From email", GetFromName(ss), ss.PracticeEmail))
            message.To.Add(toAddress)
            If CcToPractice Then message.Cc.Add(ToMailbox("CC email", ss.PracticeName, ss.PracticeEmail))

            With item
                .From = message.From.ToString
                .SetTo(toAddress.Address, message.Cc.Mailboxes.Select(Function(m) m.Address).ToList, New List(Of String))
                .SetSubject(message.Subject)
                .SetBody(message.TextBody)
                .MessageId = message.MessageId
            End With

            Dim server = SmtpServer.GetCurrent(emailType, 10)
            If server Is Nothing Then Throw New Exception($"No SMTP server is set up for {emailType} e-mail")
            Dim host As String = If(ConfigurationManager.AppSettings($"SmtpHost.{server.ServerName}"),
                                    If(SesSmtpHosts.ContainsKey(server.ServerName), SesSmtpHosts(server.ServerName), server.ServerName))
            Dim hostAndPort = host.Split(":"c)
            Dim port As Integer = If(hostAndPort.Length > 1, CInt(hostAndPort(1)), If(server.Port > 0, server.Port, 587))
            Using client As New SmtpClient
                client.Connect(hostAndPort(0), port, SecureSocketOptions.Auto)
                ' Servers without a username take mail unauthenticated.
                If Not String.IsNullOrWhiteSpace(server.Username) Then client.Authenticate(server.Username, server.Password)
                client.Send(message)
                client.Disconnect(True)
            End Using

            item.SetStatus(EmailSmsItemState.Statuses.Sent, $"Sent via {host}")
            item.Save(True)
        Catch ex As Exception
            item.SetStatus(EmailSmsItemState.Statuses.Error, ex.Message)
            item.Save(True)
            Config.LogAndReportError(ex, New List(Of String) From {$"EmailSmsItemID: {item.EmailSmsItemID}", $"EmailType: {emailType}"})
            Throw
        End Try

        Return item
    End Function

    Private Function GetFromName(ss As DAL.Models.SystemSettings) As String
        Select Case From
            Case FromOptions.Billing
                Return $"{ss.PracticeName} Billing"
            Case FromOptions.Accounts
                Return $"{ss.PracticeName} Accounts"
            Case Else
                Return ss.PracticeName
        End Select
    End Function

    ''' <summary>
    ''' A blank address gives "{kind} is not valid (blank)" and a malformed one "{kind} is not valid: {address}".
    ''' </summary>
    Private Shared Function ToMailbox(kind As String, name As String, address As String) As MailboxAddress
        If String.IsNullOrWhiteSpace(address) Then Throw New Exception($"{kind} is not valid (blank)")
        Try
            Return New MailboxAddress(System.Text.Encoding.UTF8, If(name, address.Trim), address.Trim)
        Catch ex As ParseException
            Throw New Exception($"{kind} is not valid: {address}", ex)
        End Try
    End Function
End Class
