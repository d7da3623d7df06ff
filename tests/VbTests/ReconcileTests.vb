Imports System.Configuration
Imports Accounts
Imports Accounts.Reconcile
Imports DAL.Models
Imports Stripe
Imports Xunit

''' <summary>
''' Reconciling a bank account's takings: a Stripe account against the Stripe handler of the web
''' stand-in, a domestic account from the payments of one payment method, and the batch, report and
''' CSV export that follow.
''' </summary>
Public Class ReconcileTests
    ''' <summary>
    ''' Builds reconciliations of bank-account takings and checks their line entries, GST, totals,
    ''' batch and CSV output. Each test instance saves its own payment method, reconcile setting and
    ''' domestic bank account in the constructor, with GUID-suffixed names so rows from other runs
    ''' don't match, and PayByMethod records payments against them. The Stripe test instead creates
    ''' charges, a payout and its own Stripe-type account through Stripe.net, then calls
    ''' Reconcile.Generate. The domestic tests call Generate, or ReconcileBatch.Process followed by
    ''' ReportData and ExportCsv, over a date window around the payments.
    ''' </summary>
    Private ReadOnly _f As New TestFamily()
    Private ReadOnly _method As New DAL.PaymentMethod With {.Method = $"Cash {Guid.NewGuid():N}"}
    Private ReadOnly _settings As New ReconcileSetting With {.TempAccountName = "Clearing", .DestAccountName = "Bank"}
    Private ReadOnly _bank As New DAL.Models.BankAccount With {.Name = $"Cheque {Guid.NewGuid():N}", .AccountType = "Domestic"}

    Public Sub New()
        _method.Save(True)
        _settings.Save(True)
        ' The setting is saved first because its ReconcileSettingID exists only after that Save
        ' and must be on the bank before the bank's own Save.
        _bank.ReconcileSettingID = _settings.ReconcileSettingID
        _bank.Save(True)
    End Sub

    ''' <summary>A payment by the test's own method paying the whole ledger, as the desktop program records it.</summary>
    Private Sub PayByMethod(ledger As Ledger, paidAt As Date)
        ' The payment amount and the junction's PaidAmount both equal ledger.Total, so this one
        ' payment settles the whole ledger.
        Dim p As New Payment With {.ParentID = _f.Parent.ParentID, .Amount = ledger.Total, .Date = paidAt,
            .PaymentMethodID = _method.PaymentMethodID, .BankAccountID = _bank.BankAccountID}
        p.Save(True)
        Dim lpj As New LedgerPaymentJunction With {.LedgerID = ledger.LedgerID, .PaymentID = p.PaymentID, .PaidAmount = ledger.Total}
        lpj.Save(True)
    End Sub

    <Fact>
    Public Sub StripeAccount_PayoutIsMatchedToTheRecordedChargesWithTheRestAsMissing()
        Dim key = "sk_test_" & Guid.NewGuid().ToString("N")
        ' The same random key is stored on the account below, so Reconcile reads the charges and
        ' payout made here through the endpoint set by StripeApiBase.
        Dim stripe As New StripeClient(key, apiBase:=ConfigurationManager.AppSettings("StripeApiBase"))
        Dim ba As New DAL.Models.BankAccount With {.Name = "Stripe", .AccountType = "stripe", .StripeApikey = key, .StripeCurrency = "aud"}
        ba.Save(True)
        Dim charge = Function(cents As Long) As Charge
                         Dim card = New PaymentMethodService(stripe).Create(New PaymentMethodCreateOptions With {
                             .Type = "card", .Card = New PaymentMethodCardOptions With {.Number = "4242424242424242", .ExpMonth = 12, .ExpYear = Today.Year + 1}})
                         Return New ChargeService(stripe).Create(New ChargeCreateOptions With {.Amount = cents, .Currency = "aud", .Source = card.Id})
                     End Function
        ' The charges are 110.00 and 55.00 in cents; only the first gets a payment record below.
        Dim recorded = charge(11000)
        Dim unrecorded = charge(5500)
        ' The practice recorded the first charge against a treatment, as the service does after checkout.
        Dim paid = New AllocatePayment With {.Patient = _f.Patient, .Ledgers = New List(Of Ledger) From {_f.Charge(110, 1, gst:=10)}, .Amount = 110,
            .BankAccountId = ba.BankAccountID, .PaymentPrefix = SystemSettings.PaymentPrefixes.STR, .Source = "Checkout", .ReceiptNumber = recorded.Id}.Allocate()
        ' The whole available balance is paid out, so the payout equals net, which is the 16500
        ' cents charged less whatever Stripe kept.
        Dim net = New BalanceService(stripe).Get().Available.Single().Amount
        Dim payout = New PayoutService(stripe).Create(New PayoutCreateOptions With {.Amount = net, .Currency = "aud"})
        ' Payouts are looked up as created before now, to the second.
        Threading.Thread.Sleep(1100)

        ' No payment method is passed, the window is the last two days up to now, and False asks
        ' for grouped entries.
        Dim res = New Accounts.Reconcile.Reconcile(ba).Generate(Nothing, Now.AddDays(-2), Now, False)

        Assert.Equal(2, res.Count)
        Assert.Equal(net / 100D, res.Amount)
        Assert.Equal(payout.ArrivalDate.ToLocalTime(), res.ArrivalDate)
        Assert.Equal({"Service, GST-included", "Payment - missing from Ixmenex, GST-free", "Bank Fee, GST-free"},
                     res.LineEntries.Select(Function(le) le.Description))
        ' The third entry is the gap between what was charged and what was paid out; for example,
        ' a net of 16000 cents gives a bank fee of -5.00.
        Assert.Equal({110D, 55D, -(16500 - net) / 100D}, res.LineEntries.Select(Function(le) le.Amount))
        Assert.Equal({10D, 0D, 0D}, res.LineEntries.Select(Function(le) le.Gst))
        ' The only error names the charge that has no payment record.
        Dim missing = Assert.Single(res.Errors)
        Assert.Contains($"Missing charge {unrecorded.Id}", missing)
    End Sub

    <Fact>
    Public Sub DomesticAccount_PaymentsOfTheMethodAreListedGroupedOrEachWithTheirGst()
        PayByMethod(_f.Charge(110, 2, gst:=10), Now.AddMinutes(-10))
        ' GST on only half of 220: split into a GST-free and a GST-included part.
        PayByMethod(_f.Charge(220, 1, gst:=10, productType:="Product"), Now.AddMinutes(-5))
        Dim rec As New Accounts.Reconcile.Reconcile(_bank)

        ' The 220 product ledger with GST on only half of it gives a GST-free 110 and a
        ' GST-included 110 with 10 GST, beside the 110 service, for 330 over 2 payments.
        Dim grouped = rec.Generate(_method, Now.AddHours(-1), Now.AddMinutes(1), False)
        Assert.Equal(2, grouped.Count)
        Assert.Equal(330D, grouped.Amount)
        Assert.Equal({"Product, GST-free", "Product, GST-included", "Service, GST-included"}, grouped.LineEntries.Select(Function(le) le.Description))
        Assert.Equal({110D, 110D, 110D}, grouped.LineEntries.Select(Function(le) le.Amount))
        Assert.Equal({0D, 10D, 10D}, grouped.LineEntries.Select(Function(le) le.Gst))

        ' True gives one entry per payment part, tagged with the method name and then the GST
        ' class, all on a single date.
        Dim oneEach = rec.Generate(_method, Now.AddHours(-1), Now.AddMinutes(1), True)
        Assert.Equal({"GST-included", "GST-free", "GST-included"}, oneEach.LineEntries.Select(Function(le) le.Tags(1)))
        Assert.All(oneEach.LineEntries, Sub(le) Assert.Equal(_method.Method, le.Tags(0)))
        Assert.Single(oneEach.LineEntries.Select(Function(le) le.Date).Distinct())
        Assert.Equal(330D, oneEach.Amount)
    End Sub

    <Fact>
    Public Sub ExportCsv_WritesTheBatchReportWithItsTransfer()
        Dim yesterday = Today.AddDays(-1)
        PayByMethod(_f.Charge(110, 1, gst:=10), yesterday.AddHours(10))
        Dim batch As New ReconcileBatch(_bank, _method)

        ' The window is three days back to tomorrow, but only yesterday has a payment.
        batch.Process(Today.AddDays(-3), Today.AddDays(1))
        Dim report As New ReportData(_bank, _method, batch, _settings)
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), ExportCsv.GetFilename(report))
        ExportCsv.Export(New ExportCsv.ExportCsvReq With {.Data = report, .Filename = file})

        ' The filename spans the report's dates, from yesterday's payment to today's transfer, and
        ' not the wider window passed to Process.
        Assert.Equal($"{_bank.Name} {yesterday:yyyy-MM-dd} - {Today:yyyy-MM-dd}.csv", IO.Path.GetFileName(file))
        ' The description is quoted because it contains a comma, and the transfer moves the 110
        ' from Clearing to Bank.
        Assert.Equal({"Date,Description,Amount",
                      $"{yesterday:yyyy-MM-dd},""{_method.Method}, GST-included"",110.00",
                      $"{Today:yyyy-MM-dd},Transfer from Clearing to Bank,-110.00"}, IO.File.ReadAllLines(file))
        ' The transfer brings the running balance back from 110 to 0.
        Assert.Equal({110D, 0D}, report.ReportLines.Select(Function(rl) rl.RunningBalance))
        ' Processing the batch stores today as the setting's LastGeneratedDate.
        Assert.Equal(Today, ReconcileSetting.GetOneById(_settings.ReconcileSettingID).LastGeneratedDate)
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub Batch_PassesOverADayWithoutPayments()
        PayByMethod(_f.Charge(110, 2), Today.AddDays(-2).AddHours(10))
        Dim batch As New ReconcileBatch(_bank, _method)

        batch.Process(Today.AddDays(-3), Today.AddDays(1))

        ' One payment day in a four-day window gives one Reconcile, because days without payments
        ' add none.
        Assert.Single(batch.Reconciles)
    End Sub
End Class
