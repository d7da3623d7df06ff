Imports BrevoSl
Imports CrmInterfaces
Imports DAL
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>
''' BrevoSl's BrevoService against the Brevo stand-in: the connection test, reading the contacts changed on the CRM
''' side, and sending a local contact (created, then updated, and retried without a phone number the CRM refuses).
''' </summary>
<Collection("Messaging")>
Public Class BrevoTests
    Private ReadOnly _crm As CrmInterfaces.Crm

    ''' <summary>
    ''' Each test saves a new Brevo CRM record with a 30-day look-back. The Messaging collection
    ''' makes xUnit run these tests one at a time with the other tests in it.
    ''' </summary>
    Public Sub New()
        MessagingKit.UsePractice()
        _crm = New CrmInterfaces.Crm With {.CrmType = "Brevo", .Credentials = BrevoKey(), .MaxDaysLookBack = 30}
        _crm.Save()
    End Sub

    Private Function BrevoGet(path As String, Optional key As String = Nothing) As JObject
        Return JObject.Parse(WebCall("GET", $"{WebStandIn}/brevo/v3{path}", header:=$"api-key: {If(key, BrevoKey())}"))
    End Function

    Private Function LocalContact(email As String, phone As String) As Contact
        Dim patient = NewFamilyPatient(email)
        Return New Contact(_crm.CrmID, "") With {.PatientId = patient.PatientID, .Email = email, .FirstName = "Anna",
            .LastName = patient.LastName, .PhoneNumber = phone, .Dob = patient.DOB, .DateChanged = Date.Now}
    End Function

    <Fact>
    Public Sub TestConnectionNamesTheAccountAndSetsUpItsAttributes()
        Dim result = New BrevoService(_crm).TestConnection()

        Assert.True(result.Success, result.ErrorMessage)
        Assert.Equal("Harbour Clinic, crm@example.test", result.AccountDescription)
        Dim names = BrevoGet("/contacts/attributes")("attributes").Select(Function(a) CStr(a("name"))).ToList()
        Assert.Subset(names.ToHashSet(), {"IXMENEX", "DOB", "DECEASED", "FULFILLEDAPPTCOUNT", "LASTACTIVITY"}.ToHashSet())
        ' Constructing a service with an unknown key throws.
        Assert.ThrowsAny(Of Exception)(Function() New BrevoService(New CrmInterfaces.Crm With {.Credentials = "no-such-key"}))

        ' A second account in the same process is tested with its own key and gets its own attributes.
        Dim key = $"brevo-{Guid.NewGuid:N}"
        WebCall("POST", $"{WebStandIn}/brevo/standin/accounts", $"{{""apiKey"":""{key}"",""companyName"":""Bay Clinic"",""email"":""bay@example.test""}}")
        Assert.Equal("Bay Clinic, bay@example.test", New BrevoService(New CrmInterfaces.Crm With {.Credentials = key}).TestConnection().AccountDescription)
        Assert.Contains("IXMENEX", BrevoGet("/contacts/attributes", key)("attributes").Select(Function(a) CStr(a("name"))))
    End Sub

    <Fact>
    Public Sub GetChangedContactsReadsEveryPageOfBothStates()
        ' Contacts from other tests may also fall after since, so the results are filtered by this
        ' test's unique domain.
        Dim since = Date.Now.AddSeconds(-1)
        Dim domain = $"{Guid.NewGuid:N}.example.test"
        For i = 1 To 502
            ' Only contact 502 has IXMENEX 2, so it is the one expected to read as inactive. Days
            ' cycle from 1 to 9, and 502 Mod 9 + 1 = 8 gives its birth date.
            WebCall("POST", $"{WebStandIn}/brevo/v3/contacts", $"{{""email"":""c{i}@{domain}"",""attributes"":{{""IXMENEX"":""{If(i = 502, 2, 1)}"",""FIRSTNAME"":""C{i}"",""DOB"":""1990-02-0{i Mod 9 + 1}""}}}}",
                    $"api-key: {BrevoKey()}")
        Next

        Dim changed = New BrevoService(_crm).GetChangedContacts(since).Where(Function(c) c.Email.EndsWith(domain)).ToList()

        ' All 502 come back, so none are lost across pages or states.
        Assert.Equal(502, changed.Count)
        Dim inactive = changed.Single(Function(c) c.InActive)
        Assert.Equal($"c502@{domain}", inactive.Email)
        Assert.Equal(#2/8/1990#, inactive.Dob)
        Assert.Equal("C1", changed.Single(Function(c) c.Email = $"c1@{domain}").FirstName)
    End Sub

    <Fact>
    Public Sub ApplyChangeCreatesThenUpdatesTheContact()
        Dim brevo As New BrevoService(_crm)
        Dim contact = LocalContact(UniqueEmail("push"), "0412 000 111")

        ' The first call creates the contact, stores its id on the contact and links it to the
        ' patient in CrmPatient.
        brevo.ApplyChange(contact)

        Dim link = CrmPatient.GetOneByIds(_crm.CrmID, contact.PatientId)
        Assert.Equal(contact.ContactId, link.ContactId)
        Dim created = BrevoGet($"/contacts/{contact.ContactId}")
        Assert.Equal(contact.Email, CStr(created("email")))
        ' The local phone number is sent in international form: 0412 000 111 becomes +61412000111.
        Assert.Equal("+61412000111", CStr(created("attributes")("SMS")))
        Assert.Equal("1985-05-17", CStr(created("attributes")("DOB")))
        ' IXMENEX is 1 for an active contact and becomes 2 once InActive is set.
        Assert.Equal("1", CStr(created("attributes")("IXMENEX")))

        contact.LastName = "Changed"
        contact.InActive = True
        brevo.ApplyChange(contact)

        Dim updated = BrevoGet($"/contacts/{contact.ContactId}")
        ' The second call updates the same contact rather than creating another.
        Assert.Equal(CStr(created("id")), CStr(updated("id")))
        Assert.Equal("Changed", CStr(updated("attributes")("LASTNAME")))
        Assert.Equal("2", CStr(updated("attributes")("IXMENEX")))
    End Sub

    <Fact>
    Public Sub APhoneNumberTheCrmRefusesIsDroppedAndTheContactStillSent()
        Dim brevo As New BrevoService(_crm)
        Dim first = LocalContact(UniqueEmail("first"), "0413 222 333")
        brevo.ApplyChange(first)
        Dim second = LocalContact(UniqueEmail("second"), "0413 222 333")

        ' The second contact's phone matches the first's, which the CRM refuses. The service
        ' clears the phone and sends the contact again.
        brevo.ApplyChange(second)

        Assert.Null(second.PhoneNumber)
        ' The contact is looked up by its escaped email, and its id must match the one linked to
        ' the patient.
        Dim created = BrevoGet($"/contacts/{Uri.EscapeDataString(second.Email)}")
        Assert.Null(created("attributes")("SMS"))
        Assert.Equal(CStr(created("id")), CrmPatient.GetOneByIds(_crm.CrmID, second.PatientId).ContactId)
    End Sub
End Class
