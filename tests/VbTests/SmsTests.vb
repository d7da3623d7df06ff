Imports DAL.Models
Imports EmailSms
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>
''' EmailSms's Sms: a message to a patient's mobile goes out as an e-mail to the practice's SMS gateway or as a
''' Rendavio event, and its EmailSmsItem shows how it went.
''' </summary>
<Collection("Messaging")>
Public Class SmsTests
    Public Sub New()
        MessagingKit.UsePractice()
    End Sub

    Private Shared Function NewSms(patient As Patient, message As String) As Sms
        ' Sends through the default SMS SMTP server.
        Return New Sms With {.PatientId = patient.PatientID, .Message = message, .GeneratedBy = "SmsTests", .EmailType = SmtpServer.GetDefaultSmsSmtp}
    End Function

    <Fact>
    Public Sub SendToPatientThroughTheEmailGateway()
        SetPractice("SmsServerType", "Email", "SMSProvider", "sms-gateway.example.test")
        ' Random digits after 04 give each run its own gateway address.
        Dim patient = NewFamilyPatient(UniqueEmail("sms"), $"04{Guid.NewGuid.GetHashCode() And &HFFFFFFF:00000000}")

        Dim item = NewSms(patient, "See you soon, ~KnownAs~").SendToPatient("SmsTests")

        ' For example, 0412345678 becomes +61412345678. The gateway address drops the "+" and
        ' becomes 61412345678@sms-gateway.example.test.
        Dim e164 = "+61" & patient.MobilePhone.Substring(1)
        Dim mail = MailTo($"{e164.Substring(1)}@sms-gateway.example.test").Single()
        ' ~KnownAs~ is expected to be replaced by the patient's known name, with the practice name
        ' added after " - ".
        Assert.Equal("See you soon, Annie - Harbour Clinic", mail.TextBody.Trim())
        Assert.Equal("Sent", item.Status)
        Assert.Equal(e164, item.To)
    End Sub

    <Fact>
    Public Sub SendToPatientThroughRendavioCarriesTheLoginToken()
        Dim key = $"rendavio-{Guid.NewGuid:N}"
        ' This key is registered with an smsCallerId. The failing test below registers one without
        ' it.
        WebCall("POST", $"{WebStandIn}/rendavio/standin/keys", $"{{""apiKey"":""{key}"",""displayName"":""Front desk"",""site"":""Harbour"",""smsCallerId"":""+61400000001""}}")
        SetPractice("SmsServerType", "Rendavio", "RendavioApiKey", key)
        Dim patient = NewFamilyPatient(UniqueEmail("rv"))
        Dim text = $"Appointment reminder {Guid.NewGuid:N}"

        Dim item = NewSms(patient, text).SendToPatient("SmsTests")

        Dim sent = JArray.Parse(WebCall("GET", $"{WebStandIn}/rendavio/standin/events")).Single(Function(e) CStr(e("apiKey")) = key)
        Assert.Equal($"{text} - Harbour Clinic", CStr(sent("source")))
        ' The recipient is written as the known name, the last name and the number in E.164 form.
        Assert.Equal($"Annie {patient.LastName} <+61412345678>", CStr(sent("to")))
        ' The event must carry a bearer token of 32 lower-case hex digits.
        Assert.Matches("^Bearer [0-9a-f]{32}$", CStr(sent("authorization")))
        Assert.Equal("Sent", item.Status)
    End Sub

    <Fact>
    Public Sub AFailedSendIsAnErrorThatTheCallerSees()
        Dim key = $"rendavio-{Guid.NewGuid:N}"
        WebCall("POST", $"{WebStandIn}/rendavio/standin/keys", $"{{""apiKey"":""{key}"",""displayName"":""Front desk"",""site"":""Harbour""}}")
        SetPractice("SmsServerType", "Rendavio", "RendavioApiKey", key)
        Dim patient = NewFamilyPatient(UniqueEmail("rv"))

        Dim item = NewSms(patient, "Hello").SendToPatient("SmsTests")

        Assert.Equal("Error", item.Status)
        ' The error is kept on the item and raised only when ThrowErrorIfPresent is called.
        Dim ex = Assert.Throws(Of Exception)(Sub() item.ThrowErrorIfPresent())
        Assert.Equal(Rendavio.Actions.NoSmsNumberMessage, ex.Message)
    End Sub

    <Fact>
    Public Sub APartHoldsUpTo160Characters()
        ' Each part holds 160 characters: empty text is 0 parts, 161 characters is 2 parts, and
        ' 320 is still 2.
        Assert.Equal(0, Sms.GetNumberOfSmsS(""))
        Assert.Equal(1, Sms.GetNumberOfSmsS(New String("a"c, 160)))
        Assert.Equal(2, Sms.GetNumberOfSmsS(New String("a"c, 161)))
        Assert.Equal(2, Sms.GetNumberOfSmsS(New String("a"c, 320)))
        Assert.Equal("160 characters (1 SMS)", Sms.GetSmsDescription(New String("a"c, 160)))
    End Sub
End Class
