Imports DAL
Imports DAL.Models
Imports DAL.StringProcessing
Imports DAL.DatabaseUtils
Imports ProgressSl
Imports System.ComponentModel
Imports System.Reflection
Imports System.Text
Imports Newtonsoft.Json

Public Class Ses
    Private Shared ReadOnly UrlRoot As String = If(System.Configuration.ConfigurationManager.AppSettings("SesUrlRoot"), "https://service.example")
    Private Shared ReadOnly UrlGetList As String = $"{UrlRoot}/ses/{{0}}"
    Private Shared ReadOnly UrlDeleteItem As String = $"{UrlRoot}/ses/{{0}}/{{1}}"

    ''' <summary>
    ''' Progress events from the reporter are forwarded through StatusUpdated.
    ''' </summary>
    Private WithEvents _progressReporter As Reporter

    Public Event StatusUpdated(status As ProgressChangedEventArgs)

    Private Sub ProgressReporter_ProgressChanged(status As ComponentModel.ProgressChangedEventArgs) Handles _progressReporter.ProgressChanged
        RaiseEvent StatusUpdated(status)
    End Sub

    Public Sub CheckForAndApplyUpdates()
        ' The lock allows only one caller to apply updates. It is taken with a ten-minute timeout,
        ' and when it is refused the error names the holder's machine and process if known.
        If Not Lock.GetLock(Lock.LockTypes.SesUpdate, New TimeSpan(0, 10, 0), Nothing) Then
            Dim lockHolder = Lock.GetOpenLock(Lock.LockTypes.SesUpdate, Nothing)
            If lockHolder Is Nothing Then Throw New Exception("Cannot acquire SesUpdate lock (holder unknown).")
            Throw New Exception($"Cannot acquire lock. In use on machine '{lockHolder.MachineName}', pid {lockHolder.Pid}")
        End If
        Try
            Dim ss = SystemSettings.GetCachedSystemSettings(10)
            Dim url = String.Format(UrlGetList, ss.PracticeID)
            Dim itemsFromServer As List(Of SesItem)
            Dim processedKeys As New HashSet(Of String)
            ' Each pass fetches again, and the loop ends when a fetch returns no items that were not
            ' already processed in this call. Items still on the server are skipped on later passes.
            Do
                itemsFromServer = Http.GetList(Of SesItem)(url).Where(Function(fetched) processedKeys.Add($"{fetched.PracticeId}|{fetched.Timestamp}|{fetched.MessageId}|{fetched.EventType}")).ToList
                ' The reporter is rebuilt for each fetched batch, so progress restarts at each
                ' pass. Because the field is WithEvents, the handler follows the new instance.
                _progressReporter = New Reporter(itemsFromServer.Count)

                ' Group by MessageId
                ' Within each group order by timestamp. (There might be a way to do this in a single query but I don't know SQL that well.)
                Dim groupedByEmail = itemsFromServer.OrderBy(Function(item) item.Timestamp).GroupBy(Function(item) item.MessageId).ToList

                For Each groupOfStatuses In groupedByEmail
                    ' All items in the group have same MessageId
                    Dim firstItem = groupOfStatuses.First
                    ' esi is Nothing when no sent message matches. The status update and save then
                    ' skip it, but bounce handling and deletion still run for every item.
                    Dim esi = ObjectCrud(Of EmailSmsItem).GetOne($"MessageId = '{Replace(firstItem.MessageId, "'", "''")}'", Nothing)
                    For Each item In groupOfStatuses
                        UpdateEsiStatus(esi, item)
                        CheckToDisableBouncedEmails(item)
                        DeleteItem(item)

                        _progressReporter.IncrementProgress()
                    Next
                    ' The message is saved and notified once per group, after all of its statuses
                    ' are applied, rather than once per status.
                    SaveAndNotifyEsiChanges(esi)
                Next
            Loop Until itemsFromServer.Count = 0
        Catch ex As Exception
            MyReportOrLog(ex)
        Finally
            ' Runs on success and on any error caught above, so the lock is always released.
            Lock.ReleaseLock(Lock.LockTypes.SesUpdate, Nothing, False)
        End Try
    End Sub

    ''' <summary>
    ''' Applies a single item without taking the lock. The message is saved before bounce handling.
    ''' If any step throws, the later steps are skipped, so the item is not deleted.
    ''' </summary>
    Public Shared Sub ApplyUpdate(item As SesItem)
        Try
            Dim esi = ObjectCrud(Of EmailSmsItem).GetOne($"MessageId = '{Replace(item.MessageId, "'", "''")}'", Nothing)
            UpdateEsiStatus(esi, item)
            SaveAndNotifyEsiChanges(esi)
            CheckToDisableBouncedEmails(item)
            DeleteItem(item)
        Catch ex As Exception
            MyReportOrLog(ex)
        End Try
    End Sub
    Private Shared Sub MyReportOrLog(ex As Exception)
        Config.ReportOrLog(ex, "The remote name could not be resolved: 'service.example'")
    End Sub

    Private Shared Sub UpdateEsiStatus(esi As EmailSmsItem, item As SesItem)
        If esi Is Nothing OrElse item Is Nothing Then Exit Sub

        ' Requires Info to have been assigned, since InfoParsed is set only by the Info setter.
        esi.SetStatus(item.EventType, item.InfoParsed.ToString, item.TimestampAsDate)
    End Sub

    Private Shared Sub SaveAndNotifyEsiChanges(esi As EmailSmsItem)
        If esi Is Nothing Then Exit Sub

        esi.Save(True)
        ' Notification follows the save, so listeners see the stored status.
        Email.NotifyEsiChanges(esi)
    End Sub

    ''' <summary>
    ''' Check if we have a recipient that has been bounced due to bad address.
    ''' If found, delete the recipient from the Email field and log it in the patient table.
    ''' </summary>
    ''' <param name="item"></param>
    Private Shared Sub CheckToDisableBouncedEmails(item As SesItem)
        If item Is Nothing Then Exit Sub

        Try
            ' The comparison is case-sensitive; only the exact value "bounce" goes on.
            If item.EventType <> "bounce" Then Exit Sub

            ' It is possible for the email address to come back in a robustly different format from
            ' what we sent it. For example an address in mixed case can come back in lower case. So
            ' it's always a safer bet to case neutralize any email addresses.

            ' Intermittent bounces are ignored, for example "Message Too Large". A retry should 
            ' make it through.
            If item.InfoParsed.BounceType = "Transient" Then Exit Sub

            Dim bouncedEmails = (From br In item.InfoParsed.BouncedRecipients Select br.EmailAddress).ToList
            DisableBouncedEmails(bouncedEmails)
        Catch ex As Exception
            ' Errors are reported and not rethrown, so the caller still deletes the item.
            Config.ReportError(ex, Nothing, 4)
        End Try
    End Sub

    Private Shared Sub DisableBouncedEmails(bouncedEmails As List(Of String))
        ' Need to disable any Parent that is set to receive emails with bad address.
        ' ... and any Patient.
        For Each bouncedEmail In bouncedEmails
            ' The families of these patients are messaged below. The list is rebuilt for each
            ' bounced address.
            Dim changedPatientIds As New List(Of Guid)

            ' First Patients
            Dim patients = ObjectCrud(Of Patient).GetList($"Email = '{CleanApostrophes(bouncedEmail)}'", Nothing)
            For Each bouncedPatient In patients
                With bouncedPatient
                    .AppendNote($"Bounced email removed from patient: {bouncedEmail}", True, "System")
                    .Email = ""
                    .Save(True)
                    changedPatientIds.Add(.PatientID)
                End With
            Next

            ' Now Parents
            Dim parents = ObjectCrud(Of Parent).GetList($"HomeEmail = '{CleanApostrophes(bouncedEmail)}' OR StatementEmail = '{CleanApostrophes(bouncedEmail)}'", Nothing)
            For Each bouncedParent In parents
                With bouncedParent
                    ' Both parent addresses are cleared and statements by email are turned off,
                    ' even when only one address matched.
                    .HomeEmail = ""
                    .StatementEmail = ""
                    .StatementsByEmail = False
                    .Save(True)
                    ' Also notify all patients of that Parent.
                    Dim patientsOfParent = ObjectCrud(Of Patient).GetList($"ParentID = '{bouncedParent.ParentID}'", Nothing)
                    patientsOfParent.ForEach(Sub(familyPatient)
                                                 With familyPatient
                                                     .AppendNote($"Bounced email removed from family: {bouncedEmail}", True, "System")
                                                     .Save(True)
                                                 End With
                                             End Sub)
                    Dim patientIdsOfParent = (From familyPatient In patientsOfParent Select familyPatient.PatientID).ToList
                    changedPatientIds.AddRange(patientIdsOfParent)
                End With
            Next

            ' Now let the parents of the relevant patients below about the situation.
            Dim uniqueIds = changedPatientIds.Distinct.ToList
            uniqueIds.ForEach(Sub(patientId)
                                  Dim pm As New PatientsMessage()
                                  With pm
                                      .Message = $"Email bounced and removed: {bouncedEmail}"
                                      .SetDeliverAt(PatientsMessage.DeliverAts.Now)
                                      .PatientID = patientId
                                      .Save(True)
                                  End With
                              End Sub)
        Next

    End Sub


    ''' <summary>
    ''' The server item is identified by practice ID and timestamp. Failures are reported and not
    ''' thrown, so processing continues.
    ''' </summary>
    Private Shared Sub DeleteItem(item As SesItem)
        If item Is Nothing Then Exit Sub

        Try
            Dim url = String.Format(UrlDeleteItem, item.PracticeId, item.Timestamp)
            Http.Delete(url, Nothing)
        Catch ex As Exception
            Config.ReportError(ex, New List(Of String) From {$"MessageId: {item.MessageId}"}, 4)
        End Try
    End Sub

    ''' <summary>
    ''' One delivery-status event as returned by the notification service. Info holds a nested JSON
    ''' string that is parsed into InfoParsed.
    ''' </summary>
    Public Class SesItem
        ' Example info:
        '{ 
        '   "feedbackId": "0101017f34f56bfb-8d9a1393-9082-4dfe-a40c-eabb9f9b354a-000000", 
        '   "userAgent": "Amazon Simple Notification Service Agent", 
        '   "ipAddress": "54.240.229.218", 
        '   "reportingMTA": "dsn; a8-14.smtp-out.amazonses.com" 
        '}
        Private _info As String
        <JsonProperty("info")>
        Public Property Info As String
            Get
                Return _info
            End Get
            Set(value As String)
                _info = value
                ' InfoParsed is rebuilt whenever Info is assigned, including during JSON
                ' deserialization. That is why it is marked JsonIgnore.
                InfoParsed = JsonConvert.DeserializeObject(Of InfoFields)(_info)
            End Set
        End Property

        <JsonProperty("eventType")>
        Public Property EventType As String

        '"expires": 1656191266 // Epoch seconds
        <JsonProperty("expires")>
        Public Property Expires As Long

        '"practiceId": "Test",
        <JsonProperty("practiceId")>
        Public Property PracticeId As String

        '"messageId": "45033205-47f1-45e3-8d45-d45e31ffa662",
        <JsonProperty("messageId")>
        Public Property MessageId As String

        '"timestamp": 1655122860110 // epoch millis for when the message was sent. Used to sort the messages
        ' to be returned in the order sent. (The worker will not change the timestamp value
        ' as this is the order they need to be processed.)
        <JsonProperty("timestamp")>
        Public Property Timestamp As Long

        <JsonIgnore>
        Public Property InfoParsed As InfoFields

        Public Function TimestampAsDate() As DateTime
            Return EpochToDateTime(Timestamp)
        End Function

        Private Function EpochToDateTime(epoch As Long) As DateTime
            ' Timestamp is in epoch milliseconds. For example, 1500 is 1.5 seconds after the Unix
            ' epoch, returned in local time.
            Return DateTimeOffset.FromUnixTimeMilliseconds(epoch).LocalDateTime
        End Function

        Public Class Recipient
            <JsonProperty("emailAddress")>
            Public Property EmailAddress As String

            <JsonProperty("action")>
            Public Property Action As String

            <JsonProperty("status")>
            Public Property Status As String

            <JsonProperty("diagnosticCode")>
            Public Property DiagnosticCode As String

            Public Overrides Function ToString() As String
                Dim items As New List(Of String) From {EmailAddress, Action, Status, DiagnosticCode}
                ' Blank parts are skipped. For example, with no DiagnosticCode the result is
                ' "address, failed, 5.1.1".
                Return String.Join(", ", (From item In items Where Not String.IsNullOrWhiteSpace(item)))
            End Function
        End Class

        Public Class InfoFields
            '{"feedbackId":"0101018e75bd3252-c242cbb9-cf04-4c81-85f6-48d21a187716-000000",
            ' "userAgent":"Amazon Simple Notification Service Agent",
            ' "ipAddress":"54.240.8.129",
            ' "reportingMTA":"dsn; a8-128.smtp-out.amazonses.com"}
            <JsonProperty("feedbackId")>
            Public Property FeedbackId As String

            <JsonProperty("userAgent")>
            Public Property UserAgent As String

            <JsonProperty("ipAddress")>
            Public Property IpAddress As String

            <JsonProperty("reportingMTA")>
            Public Property ReportingMta As String


            '{eventType: "Bounce", info: {feedbackId: "0101018d2103e09f-189a5ea8-57c2-4a27-a0ef-147091bd4073-000000",
            '   userAgent: "Amazon Simple Notification Service Agent",
            '   ipAddress: "54.240.7.251",
            '   reportingMTA: "dsn; a8-25.smtp-out.amazonses.com",
            '   bounceType: "Permanent",
            '   bouncedRecipients: [{
            '       action: "failed",
            '       status: "5.1.1"}],
            '   bounceSubType: "General",
            '   complainedRecipients: [],
            '   timestamp: "2019-06-19T17:49:01.770Z",
            '   processingTimeMillis: 4415}}

            <JsonProperty("bounceType")>
            Public Property BounceType As String

            <JsonProperty("bouncedRecipients")>
            Public Property BouncedRecipients As List(Of Recipient)

            <JsonProperty("bounceSubType")>
            Public Property BounceSubType As String

            <JsonProperty("complainedRecipients")>
            Public Property ComplainedRecipients As List(Of Recipient)

            <JsonProperty("complaintSubType")>
            Public Property ComplaintSubType As String

            <JsonProperty("complaintFeedbackType")>
            Public Property ComplaintFeedbackType As String


            <JsonProperty("arrivalDate")>
            Public Property ArrivalDate As String

            <JsonProperty("processingTimeMillis")>
            Public Property ProcessingTimeMillis As String

            <JsonProperty("smtpResponse")>
            Public Property SmtpResponse As String

            <JsonProperty("reason")>
            Public Property Reason As String

            <JsonProperty("link")>
            Public Property Link As String


            '{ eventType: "Delivery", info: {
            '   smtpResponse: "250 2.6.0 Message received",
            '   processingTimeMillis: 4054,
            '   reportingMTA: "dsn; a8-44.smtp-out.amazonses.com",
            '   timestamp: "2019-06-20T11:45:17.153Z",
            '   feedbackId: "0101018d2f40716d-54da57ee-3beb-4fef-bc60-7acb955e4912-000000"}
            '}'

            <JsonProperty("delayType")>
            Public Property DelayType As String

            <JsonProperty("delayedRecipients")>
            Public Property DelayedRecipients As List(Of Recipient)

            <JsonProperty("expirationTime")>
            Public Property ExpirationTime As String


            Public Overrides Function ToString() As String
                ' GetProperties returns properties in no guaranteed order, so line order in the
                ' output may vary.
                Dim fields As PropertyInfo() = Me.[GetType]().GetProperties()
                Dim sb As New StringBuilder
                For Each field As PropertyInfo In fields
                    Dim value As Object = field.GetValue(Me)
                    If value Is Nothing Then Continue For
                    ' Any property whose type name contains "List" is cast to List(Of Recipient).
                    ' A list of another element type would fail this cast.
                    If field.PropertyType.Name.Contains("List") Then
                        ' Lists parse as recipients.
                        Dim recepients = New List(Of Recipient)(CType(value, List(Of Recipient)))
                        value = String.Join(" | ", (From v In recepients Select s = v.ToString))
                    End If
                    sb.AppendLine($"{AddSpacesToPascalCase(field.Name, False)}: {value}")
                Next
                Return sb.ToString
            End Function

        End Class

    End Class


End Class
