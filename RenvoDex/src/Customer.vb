''' <summary>
''' A customer's next scheduled debit.
''' </summary>
Public Class Customer
    Public Property NextDebit As Date
    Public Property Payment As Decimal
End Class
