Imports System.IO
Imports Qvalent.PayWay
Imports Xunit

''' <summary>
''' PayWay card payments the way BrineVio's clsPaywayRequest makes them (settings string, request
''' table, ProcessCreditCard, "response.name=value" reply), through the PayWay client stand-in and
''' the PayWay handler of the local web stand-in. BrineVio itself is not built yet, so the calls are
''' made here in the provider's order.
''' </summary>
Public Class PayWayTests
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "payway-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _merchant As String = "M" & Guid.NewGuid().ToString("N").Substring(0, 8)

    Public Sub New()
        TestConfig.Use()
        Directory.CreateDirectory(_folder)
        File.WriteAllText(Path.Combine(_folder, "ccapi.q0"), "client certificate")
    End Sub

    Private Function Initialised() As PayWayAPI
        Dim api As New PayWayAPI()
        api.Initialise("certificateFile=" & Path.Combine(_folder, "ccapi.q0") & "&logDirectory=" & _folder)
        Return api
    End Function

    Private Function Send(api As PayWayAPI, ParamArray pairs() As String) As Dictionary(Of String, String)
        Dim request As New Hashtable From {{"customer.username", "user"}, {"customer.password", "pass"}, {"customer.merchant", _merchant}}
        For i = 0 To pairs.Length - 1 Step 2
            request.Add(pairs(i), pairs(i + 1))
        Next
        Dim reply = api.ProcessCreditCard(api.FormatRequestParameters(request))
        Return reply.Split("&"c).ToDictionary(Function(p) p.Substring(p.IndexOf("."c) + 1, p.IndexOf("="c) - p.IndexOf("."c) - 1),
                                              Function(p) p.Substring(p.IndexOf("="c) + 1))
    End Function

    Private Function Capture(api As PayWayAPI, orderNumber As String, pan As String) As Dictionary(Of String, String)
        Return Send(api, "order.type", "capture", "card.PAN", pan, "card.expiryYear", (Date.Today.Year + 1).ToString().Substring(2),
                    "card.expiryMonth", "02", "order.amount", "1008", "customer.orderNumber", orderNumber, "card.currency", "AUD",
                    "order.ECI", "SSL", "customer.customerReferenceNumber", "CUST1")
    End Function

    <Fact>
    Public Sub Capture_ApprovedAndDeclined()
        Dim api = Initialised()
        Assert.True(api.IsInitialised)

        Dim approved = Capture(api, "A1", "4564710000000004")
        Assert.Equal("0", approved("summaryCode"))
        Assert.False(String.IsNullOrEmpty(approved("receiptNo")))

        Dim declined = Capture(api, "A2", "4111111111111111")
        Assert.Equal("1", declined("summaryCode"))
        Assert.Equal("05", declined("responseCode"))
    End Sub

    <Fact>
    Public Sub Query_AnswersTheCapturedOrder()
        Dim api = Initialised()
        Dim captured = Capture(api, "Q1", "4564710000000004")

        Dim query = Send(api, "order.type", "query", "customer.orderNumber", "Q1")
        Assert.Equal("0", query("summaryCode"))
        Assert.Equal(captured("receiptNo"), query("receiptNo"))
        Assert.Contains("No matching payment", Send(api, "order.type", "query", "customer.orderNumber", "Q9")("text"))
    End Sub
End Class
