' Maps rows of the Payments table to typed properties and inherits loading, saving and querying
' from ObjectCrud. The parameterless constructor prepares a new record with a fresh PaymentID, the
' server time and the machine name. New(drOrId) passes its argument to the base constructor.
' PaymentMethod looks up the related row, and SaveDataTableChanges hands an edited table to
' ChangeSet.
Namespace Models
<TableName("Payments")>
Public Class Payment
    Inherits ObjectCrud(Of Payment)

    ' Table name constant
    Private Const TableName As String = "Payments"

    Public Property Amount As Decimal
    Public Property BankAccountID As Guid
    Public Property ChequeBankAndBranch As String
    Public Property ChequeDrawer As String
    Public Property CreditCardCVN As String
    Public Property CreditCardExpiry As DateTime
    Public Property CreditCardName As String
    Public Property CreditCardNumber As String
    Public Property [Date] As DateTime
    Public Property Notes As String
    Public Property ParentID As Guid
    Public Property PaymentID As Guid
    Public Property PaymentMethodID As Guid
    Public Property ReceiptNumber As String
    Public Property TppPaymentId As Guid
    Public Property ZTMachineName As String

    Sub New()
        MyBase.New(TableName)
        PaymentID = Guid.NewGuid()
        [Date] = MyDateAndTime.GetServerTime()
        ZTMachineName = Clean.TrimString(Environment.MachineName, 100)
        ReceiptNumber = ""
    End Sub

    Sub New(drOrId)
        MyBase.New(drOrId, TableName)
    End Sub

    Function PaymentMethod() As PaymentMethod
        ' The filter puts the Guid in quotes as text. It queries again on every call and does not
        ' store the result.
        Return ObjectCrud(Of PaymentMethod).GetOne($"PaymentMethodID = '{PaymentMethodID}'", Nothing)
    End Function

    Public Shared Sub SaveDataTableChanges(dt As DataTable)
        ChangeSet.SaveDataTableChanges(Of Payment)(dt, TableName)
    End Sub

End Class
End Namespace
