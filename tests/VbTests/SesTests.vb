Imports DAL
Imports DAL.Models
Imports EmailSms
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>
''' EmailSms's Ses: the delivery events the notification service holds for the practice are applied to the sent
''' items, a permanently bounced address is taken off the patient and the family, and the feed is emptied.
''' </summary>
<Collection("Messaging")>
Public Class SesTests
    Private ReadOnly _ss As SystemSettings

    Public Sub New()
        ' The practice's id chooses the event feed that these tests post to and read.
        _ss = MessagingKit.UsePractice()
    End Sub

    ''' <summary>
    ''' A sent e-mail item with a unique MessageId, which is the key that feed events use to find
    ''' it.
    ''' </summary>
    Private Function SentItem(patient As Patient) As EmailSmsItem
        Dim item As New EmailSmsItem With {.PatientID = patient.PatientID, .From = "clinic@example.test", .To = patient.Email,
                                           .MessageId = $"{Guid.NewGuid:N}@example.test"}
        item.SetMessageType(EmailSmsItem.MessageTypes.Email)
        item.SetStatus(EmailSmsItemState.Statuses.Sent, "SesTests")
        item.Save()
        Return item
    End Function

    Private Sub Post(eventType As String, item As EmailSmsItem, info As String)
        ' info is put into the event as raw JSON without quotes, so callers must pass valid JSON.
        WebCall("POST", $"{WebStandIn}/ses/{_ss.PracticeID}", $"{{""eventType"":""{eventType}"",""messageId"":""{item.MessageId}"",""info"":{info}}}")
    End Sub

    Private Shared Function Bounce(bounceType As String, address As String) As String
        ' A bounce with one failed recipient. bounceType decides whether the address is removed.
        Return $"{{""bounceType"":""{bounceType}"",""bouncedRecipients"":[{{""emailAddress"":""{address}"",""action"":""failed"",""status"":""5.1.1""}}]}}"
    End Function

    <Fact>
    Public Sub AppliesDeliveriesAndBouncesAndEmptiesTheFeed()
        Dim delivered = NewFamilyPatient(UniqueEmail("ok"))
        Dim bounced = NewFamilyPatient(UniqueEmail("gone"))
        Dim busy = NewFamilyPatient(UniqueEmail("full"))
        Dim deliveredItem = SentItem(delivered), bouncedItem = SentItem(bounced), busyItem = SentItem(busy)
        Post("Delivery", deliveredItem, "{""smtpResponse"":""250 2.6.0 Message received""}")
        ' The address is upper-cased, and the patient's lower-case address must still be matched
        ' and cleared.
        Post("Bounce", bouncedItem, Bounce("Permanent", bounced.Email.ToUpper()))
        Post("Bounce", busyItem, Bounce("Transient", busy.Email))

        Call New Ses().CheckForAndApplyUpdates()

        Assert.Equal("Delivered", EmailSmsItem.GetOneById(deliveredItem.EmailSmsItemID).Status)
        Assert.Equal("Bounced", EmailSmsItem.GetOneById(bouncedItem.EmailSmsItemID).Status)
        ' A transient bounce still marks the item Bounced.
        Assert.Equal("Bounced", EmailSmsItem.GetOneById(busyItem.EmailSmsItemID).Status)

        Dim cleared = Patient.GetOneById(bounced.PatientID)
        Assert.Equal("", cleared.Email)
        Assert.Contains($"Bounced email removed from patient: {bounced.Email.ToUpper()}", cleared.Notes)
        Assert.Equal("", Parent.GetOneById(bounced.ParentID).HomeEmail)
        ' Exactly one patient message records the removal.
        Assert.Equal(1, DatabaseUtils.ExecuteScalarAsInteger(Cmd("SELECT COUNT(*) FROM PatientsMessages WHERE PatientID = @id", "@id", bounced.PatientID)))
        ' A transient bounce leaves the address alone.
        Assert.Equal(busy.Email, Patient.GetOneById(busy.PatientID).Email)
        ' Every applied event is deleted, so the feed comes back empty.
        Assert.Empty(JArray.Parse(WebCall("GET", $"{WebStandIn}/ses/{_ss.PracticeID}")))
    End Sub

    <Fact>
    Public Sub AnItemTheFeedKeepsIsAppliedAndTheRunEnds()
        Dim item = SentItem(NewFamilyPatient(UniqueEmail("kept")))
        ' Carrying another practice's id, the item is not found where the run deletes it, so the feed keeps it.
        Dim stored = JArray.Parse(WebCall("POST", $"{WebStandIn}/ses/{_ss.PracticeID}",
                                          $"{{""eventType"":""Delivery"",""practiceId"":""elsewhere"",""messageId"":""{item.MessageId}"",""info"":{{}}}}"))
        Try
            ' Wait returns False after 60 s, which shows a run that keeps going over an entry it
            ' cannot delete.
            Assert.True(Task.Run(Sub() Call New Ses().CheckForAndApplyUpdates()).Wait(TimeSpan.FromSeconds(60)), "the run never ended")
            Assert.Equal("Delivered", EmailSmsItem.GetOneById(item.EmailSmsItemID).Status)
        Finally
            ' Deletes the kept entry so later runs for this practice do not find it.
            WebCall("DELETE", $"{WebStandIn}/ses/{_ss.PracticeID}/{stored(0)("timestamp")}")
        End Try
    End Sub
End Class
