' Implements IPaymentProvider on top of the wrapper PayPal.clsPayPal, which the constructor
' creates for each instance. ProcessPayment charges by patient, bank account, amount and order
' number, and GetOrderStatus looks a payment up by order number. Both map the wrapper's status
' text onto GatewayResponse.SummaryCode and fill the other response fields the same way. The card
' properties store their values, but ProcessPayment does not send them, and Initialise does no
' setup. CleanResponseText shortens status notes and exception text before they reach
' GatewayResponse.Text.
Imports DAL
Imports DAL.Models
Imports BrineVio.PaymentProviders

Namespace PaymentProviders
    Public Class clsPayPalRequest
        Implements IPaymentProvider

        ''' <summary>
        ''' Created in the constructor and used by both payment calls; nothing in the class replaces
        ''' it.
        ''' </summary>
        Private PayPalAPI As PayPal.clsPayPal
        Private _ReqParameters As Hashtable
        Private ReqParameters As Hashtable
        Private _CustRef As String = ""
        Private _CCNumber As String = ""
        Private _CVN As String = ""
        Private _ExpiryMonth As String
        Private _ExpiryYear As String
        Private _Amount As Decimal
        Private _OrderNumber As String
        Private _InitMessage As String
        Private _PayKey As String
        Private _BankAccountID As Guid
        Private _PatientID As Guid

        Public Property BankAccountId As Guid Implements IPaymentProvider.BankAccountId
            Get
                Return _BankAccountID
            End Get
            Set(value As Guid)
                _BankAccountID = value
            End Set
        End Property

        Public Property PatientId As Guid Implements IPaymentProvider.PatientId
            Get
                Return _PatientID
            End Get
            Set(value As Guid)
                _PatientID = value
            End Set
        End Property

        Public Property CustReference As String Implements IPaymentProvider.CustReference
            Get
                Return _CustRef
            End Get
            Set(ByVal Value As String)
                _CustRef = Value
            End Set
        End Property

        ''' <summary>
        ''' Cut to its first 20 characters on every set, the same limit the PayWay adapter applies.
        ''' </summary>
        Public Property CcNumber As String Implements IPaymentProvider.CcNumber
            Get
                Return _CCNumber
            End Get
            Set(ByVal Value As String)
                _CCNumber = Value
                If _CCNumber.Length > 20 Then
                    _CCNumber = _CCNumber.Substring(0, 20)
                End If
            End Set
        End Property

        Public Property Cvn As String Implements IPaymentProvider.Cvn
            Get
                Return _CVN
            End Get
            Set(value As String)
                _CVN = value
            End Set
        End Property

        Public Property ExpiryMonth As String Implements IPaymentProvider.ExpiryMonth
            Get
                Return _ExpiryMonth
            End Get
            Set(ByVal Value As String)
                ' Format pads the number to two digits, so "3" is stored as "03"; an empty month
                ' (no card on file, as on AutoBill records) is stored as "00".
                _ExpiryMonth = Format(Val(Value), "00")
            End Set
        End Property

        Public Property ExpiryYear As String Implements IPaymentProvider.ExpiryYear
            Get
                Return _ExpiryYear
            End Get
            Set(ByVal Value As String)
                ' Keeps the last two characters, so a four-character year is stored as its final
                ' two digits. A shorter value is kept as it is.
                _ExpiryYear = Right(Value, 2)
            End Set
        End Property

        Public Property Amount As Decimal Implements IPaymentProvider.Amount
            Get
                Return _Amount
            End Get
            Set(ByVal Value As Decimal)
                _Amount = Value
            End Set
        End Property

        Public Property OrderNumber As String Implements IPaymentProvider.OrderNumber
            Get
                Return _OrderNumber
            End Get
            Set(ByVal Value As String)
                _OrderNumber = Value
            End Set
        End Property

        ''' <summary>
        ''' Binds the instance to one bank account, whose ID ProcessPayment passes to the wrapper on
        ''' every charge.
        ''' </summary>
        Public Sub New(ba As BankAccount)
            PayPalAPI = New PayPal.clsPayPal(CurrentIxmenexSku)
            Me.BankAccountId = ba.BankAccountID
        End Sub


        ''' <summary>
        ''' Ignores both paths and always reports success; this provider uses no certificate or log
        ''' directory.
        ''' </summary>
        Public Function Initialise(ByVal PayWayCertificatePath As String, ByVal PayWayLogPath As String) As Boolean Implements IPaymentProvider.Initialise
            Return True
        End Function

        ''' <summary>
        ''' Charges through PP_Payment, with the Decimal amount converted to Single for the wrapper.
        ''' A GatewayResponse is returned in every case. On success its fields come from the
        ''' wrapper's reply. On any exception the error is first logged to the trials log, the file
        ''' log and ErrorSender, and the response then carries PaymentError with the cleaned
        ''' exception text.
        ''' </summary>
        Public Function ProcessPayment() As GatewayResponse Implements IPaymentProvider.ProcessPayment
            Dim GatewayResponse As New GatewayResponse

            Try
                Dim PP_RespObj = New PayPal.PP_PayResponse
                PP_RespObj = PayPalAPI.PP_Payment(_PatientID, _BankAccountID, Convert.ToSingle(_Amount), _OrderNumber)


                ' Only COMPLETED and DECLINED get their own outcomes. FAILED, ERROR and any other
                ' status all become PaymentError.
                Select Case PP_RespObj.Status
                    Case "COMPLETED"
                        GatewayResponse.SummaryCode = GatewayResponse.SummaryCodeStatus.PaymentApproved
                    Case "DECLINED"
                        GatewayResponse.SummaryCode = GatewayResponse.SummaryCodeStatus.PaymentDeclined
                    Case "FAILED"
                        GatewayResponse.SummaryCode = GatewayResponse.SummaryCodeStatus.PaymentError
                    Case "ERROR"
                        GatewayResponse.SummaryCode = GatewayResponse.SummaryCodeStatus.PaymentError
                    Case Else
                        GatewayResponse.SummaryCode = GatewayResponse.SummaryCodeStatus.PaymentError
                End Select
                With GatewayResponse
                    ' SetDate writes the wrapper's timestamp into both TransactionDate and
                    ' SettlementDate.
                    .SetDate(PP_RespObj.TimeStamp)
                    .ReceiptNo = PP_RespObj.PayKey
                    .Text = CleanResponseText(PP_RespObj.StatusNotes)
                    ' The "PP - " prefix keeps the code non-numeric; DECLINED gives "PP -
                    ' DECLINED". GatewayResponse therefore finds no mapped message, and its retry
                    ' and failure-reason checks work from Text and SummaryCode alone.
                    .ResponseCode = String.Format("PP - {0}", PP_RespObj.Status)
                End With
                ' Holds the pay key from the latest reply; GetOrderStatus overwrites it too.
                _PayKey = PP_RespObj.PayKey
            Catch ex As Exception
                ZTPayments.LogInVelbeDexTrials(Guid.Empty, "Error. clsPayPalRequest.ProcessPayment. Exception: " & ex.ToString, ZtMessageTypes.ZtError)
                ztpEventLog.WriteToFileLog(ex.ToString)
                ErrorSender.SendError("clsPayPalRequest - Process Payment", ex)
                GatewayResponse.SummaryCode = GatewayResponse.SummaryCodeStatus.PaymentError
                GatewayResponse.Text = CleanResponseText(ex.ToString)
            End Try
            Return GatewayResponse
        End Function

        ''' <summary>
        ''' Looks a payment up by the current OrderNumber. The mapping matches ProcessPayment except
        ''' that NOTPRESENT becomes NoPayment, and ERROR reaches PaymentError through Case Else.
        ''' Unlike ProcessPayment, this method does not log exceptions; it passes them to the
        ''' caller.
        ''' </summary>
        Public Function GetOrderStatus() As GatewayResponse Implements IPaymentProvider.GetOrderStatus
            Dim GatewayResponse As New GatewayResponse

            Try
                Dim PP_RespObj As PayPal.PP_PayResponse = PayPalAPI.PP_PaymentDetails(_OrderNumber)

                Select Case PP_RespObj.Status
                    Case "COMPLETED"
                        GatewayResponse.SummaryCode = GatewayResponse.SummaryCodeStatus.PaymentApproved
                    Case "DECLINED"
                        GatewayResponse.SummaryCode = GatewayResponse.SummaryCodeStatus.PaymentDeclined
                    Case "FAILED"
                        GatewayResponse.SummaryCode = GatewayResponse.SummaryCodeStatus.PaymentError
                    Case "NOTPRESENT"
                        GatewayResponse.SummaryCode = GatewayResponse.SummaryCodeStatus.NoPayment
                    Case Else
                        GatewayResponse.SummaryCode = GatewayResponse.SummaryCodeStatus.PaymentError
                End Select
                With GatewayResponse
                    .SetDate(PP_RespObj.TimeStamp)
                    .ReceiptNo = PP_RespObj.PayKey
                    .Text = CleanResponseText(PP_RespObj.StatusNotes)
                    .ResponseCode = String.Format("PP - {0}", PP_RespObj.Status)
                End With


                _PayKey = PP_RespObj.PayKey
            Catch ex As Exception
                Throw ex
            End Try

            Return GatewayResponse
        End Function
        ''' <summary>
        ''' Runs the text through DAL.Clean.CleanString, then removes everything from the first
        ''' "Details:" onward and trims the rest. If cleaning leaves "Card refused. Details: code
        ''' 12" unchanged, the result is "Card refused.". Text without the marker is only trimmed.
        ''' </summary>
        Private Shared Function CleanResponseText(ByVal Message As String) As String
            Dim cleanedMessage As String = DAL.Clean.CleanString(Message)
            Dim index As Integer = cleanedMessage.IndexOf("Details:", StringComparison.Ordinal)
            If index > -1 Then
                Return cleanedMessage.Remove(index, cleanedMessage.Length - index).Trim
            End If
            Return cleanedMessage.Trim
        End Function

        ''' <summary>
        ''' Logs only the order number and amount. Order "A1" with amount 10 gives "OrderNo - A1|
        ''' Amount - 10".
        ''' </summary>
        Public Function GenerateLogText() As String Implements IPaymentProvider.GenerateLogText
            Dim retVal As String = ""
            retVal = "OrderNo - " & _OrderNumber
            retVal &= "| Amount - " & _Amount
            Return retVal
        End Function
    End Class
End Namespace
