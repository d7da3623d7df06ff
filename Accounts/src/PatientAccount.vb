Imports DAL
Imports DAL.Clean
Imports DAL.Models

Public Class PatientAccount

    ''' <summary> Updates the given ledgers with the correct values for Total, PaidAmount, and Paid </summary>
    Public Shared Sub UpdateLedgers(dtLedgers As DataTable)
        Dim ledgerIds = dtLedgers.Rows.Cast(Of DataRow)().Select(Function(dr) CleanGuid(dr("LedgerID"))).ToList()
        UpdateLedgers(ledgerIds)
    End Sub

    ''' <summary> Updates the given ledgers with the correct values for Total, PaidAmount, and Paid </summary>
    Public Shared Sub UpdateLedgers(ledgerIds As List(Of Guid))
        ledgerIds.ForEach(
            Sub(ledgerId)
                Dim le = New Ledger(ledgerId)
                Dim listLpj = LedgerPaymentJunction.GetListByLedgerId(le.LedgerID, Nothing)
                Dim totalPaid = listLpj.Sum(Function(lpj) lpj.PaidAmount)    ' Need to calc sum of paid amount on LPJ to be robust against bad/odd data
                With le
                    If le.IsPayment() Then    ' Our special payment has an adjusted total that is based on assume full payment - but might not be the payment
                        ' A payment ledger's total is reduced by what has been applied to it. A
                        ' total of 100 with 100 paid becomes 0.
                        .Total = .Total - totalPaid
                    End If
                    .PaidAmount = totalPaid
                    ' With no junction rows PaidAmount is 0, so a ledger counts as paid only when
                    ' its Total is 0 or less.
                    .Paid = ( .PaidAmount >= .Total)
                    .Save(True)
                End With
            End Sub)
    End Sub

    ''' <summary> Change a patient from one family to another. This involves fixing ledger ParentIDs and PaymentIDs </summary>
    Public Shared Sub ChangeFamily(patientId As Guid, targetParentId As Guid, Optional progress As Action(Of String, Integer, Integer) = Nothing)  ' Progress params: step name, step number, total steps
        If patientId = Guid.Empty Then Throw New Exception("Must specify patient to move")
        If targetParentId = Guid.Empty Then Throw New Exception("Must specify parent to move to")
        ' A patient cannot be moved under its own ID as parent.
        If patientId = targetParentId Then Throw New Exception("Cannot move to same parent")

        ' Four fixed steps (patient, re-pointing, transfers, old family) plus one step per ledger.
        ' Counted before anything moves, so it matches the ledger loop below.
        Dim totalSteps = 4 + DatabaseUtils.ExecuteScalarAsInteger($"SELECT COUNT(*) FROM Ledgers WHERE PatientID = '{patientId}'")
        Dim stepCount As Integer = 0
        Dim doProgress = Sub(stepName As String)
                             stepCount += 1
                             progress?.Invoke(stepName, stepCount, totalSteps)
                         End Sub

        doProgress("Moving the patient record")
        Dim p = ObjectCrud(Of Patient).GetOneById(patientId)
        ' Captured before ParentID is overwritten, because the old family is only cleaned up at
        ' the end.
        Dim oldParentId = p.ParentID
        With p
            .ParentID = targetParentId
            .Save(True)
        End With

        doProgress("Re-pointing ledgers, appointments and arrivals")
        ' Rows already pointing at the target are skipped. The tables below are updated
        ' unconditionally.
        DatabaseUtils.ExecuteNonQuery($"UPDATE Ledgers SET ParentID = '{targetParentId}' WHERE PatientID = '{patientId}' AND ParentID <> '{targetParentId}'", 30, False)
        Dim tables As New List(Of String) From {         ' Other tables using patientId and parentId
            "Arrivals", "NeedsToPay", "PatientsWorkshops", "PatientsAppointments", "ScheduledPayVelbeDex", "VelbeDexFailedPayments"
        }
        For Each table In tables
            DatabaseUtils.ExecuteNonQuery($"Update {table} Set ParentID ='{targetParentId}' where PatientID = '{patientId}'", 30, False)
        Next

        Dim ledgers = Ledger.GetList($"PatientID = '{patientId}'", "LedgerDate DESC")
        Dim n = 0
        For Each l In ledgers
            n += 1
            doProgress($"Moving payments: ledger {n} of {ledgers.Count}")
            l.ParentID = targetParentId
            Dim listLpj = LedgerPaymentJunction.GetListByLedgerId(l.LedgerID, Nothing)
            ' One new payment for each old payment on each ledger. A payment spread over several
            ' of this patient's ledgers is split once per ledger, and its old amount shrinks each
            ' time.
            Dim groupLpj = listLpj.GroupBy(Function(lpj) lpj.PaymentID).ToList()
            For Each g In groupLpj
                Dim totalPaid = g.Sum(Function(lpj) lpj.PaidAmount)
                ' Zero-paid links only tie the ledger to the old family's payment, so they are
                ' dropped and no new payment is made.
                If totalPaid = 0 Then
                    g.ToList().ForEach(Sub(lpj) lpj.Delete())
                Else
                    Dim oldPayment = ObjectCrud(Of Payment).GetOneById(g.Key)
                    Dim newPayment = CreateNewPaymentForChangeFamily(targetParentId, totalPaid, oldPayment)
                    g.ToList().ForEach(Sub(lpj) lpj.SetPaymentID(newPayment.PaymentID))
                    ' Clamped so the old payment never goes negative. Old 100, moved 60 leaves 40;
                    ' moved 100 or 120 deletes it.
                    Dim oldRemainder As Decimal = Math.Max(oldPayment.Amount - totalPaid, 0)
                    If oldRemainder = 0 Then
                        oldPayment.Delete()
                    Else
                        oldPayment.Amount = oldRemainder
                        oldPayment.Save(True)
                    End If
                End If
            Next
        Next

        ' Find any transfer payments whose ledgers now belong to another family
        doProgress("Checking transferred payments")
        ApplyFixForTransfers()

        doProgress("Removing the old family if now empty")
        DeleteOrphanedParents(oldParentId)
    End Sub

    ''' <summary> Deletes orphaned parent records (no patients associated) </summary>
    ''' <param name="parentId"> Optional - only consider the given parent's family </param>
    Public Shared Function DeleteOrphanedParents(Optional parentId As Guid? = Nothing) As Integer
        ' Get a list of all tables (excluding AuditLogs) that reference ParentID
        Dim tableList = DatabaseUtils.GetListOfString("SELECT c.TABLE_NAME FROM INFORMATION_SCHEMA.COLUMNS c INNER JOIN INFORMATION_SCHEMA.TABLES t ON t.TABLE_SCHEMA = c.TABLE_SCHEMA AND t.TABLE_NAME = c.TABLE_NAME WHERE c.COLUMN_NAME = 'ParentID' AND t.TABLE_TYPE = 'BASE TABLE' AND c.TABLE_SCHEMA = 'dbo' AND c.TABLE_NAME <> 'Parents' AND c.TABLE_NAME NOT LIKE 'AuditLog%'", "TABLE_NAME", False)
        ' Without Patients in the list, parents that still have patients would qualify for
        ' deletion.
        If Not tableList.Contains("Patients") Then Throw New Exception("DeleteOrphanedParents: Patients table not found")

        ' Delete all qualifying parents that are not referenced by any of these tables
        Dim sql As New Text.StringBuilder("DELETE par FROM Parents par WHERE 1 = 1")    'use a dummy where clause to make the additions a smidge simpler below
        ' With no parentId, every unreferenced parent in the table is deleted, which is why the
        ' timeout is long.
        If parentId.HasValue Then
            sql.Append($" AND par.ParentID = '{parentId.Value}'")
        End If
        For Each tbl In tableList
            ' Note, we can't use "AND NOT EXISTS (SELECT 1 FROM Patients pat WHERE pat.PatientID = par.ParentID OR pat.LinkedFamilyID = par.ParentID)"
            '   because this runs within a potentially serialized transaction and it locks the database when it tries to insert into parents
            sql.Append($" AND NOT EXISTS (SELECT 1 FROM [{tbl}] r WHERE r.ParentID = par.ParentID)")
        Next
        Return DatabaseUtils.ExecuteNonQuery(sql.ToString(), 600, False)
    End Function

    Public Shared Sub ApplyFixForTransfers()
        ' Transfer payments still linked with zero paid amount to ledgers now owned by a different
        ' family. This scans all payments, not just the moved patient's.
        Dim sql = "select distinct(p.paymentId) from payments p
inner join LedgerPaymentJunction lpj on lpj.paymentid = p.paymentid
inner join ledgers l on l.LedgerID = lpj.LedgerID
where p.parentid <> l.parentid
and PaymentMethodID= (select paymentmethodid from paymentmethods where method = 'Transfer')
and lpj.PaidAmount = 0
"
        Dim listOfGuid = DatabaseUtils.GetListOfGuid(sql, "PaymentID")
        Dim listOfPayment = ObjectCrud(Of Payment).GetList(DatabaseUtils.CreateWhereInClause("PaymentID", listOfGuid, False), Nothing)

        listOfPayment.ForEach(
            Sub(p1)
                Dim listLedgerLpj = LedgerLpj.GetList(p1.PaymentID)
                Dim groupByParentId = listLedgerLpj.GroupBy(Function(ll) ll.Ledger.ParentID).ToList()
                groupByParentId.ForEach(
                    Sub(g)
                        Dim parentId = g.Key
                        Dim listLedgerLpj1 = g.ToList()
                        ' Links whose ledger belongs to the payment's own family stay put. Each
                        ' other family gets its own copy of the payment.
                        If parentId <> p1.ParentID Then
                            ' A fresh PaymentID and ParentID are set on the clone so the copy is a
                            ' separate payment under the ledger's family.
                            Dim newPayment = DirectCast(p1.Clone(), Payment)
                            With newPayment
                                .PaymentID = Guid.NewGuid()
                                .ParentID = parentId
                                .Save(True)
                            End With
                            listLedgerLpj1.ForEach(Sub(ll) ll.Lpj.SetPaymentID(newPayment.PaymentID))
                        End If
                    End Sub)
            End Sub)
    End Sub

    Private Class LedgerLpj
        Public Property Ledger As Ledger
        Public Property Lpj As LedgerPaymentJunction

        Sub New(lpj)
            Me.Lpj = lpj
            ' One ledger lookup for each junction row.
            Me.Ledger = ObjectCrud(Of Ledger).GetOneById(lpj.LedgerID)
        End Sub

        Public Shared Function GetList(paymentId As Guid) As List(Of LedgerLpj)
            Dim listLpj = LedgerPaymentJunction.GetListByPaymentId(paymentId, Nothing)
            Return listLpj.Select(Function(lpj) New LedgerLpj(lpj)).ToList()
        End Function
    End Class

    Private Shared Function CreateNewPaymentForChangeFamily(targetParentId As Guid, totalToMove As Decimal, oldPayment As Payment) As Payment
        Dim newPayment = New Payment()
        With newPayment
            .ParentID = targetParentId
            .Amount = totalToMove
            .Date = oldPayment.Date
            .PaymentMethodID = oldPayment.PaymentMethodID
            .ChequeBankAndBranch = oldPayment.ChequeBankAndBranch
            .ChequeDrawer = oldPayment.ChequeDrawer
            ' The 150-character limit covers the prefix too, so long old notes are the part that
            ' gets cut.
            .Notes = TrimStringWithEllipsis($"Changed family {DateTime.Now}; {oldPayment.Notes}", 150)
            .BankAccountID = oldPayment.BankAccountID
            .ZTMachineName = oldPayment.ZTMachineName
            .ReceiptNumber = oldPayment.ReceiptNumber
            .Save(True)
        End With
        Return newPayment
    End Function

End Class
