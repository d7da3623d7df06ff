Imports System.Configuration
Imports System.Reflection
Imports Accounts.Reconcile
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>
''' XeroSl and Accounts' ToXero against the Xero handler of the local web stand-in.
''' </summary>
Public Class XeroTests
    ' RateLimit is XeroSl's Friend module; its list of earlier calls is filled here to stand for calls
    ' made a while ago, so that a rule can be met without waiting a minute or a day.
    Private Shared ReadOnly Property XeroBase As String
        Get
            ' Base address for reading data back directly; it comes from the XeroBaseUrl app
            ' setting, so it assumes TestConfig has already set that setting.
            Return ConfigurationManager.AppSettings("XeroBaseUrl")
        End Get
    End Property

    Public Sub New()
        ' xUnit builds a new instance of the class for each test, so TestConfig.Use runs before
        ' every test.
        TestConfig.Use()
    End Sub

    ''' <summary>
    ''' RateLimit is Friend and cannot be named from the test assembly, so it is found by name in
    ''' the assembly that holds XeroSl.Auth.
    ''' </summary>
    Private Shared ReadOnly RateLimitType As Type = GetType(XeroSl.Auth).Assembly.GetType("XeroSl.RateLimit")

    Private Shared Function CallItems() As IList
        ' Reads the private static field by reflection and returns the live list, so any add or
        ' clear here changes what RateLimit counts.
        Return CType(RateLimitType.GetField("_callItems", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), IList)
    End Function

    Private Shared Sub AddEarlierCalls(count As Integer, age As TimeSpan)
        Dim itemType = RateLimitType.GetNestedType("CallItem", BindingFlags.NonPublic)
        ' Every added item gets the same timestamp, age before now, so all of them leave a time
        ' window together.
        Dim at = Now - age
        For i = 1 To count
            ' Each item is built with one constructor argument, and its Date is set afterwards to
            ' move it into the past.
            Dim item = Activator.CreateInstance(itemType, "earlier")
            itemType.GetProperty("Date").SetValue(item, at)
            CallItems().Add(item)
        Next
    End Sub

    ''' <summary>Seconds one OrganizationSl call takes with the given earlier calls recorded.</summary>
    Private Shared Function SecondsForOneCall(token As String, earlierCalls As Integer, age As TimeSpan) As Double
        ' The list is shared and static, so it is emptied first so that calls from earlier tests
        ' do not count. The Finally block empties it again for the tests that follow.
        CallItems().Clear()
        Try
            AddEarlierCalls(earlierCalls, age)
            ' The timer covers only the GetOrganizations call, so any wait for the rate limit
            ' shows up in the elapsed seconds.
            Dim sw = Stopwatch.StartNew()
            XeroSl.OrganizationSl.GetOrganizations(token)
            Return sw.Elapsed.TotalSeconds
        Finally
            CallItems().Clear()
        End Try
    End Function

    <Fact>
    Public Sub RateLimit_SixtyFirstCallInAMinuteWaitsForTheWindow()
        ' A fresh GUID gives each run its own client id and token.
        Dim token = XeroSl.Auth.GetToken($"rate-{Guid.NewGuid()}", "secret")
        Assert.True(SecondsForOneCall(token, 59, TimeSpan.FromSeconds(58.5)) < 0.5)
        ' Sixty calls aged 58.5 s fill the minute, so the 61st is expected to wait about 1.5 s
        ' until they fall out of the window; hence the 1.2 to 3 second range.
        Dim waited = SecondsForOneCall(token, 60, TimeSpan.FromSeconds(58.5))
        Assert.InRange(waited, 1.2, 3)
    End Sub

    <Fact>
    Public Sub RateLimit_CallAfterFiveThousandInADayWaitsForTheDay()
        Dim token = XeroSl.Auth.GetToken($"rate-{Guid.NewGuid()}", "secret")
        ' With calls aged a day less 1.5 s, the 5001st call should wait about 1.5 s, in the same
        ' way as the minute test.
        Dim almostADay = TimeSpan.FromDays(1) - TimeSpan.FromSeconds(1.5)
        Assert.True(SecondsForOneCall(token, 4999, almostADay) < 0.5)
        Dim waited = SecondsForOneCall(token, 5000, almostADay)
        Assert.InRange(waited, 1.2, 3)
    End Sub
    Private Shared Function HeldByStandIn(token As String, resource As String) As JArray
        Using wc As New Net.WebClient()
            wc.Headers.Add("Authorization", $"Bearer {token}")
            ' The response is a JSON object whose array sits under a key equal to the resource
            ' name.
            Return CType(JObject.Parse(wc.DownloadString($"{XeroBase}/api.xro/2.0/{resource}"))(resource), JArray)
        End Using
    End Function

    <Fact>
    Public Sub ToXero_PostsSalesAndFeesAsOneTransactionAndThePayoutAsATransfer()
        Dim clientId = $"clinic-{Guid.NewGuid()}"
        Dim settings As New DAL.Models.ReconcileSetting With {
            .XeroClientId = clientId, .XeroClientSecret = "secret",
            .TempAccountNameXeroId = Guid.NewGuid(), .DestAccountNameXeroId = Guid.NewGuid(),
            .SalesCode = "200 - Sales", .BankFeesCode = "404 - Bank Fees", .PracticeContactName = "Example Clinic"}
        ' The sale of 110 plus the fee of -2.2 gives 107.8, which matches the payout line. The
        ' last line has no ArrivalDate.
        Dim lines As New List(Of ReportData.ReportLine) From {
            New ReportData.ReportLine With {.Date = #2024-03-04 23:00#, .Description = "Transfer from Clearing to Cheque", .Amount = -107.8D, .ArrivalDate = #2024-03-06#},
            New ReportData.ReportLine With {.Date = #2024-03-04 10:00#, .Description = "Service, GST-included", .Amount = 110, .Gst = 10},
            New ReportData.ReportLine With {.Date = #2024-03-04 11:00#, .Description = "Bank Fee, GST-included", .Amount = -2.2D, .Gst = -0.2D},
            New ReportData.ReportLine With {.Date = #2024-03-05 23:00#, .Description = "Transfer from Clearing to Cheque", .Amount = 5}}

        Dim poster As New ToXero()
        poster.SubmitReport(New ToXero.ToXeroReq With {.Settings = settings, .ReportLines = lines})

        ' The read-back uses a token for the same client id that the settings passed to ToXero.
        Dim token = XeroSl.Auth.GetToken(clientId, "secret")
        Dim tx = Assert.Single(HeldByStandIn(token, "BankTransactions"))
        Assert.Equal("RECEIVE", tx("Type").ToString())
        Assert.Equal(settings.TempAccountNameXeroId.ToString(), tx("BankAccount")("AccountID").ToString())
        ' Codes are the settings' codes before " - ", with sales first and fees second.
        Assert.Equal({"200", "404"}, tx("LineItems").Select(Function(li) li("AccountCode").ToString()))
        Assert.Equal(107.8D, CDec(tx("Total")))
        Dim contact = Assert.Single(HeldByStandIn(token, "Contacts"))
        Assert.Equal("Example Clinic", contact("Name").ToString())
        Assert.Equal(contact("ContactID").ToString(), tx("Contact")("ContactID").ToString())

        Dim transfers = HeldByStandIn(token, "BankTransfers")
        Assert.Equal(2, transfers.Count)
        Dim payout = transfers(0), refund = transfers(1)
        Assert.Equal(settings.TempAccountNameXeroId.ToString(), payout("FromBankAccount")("AccountID").ToString())
        Assert.Equal(settings.DestAccountNameXeroId.ToString(), payout("ToBankAccount")("AccountID").ToString())
        Assert.Equal(107.8D, CDec(payout("Amount")))
        ' The payout is dated by its ArrivalDate of 6 March, not by its line Date of 4 March.
        Assert.Equal(#2024-03-06#, CDate(payout("Date")))
        ' Money back into the clearing account, in a period with no payout date.
        Assert.Equal(settings.DestAccountNameXeroId.ToString(), refund("FromBankAccount")("AccountID").ToString())
        Assert.Equal(5D, CDec(refund("Amount")))
        ' With no ArrivalDate, the refund takes its line's date with the time dropped. Its
        ' positive amount reverses the direction of the transfer.
        Assert.Equal(#2024-03-05#, CDate(refund("Date")))
    End Sub
End Class
