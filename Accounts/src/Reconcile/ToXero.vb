' Posts a reconcile report's lines to Xero. Lines are taken in date order: sale and fee lines
' collect into a batch of transaction line items, and each transfer line first sends that batch as
' one transaction on the temp account, then creates a transfer to the destination account. A
' Reporter counts one step per line, and its ProgressChanged events are re-raised to callers.
' Cancel stops the loop after the current line, but the pending batch is still sent.
Imports DAL
Imports ErrorReporter
Imports DAL.Models

Namespace Reconcile
Public Class ToXero
#Region "Progress Event"
    Public Event ProgressChanged As ProgressChangedEventHandler
    Public Delegate Sub ProgressChangedEventHandler(ByVal status As System.ComponentModel.ProgressChangedEventArgs)
#End Region

#Region "Cancel"
    Public Property Cancelled As Boolean
    Public Sub Cancel()
        Cancelled = True
    End Sub
#End Region

    Private Enum TxTypes
        Sale
        Fee
        Transfer
    End Enum

    Public Class ToXeroReq
        Public Property Settings As ReconcileSetting
        Public Property ReportLines As List(Of ReportData.ReportLine)
        Public Property ArrivalDate As Date
    End Class

    Private WithEvents _toXeroPr As ProgressSl.Reporter

    Public Sub SubmitReport(req As ToXeroReq)
        ' Empty or Nothing input returns before any token is fetched or reporter created, so no
        ' progress event is raised.
        If req.ReportLines Is Nothing OrElse req.ReportLines.Count = 0 Then Return

        Dim token As String = ""

        ' The total is the line count, matching the single IncrementProgress per loop pass.
        _toXeroPr = New ProgressSl.Reporter(req.ReportLines.Count)

        'turn a code like '1625 - Stripe Clearing' to '1625'
        Dim parseAccountCode As Func(Of String, String) = Function(ac As String)
                                                              Try
                                                                  Dim parts As String() = ac.Split("-"c)
                                                                  Return parts(0).Trim
                                                              Catch ex As Exception
                                                                  Throw New Exception($"Invalid Account code '{ac}'")
                                                              End Try
                                                          End Function

        Dim itemToTli = Function(rl As ReportData.ReportLine, accountCode As String) As XeroSl.AccountsSl.TransactionLineItem
                            Dim lineItem As New XeroSl.AccountsSl.TransactionLineItem
                            With lineItem
                                .Date = rl.Date
                                .Description = rl.Description
                                .UnitAmount = rl.Amount
                                .Gst = rl.Gst
                                .AccountCode = parseAccountCode(accountCode)
                            End With
                            Return lineItem
                        End Function


        ' Sends the batch as one transaction using the token from the latest GetToken call, then
        ' clears the list so no item is sent twice; an empty list sends nothing.
        Dim flushTlis As Action(Of List(Of XeroSl.AccountsSl.TransactionLineItem)) = Sub(tlis As List(Of XeroSl.AccountsSl.TransactionLineItem))
                                                                                         If tlis.Count = 0 Then Return

                                                                                         Dim contactName = req.Settings.PracticeContactName
                                                                                         XeroSl.AccountsSl.CreateTransaction(req.Settings.TempAccountNameXeroId, contactName, tlis, token)
                                                                                         tlis.Clear()

                                                                                     End Sub

        Dim lineItems As New List(Of XeroSl.AccountsSl.TransactionLineItem)
        Dim rlsSorted = req.ReportLines.OrderBy(Function(rl) rl.Date).ToList

        For Each rl In rlsSorted

            ' A fresh token is fetched before every line, so each call in this pass, and the final
            ' flush, use a token from at most one line earlier.
            token = XeroSl.Auth.GetToken(req.Settings.XeroClientId, req.Settings.XeroClientSecret)

            Select Case GetTxType(rl)
                Case TxTypes.Transfer
                    ' Flushing first keeps the sales and fees dated before this transfer in their
                    ' own transaction, ahead of the transfer.
                    flushTlis(lineItems)
                    ' The amount is passed unchanged. On transfer lines built by ReportData it is
                    ' the negated period amount. A period with no payout arrival date (any account
                    ' but Stripe) is transferred on its own date.
                    XeroSl.AccountsSl.CreateTransfer(req.Settings.TempAccountNameXeroId, req.Settings.DestAccountNameXeroId, rl.Amount, If(rl.ArrivalDate = Nothing, rl.Date, rl.ArrivalDate), token)

                Case TxTypes.Fee
                    lineItems.Add(itemToTli(rl, req.Settings.BankFeesCode))

                Case TxTypes.Sale
                    lineItems.Add(itemToTli(rl, req.Settings.SalesCode))

            End Select

            _toXeroPr.IncrementProgress()

            ' Checked only after the line is handled, so a line is never half processed.
            If Cancelled Then
                Exit For
            End If
        Next

        'send any transactions
        flushTlis(lineItems)

    End Sub

    Private Sub _toXeroPr_ProgressChanged(status As System.ComponentModel.ProgressChangedEventArgs) Handles _toXeroPr.ProgressChanged

        RaiseEvent ProgressChanged(status)

    End Sub

    Private Function GetTxType(rl As ReportData.ReportLine) As TxTypes
        ' Matching is by case-insensitive prefix: ReportData's "Transfer from ..." lines become
        ' transfers, "Bank fee..." lines fees, and anything else, empty included, a sale.
        If rl.Description.ToLower.StartsWith("transfer") Then Return TxTypes.Transfer

        If rl.Description.ToLower.StartsWith("bank fee") Then Return TxTypes.Fee

        Return TxTypes.Sale
    End Function

End Class
End Namespace
