' Implements IPaymentProvider for the PayWay card API through Qvalent.PayWay.PayWayAPI. The
' constructor loads account credentials. Initialise must then create and initialise the API
' object, because ProcessPayment and GetOrderStatus both read _payWayApi. Each call adds its
' per-call keys to a parameter table, formats the table into a request string, sends it through
' ProcessCreditCard and passes the reply to GatewayResponse.BuildResponse. Per-call keys stay in
' the table after a call and are removed at the start of the next one, which lets one instance
' serve several requests.
Imports System.Math

Imports DAL
Imports DAL.Models
Imports BrineVio.PaymentProviders

Namespace PaymentProviders
    ''' <summary>
    ''' Adapter for the PayWay card API. Both tables carry the same account credentials.
    ''' _chargeParameters serves charges and _queryParameters serves status queries, so each
    ''' clears only its own per-call keys.
    ''' </summary>
    Public Class clsPaywayRequest
        Implements IPaymentProvider

        Private _payWayApi As Qvalent.PayWay.PayWayAPI
        Private ReadOnly _chargeParameters As Hashtable
        Private ReadOnly _queryParameters As Hashtable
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
                ' Val reads the leading number and Format pads it to two digits, so "3" becomes
                ' "03". A blank or non-numeric value gives "00".
                _expiryMonth = Format(Val(value), "00")
            End Set
        End Property

        Public Property ExpiryYear As String Implements IPaymentProvider.ExpiryYear
            Get
                Return _expiryYear
            End Get
            Set(ByVal value As String)
                ' Sent as card.expiryYear. Right returns the whole value when it has fewer than
                ' two characters, and an empty string for Nothing.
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
        ''' The credential keys are added only here. Later calls must not add them again, because
        ''' Hashtable.Add throws on a duplicate key.
        ''' </summary>
        Public Sub New(ba As BankAccount)
            _chargeParameters = New Hashtable
            _queryParameters = New Hashtable

            _chargeParameters.Add("customer.username", ba.ZTUserName)
            _chargeParameters.Add("customer.password", ba.ZTPassword)
            _chargeParameters.Add("customer.merchant", ba.ZTMerchantID)

            _queryParameters.Add("customer.username", ba.ZTUserName)
            _queryParameters.Add("customer.password", ba.ZTPassword)
            _queryParameters.Add("customer.merchant", ba.ZTMerchantID)

            _initMessage = "UserName " & ba.ZTUserName
        End Sub


        ''' <summary>
        ''' Builds a settings string of the form
        ''' certificateFile=&lt;path&gt;&amp;logDirectory=&lt;dir&gt;, creates a new API object and
        ''' returns its IsInitialised flag. A missing certificate file is reported through
        ''' ErrorSender and replaced by a relative file name. A missing log directory falls back to
        ''' ".". In both cases startup continues. Exceptions from the API are rethrown.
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

        ''' <summary>
        ''' Returns Nothing when the API is not initialised, so callers must check for it. Until
        ''' Initialise has run, _payWayApi is Nothing and this line throws.
        ''' </summary>
        Public Function ProcessPayment() As GatewayResponse Implements IPaymentProvider.ProcessPayment
            Dim gatewayResponse As GatewayResponse = Nothing

            If Not _payWayApi.IsInitialised Then Return gatewayResponse

            ' order.type is the first per-call key added, so its presence means an earlier charge
            ' left keys behind, even one that failed part-way through the adds. Finalise removes
            ' them so the Add calls below do not hit duplicates.
            If _chargeParameters.ContainsKey("order.type") Then
                Finalise()
            End If

            Try
                _chargeParameters.Add("order.type", "capture")
                _chargeParameters.Add("card.PAN", _ccNumber)
                ' The CVN is sent only when non-empty. Finalise's removal of an absent card.CVN is
                ' harmless.
                If _cvn <> "" Then _chargeParameters.Add("card.CVN", _cvn)
                _chargeParameters.Add("card.expiryYear", _expiryYear)
                _chargeParameters.Add("card.expiryMonth", _expiryMonth)
                _chargeParameters.Add("order.amount", FormatAmount(_amount))
                _chargeParameters.Add("customer.orderNumber", _orderNumber)

                _chargeParameters.Add("card.currency", "AUD")
                _chargeParameters.Add("order.ECI", "SSL")
                _chargeParameters.Add("customer.customerReferenceNumber", _custRef)

                ' The masked summary from GenerateLogText is logged before sending, and the raw
                ' reply is logged once it arrives.
                Dim PayWayRequestString As String = _payWayApi.FormatRequestParameters(_chargeParameters)
                ztpEventLog.WriteToFileLog(GenerateLogText())

                Dim PayWayRespString = _payWayApi.ProcessCreditCard(PayWayRequestString)
                ztpEventLog.WriteToFileLog(PayWayRespString)

                ' The response object is created only after a reply arrives. Any exception in the
                ' Try is rethrown, so the caller gets either a parsed response or an exception.
                gatewayResponse = New GatewayResponse
                gatewayResponse.BuildResponse(PayWayRespString)
            Catch ex As Exception
                Throw ex
            End Try

            Return gatewayResponse
        End Function

        Private Sub Finalise()
            _chargeParameters.Remove("order.type")
            _chargeParameters.Remove("card.PAN")
            _chargeParameters.Remove("card.CVN")
            _chargeParameters.Remove("card.expiryYear")
            _chargeParameters.Remove("card.expiryMonth")
            _chargeParameters.Remove("order.amount")
            _chargeParameters.Remove("customer.orderNumber")

            _chargeParameters.Remove("card.currency")
            _chargeParameters.Remove("order.ECI")
            _chargeParameters.Remove("customer.customerReferenceNumber")
        End Sub

        ''' <summary>
        ''' Converts dollars to whole cents: 25.5 becomes 2550, and 10.08 becomes 1008. CInt rounds
        ''' to the nearest integer, sending halves to the even neighbour. It throws
        ''' OverflowException above Int32.MaxValue cents, about 21.47 million dollars.
        ''' </summary>
        Private Function FormatAmount(ByVal amount As Double) As String
            Return CInt(amount * 100).ToString
        End Function

        ''' <summary>
        ''' Standalone check that builds its own API object and request from fixed values and uses
        ''' no instance state. It returns the raw reply string, or "FAILED" if anything throws.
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
                ' Server clock ticks change the order number on each run.
                reqParameters.Add("customer.orderNumber", MyDateAndTime.GetServerTime().Ticks.ToString)

                reqParameters.Add("card.currency", "AUD")
                reqParameters.Add("order.ECI", "SSL")

                Dim payWayRequestString As String = payWayApi.FormatRequestParameters(reqParameters)
                result = payWayApi.ProcessCreditCard(payWayRequestString)
            Catch ex As Exception
                result = "FAILED"
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Follows the ProcessPayment flow with the query table: it returns Nothing when
        ''' uninitialised, clears the previous order.type and order number, queries the current
        ''' OrderNumber and parses the reply. Unlike a charge, neither the request nor the reply is
        ''' logged.
        ''' </summary>
        Public Function GetOrderStatus() As GatewayResponse Implements IPaymentProvider.GetOrderStatus
            Dim gatewayResponse As GatewayResponse = Nothing
            Dim result As String = ""

            If Not _payWayApi.IsInitialised Then Return Nothing

            If _queryParameters.ContainsKey("order.type") Then
                FinaliseQuery()
            End If

            Try
                _queryParameters.Add("order.type", "query")
                ' OrderNumber must be set before this call; a Nothing value throws here.
                _queryParameters.Add("customer.orderNumber", _orderNumber.ToString)

                Dim PayWayRequestString As String = _payWayApi.FormatRequestParameters(_queryParameters)

                gatewayResponse = New GatewayResponse
                gatewayResponse.BuildResponse(_payWayApi.ProcessCreditCard(PayWayRequestString))
            Catch ex As Exception
                Throw ex
            End Try

            Return gatewayResponse
        End Function

        Private Sub FinaliseQuery()
            _queryParameters.Remove("order.type")
            _queryParameters.Remove("customer.orderNumber")
        End Sub

        ''' <summary>
        ''' Masks the card for logs by showing only the first and last four characters of the
        ''' trimmed number, so "1234567890123456" appears as "1234 **** **** 3456". The CVN is
        ''' always shown as ***. A number shorter than eight characters shows overlapping parts,
        ''' since Left and Right each take up to four.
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
