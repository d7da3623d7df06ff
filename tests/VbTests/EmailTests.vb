Imports DAL
Imports DAL.Models
Imports EmailSms
Imports Xunit

''' <summary>
''' EmailSms's Email: a message to a patient goes through the practice's SMTP server (the local sink) with its
''' ~Field~ tokens merged, and every attempt is recorded as an EmailSmsItem with its states.
''' </summary>
<Collection("Messaging")>
Public Class EmailTests
    Public Sub New()
        MessagingKit.UsePractice()
    End Sub

    <Fact>
    Public Sub SendToAPatientReachesTheServerMergedAndIsRecorded()
        ' The address carries a GUID, so MailTo finds only this test's message among everything
        ' the Maildir holds from earlier runs.
        Dim patient = NewFamilyPatient(UniqueEmail("annie"))
        ' Each token resolves to a value NewFamilyPatient set: ~KnownAs~ gives "Annie" and
        ' ~FirstName~ gives "Anna". The random surname is read back from the patient, and
        ' ~PracticeName~ gives "Harbour Clinic".
        Dim email As New Email With {.PatientId = patient.PatientID, .From = Email.FromOptions.Billing, .CcToPractice = True,
                                     .Subject = "Your account, ~KnownAs~", .Body = "Dear ~FirstName~ ~LastName~, from ~PracticeName~."}

        Dim item = email.Send(SmtpServer.EmailTypes.PT_Bill, "EmailTests", Nothing)

        ' Single() fails on zero or two messages, so it also proves the message was sent exactly
        ' once.
        Dim mail = MailTo(patient.Email).Single()
        Assert.Equal("Your account, Annie", mail.Subject)
        Assert.Equal($"Dear Anna {patient.LastName}, from Harbour Clinic.", mail.TextBody.Trim())
        Assert.Equal("Harbour Clinic Billing", mail.From.Mailboxes.Single().Name)
        Assert.Equal("clinic@example.test", mail.Cc.Mailboxes.Single().Address)

        Dim saved = EmailSmsItem.GetOneById(item.EmailSmsItemID)
        Assert.Equal("Sent", saved.Status)
        ' The stored MessageId ties the record to the very message the sink received.
        Assert.Equal(mail.MessageId, saved.MessageId)
        Assert.Equal("PT_Bill", saved.MessageCategory)
        Assert.Equal({"Created", "Sent"}, saved.GetStatusLog().Select(Function(s) s.Status))
    End Sub

    <Fact>
    Public Sub ABlankPatientAddressIsRefusedAndRecordedAsAnError()
        ' NewFamilyPatient gives the blank address to both the patient and the parent's HomeEmail.
        Dim patient = NewFamilyPatient("")
        Dim email As New Email With {.PatientId = patient.PatientID, .Subject = "Hello", .Body = "Hi"}

        ' Throws(Of Exception) passes only for exactly System.Exception, not for a subclass.
        Dim ex = Assert.Throws(Of Exception)(Function() email.Send(SmtpServer.EmailTypes.PT_Bill, "EmailTests", Nothing))

        Assert.Equal("Patient Email is not valid (blank)", ex.Message)
        ' Send threw and returned nothing, so the record is found by patient; it must have been
        ' written before the throw.
        Dim item = EmailSmsItem.GetOne($"PatientID = '{patient.PatientID}'")
        Assert.Equal("Error", item.Status)
        Assert.Equal("Patient Email is not valid (blank)", item.GetError())
    End Sub
End Class
