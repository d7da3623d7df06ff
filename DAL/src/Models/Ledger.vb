Namespace Models
''' <summary>
''' A line of a patient's account: a charge, or a payment product.
''' </summary>
<TableName("Ledgers")>
Public Class Ledger
    Inherits ObjectCrud(Of Ledger)

    Private Const TableName As String = "Ledgers"

    Public Property LedgerID As Guid
    Public Property LedgerDate As Date
    Public Property PatientID As Guid
    Public Property ParentID As Guid
    Public Property UserID As Guid
    Public Property DoctorID As Guid
    Public Property PatientsCareProgramID As Guid
    Public Property ProductID As Guid
    Public Property NeedsToPayID As Guid
    Public Property Fee As Decimal
    Public Property Billed As Decimal
    Public Property GST As Decimal
    Public Property StateTax As Decimal
    Public Property Quantity As Integer
    Public Property Total As Decimal
    Public Property PaidAmount As Decimal
    Public Property Paid As Boolean

    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub

    Public Sub New()
        MyBase.New(TableName)
        LedgerID = Guid.NewGuid
        LedgerDate = MyDateAndTime.GetServerTime()
    End Sub

    ''' <summary>
    ''' True when the ledger's product is of type Payment.
    ''' </summary>
    Public Function IsPayment() As Boolean
        Dim p = Product.GetCachedProduct(ProductID)
        Return p IsNot Nothing AndAlso p.GetProductType() = Product.ProductTypes.Payment
    End Function

    ''' <summary>
    ''' Sets PaidAmount to the sum paid against this ledger by its saved allocations.
    ''' </summary>
    Public Sub RefreshPaidAmount()
        PaidAmount = LedgerPaymentJunction.GetListByLedgerId(LedgerID).Sum(Function(lpj) lpj.PaidAmount)
    End Sub
End Class
End Namespace
