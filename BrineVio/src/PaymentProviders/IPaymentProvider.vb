' Declares the contract each payment gateway implements: callers set the amount, order and card
' properties, initialise with certificate and log paths, then request a payment or order status as
' a GatewayResponse.
Namespace PaymentProviders
Public Interface IPaymentProvider
    Property Amount() As Decimal
    Property OrderNumber() As String
    Property CustReference() As String
    Property ExpiryMonth() As String
    Property ExpiryYear() As String
    Property BankAccountId() As Guid
    Property PatientId() As Guid
    Property CcNumber() As String
    Property Cvn() As String

    Function Initialise(certificatePath As String, logPath As String) As Boolean
    Function ProcessPayment() As GatewayResponse
    Function GetOrderStatus() As GatewayResponse
    Function GenerateLogText() As String
End Interface
End Namespace
