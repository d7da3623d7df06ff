Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Net.Http
Imports DAL.Models
Imports Stripe
Imports Xunit

''' <summary>
''' StripeSl against the Stripe handler of the local web stand-in (setting StripeApiBase) and its
''' link service (StripeLambdaUrl). Each test has its own Stripe account (secret key), bank account
''' and patient. What the patient does on Stripe's checkout page (saving a card) is done here with
''' Stripe.net directly.
''' </summary>
Public Class StripeTests
    ''' <summary>
    ''' Expiry year used both for the cards created here and in the expected expiry dates, so every
    ''' test card is one year in the future whenever the tests run.
    ''' </summary>
    Private Shared ReadOnly NextYear As Integer = Date.Today.Year + 1
    ''' <summary>
    ''' A new random secret key per test instance, so each test works against its own Stripe account
    ''' on the local handler and sees only its own customers, charges, payouts and webhook
    ''' endpoints.
    ''' </summary>
    Private ReadOnly _key As String = "sk_test_" & Guid.NewGuid().ToString("N")
    Private ReadOnly _stripe As StripeClient
    Private ReadOnly _ba As DAL.Models.BankAccount
    Private ReadOnly _patient As Patient

    Public Sub New()
        TestConfig.Use()
        ' TestConfig.Use must run before this line so that AppSettings reads StripeApiBase from
        ' the test assembly's configuration; the test's own client then talks to the same Stripe
        ' handler as StripeSl.
        _stripe = New StripeClient(_key, apiBase:=ConfigurationManager.AppSettings("StripeApiBase"))
        ' The bank account carries the same secret key as _stripe, so what StripeSl does through
        ' this account and what the test checks with Stripe.net land on one account; "aud" is the
        ' currency later asserted on charges and used for payouts.
        _ba = New DAL.Models.BankAccount With {.Name = "Stripe", .AccountType = "stripe", .StripeApikey = _key,
                                    .StripePK = "pk_test_" & Guid.NewGuid().ToString("N"), .StripeCurrency = "aud"}
        _ba.Save()
        ' The random last-name suffix and e-mail keep patients apart across tests;
        ' PatientIsLinkedToTheirExistingCustomerRecord relies on the name and e-mail matching a
        ' customer it creates itself.
        _patient = New Patient With {.FirstName = "Stella", .LastName = "Stripe" & Guid.NewGuid().ToString("N").Substring(0, 6),
                                     .Email = $"stella.{Guid.NewGuid():N}@example.com"}
        _patient.Save()
    End Sub

    ''' <summary>The patient saves a card on the checkout page: a confirmed SetupIntent.</summary>
    Private Function SaveCardAtCheckout(customerId As String, number As String) As SetupIntent
        ' A card payment method is created first and then attached by a SetupIntent with Confirm
        ' set, which is how the card ends up saved against customerId.
        Dim pm = New PaymentMethodService(_stripe).Create(New PaymentMethodCreateOptions With {
            .Type = "card", .Card = New PaymentMethodCardOptions With {.Number = number, .ExpMonth = 12, .ExpYear = NextYear}})
        Return New SetupIntentService(_stripe).Create(New SetupIntentCreateOptions With {.Customer = customerId, .PaymentMethod = pm.Id, .Confirm = True})
    End Function

    ''' <summary>As StripeResponseMonitor does after checkout: the card becomes the patient's saved card.</summary>
    Private Function PatientWithSavedCard(number As String) As StripeSl.Config
        ' Building the Config gives the patient a Stripe customer, whose Id the SetupIntent is
        ' then made for.
        Dim config As New StripeSl.Config(_patient.PatientID, _ba.BankAccountID)
        Dim si = SaveCardAtCheckout(config.CurrentPatientStripeConfig.Settings.Id, number)
        ' The payment method is read back by SetupIntent Id and stored as the patient's card;
        ' without SetCard, ChargeCurrentPatient would have no card to charge.
        config.CurrentPatientStripeConfig.SetCard(New StripeSl.PaymentMethod(config).GetFromSetupIntentId(si.Id))
        Return config
    End Function

    ''' <summary>
    ''' "ORD" plus ten hex digits of a new Guid, for example 13 characters, so each test's charges
    ''' carry an order number no other charge has.
    ''' </summary>
    Private Shared Function NewOrder() As String
        Return "ORD" & Guid.NewGuid().ToString("N").Substring(0, 10)
    End Function

    <Fact>
    Public Sub PaymentMethodFromASetupIntentBecomesTheSavedCard()
        Dim config As New StripeSl.Config(_patient.PatientID, _ba.BankAccountID)
        Dim customerId = config.CurrentPatientStripeConfig.Settings.Id
        Assert.StartsWith("cus_", customerId)
        Dim si = SaveCardAtCheckout(customerId, "4242424242424242")

        Dim pm = New StripeSl.PaymentMethod(config).GetFromSetupIntentId(si.Id)
        Assert.Equal("4242", pm.Card.Last4)
        ' A card expiring in month 12 of NextYear gives January 1 of NextYear + 1, so
        ' GetExpiryDate returns the first day after the expiry month.
        Assert.Equal(New Date(NextYear + 1, 1, 1), StripeSl.PaymentMethod.GetExpiryDate(pm))
        config.CurrentPatientStripeConfig.SetCard(pm)

        ' The settings are read back from the database, which checks that SetCard persisted the
        ' customer and card and did not only change the in-memory config.
        Dim saved = PatientStripeSettings.GetOne(_patient.PatientID, _ba.BankAccountID)
        Assert.Equal(customerId, saved.Id)
        Assert.Equal(pm.Id, saved.Card.Id)
        Assert.Equal("4242", saved.Card.Last4())
        Assert.Equal(12, saved.Card.ExpMonth)
    End Sub

    <Fact>
    Public Sub ChargeOfTheSavedCard_FoundByItsOrderNumber()
        PatientWithSavedCard("4242424242424242")
        Dim order = NewOrder()
        Dim payment As New StripeSl.Payment(_patient.PatientID, _ba.BankAccountID)

        ' 12.34 in currency units becomes 1234 in the charge's smallest unit, as asserted below;
        ' the order number travels in the charge metadata.
        Dim chargeId = payment.ChargeCurrentPatient(12.34D, "Ixmenex ZT Payment", New Dictionary(Of String, String) From {{"OrderNumber", order}})

        Dim charge = payment.GetChargeByOrderNumber(order)
        Assert.Equal(chargeId, charge.Id)
        Assert.Equal(1234, charge.Amount)
        Assert.Equal("aud", charge.Currency)
        Assert.True(charge.Paid)
        ' An order number that was never charged yields Nothing rather than an exception.
        Assert.Null(payment.GetChargeByOrderNumber(NewOrder()))

        ' Still found once newer charges fill more than a page of the list.
        For i = 1 To 10
            payment.ChargeCurrentPatient(1D, "Ixmenex ZT Payment", New Dictionary(Of String, String) From {{"OrderNumber", NewOrder()}})
        Next
        ' After ten newer charges the first one is the oldest of eleven, so the lookup must look
        ' beyond the newest charges to return it.
        Assert.Equal(chargeId, payment.GetChargeByOrderNumber(order).Id)
    End Sub

    <Fact>
    Public Sub DeclinedCardThrowsAndLeavesAFailedChargeForTheOrder()
        PatientWithSavedCard("4000000000000341")
        Dim order = NewOrder()
        Dim payment As New StripeSl.Payment(_patient.PatientID, _ba.BankAccountID)

        ' The decline surfaces as a StripeException from ChargeCurrentPatient, with the error code
        ' card_declined.
        Dim ex = Assert.Throws(Of StripeException)(Function() payment.ChargeCurrentPatient(20D, "Ixmenex ZT Payment", New Dictionary(Of String, String) From {{"OrderNumber", order}}))
        Assert.Equal("card_declined", ex.StripeError.Code)

        ' Although the call threw, a charge with the order number exists, unpaid and carrying the
        ' failure code, so the order can still be traced.
        Dim charge = payment.GetChargeByOrderNumber(order)
        Assert.False(charge.Paid)
        Assert.Equal("card_declined", charge.FailureCode)
    End Sub

    <Fact>
    Public Sub LegacyCardIsChargedAndFoundByTheLoggedTimeAndAmount()
        Dim config As New StripeSl.Config(_patient.PatientID, _ba.BankAccountID)
        Dim customerId = config.CurrentPatientStripeConfig.Settings.Id
        ' A legacy card is added as a customer source from a token rather than as a payment
        ' method, and SetCard gets hand-built CardDetails with its card Id.
        Dim tok = New TokenService(_stripe).Create(New TokenCreateOptions With {
            .Card = New TokenCardOptions With {.Number = "5555555555554444", .ExpMonth = "10", .ExpYear = NextYear.ToString()}})
        Dim card = New CustomerPaymentSourceService(_stripe).Create(customerId, New CustomerPaymentSourceCreateOptions With {.Source = tok.Id})
        config.CurrentPatientStripeConfig.SetCard(New PatientStripeSettings.CardDetails With {.Id = card.Id, .Number = "**** **** **** 4444", .ExpMonth = 10, .ExpYear = NextYear})
        Dim order = NewOrder()
        Dim payment As New StripeSl.Payment(_patient.PatientID, _ba.BankAccountID)

        ' A charge made without the order number in its metadata, as older versions did.
        Dim chargeId = payment.ChargeCurrentPatient(7.5D, "Ixmenex ZT Payment", Nothing)
        Assert.StartsWith("ch_", chargeId)
        ' A payment log row "Order ... sent" is written with the current time; the lookup with an
        ' amount uses this row, because the charge itself has no order number in its metadata.
        Using conn As New SqlConnection(DAL.DatabaseUtils.GetConnectionString(False)),
              cmd As New SqlCommand("INSERT INTO VelbeDexTrials (VelbeDexTrialID, Date, Message, MessageType) VALUES (@id, @d, @m, 'Payment')", conn)
            cmd.Parameters.AddWithValue("@id", Guid.NewGuid())
            cmd.Parameters.AddWithValue("@d", Now)
            cmd.Parameters.AddWithValue("@m", $"Order {order} sent")
            conn.Open()
            cmd.ExecuteNonQuery()
        End Using

        ' 7.5 charged is 750 in the smallest unit, so an amount of 750 finds the charge, 751 finds
        ' nothing, and without an amount the metadata search finds nothing either.
        Assert.Equal(chargeId, payment.GetChargeByOrderNumber(order, 750).Id)
        Assert.Null(payment.GetChargeByOrderNumber(order, 751))
        Assert.Null(payment.GetChargeByOrderNumber(order))
    End Sub

    <Fact>
    Public Sub RefundOfACharge()
        PatientWithSavedCard("4242424242424242")
        Dim chargeId = New StripeSl.Payment(_patient.PatientID, _ba.BankAccountID).ChargeCurrentPatient(30D, "Ixmenex ZT Payment", Nothing)
        Dim refund As New StripeSl.Refund(_ba.BankAccountID)

        ' Of the 30.00 charged, 10.00 is refunded, so AmountRefunded is 1000; asking for 25.00
        ' more exceeds the 20.00 left and Stripe rejects it.
        Assert.StartsWith("re_", refund.RefundCharge(chargeId, 10D))
        Assert.Equal(1000, New ChargeService(_stripe).Get(chargeId).AmountRefunded)
        Assert.Throws(Of StripeException)(Function() refund.RefundCharge(chargeId, 25D))
    End Sub

    <Fact>
    Public Sub PayoutsAreWalkedAcrossPages()
        ' On a fresh account with no payouts yet, GetFirst returns Nothing.
        Assert.Null(New StripeSl.PayoutSl(_ba).GetFirst())
        PatientWithSavedCard("4242424242424242")
        ' A charge of 500 gives the balance that the payouts draw from; its balance transaction is
        ' 50000 in the smallest unit.
        Dim chargeId = New StripeSl.Payment(_patient.PatientID, _ba.BankAccountID).ChargeCurrentPatient(500D, "Ixmenex ZT Payment", Nothing)
        Dim payouts As New List(Of Payout)
        Dim ps As New PayoutService(_stripe)
        ' 102 payouts are more than the 100 that one Stripe list page can hold, so walking them in
        ' order needs more than one page.
        For i = 1 To 102
            payouts.Add(ps.Create(New PayoutCreateOptions With {.Amount = 100, .Currency = "aud"}))
        Next
        ' Waits just over a second, longer than the one-second resolution of Stripe creation
        ' times, before PayoutSl reads the payouts back.
        Threading.Thread.Sleep(1100)
        Dim psl As New StripeSl.PayoutSl(_ba)

        ' GetFirst returns the earliest payout, GetNextAfter returns the one created next, and
        ' after the last one it returns Nothing.
        Assert.Equal(payouts(0).Id, psl.GetFirst().Id)
        Assert.Equal(payouts(1).Id, psl.GetNextAfter(payouts(0).Id).Id)
        Assert.Null(psl.GetNextAfter(payouts.Last().Id))

        ' The charge's balance transaction is settled by the first payout: amount 50000 with a
        ' positive fee, and the second payout carries no charge transactions.
        Dim paidOut = New StripeSl.BalanceTransactionSl(New StripeSl.Config(_ba)).GetListByPayoutId(payouts(0).Id)
        Dim bt = Assert.Single(paidOut, Function(t) t.SourceId = chargeId)
        Assert.Equal(50000, bt.Amount)
        Assert.True(bt.Fee > 0)
        Assert.Empty(New StripeSl.BalanceTransactionSl(New StripeSl.Config(_ba)).GetListByPayoutId(payouts(1).Id).Where(Function(t) t.Type = "charge"))
    End Sub

    <Fact>
    Public Sub PatientIsLinkedToTheirExistingCustomerRecord()
        ' A customer with the patient's name and e-mail already exists, while the stored settings
        ' point at an Id ("cus_gone") that the account does not have.
        Dim existing = New CustomerService(_stripe).Create(New CustomerCreateOptions With {.Name = _patient.FullName(), .Email = _patient.Email})
        Dim settings = PatientStripeSettings.GetOne(_patient.PatientID, _ba.BankAccountID)
        settings.Id = "cus_gone"
        settings.Save()

        ' Building the Config links the patient to the existing customer and saves that Id back to
        ' the settings, as the next two asserts check.
        Dim config As New StripeSl.Config(_patient.PatientID, _ba.BankAccountID)
        Assert.Equal(existing.Id, config.CurrentPatientStripeConfig.Settings.Id)
        Assert.Equal(existing.Id, PatientStripeSettings.GetOne(_patient.PatientID, _ba.BankAccountID).Id)

        ' A changed e-mail on the patient is copied to the customer.
        _patient.Email = $"new.{Guid.NewGuid():N}@example.com"
        _patient.Save()
        ' A second Config for the same patient keeps the same customer and copies the patient's
        ' new e-mail to it.
        Dim relinked As New StripeSl.Config(_patient.PatientID, _ba.BankAccountID)
        Assert.Equal(existing.Id, relinked.CurrentPatientStripeConfig.Settings.Id)
        Assert.Equal(_patient.Email, New CustomerService(_stripe).Get(existing.Id).Email)
    End Sub

    <Fact>
    Public Sub AccountValidation()
        ' Valid test keys produce no errors and the Test status; afterwards this account has
        ' exactly one webhook endpoint.
        Dim result = New StripeSl.StripeConfig(_ba).Validate()
        Assert.Empty(result.Errors)
        Assert.Equal(StripeSl.StripeConfig.Validation.Statuses.Test, result.Status)
        Assert.Single(New WebhookEndpointService(_stripe).List())

        ' Keys and currency that are all wrong make validation fail with three errors.
        Dim bad = New StripeSl.StripeConfig("pk_wrong", "sk_wrong", "au").Validate(False)
        Assert.Equal(StripeSl.StripeConfig.Validation.Statuses.Failed, bad.Status)
        Assert.Equal(3, bad.Errors.Count)
    End Sub

    <Fact>
    Public Sub CheckoutLinkIsShortenedAndDeleted()
        Dim config As New StripeSl.Config(_patient.PatientID, _ba.BankAccountID)
        ' Creating the session request with Config and "test" gives a checkout URL whose final
        ' segment is the data key of its metadata.
        Dim req As New StripeSl.GetSessionReq(config, "test")

        Dim url As String = req.GetUrl()
        Dim key = req.Metadata.DataKey
        Assert.EndsWith(key, url)
        Using http As New HttpClient
            Dim linkApi = ConfigurationManager.AppSettings("StripeLambdaUrl") & "/links/" & key
            ' The link service returns the data stored under the key, which holds the patient's
            ' customer Id and "capture-card-2".
            Dim held = http.GetStringAsync(linkApi).Result
            Assert.Contains(config.CurrentPatientStripeConfig.Settings.Id, held)
            Assert.Contains("capture-card-2", held)

            ' Once DeleteShortUrl has run, the same link request answers 404 Not Found.
            StripeSl.Lambda.DeleteShortUrl(key)
            Assert.Equal(Net.HttpStatusCode.NotFound, http.GetAsync(linkApi).Result.StatusCode)
        End Using
    End Sub
End Class
