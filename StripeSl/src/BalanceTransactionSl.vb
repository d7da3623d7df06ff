''' <summary>
''' The balance transactions (charges, refunds, fees) that one payout paid out.
''' </summary>
Public Class BalanceTransactionSl
    Private ReadOnly _sc As Config

    Public Sub New(sc As Config)
        _sc = sc
    End Sub

    ''' <summary>
    ''' Gathers every balance transaction of the payout, up to 100 per request, starting each new
    ''' page after the previous page's last id until Stripe reports no more.
    ''' </summary>
    Public Function GetListByPayoutId(payoutId As String) As List(Of Stripe.BalanceTransaction)
        Dim service As New Stripe.BalanceTransactionService()
        Dim options As New Stripe.BalanceTransactionListOptions With {.Payout = payoutId, .Limit = 100}
        Dim result As New List(Of Stripe.BalanceTransaction)
        ' RequestOptions also points the global Stripe client at this account's key before each
        ' call.
        Dim page = service.List(options, _sc.RequestOptions)
        result.AddRange(page)
        While page.HasMore
            options.StartingAfter = page.Last.Id
            page = service.List(options, _sc.RequestOptions)
            result.AddRange(page)
        End While
        Return result
    End Function
End Class
