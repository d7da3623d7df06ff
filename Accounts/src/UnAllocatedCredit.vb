' Spends a patient's prepaid credit for one care program on that program's unpaid ledger lines,
' oldest LedgerDate first. Allocate reads the available credit and selects lines that are not
' payment products and still have an outstanding balance. For each line it saves a Payment using
' the prepaid-credit method, links it through a LedgerPaymentJunction and raises the line's
' PaidAmount, until the credit runs out. Exceptions are reported through SendError and swallowed,
' so callers get no failure signal.
Imports DAL
Imports DAL.Models

Public Class UnAllocatedCredit

    Public Shared Sub Allocate(patientId As Guid, pcpId As Guid, bankAccountId As Guid)
        Dim credit As Decimal
        Try
            credit = PrePaidCreditForPcp(patientId, pcpId)

            ' With zero or negative credit there is nothing to allocate, so it returns before any
            ' ledger query.
            If credit <= 0 Then
                Exit Sub
            End If

            Dim selectionCrit = $"Total > 0 AND PaidAmount < Total AND PatientsCareProgramID = '{pcpId}' AND PatientID = '{patientId}' AND (NeedsToPayID IS NULL OR NeedsToPayID = '00000000-0000-0000-0000-000000000000') " & _
                                " AND (Select ProductType FROM Products WHERE ProductID = ledgers.ProductID) <> 'Payment'"
            Dim items = ObjectCrud(Of Ledger).GetList(selectionCrit, "LedgerDate")

            Dim parentId = DatabaseUtils.ExecuteScalarAsGuid($"Select ParentID from Patients where PatientID = '{patientId}'")

            For Each ledger In items
                ' Pays the smaller of the line's rounded outstanding balance and the remaining
                ' credit; e.g. Total 100, PaidAmount 40 and credit 25 pays 25, which then ends the
                ' loop.
                Dim amount = Math.Min(RoundMoney(ledger.Total) - RoundMoney(ledger.PaidAmount), credit)

                Dim payment = New Payment With {.ParentID = parentId, .Amount = amount, .PaymentMethodID = GetPpcMethodId(),
                    .BankAccountID = bankAccountId}

                ' Saved before the junction is built so that PaymentID is available to link.
                payment.Save(True)

                Dim lpj = New LedgerPaymentJunction With {
                    .LedgerID = ledger.LedgerID, .PaymentID = payment.PaymentID,
                    .PaymentNo = SystemSettings.GetNextPaymentNo(SystemSettings.PaymentPrefixes.Payment),
                    .PaidAmount = amount
                }
                lpj.Save(True)

                With ledger
                    .PaidAmount += amount
                    ' Paid becomes true only when PaidAmount exactly equals Total, so a partial
                    ' payment leaves it false.
                    .Paid = (.PaidAmount = .Total)
                    Udp.UdpSave.DoUdpSave(ledger)

                End With

                ' Later lines stay untouched once the credit is used up.
                credit -= amount
                If credit <= 0 Then
                    Exit For
                End If
            Next

        Catch ex As Exception
            ' Payments saved before a failure stay in place, because nothing here rolls them back.
            SendError("UnallocatedCredit.Allocate", ex,
                $"patientId {patientId}", $"pcpId {pcpId}", $"bankAccountId {bankAccountId}")

        End Try

    End Sub
    Private Shared Function PrePaidCreditForPcp(patientId As Guid, pcpId As Guid) As Decimal

        Return Balance.GetPpCreditAvailable(patientId, pcpId)
    End Function

    Private Shared Function GetPpcMethodId() As Guid
        Dim result = PaymentMethod.GetOneByMethod(PaymentMethod.Methods.PrePaidCredit)
        Return result.PaymentMethodID
    End Function
End Class
