Imports System.Configuration
Imports BrineVio
Imports DAL
Imports DAL.Models
Imports Xunit

''' <summary>
''' BrineVio's start and payment queue: the service started by OnStart against the test database, and
''' passes of its queue (CheckForItemsToProcessAsync, as its timer and the practice's
''' CheckForItemsToProcess event run them) charging through the gateways' stand-ins.
''' </summary>
<Collection("Service")>
Public Class ServiceTests
    ''' <summary>
    ''' The one running service of the collection. Each test also sees the records that earlier
    ''' tests left in the database.
    ''' </summary>
    Private ReadOnly _svc As ServiceFixture.RunningService

    Public Sub New(fixture As ServiceFixture)
        _svc = fixture.Service
    End Sub

    ''' <summary>
    ''' One queue pass, run synchronously as the timer would run it. It picks up every due record in
    ''' the test database, not only this test's.
    ''' </summary>
    Private Sub Pass()
        _svc.CheckForItemsToProcessAsync().GetAwaiter().GetResult()
    End Sub

    <Fact>
    Public Sub Start_RecoversPaymentsLeftInProcessing()
        Dim patient = NewFamilyPatient(UniqueEmail("rita"))
        Dim ba = NewPayWayAccount()
        ' The first record has no payment. The second gets a payment of 13 allocated to its
        ' ledger, and then both are set to Processing.
        Dim unknown = DueNeedsToPay(patient, ba, 11)
        Dim allocated = DueNeedsToPay(patient, ba, 13)
        Dim payment As New Payment With {.Amount = 13}
        payment.Save()
        Call New LedgerPaymentJunction With {.LedgerID = LedgerOf(allocated).LedgerID, .PaymentID = payment.PaymentID, .PaidAmount = 13}.Save()
        Sql("UPDATE NeedsToPay SET Status = 'Processing' WHERE NeedsToPayID IN (@a, @b)", "@a", unknown.NeedstoPayID, "@b", allocated.NeedstoPayID)

        ' Start's database step is expected to fail the record with no allocation and to mark the
        ' fully allocated one a Success.
        modStartup.ApplyDbUpdates()

        Assert.Equal(NeedsToPay.Statuses.Failed, Reload(unknown).GetStatus())
        Assert.StartsWith("Stuck in Processing", Reload(unknown).DetailedStatus)
        Assert.Equal(NeedsToPay.Statuses.Success, Reload(allocated).GetStatus())
        Assert.StartsWith("Recovered", Reload(allocated).DetailedStatus)
    End Sub

    <Fact>
    Public Sub Pass_ChargesDueRecordsThroughEachGateway()
        ' CardNumber(True) gives an even check digit, which the PayWay account approves.
        Dim payWay = DueNeedsToPay(NewFamilyPatient(UniqueEmail("paula")), NewPayWayAccount(), 55, CardNumber(True))
        Dim stripe = StripeRecord(31)
        Dim payPal = PayPalRecord(25.5D)
        Dim eWay = EwayRecord(35)

        Pass()

        ' eWay is left out of the loop and checked after it.
        For Each ntp In {payWay, stripe, payPal}
            Dim done = Reload(ntp)
            Assert.Equal(NeedsToPay.Statuses.Success, done.GetStatus())
            Assert.False(String.IsNullOrEmpty(done.ReceiptNumber))
            Dim ledger = LedgerOf(ntp)
            Assert.True(ledger.Paid)
            Assert.Equal(ntp.Amount, ledger.PaidAmount)
            ' The sum of allocations must equal the amount, so a pass that allocated twice would
            ' fail here.
            Assert.Equal(ntp.Amount, CDec(Scalar("SELECT SUM(PaidAmount) FROM LedgerPaymentJunction WHERE LedgerID = @l", "@l", ledger.LedgerID)))
            ' Events are matched as "type|ledgerId|", with the event type written as its integer
            ' value.
            Assert.Contains($"{CInt(Udp.SlEventTypes.velbeDexPayment)}|{ledger.LedgerID}|", PublishedEvents())
        Next
        ' eWay's stored-card payments stop at the practice's licence check, which the test database does not pass.
        Dim refused = Reload(eWay)
        Assert.Equal(NeedsToPay.Statuses.Pending, refused.GetStatus())
        Assert.Contains("You do not have the required version of Ixmenex", refused.DetailedStatus)
    End Sub

    <Fact>
    Public Sub Pass_DeclinedOnTheLastRetry_FailsWithNotices()
        Dim patient = NewFamilyPatient(UniqueEmail("dan"), "0412 555 001")
        ' The last retry's order, from an earlier day: the program numbers new orders by the time and a count, and the
        ' PayWay stand-in keeps every order of the test merchant.
        Dim ntp = DueNeedsToPay(patient, NewPayWayAccount(), 40, CardNumber(False), retryCount:=3, orderNumber:=$"{Now.AddDays(-1):yyyyMMddHHmmss}9")

        Pass()

        Dim failed = Reload(ntp)
        Assert.Equal(NeedsToPay.Statuses.Failed, failed.GetStatus())
        Assert.Contains("Do Not Honour", failed.DetailedStatus)
        ' A final failure is expected to add exactly one departure stop for the patient.
        Assert.Contains("ZT payment failed (final): ", DepartureStops(patient.PatientID).Single())
        Dim sms = EmailSmsItem.GetOne($"PatientID = '{patient.PatientID}' AND MessageType = 'Sms'")
        Assert.Equal("Sent", sms.Status)
        Assert.Contains("has failed after 3 retries", sms.Subject)
        Assert.Contains(MailTo("clinic@example.test"), Function(m) m.Subject.EndsWith($"permanently failed for Anna {patient.LastName}"))
        ' A failed charge leaves the ledger unpaid.
        Assert.False(LedgerOf(ntp).Paid)
    End Sub

    <Fact>
    Public Sub Pass_StripeAndPayPalDeclinedOnTheLastRetry_SendTheNotices()
        ' Their records hold no encrypted card number: "**** 4242" and the pre-approval key.
        Dim records = {StripeRecord(36, "4000000000000001", 3, $"{Now.AddDays(-1):yyyyMMddHHmmss}7"), PayPalRecord(37, "pat1@example.com", 3, $"{Now.AddDays(-1):yyyyMMddHHmmss}8")}

        Pass()

        For Each ntp In records
            Assert.Equal(NeedsToPay.Statuses.Failed, Reload(ntp).GetStatus())
            Dim sms = EmailSmsItem.GetOne($"PatientID = '{ntp.PatientID}' AND MessageType = 'Sms'")
            Assert.Contains("has failed after 3 retries", sms.Subject)
            Dim lastName = CStr(Scalar("SELECT LastName FROM Patients WHERE PatientID = @p", "@p", ntp.PatientID))
            Assert.Contains(MailTo("clinic@example.test"), Function(m) m.Subject.EndsWith($"permanently failed for Anna {lastName}"))
        Next
    End Sub

    <Fact>
    Public Sub Pass_FirstDecline_SchedulesTheNextRetryForTomorrow()
        Dim patient = NewFamilyPatient(UniqueEmail("rhea"), "0412 555 002")
        ' No retries yet and a card that ends in an odd digit, so this is a first decline.
        Dim ntp = DueNeedsToPay(patient, NewPayWayAccount(), 45, CardNumber(False))

        Pass()

        Dim waiting = Reload(ntp)
        Assert.Equal(NeedsToPay.Statuses.Pending, waiting.GetStatus())
        Assert.Equal(1, waiting.ZtRetryCount)
        ' The next retry is expected at 08:00 tomorrow, and the attempt count starts again at 0.
        Assert.Equal(Date.Today.AddDays(1).AddHours(8), waiting.ZtNextRetryAt)
        Assert.Equal(0, waiting.NoOfAttempts)
        Assert.StartsWith("Retry 1 of 3 scheduled", waiting.DetailedStatus)
        Assert.Equal("ZT payment failed (1 of 3): Error with card issuer - unknown reason",
                     CStr(Scalar("SELECT Message FROM PatientsMessages WHERE PatientID = @p", "@p", patient.PatientID)))
        ' A decline before the last retry adds no departure stop.
        Assert.Empty(DepartureStops(patient.PatientID))
    End Sub

    <Fact>
    Public Sub Pass_AnOrderPayPalNeverSaw_IsPlacedAgainUnderANewNumber()
        Dim ntp = PayPalRecord(12)
        ' Makes the record look as if an earlier attempt had placed order 202401010000001, which
        ' PayPal has no record of.
        Sql("UPDATE NeedsToPay SET OrderNumber = '202401010000001', NoOfAttempts = 1 WHERE NeedsToPayID = @id", "@id", ntp.NeedstoPayID)

        Pass()

        Dim paid = Reload(ntp)
        Assert.Equal(NeedsToPay.Statuses.Success, paid.GetStatus())
        Assert.NotEqual("202401010000001", paid.OrderNumber)
        ' The recheck that found no payment is logged in the trials before the order is placed
        ' again.
        Assert.Contains(Trials(ntp), Function(m) m.StartsWith("Recheck: No Payment"))
    End Sub

    <Fact>
    Public Sub StuckProcessing_GoesBackToPendingOnlyWithAnOrderNumber()
        Dim patient = NewFamilyPatient(UniqueEmail("sam"))
        Dim ba = NewPayWayAccount()
        ' All three records share one new patient. The first has an order number, the second has
        ' one only in its trials log, and the third has none.
        Dim withOrder = DueNeedsToPay(patient, ba, 21, orderNumber:="202401020304050")
        Dim fromTrials = DueNeedsToPay(patient, ba, 22)
        Dim withoutOrder = DueNeedsToPay(patient, ba, 23)
        ZTPayments.LogInVelbeDexTrials(fromTrials.NeedstoPayID, "Order Number created 202401020304051", ZtMessageTypes.DbUpdate)
        ' All three are set to Processing, with 2 attempts and a last attempt 10 minutes ago.
        Sql("UPDATE NeedsToPay SET Status = 'Processing', NoOfAttempts = 2, LastAttemptOn = @d WHERE PatientID = @p", "@d", Now.AddMinutes(-10), "@p", patient.PatientID)

        ZTPService.ResetProcessingItemsAsync().GetAwaiter().GetResult()

        Dim reset = Reload(withOrder)
        Assert.Equal(NeedsToPay.Statuses.Pending, reset.GetStatus())
        Assert.Equal(0, reset.NoOfAttempts)
        ' The number is taken from the "Order Number created" trial entry.
        Assert.Equal("202401020304051", Reload(fromTrials).OrderNumber)
        Assert.Equal(NeedsToPay.Statuses.Errored, Reload(withoutOrder).GetStatus())
    End Sub

    ''' <summary>
    ''' Builds a Stripe account and a customer, attaches the card through a confirmed SetupIntent,
    ''' and stores it with SetCard before the due record is made.
    ''' </summary>
    Private Shared Function StripeRecord(amount As Decimal, Optional cardNumber As String = "4242424242424242", Optional retryCount As Integer = 0, Optional orderNumber As String = Nothing) As NeedsToPay
        Dim key = "sk_test_" & Guid.NewGuid().ToString("N")
        Dim ba As New BankAccount With {.Name = "Stripe", .AccountType = "stripe", .StripeApikey = key, .StripeCurrency = "aud",
                                        .StripePK = "pk_test_" & Guid.NewGuid().ToString("N")}
        ba.Save()
        Dim patient = NewFamilyPatient(UniqueEmail("stella"))
        Dim client As New Stripe.StripeClient(key, apiBase:=ConfigurationManager.AppSettings("StripeApiBase"))
        Dim config As New StripeSl.Config(patient.PatientID, ba.BankAccountID)
        Dim pm = New Stripe.PaymentMethodService(client).Create(New Stripe.PaymentMethodCreateOptions With {
            .Type = "card", .Card = New Stripe.PaymentMethodCardOptions With {.Number = cardNumber, .ExpMonth = 12, .ExpYear = 2030}})
        Dim si = New Stripe.SetupIntentService(client).Create(New Stripe.SetupIntentCreateOptions With {
            .Customer = config.CurrentPatientStripeConfig.Settings.Id, .PaymentMethod = pm.Id, .Confirm = True})
        config.CurrentPatientStripeConfig.SetCard(New StripeSl.PaymentMethod(config).GetFromSetupIntentId(si.Id))
        Return DueNeedsToPay(patient, ba.BankAccountID, amount, "**** 4242", retryCount, orderNumber)
    End Function

    ''' <summary>
    ''' The PayPal account is inserted with SQL. Its pre-approval limits are a total of 500, 10
    ''' payments per period and a duration of 30.
    ''' </summary>
    Private Shared Function PayPalRecord(amount As Decimal, Optional sender As String = "pam@example.com", Optional retryCount As Integer = 0, Optional orderNumber As String = Nothing) As NeedsToPay
        Dim baId = Guid.NewGuid()
        Sql("INSERT INTO BankAccounts (BankAccountID, Name, AccountType, ZTInactive, PPReceiverEmail, PPCurrency, ExchangeRate, " &
            "PPmaxTotalAmountOfAllPayments, PPmaxNumberOfPaymentsPerPeriod, PPpreApprovalDuration) " &
            "VALUES (@id, 'PayPal', 'PayPal', 0, 'clinic@example.com', 'AUD', 0, 500, 10, 30)", "@id", baId)
        Dim patient = NewFamilyPatient(UniqueEmail("pam"))
        Dim pp As New PayPal.clsPayPal()
        Dim key = pp.CreatePreApproval(patient.PatientID, baId)("PreApprovalKey")
        ' Opening the approval page with the key and a sender approves the pre-approval.
        ' CheckForNewlyApprovedPa then records it for the patient.
        Dim page = ConfigurationManager.AppSettings("PPEndpoint").Replace("AdaptivePayments/", "webscr")
        WebCall("GET", $"{page}?cmd=_ap-preapproval&preapprovalkey={key}&sender={sender}")
        pp.CheckForNewlyApprovedPa(patient.PatientID)
        ' The pre-approval key takes the card number's place on the due record.
        Dim ntp = DueNeedsToPay(patient, baId, amount, key, retryCount, orderNumber)
        ' Blanks the 12/2030 expiry that DueNeedsToPay puts on card records.
        Sql("UPDATE NeedsToPay SET CCExpiryMonth = '', CCExpiryYear = '' WHERE NeedsToPayID = @id", "@id", ntp.NeedstoPayID)
        Return ntp
    End Function

    Private Shared Function EwayRecord(amount As Decimal) As NeedsToPay
        Dim ba As New BankAccount With {.Name = "eWay", .AccountType = "eWay", .eWayTokenCustomerID = "87654321",
                                        .eWayTokenUsername = "clinic", .eWayTokenPassword = "secret"}
        ba.Save()
        ' The card field holds the stored eWay value, which the pass is expected to refuse at the
        ' licence check.
        Return DueNeedsToPay(NewFamilyPatient(UniqueEmail("eve")), ba.BankAccountID, amount, "987654321001")
    End Function
End Class
