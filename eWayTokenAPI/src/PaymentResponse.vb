''' <summary>
''' Outcome of charging a customer's stored card.
''' </summary>
Public Class PaymentResponse
    Public Property Success As Boolean
    Public Property Message As String
    Public Property eWayTrxnNumber As String
    Public Property AuthCode As String

    ''' <summary>
    ''' Stores all four values exactly as passed, with no checks; the properties stay writable
    ''' afterwards.
    ''' </summary>
    Public Sub New(success As Boolean, message As String, eWayTrxnNumber As String, authCode As String)
        Me.Success = success
        Me.Message = message
        ' Me. is needed because the parameter shares this property's name, which would otherwise
        ' shadow it.
        Me.eWayTrxnNumber = eWayTrxnNumber
        Me.AuthCode = authCode
    End Sub
End Class
