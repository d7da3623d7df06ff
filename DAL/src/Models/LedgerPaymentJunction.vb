' Represents one row linking a ledger entry to a payment with the amount paid, and loads either
' side by its Guid through ObjectCrud. Lookups filter the table by ledger or payment id, and
' SetPaymentID moves a link to another payment.
Imports DAL.DatabaseUtils

Namespace Models
    <TableName("LedgerPaymentJunction")>
    Public Class LedgerPaymentJunction
        Inherits ObjectCrud(Of LedgerPaymentJunction)

        Private Const TableName As String = "LedgerPaymentJunction"

        Public Property LedgerID As Guid
        Public Property PaidAmount As Decimal
        Public Property PaymentID As Guid
        Public Property PaymentNo As String
        Public Property ProviderID As Integer


        Public Sub New(dr As Object)
            MyBase.New(dr, TableName)
        End Sub

        Public Sub New()
            MyBase.New(TableName)
        End Sub

        Public Function GetPayment() As Payment
            Return ObjectCrud(Of Payment).GetOneById(PaymentID)
        End Function

        Public Function GetLedger() As Ledger
            Return ObjectCrud(Of Ledger).GetOneById(LedgerID)
        End Function

        Public Sub SetPaymentID(newPaymentId As Guid)
            ' The row is matched on the current PaymentID and LedgerID, so this update must run
            ' before the property is overwritten below.
            Dim sql = $"UPDATE LedgerPaymentJunction SET PaymentID = '{newPaymentId}' WHERE PaymentID = '{PaymentID}' AND LedgerID = '{LedgerID}'"
            ExecuteNonQuery(sql, 30, False)
            ' Keeps the in-memory object in step with the row just updated before Save writes it
            ' back.
            PaymentID = newPaymentId
            Save(True)
        End Sub

        Public Shared Function GetListByLedgerId(ledgerId As Guid, Optional orderBy As String = Nothing) As List(Of LedgerPaymentJunction)
            ' The Guid is quoted into a SQL filter, and orderBy is passed through unchanged.
            Return GetList($"LedgerID = '{ledgerId}'", orderBy)
        End Function
        Public Shared Function GetListByPaymentId(paymentId As Guid, Optional orderBy As String = Nothing) As List(Of LedgerPaymentJunction)
            Return GetList($"PaymentID = '{paymentId}'", orderBy)
        End Function

        Public Shared Sub SaveDataTableChanges(dt As DataTable)
            ChangeSet.SaveDataTableChanges(Of LedgerPaymentJunction)(dt, TableName)
        End Sub

    End Class

End Namespace
