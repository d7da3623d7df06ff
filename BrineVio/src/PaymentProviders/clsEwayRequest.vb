' Adapts the eWAY token API to IPaymentProvider so callers can charge, or check on, a stored
' payment for a patient and bank account. A caller sets the properties, then calls ProcessPayment
' or GetOrderStatus, and each call maps the API result onto a GatewayResponse. Only PatientId,
' BankAccountId, Amount and OrderNumber are passed to the API.
Imports DAL.Models

Namespace PaymentProviders
Public Class clsEwayRequest
    Implements IPaymentProvider

    ''' <summary>
    ''' The API object is created with the connection string when the class is constructed and is
    ''' shared by every call on the instance.
    ''' </summary>
    Private ReadOnly _eWayApi As New eWayTokenAPI.Token(conSLDBConnectionString)
    Public Property PatientId As Guid Implements IPaymentProvider.PatientId
    Public Property Amount As Decimal Implements IPaymentProvider.Amount
    Public Property OrderNumber As String Implements IPaymentProvider.OrderNumber
    Public Property CustReference As String Implements IPaymentProvider.CustReference
    Public Property CcNumber As String Implements IPaymentProvider.CcNumber
    Public Property Cvn As String Implements IPaymentProvider.Cvn
    Public Property ExpiryMonth As String Implements IPaymentProvider.ExpiryMonth
    Public Property ExpiryYear As String Implements IPaymentProvider.ExpiryYear
    Public Property BankAccountId As Guid Implements IPaymentProvider.BankAccountId

    Public Sub New(ba As BankAccount)
        BankAccountId = ba.BankAccountID
    End Sub

    ''' <summary>
    ''' Takes no setup here: the paths are ignored and the result is always True.
    ''' </summary>
    Public Function Initialise(payWayCertificatePath As String, payWayLogPath As String) As Boolean Implements IPaymentProvider.Initialise
        Return True
    End Function

    Public Function ProcessPayment() As GatewayResponse Implements IPaymentProvider.ProcessPayment
        Dim response As New GatewayResponse

        Try
            ' Success decides approved or declined, and the receipt number and message are copied
            ' over either way. ResponseCode is left empty.
            Dim eWayResponse = _eWayApi.ProcessPayment(PatientId, BankAccountId, Amount, OrderNumber, "VelbeDex Payment")

            If eWayResponse.Success Then
                response.SummaryCode = GatewayResponse.SummaryCodeStatus.PaymentApproved
            Else
                response.SummaryCode = GatewayResponse.SummaryCodeStatus.PaymentDeclined
            End If

            With response
                .ReceiptNo = eWayResponse.eWayTrxnNumber
                .Text = eWayResponse.Message
                .ResponseCode = ""
            End With
        Catch ex As Exception
            ' Failures are logged to the trial log, the file log and ErrorSender. They are then
            ' returned as PaymentError rather than thrown.
            ZTPayments.LogInVelbeDexTrials(Guid.Empty, "Error. clsPayPalRequest.ProcessPayment. Exception: " & ex.ToString, ZtMessageTypes.ZtError, "", "")

            ztpEventLog.WriteToFileLog(ex.ToString)

            ErrorSender.SendError("clsPayPalRequest - Process Payment", ex, Nothing)

            ' The full exception text, stack trace included, goes into the response Text.
            With response
                .SummaryCode = GatewayResponse.SummaryCodeStatus.PaymentError
                .Text = ex.ToString
            End With
        End Try

        Return response
    End Function

    Public Function GetOrderStatus() As GatewayResponse Implements IPaymentProvider.GetOrderStatus
        Dim response As New GatewayResponse
        Dim result = _eWayApi.QueryPayment(PatientId, BankAccountId, OrderNumber, Amount)
        ' A Nothing result, meaning no matching payment, is reported as PaymentError. This method
        ' has no exception handling, so API errors reach the caller.
        If result Is Nothing Then
            With response
                .SummaryCode = GatewayResponse.SummaryCodeStatus.PaymentError
                .Text = "No matching payment"
            End With
        Else
            If result.Success Then
                response.SummaryCode = GatewayResponse.SummaryCodeStatus.PaymentApproved
            Else
                response.SummaryCode = GatewayResponse.SummaryCodeStatus.PaymentDeclined
            End If

            With response
                .Text = Nothing
                .SetDate(result.TransactionDate)
                .ReceiptNo = result.eWayTrxnNumber
            End With
        End If

        Return response
    End Function

    Public Function GenerateLogText() As String Implements IPaymentProvider.GenerateLogText
        ' Amount uses the current culture's currency format.
        Return String.Format("OrderNo: {0} | Amount: {1:c}", OrderNumber, Amount)
    End Function
End Class
End Namespace
