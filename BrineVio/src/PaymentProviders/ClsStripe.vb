' Processes card payments for a patient through the StripeSl.Payment wrapper and implements
' IPaymentProvider. Callers set the parameter properties (PatientId, BankAccountId, OrderNumber,
' Amount) before calling ProcessPayment or GetOrderStatus. Both methods first look up an existing
' charge by order number. ChargeToResponse turns a found charge into an approved or declined
' GatewayResponse. Otherwise ProcessPayment creates a new charge tagged with the order number. Any
' exception goes to LogFailure, which filters out routine card errors before alerting, and is then
' returned as a failure response.
Imports Stripe
Imports StripeSl
Imports BrineVio.PaymentProviders
Imports ErrorReporter

Namespace PaymentProviders
Public Class ClsStripe
    Implements PaymentProviders.IPaymentProvider

#Region "Parameter Properties"
    Public Property PatientId As Guid Implements IPaymentProvider.PatientId
    Public Property BankAccountId As Guid Implements IPaymentProvider.BankAccountId
    Public Property Amount As Decimal Implements IPaymentProvider.Amount
    Public Property OrderNumber As String Implements IPaymentProvider.OrderNumber
    Public Property CustReference As String Implements IPaymentProvider.CustReference
    Public Property CcNumber As String Implements IPaymentProvider.CcNumber
    Public Property Cvn As String Implements IPaymentProvider.Cvn
    Public Property ExpiryMonth As String Implements IPaymentProvider.ExpiryMonth
    Public Property ExpiryYear As String Implements IPaymentProvider.ExpiryYear
#End Region

    ''' <summary>
    ''' The same text is passed to ErrorLogUtil.IgnoreExceptions in LogFailure, so a failure with
    ''' this message is neither logged nor sent to ErrorSender.
    ''' </summary>
    Private Const NoCardRegistered As String = "Patient has no card registered for payment."

    Public Sub New(ba As DAL.Models.BankAccount)
    End Sub

#Region "Interface Implementation"
    Public Function Initialise(certificatePath As String, logPath As String) As Boolean Implements IPaymentProvider.Initialise
        Return True ' Not used
    End Function
    Public Function ProcessPayment() As GatewayResponse Implements IPaymentProvider.ProcessPayment

        Try
            Dim stripePayment As New StripeSl.Payment(PatientId, BankAccountId)
            ' Looking up a charge for this order number first means a repeated call for the same
            ' order returns the earlier charge's result instead of charging the patient again.
            Dim charge As Stripe.Charge = stripePayment.GetChargeByOrderNumber(OrderNumber, 0L)

            If charge IsNot Nothing Then
                Return ChargeToResponse(charge)
            End If

            ' Put in order number metadata
            Dim meta As New Dictionary(Of String, String) From {
                {"OrderNumber", OrderNumber}
            }

            ' Only the new charge id comes back, so the success response built from it carries a
            ' receipt number but no charge date.
            Dim chargeId = stripePayment.ChargeCurrentPatient(
                Amount, "Ixmenex ZT Payment", meta)

            Return SuccessResponse(chargeId)

        Catch ex As Exception
            ' Logging runs before the response is built, and both receive the same exception.
            LogFailure(ex)
            Return FailureResponse(ex)
        End Try
    End Function
#End Region

    ''' <summary>
    ''' A charge counts as approved only when it is paid and not refunded. For example, a paid
    ''' charge that was later refunded yields PaymentDeclined with the text "Refunded | " followed
    ''' by its failure message.
    ''' </summary>
    Private Shared Function ChargeToResponse(charge As Stripe.Charge) As GatewayResponse

        If charge.Paid AndAlso Not charge.Refunded Then
            Return SuccessResponse(charge)
        End If

        Return FailureResponse(charge)
    End Function
    Private Shared Function FailureResponse(message As String) As GatewayResponse
        Dim gwResp As New GatewayResponse
        With gwResp
            .SummaryCode = GatewayResponse.SummaryCodeStatus.PaymentError
            .Text = message
        End With

        Return gwResp
    End Function

    Private Shared Function FailureResponse(ex As Exception) As GatewayResponse
        Dim gwResp As New GatewayResponse
        With gwResp
            ' Exceptions whose Source contains "Stripe" are reported as declines, and an exception
            ' from any other source is reported as PaymentError.
            .SummaryCode = If(ex.Source.Contains("Stripe"), GatewayResponse.SummaryCodeStatus.PaymentDeclined, GatewayResponse.SummaryCodeStatus.PaymentError)
            .Text = ex.Message
        End With

        Return gwResp
    End Function

    Private Shared Function FailureResponse(charge As Stripe.Charge) As GatewayResponse

        Dim gwText As New List(Of String)

        'Check the reason for the failure. Usually it will be "Not Refunded" but need to rule others in or out.

        If charge.Refunded Then
            gwText.Add("Refunded")
        Else

            Select Case charge.Status

                ' Based on 
                ' https://stripe.com/docs/api#status_change
                ' And my own guesswork on status
                Case "succeeded"
                    ' This method is reached only from ChargeToResponse, so an unrefunded charge
                    ' arriving here was not marked Paid. If its status still reads succeeded, the
                    ' code throws rather than build a decline.
                    Throw New Exception("Can't create failure response for successful payment")
                Case "pending"
                    gwText.Add("Pending")
                Case "failed"
                    gwText.Add("Failed")
            End Select
        End If

        ' The failure message is always appended after any status word, and the parts are joined
        ' with " | ".
        gwText.Add(charge.FailureMessage)

        ' If the payment fails
        ' Send it on its way with the extra info
        Dim gwr As New GatewayResponse()
        With gwr
            .SummaryCode = GatewayResponse.SummaryCodeStatus.PaymentDeclined
            .Text = String.Join(" | ", gwText)
            ' The charge date, id and failure code let the caller identify which charge was
            ' declined.
            .SetDate(charge.Created)
            .ReceiptNo = charge.Id
            .ResponseCode = charge.FailureCode
        End With

        Return gwr
    End Function

    Private Sub LogFailure(ex As Exception)
        ' Do not send cases of Card Declined to ErrorSender
        If ErrorLogUtil.IgnoreExceptions(ex,
                                         "Your card was declined",
                                         "Your card has insufficient funds",
                                         NoCardRegistered
                                         ) Then
            Return
        End If

        ' This point is reached only for exceptions not ignored above. Each one is written to both
        ' logs, even if it matches a known error below.
        ZTPayments.LogInVelbeDexTrials(
                    Guid.Empty,
                    "Error. clsStripe.ProcessPayment. Exception: " & ex.ToString,
                    ZtMessageTypes.ZtError,
                    "", "")

        ztpEventLog.WriteToFileLog(ex.ToString)

        ' Errors which we don't need to alert ZT about (Yet)
        Dim knownErrors = {
                        "Your card number is incorrect",
                        "Your card's security code is incorrect",
                        "Your card has expired.",
                        "Your card does not support this type of purchase",
                        "This transaction requires authentication",
                    "Patient has no stripe card set"
                    }.ToList

        ' Known errors are matched as substrings of the message, so they stay logged but are not
        ' sent to ErrorSender.
        If knownErrors.Any(Function(ii) ex.Message.Contains(ii)) Then
            Return
        End If

        Dim members As String() = {$"PatientID: {PatientId}"}

        modLocalSettings.ErrorSender.SendError("clsStripe - Process Payment", ex, members)
    End Sub
    Private Shared Function SuccessResponse(charge As Stripe.Charge) As GatewayResponse
        Dim gwResp As New GatewayResponse

        With gwResp
            .SummaryCode = GatewayResponse.SummaryCodeStatus.PaymentApproved
            .SetDate(charge.Created)
            .ReceiptNo = charge.Id
        End With

        Return gwResp
    End Function
    Private Shared Function SuccessResponse(chargeId As String) As GatewayResponse
        Dim gwResp As New GatewayResponse

        With gwResp
            .SummaryCode = GatewayResponse.SummaryCodeStatus.PaymentApproved
            ' It doesn't seem possible to set c.Created from string
            .ReceiptNo = chargeId
        End With

        Return gwResp
    End Function
    Public Function GetOrderStatus() As GatewayResponse Implements IPaymentProvider.GetOrderStatus
        Dim stripePayment As New StripeSl.Payment(PatientId, BankAccountId)
        ' Unlike ProcessPayment, the status lookup passes Amount times 100 as a whole number, so
        ' 12.50 gives 1250.
        Dim c As Stripe.Charge = stripePayment.GetChargeByOrderNumber(OrderNumber, DAL.Clean.CleanNumberLong(Amount * 100))

        If c Is Nothing Then
            Return FailureResponse("No matching payment")
        Else
            Return ChargeToResponse(c)
        End If
    End Function

    Public Function GenerateLogText() As String Implements IPaymentProvider.GenerateLogText
        ' The :c format uses the current culture's currency format.
        Return $"OrderNo {OrderNumber} | Amount {Amount:c}"
    End Function
End Class
End Namespace
