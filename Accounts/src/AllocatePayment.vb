Imports DAL
Imports DAL.Models

''' <summary>
''' Records one payment received for a patient and pays the given ledgers from it, oldest
''' LedgerDate first, each taking what it still owes until the amount runs out.
''' </summary>
Public Class AllocatePayment
    Public Class Res
        Public Property Payment As Payment
    End Class

    Public Property Patient As Patient
    Public Property Ledgers As List(Of Ledger)
    Public Property Amount As Decimal
    Public Property BankAccountId As Guid
    Public Property PaymentPrefix As SystemSettings.PaymentPrefixes
    Public Property Last4 As String
    Public Property CardExpiry As Date
    Public Property Source As String
    Public Property ReceiptNumber As String

    Public Function Allocate() As Res
        Dim payment As New Payment With {
            .ParentID = Patient.ParentID,
            .Amount = RoundMoney(Amount),
            .PaymentMethodID = PaymentMethod.GetOneByPrefixName(PaymentPrefix).PaymentMethodID,
            .BankAccountID = BankAccountId,
            .CreditCardNumber = Last4,
            .CreditCardExpiry = CardExpiry,
            .ReceiptNumber = ReceiptNumber,
            .Notes = Source}
        ' Saved before the loop so that each junction row below can refer to the new PaymentID.
        payment.Save(True)

        ' Starts from the rounded amount stored on the payment.
        Dim remaining = payment.Amount
        ' Ledgers are paid oldest first; for example, 100 against ledgers owing 60 and then 70
        ' gives 60 to the first and 40 to the second.
        For Each ledger In Ledgers.OrderBy(Function(l) l.LedgerDate)
            If remaining <= 0 Then Exit For
            Dim paid = Math.Min(RoundMoney(ledger.Total) - RoundMoney(ledger.PaidAmount), remaining)
            ' A ledger with nothing left to pay is skipped without drawing a payment number.
            If paid <= 0 Then Continue For

            Dim lpj As New LedgerPaymentJunction With {
                .LedgerID = ledger.LedgerID, .PaymentID = payment.PaymentID,
                .PaymentNo = SystemSettings.GetNextPaymentNo(PaymentPrefix),
                .PaidAmount = paid}
            lpj.Save(True)

            ledger.PaidAmount += paid
            ' A part-paid ledger keeps Paid False.
            ledger.Paid = (ledger.PaidAmount >= ledger.Total)
            ledger.Save(True)
            remaining -= paid
        Next

        ' Money left after the last ledger stays on the payment unallocated.
        Return New Res With {.Payment = payment}
    End Function
End Class
