Imports CRM
Imports CrmInterfaces
Imports DAL.Models
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>
''' CRM's Manager with the Brevo connector: a patient with recent activity is queued and sent to the CRM, and a
''' change made on the CRM side comes back to the patient.
''' </summary>
<Collection("Messaging")>
Public Class CrmTests
    <Fact>
    Public Sub MainEventSendsARecentPatientAndTakesBackTheCrmsChange()
        MessagingKit.UsePractice()
        Dim account As New CrmInterfaces.Crm With {.CrmType = "Brevo", .Credentials = BrevoKey(), .MaxDaysLookBack = 30, .LastSyncDate = Date.Now}
        account.Save()
        Dim patient = NewFamilyPatient(UniqueEmail("crm"))
        Dim manager As New Manager(account.CrmID)

        manager.MainEvent()

        Dim link = CrmPatient.GetOneByIds(account.CrmID, patient.PatientID)
        Assert.False(link.Changed)
        Dim pushed = JObject.Parse(WebCall("GET", $"{WebStandIn}/brevo/v3/contacts/{link.ContactId}", header:=$"api-key: {BrevoKey()}"))
        Assert.Equal(patient.Email, CStr(pushed("email")))
        Assert.Equal(patient.LastName, CStr(pushed("attributes")("LASTNAME")))

        ' Someone renames the contact in the CRM.
        WebCall("PUT", $"{WebStandIn}/brevo/v3/contacts/{link.ContactId}", "{""attributes"":{""LASTNAME"":""Renamed""}}", $"api-key: {BrevoKey()}")
        manager.MainEvent()

        Dim saved = Patient.GetOneById(patient.PatientID)
        Assert.Equal("Renamed", saved.LastName)
        Assert.Equal("CRM", saved.UpdatedBy)
    End Sub
End Class
