Imports System.Math

Imports DAL
Imports DAL.Models
Imports BrineVio.PaymentProviders

Namespace PaymentProviders
    ''' <summary>
    ''' Adapter for the PayWay card API. Both tables carry the same account credentials.
    ''' _ReqParameters serves charges and ReqParameters serves status queries, so each clears only
    ''' its own per-call keys.
    ''' </summary>
    Public Class clsPaywayRequest
        Implements IPaymentProvider

        Private _payWayApi As Qvalent.PayWay.PayWayAPI
        Private ReadOnly _ReqParameters As Hashtable
        Private ReadOnly ReqParameters As Hashtable
        Private _custRef As String = ""
        Private _ccNumber As String = ""
        Private _cvn As String = ""
        Private _expiryMonth As String
        Private _expiryYear As String
        Private _amount As Decimal
        Private _orderNumber As String
        Private _initMessage As String
        Private _bankAccountId As Guid
        Private _patientId As Guid

        Public Property BankAccountId As Guid Implements IPaymentProvider.BankAccountId
            Get
                Return _bankAccountId
            End Get
            Set(value As Guid)
                _bankAccountId = value
            End Set
        End Property

        Public Property PatientId As Guid Implements IPaymentProvider.PatientId
            Get
                Return _patientId
            End Get
            Set(value As Guid)
                _patientId = value
            End Set
        End Property

        Public Property CustReference As String Implements IPaymentProvider.CustReference
            Get
                Return _custRef
            End Get
            Set(ByVal value As String)
                _custRef = value
            End Set
        End Property

        Public Property CcNumber As String Implements IPaymentProvider.CcNumber
            Get
                Return _ccNumber
            End Get
            Set(ByVal value As String)
                _ccNumber = value
                If _ccNumber.Length > 20 Then
                    _ccNumber = _ccNumber.Substring(0, 20)
                End If
            End Set
        End Property

        Public Property Cvn As String Implements IPaymentProvider.Cvn
            Get
                Return _cvn
            End Get
            Set(value As String)
                _cvn = value
            End Set
        End Property

        Public Property ExpiryMonth As String Implements IPaymentProvider.ExpiryMonth
            Get
                Return _expiryMonth
            End Get
            Set(ByVal value As String)
                _expiryMonth = Format(Val(value), "00")
            End Set
        End Property

        Public Property ExpiryYear As String Implements IPaymentProvider.ExpiryYear
            Get
                Return _expiryYear
            End Get
            Set(ByVal value As String)
                _expiryYear = Right(value, 2)
            End Set
        End Property

        Public Property Amount As Decimal Implements IPaymentProvider.Amount
            Get
                Return _amount
            End Get
            Set(ByVal value As Decimal)
                _amount = value
            End Set
        End Property

        Public Property OrderNumber As String Implements IPaymentProvider.OrderNumber
            Get
                Return _orderNumber
            End Get
            Set(ByVal value As String)
                _orderNumber = value
            End Set
        End Property

        ''' <summary>
        ''' Credentials are added once per table. Later calls add and remove only per-request keys,
        ''' so these entries stay in place for the life of the instance.
        ''' </summary>
        Public Sub New(ba As BankAccount)
            _ReqParameters = New Hashtable
            ReqParameters = New Hashtable

            _ReqParameters.Add("customer.username", ba.ZTUserName)
            _ReqParameters.Add("customer.password", ba.ZTPassword)
            _ReqParameters.Add("customer.merchant", ba.ZTMerchantID)

            ReqParameters.Add("customer.username", ba.ZTUserName)
            ReqParameters.Add("customer.password", ba.ZTPassword)
            ReqParameters.Add("customer.merchant", ba.ZTMerchantID)

            Dim myString As String = ""
            myString = "UserName " & ba.ZTUserName
            _initMessage = myString
        End Sub


        ''' <summary>
        ''' A missing certificate is reported but is not fatal: it falls back to a default file name
        ''' in the working directory. A missing log folder also falls back to the working directory.
        ''' The result is whatever IsInitialised reports afterwards.
        ''' </summary>
        Public Function Initialise(ByVal PayWayCertificatePath As String, ByVal PayWayLogPath As String) As Boolean Implements IPaymentProvider.Initialise
            Dim RetVal As Boolean = False

            Try
                Dim PayWaySetting As String
                If IO.File.Exists(PayWayCertificatePath) = True Then
                    PayWaySetting = "certificateFile=" & PayWayCertificatePath
                Else
                    ErrorSender.SendMessage("clsPayWayRequest - Initialize - Can't find certificate", String.Format("PayWayCertificatePath = {0}", PayWayCertificatePath), Nothing)
                    PayWaySetting = "certificateFile=ccapi.q0"
                End If

                Dim strLogDirectory As String

                If IO.Directory.Exists(PayWayLogPath) = True Then
                    strLogDirectory = "logDirectory=" & PayWayLogPath
                Else
                    strLogDirectory = "logDirectory=."
                End If

                ' Settings go as one ampersand-joined string, e.g.
                ' "certificateFile=<path>&logDirectory=<dir>".
                Dim payWaySettings As String = PayWaySetting & "&" & strLogDirectory

                _payWayApi = New Qvalent.PayWay.PayWayAPI()
                _payWayApi.Initialise(payWaySettings)
                RetVal = _payWayApi.IsInitialised
            Catch ex As Exception
                RetVal = False
                Throw ex
            End Try
            Return RetVal
        End Function

        Public Function ProcessPayment() As GatewayResponse Implements IPaymentProvider.ProcessPayment
            Dim gatewayResponse As GatewayResponse = Nothing

            ' Initialise must have run first, because _payWayApi is created there. If it ran but
            ' did not initialise, this returns Nothing rather than a response.
            If Not _payWayApi.IsInitialised Then Return gatewayResponse

            ' Hashtable.Add throws on a duplicate key, so the keys from a previous charge are
            ' cleared first. Because order.type is the first key added, it stands in for the whole
            ' set.
            If _ReqParameters.ContainsKey("order.type") Then
                Finalise()
            End If

            Try
                _ReqParameters.Add("order.type", "capture")
                _ReqParameters.Add("card.PAN", _ccNumber)
                _ReqParameters.Add("card.expiryYear", _expiryYear)
                _ReqParameters.Add("card.expiryMonth", _expiryMonth)
                ' Sent in cents, so 10.08 goes out as "1008".
                _ReqParameters.Add("order.amount", FormatAmount(_amount))
                _ReqParameters.Add("customer.orderNumber", _orderNumber)

                _ReqParameters.Add("card.currency", "AUD")
                _ReqParameters.Add("order.ECI", "SSL")
                _ReqParameters.Add("customer.customerReferenceNumber", _custRef)

                Dim PayWayRequestString As String = _payWayApi.FormatRequestParameters(_ReqParameters)
                ' The masked summary is logged, not the request string, which holds the full card
                ' number.
                ztpEventLog.WriteToFileLog(GenerateLogText())

                Dim PayWayRespString = _payWayApi.ProcessCreditCard(PayWayRequestString)
                ' The gateway reply is written to the file log exactly as received.
                ztpEventLog.WriteToFileLog(PayWayRespString)

                gatewayResponse = New GatewayResponse
                gatewayResponse.BuildResponse(PayWayRespString)
            Catch ex As Exception
                Throw ex
            End Try

            Return gatewayResponse
        End Function

        ''' <summary>
        ''' Removes every per-charge key so the next ProcessPayment can add them again, and leaves
        ''' the credential keys in place. Hashtable.Remove ignores keys that are absent.
        ''' </summary>
        Private Sub Finalise()
            _ReqParameters.Remove("order.type")
            _ReqParameters.Remove("card.PAN")
            _ReqParameters.Remove("card.CVN")
            _ReqParameters.Remove("card.expiryYear")
            _ReqParameters.Remove("card.expiryMonth")
            _ReqParameters.Remove("order.amount")
            _ReqParameters.Remove("customer.orderNumber")

            _ReqParameters.Remove("card.currency")
            _ReqParameters.Remove("order.ECI")
            _ReqParameters.Remove("customer.customerReferenceNumber")
        End Sub

        ''' <summary>
        ''' Scales to cents and rounds with CInt. Anything above 21,474,836.47 exceeds Int32 once
        ''' multiplied by 100 and throws OverflowException.
        ''' </summary>
        Private Function FormatAmount(ByVal amount As Double) As String
            Return CInt(amount * 100).ToString
        End Function

        ''' <summary>
        ''' Standalone charge built from fixed settings and parameters. Any exception returns
        ''' "FAILED" and drops the message.
        ''' </summary>
        Public Shared Function Test2() As String
            Dim result As String = ""
            Try
                Const payWaySetting As String = "certificateFile=.\ccapi.q0"
                Const strLogDirectory As String = "logDirectory=."
                Const payWaySettings As String = payWaySetting & "&" & strLogDirectory

                Dim payWayApi As New Qvalent.PayWay.PayWayAPI
                payWayApi.Initialise(payWaySettings)

                Dim reqParameters As New Hashtable
                reqParameters.Add("customer.username", "USER")
                reqParameters.Add("customer.password", "PASS")
                reqParameters.Add("customer.merchant", "TEST")

                reqParameters.Add("order.type", "capture")
                reqParameters.Add("card.PAN", "4564710000000004")
                reqParameters.Add("card.CVN", "847")
                reqParameters.Add("card.expiryYear", "09")
                reqParameters.Add("card.expiryMonth", "02")
                reqParameters.Add("order.amount", "1008")
                ' Server-time ticks give a new order number on every run.
                reqParameters.Add("customer.orderNumber", MyDateAndTime.GetServerTime().Ticks.ToString)

                reqParameters.Add("card.currency", "AUD")
                reqParameters.Add("order.ECI", "SSL")

                Dim payWayRequestString As String = payWayApi.FormatRequestParameters(reqParameters)
                Dim payWayRespString As String = payWayApi.ProcessCreditCard(payWayRequestString)
                result = payWayRespString
            Catch ex As Exception
                result = "FAILED"
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Queries through the second table, so a status check does not disturb the charge
        ''' parameters held in the first.
        ''' </summary>
        Public Function GetOrderStatus() As GatewayResponse Implements IPaymentProvider.GetOrderStatus
            Dim gatewayResponse As GatewayResponse = Nothing
            Dim result As String = ""

            ' Same precondition as ProcessPayment: Initialise must have run first. An API that did
            ' not initialise gives Nothing.
            If Not _payWayApi.IsInitialised Then Return Nothing

            If ReqParameters.ContainsKey("order.type") Then
                _Finalise()
            End If

            Try
                ReqParameters.Add("order.type", "query")
                ReqParameters.Add("customer.orderNumber", _orderNumber.ToString)

                Dim PayWayRequestString As String = _payWayApi.FormatRequestParameters(ReqParameters)

                gatewayResponse = New GatewayResponse
                gatewayResponse.BuildResponse(_payWayApi.ProcessCreditCard(PayWayRequestString))
            Catch ex As Exception
                Throw ex
            End Try

            Return gatewayResponse
        End Function

        Private Sub _Finalise()
            ReqParameters.Remove("order.type")
            ReqParameters.Remove("customer.orderNumber")
        End Sub

        ''' <summary>
        ''' Card shown as its first and last four characters, e.g. "1234 **** **** 5678". The CVN is
        ''' never written. Left and Right return the whole string when it has fewer than four
        ''' characters.
        ''' </summary>
        Public Function GenerateLogText() As String Implements IPaymentProvider.GenerateLogText
            Dim retVal As String = ""
            retVal = "OrderNo " & _orderNumber
            retVal &= ": CCNumber " & Left(_ccNumber.Trim, 4) & " **** **** " & Right(_ccNumber.Trim, 4)
            retVal &= ": CVN ***"
            retVal &= ": ExpiryMonth " & _expiryMonth
            retVal &= ": ExpiryYear " & _expiryYear
            retVal &= ": Amount " & _amount
            Return retVal
        End Function
    End Class
End Namespace
