' Records a write-off of a given amount against a patient's care program as a ledger line with a
' matching payment. The constructor saves a Ledger using the write-off system product and a
' Payment using the write-off method. It links them with a LedgerPaymentJunction numbered under
' the WRI prefix. Last, it refreshes and saves the ledger again, and exposes all three records
' through properties.
Imports DAL
Imports DAL.Models

Public Class WriteOff

    Public Sub New(patientId As Guid, pcpId As Guid,
                   amount As Decimal, writeOffDate As Date,
                   Optional doctorId As Guid = Nothing,
                   Optional bankAccountId As Guid = Nothing)

        Dim parentId As Guid = DatabaseUtils.ExecuteScalarAsGuid($"Select ParentID FROM Patients WHERE PatientID = '{patientId}'")

        Ledger = New Ledger With {.LedgerDate = writeOffDate, .PatientID = patientId,
        .PatientsCareProgramID = pcpId, .DoctorID = doctorId, .UserID = Properties.CurrentUserId,
        .ProductID = Product.GetSystemProduct(Product.SystemProducts.WriteOff).ProductID,
        .ParentID = parentId}

        ' Saved first so that LedgerID exists for the junction.
        Ledger.Save(True)

        Payment = New Payment With {.Amount = amount, .Date = writeOffDate,
            .ParentID = parentId,
            .PaymentMethodID = PaymentMethod.GetOneByMethod(PaymentMethod.Methods.WriteOff).PaymentMethodID
        }

        Payment.Save(True)

        Lpj = New LedgerPaymentJunction() With {
            .LedgerID = Ledger.LedgerID,
            .PaymentID = Payment.PaymentID,
            .PaidAmount = amount,
            .PaymentNo = SystemSettings.GetNextPaymentNo(SystemSettings.PaymentPrefixes.WRI)
        }
        Lpj.Save(True)

        ' Runs only after the junction is saved, so the paid amount is recomputed with this
        ' write-off linked; the second Save stores the result.
        Ledger.RefreshPaidAmount()
        Ledger.Save(True)
    End Sub

#Region "Props"

    ''' <summary>
    ''' Set only by the constructor; holds the saved records.
    ''' </summary>
    Public Property Ledger As Ledger

    Public Property Lpj As LedgerPaymentJunction

    Public Property Payment As Payment


#End Region

End Class
