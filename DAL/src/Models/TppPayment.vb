' Maps rows of the TppPayments table and inherits persistence from ObjectCrud. A new instance gets
' a fresh TppPaymentID, and both PaymentDate and CreatedDate are set from the server time.
Namespace Models
<TableName("TppPayments")>
Public Class TppPayment
    Inherits ObjectCrud(Of TppPayment)

    ' Table name constant
    Private Const TableName As String = "TppPayments"

    ' Direct database columns
    Public Property TppPaymentID As Guid
    Public Property ProviderId As Integer
    Public Property PaymentDate As DateTime
    Public Property Amount As Decimal
    Public Property PaymentMethodId As Guid
    Public Property ReceiptNumber As String
    Public Property Description As String
    Public Property CreatedDate As DateTime

    Sub New()
        MyBase.New(TableName)
        TppPaymentID = Guid.NewGuid()
        PaymentDate = MyDateAndTime.GetServerTime()
        CreatedDate = MyDateAndTime.GetServerTime()
    End Sub

    Sub New(drOrId)
        MyBase.New(drOrId, TableName)
    End Sub

    Public Shared Function GetListByProviderId(providerId As Integer) As List(Of TppPayment)
        ' ProviderId is an Integer, so it goes into the filter without quotes. Results come back
        ' newest PaymentDate first.
        Return GetList($"ProviderId = {providerId}", "PaymentDate DESC")
    End Function

End Class
End Namespace
