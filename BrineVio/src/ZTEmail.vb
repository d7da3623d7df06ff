' Builds and sends patient notifications about problem payments on a NeedsToPay record, by email
' and by SMS. SendMessages picks a template by ZtEmailType. It composes a plain-text body through
' one of the private message builders and emails the patient, then sends an SMS for every type
' except the expiry warning. SendRetryableSms and SendPermanentFailureSms compose SMS text from
' the amount, due date and failure reason, and the permanent case also emails an alert to the
' practice alone. Every public entry point returns at once in debug mode. Each send helper catches
' and reports its own exceptions, so a failed email does not stop the SMS that follows it.
Imports EmailSms
Imports DAL.Models

Public Class ZTEmail
    ''' <summary>
    ''' Each case builds a subject and a body, emails the patient and, except for CcExpiryWarning,
    ''' sends an SMS. The meaning of message depends on the case: it is prepended for the expiry and
    ''' declined cards, it becomes the failure reason for an invalid card, and the PayPal and eWay
    ''' cases ignore it. A mailOption matching no case sends nothing.
    ''' </summary>
    Public Shared Sub SendMessages(ntp As DAL.Models.NeedsToPay, Optional message As String = "", Optional mailOption As ZtEmailType = ZtEmailType.CcExpiryWarning, Optional bankResponse As String = "")
        ' Check if Development Testing Mode is enabled
        If modLocalSettings.IsDebugMode() Then
            Exit Sub
        End If

        Try
            ' Every patient and practice field used below comes from this wrapper, and an
            ' exception while building it lands in the catch at the end.
            Dim ntpPatient As New ZtEmailPatient(ntp)

            Dim subject As String
            Dim mailMessage As String

            Select Case mailOption
                Case ZtEmailType.CcExpiryWarning
                    subject = (ntpPatient.PracticeName & " - Your credit card is expiring soon")
                    mailMessage = CC_ExpiryWarningMessage(message, ntpPatient, ntp)
                    ' False keeps the practice from being copied on a warning; all the failure
                    ' cases below pass True.
                    SendEmail(subject, mailMessage, ntpPatient, False)

                Case ZtEmailType.CcDeclined
                    subject = ntpPatient.PracticeName & " - Credit card payment for " & ntpPatient.PatientName & " was declined by the bank"
                    mailMessage = CC_DeclinedMessage(message, ntpPatient, ntp, bankResponse)
                    SendEmail(subject, mailMessage, ntpPatient, True)

                    ' The amount is joined to "$" by default string conversion, not currency
                    ' formatting, so a PendingAmount of 120.5 reads "$120.5" here but "$120.50" in
                    ' the email body.
                    Dim smsMessage = "Your credit card payment for $" & ntpPatient.PendingAmount & " was declined by your bank. Please contact " & ntpPatient.PracticeName & " on " & ntpPatient.PracticePhone
                    ' SendEmail catches its own exceptions, so this SMS is still attempted when
                    ' the email above failed.
                    SendSms(ntpPatient, smsMessage)

                Case ZtEmailType.CcInvalidCard
                    subject = ntpPatient.PracticeName & " - Unable to process credit card payment for " & ntpPatient.PatientName
                    mailMessage = CC_InvalidCardMessage(message, ntpPatient, ntp)
                    SendEmail(subject, mailMessage, ntpPatient, True)

                    Dim smsMessage = "Your credit card payment for $" & ntpPatient.PendingAmount & " could not be processed. Please contact " & ntpPatient.PracticeName & " on " & ntpPatient.PracticePhone
                    SendSms(ntpPatient, smsMessage)

                Case ZtEmailType.PpDeclined
                    subject = (ntpPatient.PracticeName & " - Unable to process PayPal payment for " & ntpPatient.PatientName)
                    mailMessage = PP_DeclinedMessage(ntpPatient, ntp, bankResponse)
                    SendEmail(subject, mailMessage, ntpPatient, True)

                    Dim smsMessage = "Your PayPal payment for $" & ntpPatient.PendingAmount & " could not be processed. Please contact " & ntpPatient.PracticeName & " on " & ntpPatient.PracticePhone
                    SendSms(ntpPatient, smsMessage)

                Case ZtEmailType.eWayDeclined
                    subject = ntpPatient.PracticeName & " - Unable to process payment for " & ntpPatient.PatientName
                    mailMessage = eWay_DeclinedMessage(ntpPatient, ntp, bankResponse)
                    SendEmail(subject, mailMessage, ntpPatient, True)

                    Dim smsMessage = "Your Credit Card payment for $" & ntpPatient.PendingAmount & " could not be processed. Please contact " & ntpPatient.PracticeName & " on " & ntpPatient.PracticePhone
                    SendSms(ntpPatient, smsMessage)
            End Select
        Catch ex As Exception
            ' The report carries the call's arguments plus the record id, so the failing
            ' notification can be traced without the built text.
            Dim additionalInfo = New List(Of String)
            additionalInfo.Add($"message: {message}")
            additionalInfo.Add($"ccDetails: {ntp.NeedstoPayID}")
            additionalInfo.Add($"mailOption: {mailOption}")
            additionalInfo.Add($"bankResponse: {bankResponse}")
            ztpEventLog.LogAndReportException("ZtEmail - SendMessages", ex, additionalInfo.ToArray())
        End Try
    End Sub

    ''' <summary>
    ''' An empty or whitespace MobilePhone ends the call with nothing sent and nothing logged. The
    ''' Sms object is addressed through PatientId; the phone number serves only as this gate.
    ''' </summary>
    Private Shared Sub SendSms(patient As ZtEmailPatient, smsMessage As String)
        If String.IsNullOrWhiteSpace(patient.MobilePhone) Then
            Exit Sub
        End If
        Try
            With New EmailSms.Sms
                .PatientId = patient.PatientId
                .Message = smsMessage
                .GeneratedBy = "VelbeDex Service"
                .EmailType = SmtpServer.GetDefaultSmsSmtp
                .SendToPatient("SendSms", Nothing)
            End With
        Catch ex As Exception
            ' The comparison is exact equality, so any other wording of this error, even a slight
            ' one, is reported as a real failure.
            If ex.Message = "SMS Provider not configured" Then
                ' This is due to Practice not having a setup done there. So we should not log these.
            Else
                Dim additionalInfo = New List(Of String)
                additionalInfo.Add($"smsMessage: {smsMessage}")
                additionalInfo.Add($"patient is nothing: {patient Is Nothing}")
                AppendPatientToAdditionalInfo(patient, additionalInfo)
                ztpEventLog.LogAndReportException("ZTEmail - SendSms", ex, additionalInfo.ToArray())
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Adds identifying patient details to a failure report. A Nothing patient adds nothing,
    ''' because the caller has already recorded that flag.
    ''' </summary>
    Private Shared Sub AppendPatientToAdditionalInfo(patient As ZtEmailPatient, additionalInfo As List(Of String))
        If patient Is Nothing Then
            Exit Sub
        End If
        ' The full name comes from a fresh load of the Patient record by PatientId, not from the
        ' wrapper's PatientName.
        Dim newPatient = DAL.Models.Patient.GetOneById(patient.PatientId)
        additionalInfo.Add($"PatientID: {patient.PatientId}")
        additionalInfo.Add($"MobilePhone: {patient.MobilePhone}")
        additionalInfo.Add($"Patient name: {newPatient.FullName()}")
    End Sub

    ''' <summary>
    ''' Every email is sent from the billing address as the PT_Bill type and addressed through
    ''' PatientId. ccToPractice decides whether the practice also receives a copy.
    ''' </summary>
    Private Shared Sub SendEmail(subject As String, message As String, patient As ZtEmailPatient, ccToPractice As Boolean)
        Try
            With New EmailSms.Email
                .Subject = subject
                .Body = message
                .From = EmailSms.Email.FromOptions.Billing
                .CcToPractice = ccToPractice 'Send a copy of the message to the PMS email address

                .PatientId = patient.PatientId
                .GeneratedBy = "VelbeDex Service"
                .Send(DAL.Models.SmtpServer.EmailTypes.PT_Bill, "SendEmail", Nothing)
            End With
        Catch ex As Exception
            Dim additionalInfo = New List(Of String)
            additionalInfo.Add($"subject: {subject}")
            additionalInfo.Add($"message: {message}")
            additionalInfo.Add($"patient is nothing: {patient Is Nothing}")
            AppendPatientToAdditionalInfo(patient, additionalInfo)

            ' Avoid swamping Slack with unhelpful alerts:
            Dim allowedToFails = New List(Of String) From {
                "Patient Email is not valid"
            }
            ' The match is a substring test, so any message containing a listed phrase goes only
            ' to the file log; every other failure is reported. To silence another error, add its
            ' phrase to the list.
            If allowedToFails.Any(Function(ignore) ex.Message.Contains(ignore)) Then
                ztpEventLog.WriteToFileLog("ZTEmail - SendEmail", ex, additionalInfo.ToArray())
            Else
                ztpEventLog.LogAndReportException("ZTEmail - SendEmail", ex, additionalInfo.ToArray())
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Send SMS for retryable payment failures (temporary errors)
    ''' </summary>
    Public Shared Sub SendRetryableSms(ntp As DAL.Models.NeedsToPay, failureReason As String, daysToRetry As Integer, isFinalRetry As Boolean)
        ' The debug gate works as it does in SendMessages: no text is built and no SMS is sent.
        If modLocalSettings.IsDebugMode() Then
            Exit Sub
        End If

        Try
            ' Only PatientId and MobilePhone from this wrapper are used, inside SendSms; the
            ' amount and date are read straight from ntp.
            Dim ntpPatient As New ZtEmailPatient(ntp)

            ' Calculate when retry will occur
            Dim retryDateStr As String = If(daysToRetry = 1, "tomorrow at 8am", $"in {daysToRetry} days at 8am")

            ' Determine message based on retry stage
            ' For example, daysToRetry 1 gives "We'll retry tomorrow at 8am." and daysToRetry 3
            ' with isFinalRetry gives "Final retry in 3 days at 8am." The 8am is fixed text, not
            ' read from any schedule.
            Dim retryMessage = If(isFinalRetry, $"Final retry {retryDateStr}.", $"We'll retry {retryDateStr}.")

            ' Format due date
            Dim dueDateStr = modLocalSettings.FormatLocalDate(ntp.Date)

            ' Format SMS message
            Dim smsMessage = $"Payment of {ntp.Amount:c} due {dueDateStr} failed: '{failureReason}'. {retryMessage} Please ensure cleared funds available."

            ' For an Amount of 50, daysToRetry 2, isFinalRetry False and a reason of "Insufficient
            ' funds", the text reads "Payment of $50.00 due <date> failed: 'Insufficient funds'.
            ' We'll retry in 2 days at 8am. Please ensure cleared funds available." The currency
            ' symbol follows the current culture.
            SendSms(ntpPatient, smsMessage)
        Catch ex As Exception
            ' Only the record id is reported, since the SMS text is built inside this try.
            ztpEventLog.LogAndReportException("ZtEmail - SendRetryableSms", ex, $"ntpId: {ntp.NeedstoPayID}")
        End Try
    End Sub

    ''' <summary>
    ''' Send SMS for permanent payment failures (business errors or retries exhausted)
    ''' </summary>
    Public Shared Sub SendPermanentFailureSms(ntp As DAL.Models.NeedsToPay, failureReason As String, retriesExhausted As Boolean, maxRetries As Integer)
        ' The debug gate suppresses both the patient SMS and the practice alert below.
        If modLocalSettings.IsDebugMode() Then
            Exit Sub
        End If

        Try
            Dim ntpPatient As New ZtEmailPatient(ntp)
            Dim dueDateStr = modLocalSettings.FormatLocalDate(ntp.Date)

            ' Send SMS to patient
            Dim smsMessage As String
            ' When retries are exhausted, the SMS gives the retry count instead of the reason;
            ' maxRetries 1 gives "after 1 retry" and 3 gives "after 3 retries". The reason still
            ' reaches the practice email.
            If retriesExhausted Then
                Dim retryWord = If(maxRetries = 1, "retry", "retries")
                smsMessage = $"Payment of {ntp.Amount:c} due {dueDateStr} has failed after {maxRetries} {retryWord}. Please contact us to resolve."
            Else
                smsMessage = $"Payment of {ntp.Amount:c} due {dueDateStr} failed: '{failureReason}'. Please contact us to update your payment details."
            End If
            ' SendSms swallows its own failures and skips patients without a mobile number, so the
            ' practice alert below is sent either way.
            SendSms(ntpPatient, smsMessage)

            ' Send internal alert to practice
            Dim subject = $"{ntpPatient.PracticeName} - VelbeDex payment permanently failed for {ntpPatient.PatientName}"
            ' The alert always lists the amount, due date and reason. The retries line is added
            ' only when retriesExhausted is True, with the same singular/plural choice as the SMS.
            Dim message As New Text.StringBuilder()
            message.AppendLine($"VelbeDex payment for {ntpPatient.PatientName} has permanently failed.")
            message.AppendLine()
            message.AppendLine($"Amount: {ntp.Amount:C}")
            message.AppendLine($"Due Date: {dueDateStr}")
            message.AppendLine($"Reason: {failureReason}")
            If retriesExhausted Then
                message.AppendLine($"Retries exhausted ({maxRetries} {If(maxRetries = 1, "retry", "retries")}).")
            End If
            message.AppendLine()
            message.AppendLine("Please contact the patient to arrange alternative payment.")

            ' The patient does not receive this email; it goes to the practice alone.
            SendPracticeOnlyEmail(subject, message.ToString())
        Catch ex As Exception
            ztpEventLog.LogAndReportException("ZtEmail - SendPermanentFailureSms", ex, $"ntpId: {ntp.NeedstoPayID}")
        End Try
    End Sub

    ''' <summary>
    ''' Send an internal alert email to the practice (bills expected department) only, not to the patient
    ''' </summary>
    Private Shared Sub SendPracticeOnlyEmail(subject As String, message As String)
        ' No PatientId is set here, so addressing rests entirely on SendToPractice. A failure is
        ' reported with only the subject attached.
        Try
            With New Email
                .Subject = subject
                .Body = message
                .From = Email.FromOptions.Billing
                .GeneratedBy = "VelbeDex Service"
                .SendToPractice("SendPracticeOnlyEmail", Nothing)
            End With
        Catch ex As Exception
            ztpEventLog.LogAndReportException("ZTEmail - SendPracticeOnlyEmail", ex, $"subject: {subject}")
        End Try
    End Sub

    ''' <summary>
    ''' Layout of the expiry warning: the optional caller text, a contact request, a stored-card
    ''' block, practice contact lines and a closing footer. The card number is masked to its last
    ''' four characters, so "4111111111111111" shows as "**** **** **** 1111". The expiry is shown
    ''' as month/year straight from ntp.
    ''' </summary>
    Private Shared Function CC_ExpiryWarningMessage(message As String, patient As ZtEmailPatient, ntp As DAL.Models.NeedsToPay) As String
        ' A non-empty caller message gets two line breaks after it. An empty one adds nothing
        ' here, and the body then begins with the blank lines added next.
        If message <> "" Then message = message & vbNewLine & vbNewLine

        message = message & vbNewLine & vbNewLine & "Please contact us to update your credit card details"
        message = message & vbNewLine

        message = message & vbNewLine & "Stored credit card details"
        message = message & vbNewLine & "----------------------------"

        message = message & vbNewLine & "Name of Card Holder : " & patient.CcHolderName.Trim
        message = message & vbNewLine & "Card Number : **** **** **** " & Right(patient.CcNumber.Trim, 4)
        message = message & vbNewLine & "Expiry Date : " & ntp.CCExpiryMonth & "/" & ntp.CCExpiryYear

        message = message & vbNewLine & vbNewLine
        message = message & vbNewLine & patient.PracticeName
        message = message & vbNewLine & patient.PracticeAddress
        message = message & vbNewLine & patient.PracticeEmail
        message = message & vbNewLine & patient.PracticePhone
        message = message & vbNewLine
        message = message & vbNewLine & vbNewLine & "******** End of Email *********"
        message = message & vbNewLine & vbNewLine & "This is an automatically generated email"

        Return message
    End Function

    ''' <summary>
    ''' Uses the same layout as the expiry warning, plus the pending amount formatted with "C" and
    ''' bankResponse as the failure reason. The holder name is not trimmed here, unlike in the
    ''' expiry warning.
    ''' </summary>
    Private Shared Function CC_DeclinedMessage(message As String, patient As ZtEmailPatient, ntp As DAL.Models.NeedsToPay, bankResponse As String) As String
        If message <> "" Then message = message & vbNewLine & vbNewLine
        message = message & "Credit card payment for " & patient.PatientName
        message = message & " at " & patient.PracticeName & " was declined by the bank."
        message = message & vbNewLine
        message = message & vbNewLine & "Please contact us on " & patient.PracticePhone & " to resolve the matter."
        message = message & vbNewLine
        message = message & vbNewLine & "Transaction Details"
        message = message & vbNewLine & "----------------------------"

        message = message & vbNewLine & "Name of Card Holder : " & patient.CcHolderName
        message = message & vbNewLine & "Card Number : **** **** **** " & Right(patient.CcNumber.Trim, 4)
        message = message & vbNewLine & "Expiry Date : " & ntp.CCExpiryMonth & "/" & ntp.CCExpiryYear

        message = message & vbNewLine & "Pending Amount : " & patient.PendingAmount.ToString("C")
        message = message & vbNewLine & "Reason for failure: " & bankResponse
        message = message & vbNewLine & vbNewLine
        message = message & vbNewLine & patient.PracticeName
        message = message & vbNewLine & patient.PracticeAddress
        message = message & vbNewLine & patient.PracticeEmail
        message = message & vbNewLine & patient.PracticePhone
        message = message & vbNewLine & vbNewLine & "******** End of Email *********"
        message = message & vbNewLine & vbNewLine & "This is an automatically generated email"

        Return message
    End Function

    ''' <summary>
    ''' The message argument is not prepended here; it appears only as the "Reason for failure"
    ''' line. A blank or whitespace CcNumber prints "Not set" instead of masked digits.
    ''' </summary>
    Private Shared Function CC_InvalidCardMessage(message As String, patient As ZtEmailPatient, ntp As DAL.Models.NeedsToPay) As String
        Dim msg = "Credit card payment for " & patient.PatientName
        msg = msg & " at " & patient.PracticeName & " could not be processed."
        msg = msg & vbNewLine
        msg = msg & vbNewLine & "Please contact us on " & patient.PracticePhone & " to resolve the matter."
        msg = msg & vbNewLine
        msg = msg & vbNewLine & "Transaction Details"
        msg = msg & vbNewLine & "----------------------------"

        msg = msg & vbNewLine & "Name of Card Holder : " & patient.CcHolderName
        msg = msg & vbNewLine & "Card Number : " & If(String.IsNullOrWhiteSpace(patient.CcNumber), "Not set", "**** **** **** " & Right(patient.CcNumber.Trim, 4))
        msg = msg & vbNewLine & "Expiry Date : " & ntp.CCExpiryMonth & "/" & ntp.CCExpiryYear

        msg = msg & vbNewLine & "Pending Amount : " & patient.PendingAmount.ToString("C")
        msg = msg & vbNewLine & "Reason for failure: " & message
        msg = msg & vbNewLine & vbNewLine
        msg = msg & vbNewLine & patient.PracticeName
        msg = msg & vbNewLine & patient.PracticeAddress
        msg = msg & vbNewLine & patient.PracticeEmail
        msg = msg & vbNewLine & patient.PracticePhone
        msg = msg & vbNewLine & vbNewLine & "******** End of Email *********"
        msg = msg & vbNewLine & vbNewLine & "This is an automatically generated email"

        Return msg
    End Function

    ''' <summary>
    ''' Carries no card details; the transaction block holds the patient name, the pending amount
    ''' and bankResponse.
    ''' </summary>
    Private Shared Function PP_DeclinedMessage(patient As ZtEmailPatient, ntp As DAL.Models.NeedsToPay, bankResponse As String) As String
        Dim message = "PayPal payment for " & patient.PatientName
        message = message & " at " & patient.PracticeName & " was unable to be processed."
        message = message & vbNewLine
        message = message & vbNewLine & "Please contact us on " & patient.PracticePhone & " to resolve the matter."
        message = message & vbNewLine
        message = message & vbNewLine & "Transaction Details"
        message = message & vbNewLine & "----------------------------"
        message = message & vbNewLine & "Patient : " & patient.PatientName
        message = message & vbNewLine & "Pending Amount : " & patient.PendingAmount.ToString("C")
        message = message & vbNewLine & "Reason for failure: " & bankResponse

        message = message & vbNewLine & vbNewLine
        message = message & vbNewLine & patient.PracticeName
        message = message & vbNewLine & patient.PracticeAddress
        message = message & vbNewLine & patient.PracticeEmail
        message = message & vbNewLine & patient.PracticePhone
        message = message & vbNewLine & vbNewLine & "******** End of Email *********"
        message = message & vbNewLine & vbNewLine & "This is an automatically generated email"

        Return message
    End Function

    ''' <summary>
    ''' Builds the same structure as PP_DeclinedMessage with a StringBuilder, so each line ends with
    ''' a newline instead of starting with one. The footer marker and the automatic-email note sit
    ''' on adjacent lines, with no blank line between them.
    ''' </summary>
    Private Shared Function eWay_DeclinedMessage(patient As ZtEmailPatient, ntp As DAL.Models.NeedsToPay, bankResponse As String) As String
        Dim message As New Text.StringBuilder()

        message.AppendFormat("Credit card payment for {0}", patient.PatientName)
        message.AppendFormat(" at {0} was unable to be processed.", patient.PracticeName)
        message.AppendLine()
        message.AppendFormat("Please contact us on {0} to resolve the matter.", patient.PracticePhone)

        message.AppendLine()
        message.AppendLine()
        message.AppendLine("Transaction Details")
        message.AppendLine("----------------------------")

        message.AppendFormat("Patient : {0}", patient.PatientName)
        message.AppendLine
        ' "{0:C}" formats the amount the way ToString("C") does in the other builders.
        message.AppendFormat("Pending Amount : {0:C}", patient.PendingAmount)
        message.AppendLine
        message.AppendFormat("Reason for failure: {0}", bankResponse)
        message.AppendLine()
        message.AppendLine()
        message.AppendLine(patient.PracticeName)
        message.AppendLine(patient.PracticeAddress)
        message.AppendLine(patient.PracticeEmail)
        message.AppendLine(patient.PracticePhone)
        message.AppendLine()
        message.AppendLine("******** End of Email *********")
        message.AppendLine("This is an automatically generated email")

        Return message.ToString
    End Function
End Class
