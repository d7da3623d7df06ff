''' <summary>
''' One settled direct-debit payment, as ClsRenvodex imports it.
''' </summary>
Public Class Payment
    Public Property PaymentReceived As Decimal
    Public Property DateSettled As Date
    Public Property CustomerReference As String
    Public Property FirstName As String
    Public Property LastName As String
    Public Property PaymentType As String
    Public Property TransactionId As Integer
End Class
