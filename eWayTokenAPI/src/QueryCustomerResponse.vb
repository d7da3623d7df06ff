''' <summary>
''' The card the gateway holds for a customer, or the reason it could not be read.
''' </summary>
Public Class QueryCustomerResponse
    Public Property Success As Boolean
    Public Property Message As String
    Public Property CardDetails As CardDetails

    Public Sub New(errorMessage As String)
        Message = errorMessage
    End Sub

    Public Sub New(resp As TokenAPI.QueryCustomerResponse)
        Dim card = resp.QueryCustomerResult
        Success = card IsNot Nothing
        If Success Then
            CardDetails = New CardDetails With {
                .Number = card.CCNumber,
                .Name = card.CCName,
                .ExpiryMonth = card.CCExpiryMonth,
                .ExpiryYear = card.CCExpiryYear
            }
        Else
            Message = "No card held for this customer"
        End If
    End Sub
End Class
