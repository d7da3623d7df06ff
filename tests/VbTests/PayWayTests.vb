Imports System.IO
Imports BrineVio.PaymentProviders
Imports DAL.Models
Imports Xunit

''' <summary>
''' PayWay card payments through BrineVio's provider for "Bank" accounts (clsPaywayRequest), on the
''' PayWay client stand-in and the PayWay handler of the local web stand-in (setting PayWayUrl).
''' </summary>
Public Class PayWayTests
    ''' <summary>
    ''' Drives card captures and order-status queries through clsPaywayRequest against the
    ''' configured PayWay endpoint, and checks the gateway's summary and response codes. The
    ''' constructor gives each test instance its own temp folder, a certificate file and a bank
    ''' account whose merchant ID has a random suffix, so runs don't share orders. Order builds a
    ''' provider for one order number on that account, and Initialise must succeed before the
    ''' provider is used. The query test runs ProcessPayment and GetOrderStatus on the same
    ''' provider, so the query finds the order the capture made.
    ''' </summary>
    Private ReadOnly _ba As BankAccount

    Public Sub New()
        TestConfig.Use()
        Dim folder = Path.Combine(Path.GetTempPath(), "payway-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        ' Order passes this path and the folder to Initialise, so both are created before any
        ' provider exists.
        File.WriteAllText(Path.Combine(folder, "ccapi.q0"), "client certificate")
        _ba = New BankAccount With {.Name = "PayWay", .AccountType = "Bank", .ZTUserName = "user", .ZTPassword = "pass",
                                    .ZTMerchantID = "M" & Guid.NewGuid().ToString("N").Substring(0, 8),
                                    .ZTCertificatePath = Path.Combine(folder, "ccapi.q0"), .ZTLogPath = folder}
    End Sub

    Private Function Order(orderNumber As String, Optional card As String = "4564710000000004") As clsPaywayRequest
        ' The expiry year is derived from today, so the card stays one year from lapsing whenever
        ' the test runs.
        Dim provider As New clsPaywayRequest(_ba) With {
            .CcNumber = card, .ExpiryMonth = "2", .ExpiryYear = (Date.Today.Year + 1).ToString(),
            .Amount = 10.08D, .OrderNumber = orderNumber, .CustReference = "CUST1"}
        ' A failed Initialise stops the test here rather than showing up later as a gateway
        ' answer.
        Assert.True(provider.Initialise(_ba.ZTCertificatePath, _ba.ZTLogPath))
        Return provider
    End Function

    <Fact>
    Public Sub Capture_ApprovedAndDeclined()
        Dim approved = Order("A1").ProcessPayment()
        Assert.Equal(GatewayResponse.SummaryCodeStatus.PaymentApproved, approved.SummaryCode)
        Assert.False(String.IsNullOrEmpty(approved.ReceiptNo))
        Assert.Equal(Date.Today, approved.TransactionDate.Date)

        Dim declined = Order("A2", "4111111111111111").ProcessPayment()
        Assert.Equal(GatewayResponse.SummaryCodeStatus.PaymentDeclined, declined.SummaryCode)
        Assert.Equal("05", declined.ResponseCode)

        Dim badCvn = Order("A3")
        ' A two-digit CVN on the card that is otherwise approved gives response N7.
        badCvn.Cvn = "12"
        Assert.Equal("N7", badCvn.ProcessPayment().ResponseCode)
    End Sub

    <Fact>
    Public Sub Query_AnswersTheCapturedOrder()
        Dim provider = Order("Q1")
        Dim captured = provider.ProcessPayment()

        Dim status = provider.GetOrderStatus()
        Assert.Equal(GatewayResponse.SummaryCodeStatus.PaymentApproved, status.SummaryCode)
        Assert.Equal(captured.ReceiptNo, status.ReceiptNo)

        ' Q9 is never captured, so the query answers PaymentError with a no-match text rather than
        ' a decline.
        Dim unknown = Order("Q9").GetOrderStatus()
        Assert.Equal(GatewayResponse.SummaryCodeStatus.PaymentError, unknown.SummaryCode)
        Assert.Contains("No matching payment", unknown.Text)
    End Sub
End Class
