Imports System.Configuration
Imports System.IO
Imports System.Net
Imports BrineVio
Imports DAL
Imports DAL.Models
Imports Xunit

''' <summary>
''' What the running service does beside its payment queue: results pushed on the practice's relay
''' (e-mail delivery status, Stripe checkouts), the clock check, and its self-update.
''' </summary>
<Collection("Service")>
Public Class ServiceHostTests
    ''' <summary>
    ''' Folder under Program Files where the update tests expect the updater to save a downloaded
    ''' package and to keep its log.
    ''' </summary>
    Private Shared ReadOnly InstallPath As String = Path.Combine(FileIO.SpecialDirectories.ProgramFiles, "Ixmenex")

    ''' <summary>
    ''' Taking the collection fixture ties this class to the shared ServiceFixture, so the service
    ''' has started on the test database before any test here runs.
    ''' </summary>
    Public Sub New(fixture As ServiceFixture)
    End Sub

    ''' <summary>
    ''' Walks up from the test assembly's folder until a folder holds Clinic.sln. There is no other
    ''' stop: past the drive root GetDirectoryName returns Nothing and Path.Combine throws.
    ''' </summary>
    Private Shared Function RepoRoot() As String
        Dim dir = Path.GetDirectoryName(GetType(ServiceHostTests).Assembly.Location)
        While Not File.Exists(Path.Combine(dir, "Clinic.sln"))
            dir = Path.GetDirectoryName(dir)
        End While
        Return dir
    End Function

    <Fact>
    Public Sub EmailStatus_PushedOnTheRelay_ReachesTheSentItem()
        ' A fresh MessageId per run means the relay event below can match this item and no other.
        Dim item As New EmailSmsItem With {.From = "clinic@example.test", .To = UniqueEmail("sent"), .MessageId = $"{Guid.NewGuid:N}@example.test"}
        item.SetMessageType(EmailSmsItem.MessageTypes.Email)
        item.SetStatus(EmailSmsItemState.Statuses.Sent, "ServiceHostTests")
        item.Save()

        ' The payload carries the practice's id, the item's MessageId and a Unix time in
        ' milliseconds. Its info is a JSON string inside the JSON.
        PublishToPractice("SesItem", New With {.practiceId = SystemSettings.GetCachedSystemSettings().PracticeID, .messageId = item.MessageId,
                                                .eventType = "delivery", .timestamp = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds(),
                                                .info = "{""smtpResponse"":""250 2.6.0 Message received""}"})

        ' The service handles relay messages on its own, so the test polls every 200 ms for up to
        ' 15 s until the status turns Delivered.
        WaitUntil(Function() EmailSmsItem.GetOneById(item.EmailSmsItemID).Status = "Delivered")
    End Sub

    <Fact>
    Public Sub StripeCheckout_PublishedOnTheRelay_IsAllocatedToItsLedgers()
        ' A new key each run keeps this test's customers and charges apart from those of earlier
        ' runs.
        Dim key = "sk_test_" & Guid.NewGuid().ToString("N")
        Dim ba As New BankAccount With {.Name = "Stripe", .AccountType = "stripe", .StripeApikey = key, .StripeCurrency = "aud",
                                        .StripePK = "pk_test_" & Guid.NewGuid().ToString("N")}
        ba.Save()
        Dim patient = NewFamilyPatient(UniqueEmail("cora"))
        ' The Id is the patient's customer as Config holds it for this bank account. The setup and
        ' the payment below both use it.
        Dim customer = New StripeSl.Config(patient.PatientID, ba.BankAccountID).CurrentPatientStripeConfig.Settings.Id
        Dim client As New Stripe.StripeClient(key, apiBase:=ConfigurationManager.AppSettings("StripeApiBase"))
        Dim pm = New Stripe.PaymentMethodService(client).Create(New Stripe.PaymentMethodCreateOptions With {
            .Type = "card", .Card = New Stripe.PaymentMethodCardOptions With {.Number = "4242424242424242", .ExpMonth = 12, .ExpYear = 2030}})
        ' Confirming a SetupIntent attaches the card to the customer before the PaymentIntent
        ' charges it.
        Call New Stripe.SetupIntentService(client).Create(New Stripe.SetupIntentCreateOptions With {.Customer = customer, .PaymentMethod = pm.Id, .Confirm = True})
        ' What the patient did on the checkout page: paid 33.00 with a card.
        Dim pi = New Stripe.PaymentIntentService(client).Create(New Stripe.PaymentIntentCreateOptions With {
            .Amount = 3300, .Currency = "aud", .Customer = customer, .PaymentMethod = pm.Id, .Confirm = True})
        ' An unpaid ledger billed 33. The session's ledgerIds names it, so the 33.00 must be
        ' allocated here and not to any other ledger.
        Dim open As New Ledger With {.PatientID = patient.PatientID, .ParentID = patient.ParentID, .Total = 33, .Billed = 33,
                                     .ProductID = Product.GetSystemProduct(Product.SystemProducts.Unassigned).ProductID}
        open.Save()
        Dim requestId = Guid.NewGuid()
        ' Registers a link that lives 7 units and reads its key. The key goes into the session as
        ' dataKey, and the last step expects the link to be gone.
        Dim link = Newtonsoft.Json.Linq.JObject.Parse(WebCall("POST", $"{WebStandIn}/stripe/lambda/links", "{""url"":""http://127.0.0.1:8765/pay"",""ttl"":7}"))("key").ToString()
        ' The SMS that carried the link has BatchID = requestId, which is the same id the
        ' session's metadata holds.
        Dim sms As New EmailSmsItem With {.PatientID = patient.PatientID, .From = "Harbour Clinic", .To = patient.MobilePhone, .BatchID = requestId}
        sms.SetMessageType(EmailSmsItem.MessageTypes.Sms)
        sms.SetStatus(EmailSmsItemState.Statuses.Sent, "payment link")
        sms.Save()

        ' Stripe amounts are in cents: amount_total 3300 is the 33.00 of the ledger and of the
        ' PaymentIntent. Metadata values are strings, so ledgerIds is a JSON array written as
        ' text.
        PublishToPractice("Session", New With {.id = "cs_test_" & Guid.NewGuid().ToString("N"), .object = "checkout.session", .payment_intent = pi.Id, .amount_total = 3300,
            .metadata = New Dictionary(Of String, String) From {
                {"requestId", requestId.ToString()}, {"practiceId", SystemSettings.GetCachedSystemSettings().PracticeID.ToString()},
                {"patientId", patient.PatientID.ToString()}, {"bankAccountId", ba.BankAccountID.ToString()}, {"saveForNextTime", "false"},
                {"dataKey", link}, {"source", "Checkout"}, {"ledgerIds", $"[""{open.LedgerID}""]"}}})

        WaitUntil(Function() Ledger.GetOneById(open.LedgerID).Paid)
        Assert.Equal(33D, Ledger.GetOneById(open.LedgerID).PaidAmount)
        ' The payment's Notes are expected to hold the session's source value, "Checkout".
        Assert.Equal("Checkout", CStr(Scalar("SELECT p.Notes FROM Payments p JOIN LedgerPaymentJunction j ON j.PaymentID = p.PaymentID WHERE j.LedgerID = @l", "@l", open.LedgerID)))
        WaitUntil(Function() DepartureStops(patient.PatientID).Any())
        ' Exactly one arrival is expected to be flagged to stop on departure, with a reason ending
        ' in the amount paid.
        Assert.EndsWith("33.00 via link", DepartureStops(patient.PatientID).Single())
        ' Polls until reading the link fails with a WebException, meaning the link was deleted
        ' after the payment.
        WaitUntil(Function() Throws(Of WebException)(Sub() WebCall("GET", $"{WebStandIn}/stripe/lambda/links/{link}")))
    End Sub

    ''' <summary>
    ''' Returns True only when the action throws T or a subclass of T. It returns False when the
    ''' action finishes, and any other exception passes through.
    ''' </summary>
    Private Shared Function Throws(Of T As Exception)(action As Action) As Boolean
        Try
            action()
            Return False
        Catch ex As T
            Return True
        End Try
    End Function

    <Fact>
    Public Sub ClockCheck_SetsAClockThatIsOff_ThroughTheCommandShell()
        ' A folder of its own for each run, where the windows-tools stubs write their log.
        Dim state = Path.Combine(Path.GetTempPath(), "windows-tools-" & Guid.NewGuid().ToString("N"))
        Environment.SetEnvironmentVariable("WINDOWS_TOOLS_STATE", state)
        ' Putting the stubs folder first in PATH lets the stub commands run in place of the
        ' system's.
        Environment.SetEnvironmentVariable("PATH", Path.Combine(RepoRoot(), "stubs", "windows-tools") & ":" & Environment.GetEnvironmentVariable("PATH"))
        Dim log = Path.Combine(state, "windows-tools.log")
        Try
            ' A 5 s skew is within the 30 s tolerance, so CheckAndFix is expected to run no
            ' command and the log never appears.
            WebCall("POST", $"{WebStandIn}/time/offset", "5")
            TimeCheck.BackgroundCheck.CheckAndFix(TimeSpan.FromSeconds(30))
            Assert.False(File.Exists(log))

            ' A 120 s skew exceeds 30 s, so this check is expected to set the clock.
            WebCall("POST", $"{WebStandIn}/time/offset", "120")
            TimeCheck.BackgroundCheck.CheckAndFix(TimeSpan.FromSeconds(30))
        Finally
            ' Runs even when an assertion fails, so later tests see a clock with no skew.
            WebCall("POST", $"{WebStandIn}/time/offset", "0")
        End Try
        Dim command = File.ReadAllLines(log).Single(Function(l) l.Contains(" cmd.exe /C date "))
        ' Parses the text after the last " time " (six characters) as the value the command set.
        Dim setTo = Date.Parse(command.Substring(command.LastIndexOf(" time ") + 6))
        ' Duration makes the gap absolute. The value set must be within 10 s of now plus the 120 s
        ' skew.
        Assert.InRange((setTo - Now.AddSeconds(120)).Duration.TotalSeconds, 0, 10)
    End Sub

    <Fact>
    Public Sub UpdateCheck_DownloadsANewerVersion_AndAsksTheServiceToStop()
        Dim current = ZtVersion()
        Dim newer As New Version(current.Major, current.Minor, current.Build, current.Revision + 1)
        Directory.CreateDirectory(InstallPath)
        Dim asked As New Threading.ManualResetEventSlim()
        ' The update site now offers the newer version, with "package <version>" as the file body.
        WebCall("PUT", $"{WebStandIn}/updates/ZTSetup.msi?version={newer}", $"package {newer}")
        Try
            Dim updater As New Updater()
            AddHandler updater.ShutDownZt, Sub() asked.Set()
            ' Blocks until the check ends. ShutDownZt must have been raised by then, because the
            ' assertion reads the event right after.
            updater.CheckForUpdateAsync().GetAwaiter().GetResult()
        Finally
            ' Restores the installed version, as the fixture set it, so the service's later checks
            ' find nothing to install.
            WebCall("PUT", $"{WebStandIn}/updates/ZTSetup.msi?version={current}", "installed")
        End Try

        Assert.True(asked.IsSet)
        ' The download is saved byte for byte as ZTSetup-New.msi in the install folder.
        Assert.Equal($"package {newer}", File.ReadAllText(Path.Combine(InstallPath, "ZTSetup-New.msi")))
    End Sub

    <Fact>
    Public Sub AFailedUpdate_IsReportedOnce_AtTheNextStart()
        Directory.CreateDirectory(InstallPath)
        Dim logName = Path.Combine(InstallPath, "ZTUpdaterLog.txt")
        ' A log as a failed install leaves it, with the UPDATE FAILED line to be reported.
        File.WriteAllLines(logName, {"args:", "UPDATE FAILED: installing 'ZTSetup-New.msi' returned 1603"})

        Call New Updater().ReportFailedUpdate()

        ' The log is moved to ZTUpdaterLog.reported.txt, so a later start finds no log and reports
        ' nothing again.
        Assert.False(File.Exists(logName))
        Assert.Contains("returned 1603", File.ReadAllText(Path.Combine(InstallPath, "ZTUpdaterLog.reported.txt")))
    End Sub
End Class
