Imports Xero.NetStandard.OAuth2.Api
Imports Xero.NetStandard.OAuth2.Model.Accounting

''' <summary>
''' Posts reconciled money to Xero: the sales and fees of a period as one bank transaction on the
''' clearing account, and the payout as a bank transfer.
''' </summary>
Public Class AccountsSl
    Public Class TransactionLineItem
        Public Property [Date] As Date
        Public Property Description As String
        Public Property UnitAmount As Decimal
        Public Property Gst As Decimal
        Public Property AccountCode As String
    End Class

    ''' <summary>
    ''' One bank transaction on the given account, under the contact of that name (found, or else
    ''' created), dated at its latest line. Amounts include GST. A total below zero is sent as money
    ''' spent with the signs turned, since Xero takes no negative total.
    ''' </summary>
    Public Shared Sub CreateTransaction(bankAccountXeroId As Guid, contactName As String, lines As List(Of TransactionLineItem), token As String)
        Dim contact = ContactsSl.GetList(contactName, token).FirstOrDefault(Function(c) String.Equals(c.Name, contactName, StringComparison.OrdinalIgnoreCase))
        If contact Is Nothing Then contact = ContactsSl.CreateIfNotPresent(contactName, token)

        Dim total = lines.Sum(Function(l) l.UnitAmount)
        Dim sign = If(total < 0, -1D, 1D)
        Dim bt As New BankTransaction With {
            .Type = If(total < 0, BankTransaction.TypeEnum.SPEND, BankTransaction.TypeEnum.RECEIVE),
            .Contact = New Contact With {.ContactID = contact.Id},
            .BankAccount = New Account With {.AccountID = bankAccountXeroId},
            .Date = lines.Max(Function(l) l.Date).Date,
            .LineAmountTypes = LineAmountTypes.Inclusive,
            .LineItems = lines.Select(Function(l) New LineItem With {
                                          .Description = l.Description,
                                          .Quantity = 1,
                                          .UnitAmount = sign * l.UnitAmount,
                                          .TaxAmount = sign * l.Gst,
                                          .AccountCode = l.AccountCode}).ToList}

        Dim xeroApi = New AccountingApi()
        Dim bts As New BankTransactions With {._BankTransactions = New List(Of BankTransaction) From {bt}}
        AsyncHelper.RunSync(Function() xeroApi.CreateBankTransactionsAsync(token, "", bts, True))
    End Sub

    ''' <summary>
    ''' The amount is the change to the from-account: a withdrawal (below zero) moves money to the other
    ''' account, a deposit moves it back.
    ''' </summary>
    Public Shared Sub CreateTransfer(fromAccountXeroId As Guid, toAccountXeroId As Guid, amount As Decimal, [date] As Date, token As String)
        Dim bt As New BankTransfer With {
            .FromBankAccount = New Account With {.AccountID = If(amount < 0, fromAccountXeroId, toAccountXeroId)},
            .ToBankAccount = New Account With {.AccountID = If(amount < 0, toAccountXeroId, fromAccountXeroId)},
            .Amount = Math.Abs(amount),
            .Date = [date].Date}

        Dim xeroApi = New AccountingApi()
        Dim transfers As New BankTransfers With {._BankTransfers = New List(Of BankTransfer) From {bt}}
        AsyncHelper.RunSync(Function() xeroApi.CreateBankTransferAsync(token, "", transfers))
    End Sub
End Class
