Imports RenvoDex
Imports Xunit

''' <summary>
''' RenvoDex's gateways as the service joins them (Renvodex.Initialize, then Proxy) against the
''' Renvodex handler of the local web stand-in, through the RenvodexLive and RenvodexTest endpoints
''' of App.config.
''' </summary>
Public Class RenvodexTests
    ''' <summary>
    ''' Checks the RenvoDex client the way the service reaches it: Connect calls Renvodex.Initialize
    ''' with credentials and returns the shared Proxy, whose type follows the connection type.
    ''' NewDdr builds a weekly 42.50 direct-debit authority with a random customer reference, so
    ''' each test finds only its own records among what the endpoint holds. Tests submit it with
    ''' SubmitDdr and read it back through GetPayments, GetDdr, GetAllDdrs and GetCustomer. Each
    ''' Connect initializes again before Proxy is read.
    ''' </summary>
    Private Shared ReadOnly ContractStart As New Date(2024, 3, 4)

    Public Sub New()
        TestConfig.Use()
    End Sub

    ''' <summary>
    ''' The defaults are accepted credentials, and tests set clientId to 0 or the password to empty
    ''' to get refusals.
    ''' </summary>
    Private Shared Function Connect(type As Creds.CredsType, Optional clientId As Integer = 22, Optional password As String = "pw") As IRenvodex
        Global.RenvoDex.Renvodex.Initialize(New Creds With {.AccountId = 11, .ClientId = clientId, .Password = password, .ConnectionType = type}, "")
        Return Global.RenvoDex.Renvodex.Proxy
    End Function

    Private Shared Function NewDdr(accountNumber As String) As Ddr
        ' The reference is R followed by 12 hex characters from a new GUID, so it is unique per
        ' call.
        Return New Ddr With {
            .CustomerReference = "R" & Guid.NewGuid().ToString("N").Substring(0, 12),
            .FirstName = "Dee", .LastName = "Debit", .Email = "dee@example.com", .Phone = "0400000000",
            .AccountType = Ddr.AccountTypes.BankAccount, .Bsb = "062000", .AccountNumber = accountNumber, .AccountName = "D Debit",
            .BillingPeriod = Ddr.BillingFrequency.Weekly, .Payment = 42.5D, .ContractStart = ContractStart,
            .Dob = New Date(1980, 2, 3), .CardExpiryDate = New Date(2030, 1, 1)
        }
    End Function

    <Fact>
    Public Sub TestConnection_AnswersFromTheCredentialsSent()
        Assert.True(Connect(Creds.CredsType.Live).TestConnection())
        ' A zero client ID fails the connection test, just as an empty password does on the next
        ' line.
        Assert.False(Connect(Creds.CredsType.Live, clientId:=0).TestConnection())
        Assert.False(Connect(Creds.CredsType.Live, password:="").TestConnection())
    End Sub

    <Fact>
    Public Sub GetPayments_ListsTheDaysSettlements_Live()
        Dim proxy = Connect(Creds.CredsType.Live)
        Assert.IsType(Of RenvodexLive)(proxy)
        Dim paid = NewDdr("12345670")
        proxy.SubmitDdr(paid)

        Dim day = ContractStart.AddDays(7)
        ' Only the payment with this test's reference is checked, because the endpoint also holds
        ' authorities from other tests.
        Dim p = Assert.Single(proxy.GetPayments(day), Function(x) x.CustomerReference = paid.CustomerReference)
        Assert.Equal(42.5D, p.PaymentReceived)
        Assert.Equal(day, p.DateSettled)
        Assert.Equal("Dee", p.FirstName)
        Assert.Equal("Debit", p.LastName)
        Assert.Equal("DD", p.PaymentType)
        Assert.True(p.TransactionId > 0)
    End Sub

    <Fact>
    Public Sub GetPayments_TestCredentialsUseTheTestEndpoint()
        Dim proxy = Connect(Creds.CredsType.Test)
        Assert.IsType(Of RenvodexTest)(proxy)
        Dim ddr = NewDdr("22222222")
        proxy.SubmitDdr(ddr)

        Dim day = ContractStart.AddDays(14)
        Assert.Contains(proxy.GetPayments(day), Function(x) x.CustomerReference = ddr.CustomerReference)
        ' The same reference is absent from the live endpoint, so the two connection types keep
        ' separate data.
        Assert.DoesNotContain(Connect(Creds.CredsType.Live).GetPayments(day), Function(x) x.CustomerReference = ddr.CustomerReference)
    End Sub

    <Fact>
    Public Sub SubmitDdr_KeepsTheAuthorityAndReportsRefusals()
        Dim proxy = Connect(Creds.CredsType.Live)
        Dim ddr = NewDdr("33333332")
        proxy.SubmitDdr(ddr)

        Dim stored = Assert.Single(proxy.GetDdr(ddr.CustomerReference))
        Assert.Equal("33333332", stored.AccountNumber)
        Assert.Equal("D Debit", stored.AccountName)
        Assert.Equal(Ddr.BillingFrequency.Weekly, stored.BillingPeriod)
        Assert.Equal(ContractStart, stored.ContractStart)
        Assert.Equal("0400000000", stored.Phone)
        Assert.Contains(proxy.GetAllDdrs(), Function(d) d.CustomerReference = ddr.CustomerReference)

        Dim bad = NewDdr("12AB")
        bad.FirstName = ""
        ' Both faults come back in one exception, one message per line, with the first-name error
        ' first.
        Dim ex = Assert.Throws(Of ApplicationException)(Sub() proxy.SubmitDdr(bad))
        Assert.Equal({"FirstName is required", "AccountNumber must be digits"}, ex.Message.Split({vbCrLf, vbLf}, StringSplitOptions.None))
    End Sub

    <Fact>
    Public Sub GetCustomer_NextDebitAndAmount()
        Dim proxy = Connect(Creds.CredsType.Live)
        Dim ddr = NewDdr("44444444")
        ' A monthly debit that starts in three days has its start date as its next debit.
        ddr.ContractStart = Date.Today.AddDays(3)
        ddr.BillingPeriod = Ddr.BillingFrequency.Monthly
        proxy.SubmitDdr(ddr)

        Dim customer = proxy.GetCustomer(ddr.CustomerReference)
        Assert.Equal(Date.Today.AddDays(3), customer.NextDebit)
        Assert.Equal(42.5D, customer.Payment)
        ' An unknown reference gives Nothing, but bad credentials on the next line throw.
        Assert.Null(proxy.GetCustomer("no-such-customer"))
        Assert.ThrowsAny(Of Exception)(Function() Connect(Creds.CredsType.Live, password:="").GetCustomer(ddr.CustomerReference))
    End Sub
End Class
