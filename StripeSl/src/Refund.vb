' Refunds an amount of a Stripe charge under a Config's request options, converting the decimal to
' cents with half-to-even rounding and returning the refund id.
Imports DAL
Imports Stripe

Public Class Refund
  Private ReadOnly _sc As Config

  Public Sub New(sc As Config)
    _sc = sc
  End Sub

  Public Sub New(bankAccountId As Guid)
    _sc = New Config(Guid.Empty, bankAccountId)
  End Sub

  Public Function RefundCharge(chargeId As String, amount As Decimal) As String
    Dim refundService As New Stripe.RefundService()
    Dim refundOptions As New Stripe.RefundCreateOptions() With {.Charge = chargeId, .Amount = GetCentAmount(amount)}
    Dim result As Stripe.Refund
    result = refundService.Create(refundOptions, _sc.RequestOptions)
    ' Any status other than succeeded, including pending, raises an exception.
    If result.Status <> "succeeded" Then
      Throw New Exception($"Stripe refund failed: {result.Status} - {result.FailureReason}")
    End If

    Return result.Id
  End Function

  Private Shared Function GetCentAmount(amount As Decimal) As Long
    Return Convert.ToInt64(Math.Round(amount * 100))
  End Function
End Class
