' Moves a patient's surplus care-program credit onto that program's unpaid ledger lines by writing
' pre-paid payments against them. AllocateUnallocatedCredit first asks UnAllocatedPpCredit for the
' surplus and stops unless it is positive. It then walks the open ledger lines oldest first and
' books each allocation in its own transaction. Both routines look up the pre-paid payment method
' through GetPrePaidPaymentMethodId, which opens a separate connection on each call.
Imports System.Data.SqlClient
Imports DAL
Imports DAL.Models

Public Class AllocateCredit
    ''' <summary>
    ''' Errors are not rethrown: they are reported through ErrorSender, and lines already committed
    ''' before the failure stay allocated.
    ''' </summary>
    Public Shared Sub AllocateUnallocatedCredit(patientId As Guid, pcpId As Guid, parentId As Guid, bankAccountId As Guid)
        Try

            Using conn As New SqlConnection(DatabaseUtils.GetConnectionString(False))
                Dim ds As New DataSet
                ' Example: surplus 30, open lines owing 20 then 40 (oldest first) gives
                ' allocations of 20 and then 10, after which the loop exits.
                Dim pcpBalance As Double = UnAllocatedPpCredit(patientId, pcpId)
                If pcpBalance <= 0.0 Then
                    Return
                End If

                ' Only lines with a positive Total, still short of it, and with no NeedsToPayID
                ' (NULL or the empty GUID) are picked, ordered by LedgerDate so the oldest debts
                ' are paid first.
                Dim DA As New SqlDataAdapter(
                    "SELECT * FROM Ledgers " &
                    "WHERE Total > 0 " &
                    "AND PaidAmount < Total " &
                    "AND PatientsCareProgramID = @PCPID " &
                    "AND PatientID = @PatientID " &
                    "AND (NeedsToPayID IS NULL OR NeedsToPayID = '00000000-0000-0000-0000-000000000000') " &
                    "ORDER BY LedgerDate", conn)
                DA.SelectCommand.Parameters.Add("@PCPID", SqlDbType.UniqueIdentifier).Value = pcpId
                DA.SelectCommand.Parameters.Add("@PatientID", SqlDbType.UniqueIdentifier).Value = patientId
                ' Fill opens and closes the connection itself, so the explicit Open is needed only
                ' for the commands run inside the loop.
                DA.Fill(ds, "Ledgers")

                ' If no pre-paid method row exists, this is Guid.Empty and the payments are
                ' written with that value.
                Dim prePaidPaymentMethodId = GetPrePaidPaymentMethodId()

                conn.Open()
                For Each r As DataRow In ds.Tables("Ledgers").Rows


                    ' Each line gets whichever is smaller, what it still owes or the credit left.
                    ' For example, Total 80 and PaidAmount 60 with 30 credit left gives 20.
                    Dim availableLineCredit As Double = Math.Min(clsMiscClasses.RoundMoney(r.Item("Total")) - clsMiscClasses.RoundMoney(r.Item("PaidAmount")), pcpBalance)

                    ' The payment, its junction row and the ledger update commit together. If any
                    ' of them throws, the transaction is disposed without Commit and the whole
                    ' line is rolled back.
                    Using myTransaction As SqlTransaction = conn.BeginTransaction
                        Dim newPaymentId As Guid = Guid.NewGuid


                        Dim paymentCMD As New SqlCommand("INSERT INTO Payments (PaymentID, ParentID, Date, Amount, PaymentMethodID, BankAccountID) VALUES (@PaymentID, @ParentID, @Date, @Amount, @PaymentMethodID, @BankAccountID)", conn, myTransaction)
                        paymentCMD.Parameters.Add("@PaymentID", SqlDbType.UniqueIdentifier).Value = newPaymentId
                        paymentCMD.Parameters.Add("@ParentID", SqlDbType.UniqueIdentifier).Value = parentId
                        paymentCMD.Parameters.Add("@Date", SqlDbType.DateTime).Value = Now
                        paymentCMD.Parameters.Add("@Amount", SqlDbType.Money).Value = availableLineCredit
                        paymentCMD.Parameters.Add("@PaymentMethodID", SqlDbType.UniqueIdentifier).Value = prePaidPaymentMethodId
                        paymentCMD.Parameters.Add("@BankAccountID", SqlDbType.UniqueIdentifier).Value = bankAccountId
                        paymentCMD.ExecuteNonQuery()

                        Dim lpjCMD As New SqlCommand("INSERT INTO LedgerPaymentJunction (LedgerID, PaymentID, ProviderID, PaymentNo, PaidAmount) VALUES (@LedgerID, @PaymentID, @ProviderID, @PaymentNo, @PaidAmount)", conn, myTransaction)
                        lpjCMD.Parameters.Add("@LedgerID", SqlDbType.UniqueIdentifier).Value = r.Item("LedgerID")
                        lpjCMD.Parameters.Add("@PaymentID", SqlDbType.UniqueIdentifier).Value = newPaymentId
                        lpjCMD.Parameters.Add("@ProviderID", SqlDbType.Int).Value = 0
                        lpjCMD.Parameters.Add("@PaymentNo", SqlDbType.VarChar, 50).Value = SystemSettings.GetNextPaymentNo(SystemSettings.PaymentPrefixes.PRE)
                        lpjCMD.Parameters.Add("@PaidAmount", SqlDbType.Money).Value = availableLineCredit
                        lpjCMD.ExecuteNonQuery()

                        ' Both SET expressions read the pre-update PaidAmount, so the CASE tests
                        ' old amount plus credit against Total. Paid becomes 1 once the line is
                        ' covered and otherwise keeps its value.
                        Dim ledgerCMD As New SqlCommand("UPDATE Ledgers SET Paid = CASE WHEN PaidAmount + @LineCredit >= Total THEN 1 ELSE Paid END, PaidAmount = PaidAmount + @LineCredit WHERE LedgerID = @LedgerID", conn, myTransaction)
                        ledgerCMD.Parameters.Add("@LineCredit", SqlDbType.Money).Value = availableLineCredit
                        ledgerCMD.Parameters.Add("@LedgerID", SqlDbType.UniqueIdentifier).Value = r.Item("LedgerID")
                        ledgerCMD.ExecuteNonQuery()

                        myTransaction.Commit()
                    End Using

                    ' The remaining credit is tracked locally from the amounts just booked, not
                    ' re-read from the database.
                    pcpBalance -= availableLineCredit
                    If pcpBalance <= 0.0 Then Exit For
                Next
            End Using
        Catch ex As Exception
            ErrorSender.SendError("ZTService - ZTPayments - AllocateUnallocatedCredit", ex, $"patientId {patientId}", $"parentId {parentId}", $"pcpId {pcpId}", $"bankAccountId {bankAccountId}")
        End Try
    End Sub

    ''' <summary>
    ''' Returns, summed over the program's ledger lines, non-pre-paid payments minus Total, rounded.
    ''' A positive result is credit not yet allocated.
    ''' </summary>
    Private Shared Function UnAllocatedPpCredit(patientId As Guid, pcpId As Guid) As Double

        Dim pcpDs As New DataSet
        Dim balance As Double
        Using conn As New SqlConnection(DatabaseUtils.GetConnectionString(False))
            Dim prePaidPaymentMethodId = GetPrePaidPaymentMethodId()
            ' Pre-paid payments count as 0, so allocations made by this class do not add to the
            ' surplus. Because of the RIGHT JOIN, a line with no payments gets a NULL sum, and its
            ' ProgramBalance is NULL.
            Dim pcpDA As New SqlClient.SqlDataAdapter("SELECT SUM(CASE  PaymentMethodID WHEN @PrePaidPaymentMethodID THEN 0 ELSE LedgerPaymentJunction.PaidAmount END) - Total AS 'ProgramBalance' FROM Payments INNER JOIN LedgerPaymentJunction ON Payments.PaymentID = LedgerPaymentJunction.PaymentID RIGHT OUTER JOIN Ledgers ON LedgerPaymentJunction.LedgerID = Ledgers.LedgerID WHERE PatientID=@PatientID AND PatientsCareProgramID=@PCPID Group by Ledgers.LedgerID,Total", conn)
            pcpDA.SelectCommand.Parameters.Add("@PrePaidPaymentMethodID", SqlDbType.UniqueIdentifier).Value = prePaidPaymentMethodId
            pcpDA.SelectCommand.Parameters.Add("@PatientID", SqlDbType.UniqueIdentifier).Value = patientId
            pcpDA.SelectCommand.Parameters.Add("@PCPID", SqlDbType.UniqueIdentifier).Value = pcpId
            If Not IsNothing(pcpDs.Tables("PCPBalance")) Then pcpDs.Tables("PCPBalance").Clear()
            pcpDA.Fill(pcpDs, "PCPBalance")
            pcpDA.Dispose()
        End Using

        balance = 0.0
        For Each s As DataRow In pcpDs.Tables("PCPBalance").Rows
            ' NULL balances from unpaid lines are skipped. For example, +50 on one line and −20 on
            ' another give 30.
            If Not IsDBNull(s.Item("ProgramBalance")) Then balance += clsMiscClasses.CleanNumber(s.Item("ProgramBalance"))
        Next

        Return clsMiscClasses.RoundMoney(balance)

    End Function

    Private Shared Function GetPrePaidPaymentMethodId() As Guid
        Using conn As New SqlConnection(DatabaseUtils.GetConnectionString(False))
            conn.Open()

            Dim pmCMD As New SqlCommand("SELECT TOP (1) PaymentMethodID FROM PaymentMethods WHERE (METHOD='Pre-Paid Credit')", conn)
            Dim pmRS As SqlDataReader = pmCMD.ExecuteReader
            pmCMD.Dispose()

            If pmRS.Read Then
                Dim paymentMethodId As Guid = pmRS("PaymentMethodID")
                pmRS.Close()
                Return paymentMethodId
            Else
                pmRS.Close()
                ' Nothing here becomes Guid.Empty.
                Return Nothing
            End If
        End Using
    End Function
End Class
