''' <summary>
''' Outcome of creating or updating a gateway customer. On a successful create the message is the
''' new gateway token; otherwise it is the reason for the failure.
''' </summary>
Public Class CreateUpdateCustomerResponse
    Public Property Success As Boolean
    Public Property Message As String

    Public Sub New(success As Boolean, message As String)
        Me.Success = success
        Me.Message = message
    End Sub
End Class
