''' <summary>
''' One payment the gateway holds for a customer. Amount is in cents. Result 0 is an approved
''' payment; Token reports its own errors with Result 1.
''' </summary>
Public Class QueryPaymentResponse
    Public Property Result As Integer
    Public Property Amount As Integer
    Public Property Message As String
    Public Property TransactionDate As DateTime
    Public Property eWayTrxnNumber As String

    Public ReadOnly Property Success As Boolean
        Get
            Return Result = 0
        End Get
    End Property

    Public Sub New(result As Integer, amount As Integer, message As String, transactionDate As DateTime, eWayTrxnNumber As String)
        Me.Result = result
        Me.Amount = amount
        Me.Message = message
        Me.TransactionDate = transactionDate
        Me.eWayTrxnNumber = eWayTrxnNumber
    End Sub
End Class
