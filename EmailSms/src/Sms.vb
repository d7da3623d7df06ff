Imports System.Runtime.CompilerServices
Imports System.Text
Imports DAL
Imports DAL.Models

''' <summary>
''' Builds and sends one SMS for the set Message, saving an EmailSmsItem record whose status tracks
''' each step.
''' </summary>
Public Class Sms
    Public Property Message As String
    Public Property UserId As Guid
    Public Property PatientId As Guid
    Public Property AppointmentId As Guid
    Public Property EmailType As SmtpServer.EmailTypes
    Public Property GeneratedBy As String

    Private _patient As Patient  ' Reference to the patient when sent via PatientId

    ''' <summary>
    ''' GetPatientMobile runs before Send's Try, so an unknown PatientId throws to the caller and no
    ''' EmailSmsItem is saved.
    ''' </summary>
    Public Function SendToPatient(<CallerMemberName> Optional memberName As String = "",
                                  Optional batchId As Guid = Nothing) As EmailSmsItem

        Dim mobileNumber As String = GetPatientMobile()
        Return Send(mobileNumber, memberName, batchId)

    End Function

    ''' <summary>
    ''' Any failure inside the Try is saved as an Error status and the record is returned rather
    ''' than thrown.
    ''' </summary>
    Public Function Send(mobileNumber As String,
                         <CallerMemberName> Optional memberName As String = "",
                         Optional batchId As Guid = Nothing) As EmailSmsItem

        ' The number and gateway conversions read Config.SystemSettings, not this cached instance,
        ' so the two can hold different values.
        Dim ss As DAL.Models.SystemSettings = DAL.Models.SystemSettings.GetCachedSystemSettings(10)
        Dim smsItem As New DAL.Models.EmailSmsItem

        ' The record is saved as Created before merging or sending, so every later failure
        ' updates an existing row with an EmailSmsItemID.
        Try

            ' Initialise the record
            With smsItem
                .SetMessageCategory(SmtpServer.EmailTypes.General)
                .SetMessageType(EmailSmsItem.MessageTypes.Sms)
                ' A GeneratedBy set on this object takes precedence over the calling member's
                ' name.
                .GeneratedBy = If(String.IsNullOrWhiteSpace(GeneratedBy), memberName, GeneratedBy)
                .SetStatus(EmailSmsItemState.Statuses.Created, $"By {.GeneratedBy}")
                .PatientID = PatientId
                .SetBatchId(batchId)
                .From = ss.PracticeName
                ' This is the raw number. It is replaced by the E.164 form only once a send
                ' succeeds.
                .To = CleanString(mobileNumber, "", False)
                .SetSubject(Message)
                .Save(True)
            End With

            ' Merge 
            Dim templateMerge As New Merge With {
                .UserId = Me.UserId,
                .PatientId = Me.PatientId,
                .AppointmentId = Me.AppointmentId
            }
            Dim merged As String = templateMerge.CreateFromTemplate(Message)

            ' Add any signature
            Dim signature As String = ss.SMSSignature.Trim
            Dim body As String = If(String.IsNullOrWhiteSpace(signature),
                                    merged,
                                    $"{merged} - {signature}")

            ' The body is checked after the signature is appended, so a blank merge still passes
            ' if a signature is set.
            If String.IsNullOrWhiteSpace(body) Then
                smsItem.SetStatus(EmailSmsItemState.Statuses.Error, "SMS body is empty after merge")
                smsItem.Save(True)
                Return smsItem
            End If

            If String.IsNullOrWhiteSpace(mobileNumber) Then
                smsItem.SetStatus(EmailSmsItemState.Statuses.Error, "Patient has no mobile number")
                smsItem.Save(True)
                Return smsItem
            End If

            ' We need a full intl phone number in E.164 format
            Dim e164PhoneNumber As String = NumberToE164(mobileNumber)
            Dim patientDescription As String = If(_patient Is Nothing, mobileNumber, _patient.FullName)

            ' Choose the type of SMS sending (Rendavio API via either http or via email to a local gateway)
            Select Case ss.SmsServerType

                Case "Rendavio"

                    ' For Rendavio we need the patient. If patient is not NULL then we pass all patient details to Rendavio
                    Dim patientRendavio As Patient = ObjectCrud(Of Patient).GetOneById(Me.PatientId)
                    Dim rendavioActions As New Rendavio.Actions(ss.RendavioApiKey, False)
                    If patientRendavio Is Nothing Then
                        ' Not related to a patient (probably a general SMS or test)
                        rendavioActions.SendSms("", "", "", e164PhoneNumber, body)
                    Else
                        ' Attempt to send to patient
                        rendavioActions.SendSms(patientRendavio.RendavioClientId, patientRendavio.KnownAs, patientRendavio.LastName, e164PhoneNumber, body)
                    End If

                    ' Successful - log result
                    With smsItem
                        .SetSubject(body)
                        .To = e164PhoneNumber
                        ' Sent means SendSms returned without throwing. Any exception goes to the
                        ' Catch and marks the record Error.
                        .SetStatus(EmailSmsItemState.Statuses.Sent, "Sent to Rendavio")
                        .Save(True)
                    End With

                Case Else

                    ' Default is Jabber for a  text message

                    ' If we can't send via Rendavio API we must have configured the SMS_Provider in settings
                    If String.IsNullOrWhiteSpace(ss.SMSProvider) OrElse ss.SMSProvider.Trim = "@sms.gateway.example" Then
                        Config.LogMessage("SMS Provider not configured", Nothing, 4)
                        smsItem.SetStatus(EmailSmsItemState.Statuses.Error, "SMS Provider not configured")
                        smsItem.Save(True)
                        Return smsItem
                    End If

                    ' We have the SMS_Provider configured an can send via email, creat email to send
                    Dim emailAddress As String = E164ToSmsEmail(e164PhoneNumber)
                    Dim mailAddress As System.Net.Mail.MailAddress
                    Try
                        ' A malformed gateway address raises FormatException here and is recorded
                        ' as an invalid provider. Other exceptions go to the outer Catch.
                        mailAddress = New System.Net.Mail.MailAddress(emailAddress)
                    Catch ex As System.FormatException
                        ' Invalid email address format
                        Config.LogMessage($"SMS Provider invalid: {ss.SMSProvider}", Nothing, 4)
                        smsItem.SetStatus(EmailSmsItemState.Statuses.Error, $"SMS Provider is invalid: '{ss.SMSProvider}'")
                        smsItem.Save(True)
                        Return smsItem
                    End Try

                    ' Create and send the Email
                    Dim gatewayEmail As New Email With {
                        .From = Email.FromOptions.Practice,
                        .Body = body,
                        .GeneratedBy = "SMS sending via SMTP"
                    }
                    ' This relies on MimeKit's explicit conversion from
                    ' System.Net.Mail.MailAddress.
                    gatewayEmail.Send(CType(mailAddress, MimeKit.MailboxAddress), EmailType, memberName, batchId)

                    ' Successful - log result
                    With smsItem
                        .SetSubject(body)
                        .To = e164PhoneNumber
                        .SetStatus(EmailSmsItemState.Statuses.Sent, $"Email sent to: {emailAddress}")
                        .Save(True)
                    End With

            End Select

        Catch ex As Exception
            smsItem.SetStatus(EmailSmsItemState.Statuses.Error, ex.Message)
            smsItem.Save(True)
            Config.LogAndReportError(ex,
                                     New List(Of String) From {
                                        $"EmailSmsItemID: {smsItem.EmailSmsItemID}",
                                        $"mobile: {mobileNumber}",
                                        $"SmsServerType: {ss.SmsServerType}",
                                        $"RendavioApiKey: {StringProcessing.ObfuscateText(ss.RendavioApiKey, 4)}"
                                    })
        End Try

        Return smsItem

    End Function

    ''' <summary>
    ''' Returns the patient's mobile number and also assigns the _patient variable
    ''' </summary>
    Private Function GetPatientMobile() As String
        _patient = ObjectCrud(Of Patient).GetOneById(Me.PatientId)
        If _patient Is Nothing Then Throw New Exception("Invalid PatientId")
        Return _patient.MobilePhone
    End Function

    Private Shared Sub ThrowInvalidMobileNumberEx(mobileNumber As String)
        Dim messageToDisplay As String = If(String.IsNullOrWhiteSpace(mobileNumber), "(blank)", mobileNumber)
        Throw New Exception($"Invalid Mobile Number: {messageToDisplay}")
    End Sub

    ''' <summary>
    ''' Converts a phone number to the E.164 standard
    ''' </summary>
    ''' <param name="mobileNumber">Mobile number in a common human-friendly format</param>
    Private Shared Function NumberToE164(mobileNumber As String) As String

        ' Throw execption if nothing
        If mobileNumber Is Nothing Then ThrowInvalidMobileNumberEx(mobileNumber)

        ' Remove all punatuation
        Dim sb As New StringBuilder()
        ' Only digits are kept, so spaces, brackets, dashes and any leading plus are dropped.
        For Each Ch As Char In mobileNumber
            If Char.IsDigit(Ch) Then
                sb.Append(Ch)
            End If
        Next
        Dim formatted As String = sb.ToString()

        ' Check length
        If Not ValidNumberLength(formatted) Then ThrowInvalidMobileNumberEx(mobileNumber)

        ' If starts with a plus, leave alone
        If formatted.Substring(0, 1) = "+" Then Return formatted

        ' If doesn't start with a zero, start with +
        If Not formatted.Substring(0, 1) = "0" Then Return $"+{formatted}"

        ' Starts with a zero, remove the starting zero and replace with the international code
        formatted = formatted.Remove(0, 1) ' Remove the starting zero
        ' For example, "0412 345 678" becomes "+" followed by the country code and "412345678".
        Return $"+{Config.SystemSettings.PhoneCountryCode}{formatted}"

    End Function

    ''' <summary>
    ''' Converts an E164 phone number into something we can send as a Jabber (Email) message using an SMS email gateway
    ''' </summary>
    Private Shared Function E164ToSmsEmail(e164 As String) As String

        ' Basic validation check
        If Not ValidNumberLength(e164) Then ThrowInvalidMobileNumberEx(e164)

        ' Remove any starting "+"
        Dim emailPrefix As String = e164.Substring(1, e164.Length - 1)

        ' We append the SmsServer address
        Dim smsServer As String = If(Config.SystemSettings.SMSProvider, "").Trim()
        If Not smsServer.StartsWith("@") Then smsServer = "@" & smsServer
        Return $"{emailPrefix}{smsServer}"

    End Function

    ''' <summary>
    ''' Converts a mobile number into an email for SMS via a gateway
    ''' </summary>
    Public Shared Function NumberToSmsEmail(mobileNumber As String) As String
        Dim formatted As String = NumberToE164(mobileNumber)
        Return E164ToSmsEmail(formatted)
    End Function

    Private Shared Function ValidNumberLength(number As String) As Boolean
        Const minLen As Integer = 8
        If String.IsNullOrEmpty(number) Then Return False
        ' Null or empty fails. Otherwise at least 8 characters are needed, and that count includes
        ' any "+".
        Return Not number.Length < minLen
    End Function

    ''' <summary>
    ''' Returns a short description of how many characters and SMS's a message is
    ''' </summary>
    Public Shared Function GetSmsDescription(message As String) As String
        Dim sb As New StringBuilder
        sb.AppendFormat("{0}", StringProcessing.PluralizeAsRequired(message.Length(), "character"))
        Dim numSMS As Integer = GetNumberOfSmsS(message)
        sb.AppendFormat(" ({0})", StringProcessing.PluralizeAsRequired(numSMS, "SMS"))
        Return sb.ToString()
    End Function

    Public Shared Function GetNumberOfSmsS(message As String) As Integer
        Dim numChars As Integer = message.Length()
        ' This assumes 160 characters per part, so 160 characters give 1 part, 200 give 2 and an
        ' empty message gives 0.
        Dim numSms As Integer = Math.Ceiling(numChars / 160)
        If message.Length() = 0 Then numSms = 0
        Return numSms
    End Function

    ''' <summary>
    ''' Any exception from the conversion, including a null or short number, gives False.
    ''' </summary>
    Public Shared Function IsValidMobileNumber(mobileNumber As String) As Boolean
        Try
            NumberToE164(mobileNumber)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the E.164 form, or Nothing when the number cannot be converted.
    ''' </summary>
    Public Shared Function CleanMobileNumber(mobileNumber As String) As String
        Try
            Return NumberToE164(mobileNumber)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
