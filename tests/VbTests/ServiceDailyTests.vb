Imports BrineVio
Imports DAL
Imports DAL.Models
Imports RenvoDex
Imports Xunit

''' <summary>
''' The service's once-a-day jobs, each through the entry point ProcessOnceADayItems calls: scheduled
''' payments, membership billing, the Renvodex settlement import with its credit allocation, and
''' AutoBills.
''' </summary>
<Collection("Service")>
Public Class ServiceDailyTests
    ''' <summary>
    ''' Runs the service's daily jobs one at a time against the database and checks the rows each
    ''' leaves. One running service from the Service collection fixture is shared by all tests, and
    ''' each test makes its own patient with a unique email, so rows from other tests don't match.
    ''' PaymentClassId and NewPcp write raw SQL for payment classes and care programs. Scheduled
    ''' payments and memberships end as NeedsToPay rows with ledgers. The Renvodex import turns a
    ''' settlement into pre-paid credit that pays the older open ledger first. AutoBills give a
    ''' NeedsToPay and the next bill, and the item-processing pass then sends that NeedsToPay to the
    ''' gateway.
    ''' </summary>
    Private ReadOnly _svc As ServiceFixture.RunningService

    Public Sub New(fixture As ServiceFixture)
        _svc = fixture.Service
    End Sub

    ''' <summary>
    ''' The class is looked up by name and inserted only when it is absent, so repeated runs reuse
    ''' one row per name.
    ''' </summary>
    Private Shared Function PaymentClassId(name As String) As Guid
        Dim id = Scalar("SELECT PaymentClassID FROM PaymentClass WHERE Name = @n", "@n", name)
        ' Both a missing row and a NULL column fall through to the insert.
        If id IsNot Nothing AndAlso Not IsDBNull(id) Then Return CType(id, Guid)
        Dim newId = Guid.NewGuid()
        Sql("INSERT INTO PaymentClass (PaymentClassID, Name) VALUES (@i, @n)", "@i", newId, "@n", name)
        Return newId
    End Function

    ''' <summary>A current care program paid through the account, with the card on file.</summary>
    Private Shared Function NewPcp(patientId As Guid, paymentClass As String, bankAccountId As Guid, Optional cancelled As Boolean = False,
                                   Optional membershipFee As Decimal = 0) As Guid
        Dim id = Guid.NewGuid()
        ' The start date 30 days back and the end date 60 days ahead keep the program current
        ' today, and MembershipNextPayDate is today, so the membership job sees it as due.
        Sql("INSERT INTO PatientsCarePrograms (PatientsCareProgramID, PatientID, PaymentType, PaymentClassID, StartDate, EndDate, Cancelled, " &
            "ZTPaymentAccount, CreditCardName, CreditCardNumber, CreditCardExpiryMonth, CreditCardExpiryYear, MembershipFee, MembershipFrequency, MembershipNextPayDate) " &
            "VALUES (@id, @p, 'VelbeDex', @c, @s, @e, @x, @b, 'Card Holder', @n, '12', 2030, @f, 'Monthly', @d)",
            "@id", id, "@p", patientId, "@c", PaymentClassId(paymentClass), "@s", Date.Today.AddDays(-30), "@e", Date.Today.AddDays(60),
            "@x", cancelled, "@b", bankAccountId, "@n", CardNumber(True), "@f", membershipFee, "@d", Date.Today)
        Return id
    End Function

    <Fact>
    Public Sub ScheduledPayments_QueueDueItems_AndStopTheDepartureForInvalidOnes()
        Dim ba = NewPayWayAccount()
        Dim patient = NewFamilyPatient(UniqueEmail("sophie"))
        Dim other = NewFamilyPatient(UniqueEmail("otto"))
        Dim pcp = NewPcp(patient.PatientID, "Schedule Pay", ba)
        ' The payment date is an hour ago, so the scheduled payment is already due when the job
        ' runs.
        Dim due As New ScheduledPayVelbeDex With {.PatientID = patient.PatientID, .PCPID = pcp, .PaymentAmount = 20, .PaymentDate = Now.AddHours(-1), .CreatedDate = Now}
        due.Save()
        Dim refused As New ScheduledPayVelbeDex With {.PatientID = other.PatientID, .PCPID = NewPcp(other.PatientID, "Schedule Pay", ba, cancelled:=True),
                                                      .PaymentAmount = 25, .PaymentDate = Now.AddHours(-1), .CreatedDate = Now}
        refused.Save()

        ' CheckForSpztDue is not public, so CallPrivate calls it by name on the running service.
        CallPrivate(_svc, "CheckForSpztDue")

        ' The scheduled payment is read again because the job stores the queued item's ID on it.
        Dim queued = NeedsToPay.GetOneById(ScheduledPayVelbeDex.GetOneById(due.ScheduledPayVelbeDexID).NeedsToPayID)
        Assert.Equal("Scheduled Payment", queued.Message)
        Assert.Equal(pcp, queued.PCPID)
        Assert.Equal(20D, queued.Amount)
        ' ZTPaymentAccount holds the bank account ID taken from the care program.
        Assert.Equal(ba, queued.ZTPaymentAccount)
        Assert.Equal(20D, LedgerOf(queued).Total)
        Dim skipped = ScheduledPayVelbeDex.GetOneById(refused.ScheduledPayVelbeDexID)
        ' The cancelled program's payment keeps its reason, has no NeedsToPay (an empty GUID), and
        ' the same reason becomes a departure stop for that patient.
        Assert.Equal("Care program is cancelled", skipped.Error)
        Assert.Equal(Guid.Empty, skipped.NeedsToPayID)
        Assert.EndsWith(": Care program is cancelled", DepartureStops(other.PatientID).Single())
    End Sub

    <Fact>
    Public Sub Memberships_DueToday_AreBilledAndMovedToTheNextPeriod()
        Dim patient = NewFamilyPatient(UniqueEmail("mia"))
        Dim pcp = NewPcp(patient.PatientID, "Membership", NewPayWayAccount(), membershipFee:=30)

        _svc.CheckForMembershipDue()

        Dim billed = NeedsToPay.GetOne($"PCPID = '{pcp}' AND Message = 'Membership'")
        Assert.Equal(30D, billed.Amount)
        Assert.Equal(patient.PatientID, billed.PatientID)
        ' With a Monthly frequency, the next pay date moves from today to one month on.
        Assert.Equal(Date.Today.AddMonths(1), CDate(Scalar("SELECT MembershipNextPayDate FROM PatientsCarePrograms WHERE PatientsCareProgramID = @i", "@i", pcp)))
    End Sub

    <Fact>
    Public Sub Renvodex_SettlementsAreImported_AndTheCreditPaysOpenLedgers()
        Dim patient = NewFamilyPatient(UniqueEmail("dee"))
        ' The mask clears the sign bit, so the hash gives a non-negative number; as the readable
        ' patient ID and the customer reference, it ties the settlement to this patient.
        Dim reference = (Guid.NewGuid().GetHashCode() And &H7FFFFFFF).ToString()
        patient.ReadablePatientID = reference
        patient.Save()
        Dim pcp = NewPcp(patient.PatientID, "Schedule Pay", NewPayWayAccount())
        ' There are two open ledgers: 30 from five days ago and 20 from four days ago.
        Dim open As New Ledger With {.PatientID = patient.PatientID, .ParentID = patient.ParentID, .PatientsCareProgramID = pcp, .Total = 30, .Billed = 30,
                                     .ProductID = Product.GetSystemProduct(Product.SystemProducts.Unassigned).ProductID, .LedgerDate = Now.AddDays(-5)}
        open.Save()
        Dim part As New Ledger With {.PatientID = patient.PatientID, .ParentID = patient.ParentID, .PatientsCareProgramID = pcp, .Total = 20, .Billed = 20,
                                     .ProductID = open.ProductID, .LedgerDate = Now.AddDays(-4)}
        part.Save()
        ' These are the same credentials written to SystemSettings below, so the import reads what
        ' is submitted here.
        Global.RenvoDex.Renvodex.Initialize(New Creds With {.AccountId = 11, .ClientId = 22, .Password = "pw", .ConnectionType = Creds.CredsType.Live}, "")
        ' A weekly authority starting two days ago has a settlement on that day.
        Dim settled = Date.Today.AddDays(-2)
        Global.RenvoDex.Renvodex.Proxy.SubmitDdr(New Ddr With {
            .CustomerReference = reference, .FirstName = "Dee", .LastName = "Debit", .Email = patient.Email, .Phone = "0400000000",
            .AccountType = Ddr.AccountTypes.BankAccount, .Bsb = "062000", .AccountNumber = "12345670", .AccountName = "D Debit",
            .BillingPeriod = Ddr.BillingFrequency.Weekly, .Payment = 42.5D, .ContractStart = settled, .Dob = #2/3/1980#, .CardExpiryDate = #1/1/2030#})
        ' A row an earlier run imported under the same transaction number would make this settlement look old.
        Dim transaction = Global.RenvoDex.Renvodex.Proxy.GetPayments(settled).Single(Function(p) p.CustomerReference = reference).TransactionId
        Sql("DELETE FROM RenvodexPayments WHERE TransactionID = @t", "@t", transaction)
        ' Never checked before: the run reads the last two days.
        Sql("UPDATE SystemSettings SET RenvodexClientId = 22, RenvodexAccountId = 11, RenvodexPassword = 'pw', RenvodexLastCheckDate = NULL")

        Call New ClsRenvodex().CheckForPayments()

        ' The settlement is stored under its transaction number with this patient, and it also
        ' becomes a zero-total ledger dated the settlement day with 42.50 paid.
        Assert.Equal(42.5D, CDec(Scalar("SELECT PaymentReceived FROM RenvodexPayments WHERE TransactionID = @t AND PatientID = @p", "@t", transaction, "@p", patient.PatientID)))
        Assert.Equal(42.5D, CDec(Scalar("SELECT PaidAmount FROM Ledgers WHERE PatientID = @p AND Total = 0 AND LedgerDate = @d", "@p", patient.PatientID, "@d", settled)))
        Dim paid = Ledger.GetOneById(open.LedgerID)
        Assert.True(paid.Paid)
        ' The older ledger takes 30 of the 42.50, which leaves 12.50.
        Assert.Equal(30D, paid.PaidAmount)
        ' The 12.50 left over pays part of the newer ledger, which stays owing.
        Dim partlyPaid = Ledger.GetOneById(part.LedgerID)
        Assert.Equal(12.5D, partlyPaid.PaidAmount)
        Assert.False(partlyPaid.Paid)
        Assert.Equal("Pre-Paid Credit", CStr(Scalar("SELECT m.Method FROM LedgerPaymentJunction j JOIN Payments p ON p.PaymentID = j.PaymentID " &
                                                     "JOIN PaymentMethods m ON m.PaymentMethodID = p.PaymentMethodID WHERE j.LedgerID = @l", "@l", open.LedgerID)))
        ' After the run, the last check date is set to yesterday.
        Assert.Equal(Date.Today.AddDays(-1), CDate(Scalar("SELECT RenvodexLastCheckDate FROM SystemSettings")))
    End Sub

    <Fact>
    Public Sub AutoBills_BecomeNeedsToPay_WithTheNextBillCreated()
        Dim patient = NewFamilyPatient(UniqueEmail("abe"))
        Dim ba = NewPayWayAccount()
        ' A weekly bill due today that runs for another 30 days.
        Dim bill As New AutoBill With {.PatientID = patient.PatientID, .BankAccountID = ba, .Fee = 15, .Frequency = "Weekly", .NextDate = Date.Today,
                                       .EndDate = Date.Today.AddDays(30), .ProductID = CType(Scalar("SELECT ProductID FROM Products WHERE ProductName = 'Payment'"), Guid)}
        bill.Save()

        Call New ZTPayments().CheckForAutoBills()

        ' The bill dated today gets the ID of the NeedsToPay it produced.
        Dim ntpId = CType(Scalar("SELECT NeedsToPayID FROM AutoBills WHERE PatientID = @p AND NextDate = @d", "@p", patient.PatientID, "@d", Date.Today), Guid)
        Dim ntp = NeedsToPay.GetOneById(ntpId)
        Assert.Equal("AutoBill", ntp.Message)
        Assert.Equal(15D, ntp.Amount)
        Assert.Equal(15D, LedgerOf(ntp).Total)
        ' The next bill is created exactly seven days on with the same fee.
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM AutoBills WHERE PatientID = @p AND NextDate = @d AND Fee = 15", "@p", patient.PatientID, "@d", Date.Today.AddDays(7))))
        ' An AutoBill record carries no card, and is still sent to the gateway, which refuses the empty card.
        _svc.CheckForItemsToProcessAsync().GetAwaiter().GetResult()
        ' The gateway's refusal is recorded among the NeedsToPay's attempt messages.
        Assert.Contains(Trials(ntp), Function(m) m.StartsWith("Bank response: Payment Declined"))
    End Sub
End Class
