' Maps the managed-payment SOAP operations onto .NET calls through WCF message contracts and a
' ClientBase proxy. Each request class defines one SOAP message. Its eWAYHeader field travels as a
' SOAP header, and its other public fields become ordered elements inside one wrapper element
' named after the operation. The proxy offers every operation twice: a request-object method that
' hands the message straight to the WCF channel, and a flattened method that copies its arguments
' into a new request object, routes it through the interface implementation and returns only the
' result member of the response. The endpoint comes from whichever proxy constructor is used,
' either application configuration or an explicit binding and address.
Option Strict On
Option Explicit On

Imports System.CodeDom.Compiler
Imports System.Web.Services
Imports System.ServiceModel
Imports System.ComponentModel
Imports System.Xml.Serialization


Namespace TokenAPI
    
    ''' <summary>
    ''' Message for the Beagle payment call. With IsWrapped set to true, the seven body members are
    ''' serialized inside one ProcessPaymentWithBeagle element, so the service receives a single
    ''' wrapped body rather than loose elements.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
    <System.Diagnostics.DebuggerStepThroughAttribute()>  _
    <System.ServiceModel.MessageContractAttribute(WrapperName:="ProcessPaymentWithBeagle", WrapperNamespace:="https://www.eway.com.au/gateway/managedpayment", IsWrapped:=true)>  _
    Public Class ProcessPaymentWithBeagleRequest
        
        ''' <summary>
        ''' Sent as a SOAP header rather than in the body, so it sits outside the wrapper element
        ''' and does not take part in the Order numbering used by the body members.
        ''' </summary>
        <System.ServiceModel.MessageHeaderAttribute(Namespace:="https://www.eway.com.au/gateway/managedpayment")>  _
        Public eWAYHeader As eWAYHeader
        
        ''' <summary>
        ''' Order fixes each element's position inside the wrapper. managedCustomerID is written
        ''' first, then amount, invoiceReference, invoiceDescription, cvn, ipAddress and
        ''' billingCountry as Order 1 through 6; renumbering changes the element sequence sent on
        ''' the wire.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://www.eway.com.au/gateway/managedpayment", Order:=0)>  _
        Public managedCustomerID As Long
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://www.eway.com.au/gateway/managedpayment", Order:=1)>  _
        Public amount As Integer
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://www.eway.com.au/gateway/managedpayment", Order:=2)>  _
        Public invoiceReference As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://www.eway.com.au/gateway/managedpayment", Order:=3)>  _
        Public invoiceDescription As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://www.eway.com.au/gateway/managedpayment", Order:=4)>  _
        Public cvn As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://www.eway.com.au/gateway/managedpayment", Order:=5)>  _
        Public ipAddress As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://www.eway.com.au/gateway/managedpayment", Order:=6)>  _
        Public billingCountry As String
        
        ''' <summary>
        ''' Leaves every field at its default: Nothing for the header and strings, 0 for the
        ''' numbers. The fields can then be filled one at a time, as the proxy's flattened
        ''' ProcessPaymentWithBeagle does.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Sets all eight members in one step and performs no checks, so a Nothing header or empty
        ''' strings reach serialization unchanged.
        ''' </summary>
        Public Sub New(ByVal eWAYHeader As eWAYHeader, ByVal managedCustomerID As Long, ByVal amount As Integer, ByVal invoiceReference As String, ByVal invoiceDescription As String, ByVal cvn As String, ByVal ipAddress As String, ByVal billingCountry As String)
            MyBase.New
            Me.eWAYHeader = eWAYHeader
            Me.managedCustomerID = managedCustomerID
            Me.amount = amount
            Me.invoiceReference = invoiceReference
            Me.invoiceDescription = invoiceDescription
            Me.cvn = cvn
            Me.ipAddress = ipAddress
            Me.billingCountry = billingCountry
        End Sub
    End Class
    
    ''' <summary>
    ''' The smallest message here: the QueryPayment wrapper holds only managedCustomerID, while the
    ''' header travels separately in the same way as for the Beagle request.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
    <System.Diagnostics.DebuggerStepThroughAttribute()>  _
    <System.ServiceModel.MessageContractAttribute(WrapperName:="QueryPayment", WrapperNamespace:="https://www.eway.com.au/gateway/managedpayment", IsWrapped:=true)>  _
    Public Class QueryPaymentRequest
        
        <System.ServiceModel.MessageHeaderAttribute(Namespace:="https://www.eway.com.au/gateway/managedpayment")>  _
        Public eWAYHeader As eWAYHeader
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://www.eway.com.au/gateway/managedpayment", Order:=0)>  _
        Public managedCustomerID As Long
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Example: New QueryPaymentRequest(header, 42) yields a message whose SOAP header is
        ''' header and whose body wrapper contains one managedCustomerID element with the value 42.
        ''' </summary>
        Public Sub New(ByVal eWAYHeader As eWAYHeader, ByVal managedCustomerID As Long)
            MyBase.New
            Me.eWAYHeader = eWAYHeader
            Me.managedCustomerID = managedCustomerID
        End Sub
    End Class
    
    ''' <summary>
    ''' Typed WCF client for the managedCreditCardPaymentTestSoap contract. ClientBase owns the
    ''' underlying channel and its open, closed and faulted states, so every call on an instance
    ''' shares that one channel's lifetime.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Public Class managedCreditCardPaymentTestSoapClient
        Inherits System.ServiceModel.ClientBase(Of managedCreditCardPaymentTestSoap)
        Implements managedCreditCardPaymentTestSoap
        
        ''' <summary>
        ''' Uses the one client endpoint in application configuration whose contract matches
        ''' managedCreditCardPaymentTestSoap. ClientBase throws if no endpoint or more than one
        ''' matches.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Picks a configured endpoint by name, which is needed when the configuration lists more
        ''' than one endpoint for this contract.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' Keeps the named configuration's binding but replaces its address with remoteAddress, so
        ''' the same settings can point at a different service URL.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Needs no configuration entries: both the binding and the address come entirely from the
        ''' caller.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Request-object form, which the flattened overload below also reaches. It sends the full
        ''' message contract through Channel and returns the whole response object to the caller.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Overloads Function CreateCustomer(ByVal request As CreateCustomerRequest) As CreateCustomerResponse Implements managedCreditCardPaymentTestSoap.CreateCustomer
            ' ClientBase creates Channel on first use, and later calls on this instance reuse it.
            Return MyBase.Channel.CreateCustomer(request)
        End Function
        
        ''' <summary>
        ''' Flattened form: each argument, card details included, is copied into the matching
        ''' CreateCustomerRequest field, and only the response's CreateCustomerResult string is
        ''' returned.
        ''' </summary>
        Public Overloads Function CreateCustomer(ByVal eWAYHeader As eWAYHeader, ByVal Title As String, ByVal FirstName As String, ByVal LastName As String, ByVal Address As String, ByVal Suburb As String, ByVal State As String, ByVal Company As String, ByVal PostCode As String, ByVal Country As String, ByVal Email As String, ByVal Fax As String, ByVal Phone As String, ByVal Mobile As String, ByVal CustomerRef As String, ByVal JobDesc As String, ByVal Comments As String, ByVal URL As String, ByVal CCNumber As String, ByVal CCNameOnCard As String, ByVal CCExpiryMonth As Integer, ByVal CCExpiryYear As Integer) As String
            Dim inValue As CreateCustomerRequest = New CreateCustomerRequest()
            inValue.eWAYHeader = eWAYHeader
            inValue.Title = Title
            inValue.FirstName = FirstName
            inValue.LastName = LastName
            inValue.Address = Address
            inValue.Suburb = Suburb
            inValue.State = State
            inValue.Company = Company
            inValue.PostCode = PostCode
            inValue.Country = Country
            inValue.Email = Email
            inValue.Fax = Fax
            inValue.Phone = Phone
            inValue.Mobile = Mobile
            inValue.CustomerRef = CustomerRef
            inValue.JobDesc = JobDesc
            inValue.Comments = Comments
            inValue.URL = URL
            inValue.CCNumber = CCNumber
            inValue.CCNameOnCard = CCNameOnCard
            inValue.CCExpiryMonth = CCExpiryMonth
            inValue.CCExpiryYear = CCExpiryYear
            ' Casting Me to the contract interface dispatches to the Implements method above, so
            ' both overloads share one path to the channel.
            Dim retVal As CreateCustomerResponse = CType(Me,managedCreditCardPaymentTestSoap).CreateCustomer(inValue)
            ' The response object is discarded once its single result member has been read.
            Return retVal.CreateCustomerResult
        End Function
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Overloads Function UpdateCustomer(ByVal request As UpdateCustomerRequest) As UpdateCustomerResponse Implements managedCreditCardPaymentTestSoap.UpdateCustomer
            Return MyBase.Channel.UpdateCustomer(request)
        End Function
        
        ''' <summary>
        ''' Takes the same arguments as CreateCustomer plus managedCustomerID, which selects the
        ''' stored customer. The Boolean result comes straight from UpdateCustomerResult.
        ''' </summary>
        Public Overloads Function UpdateCustomer(ByVal eWAYHeader As eWAYHeader, ByVal managedCustomerID As Long, ByVal Title As String, ByVal FirstName As String, ByVal LastName As String, ByVal Address As String, ByVal Suburb As String, ByVal State As String, ByVal Company As String, ByVal PostCode As String, ByVal Country As String, ByVal Email As String, ByVal Fax As String, ByVal Phone As String, ByVal Mobile As String, ByVal CustomerRef As String, ByVal JobDesc As String, ByVal Comments As String, ByVal URL As String, ByVal CCNumber As String, ByVal CCNameOnCard As String, ByVal CCExpiryMonth As Integer, ByVal CCExpiryYear As Integer) As Boolean
            Dim inValue As UpdateCustomerRequest = New UpdateCustomerRequest()
            inValue.eWAYHeader = eWAYHeader
            inValue.managedCustomerID = managedCustomerID
            inValue.Title = Title
            inValue.FirstName = FirstName
            inValue.LastName = LastName
            inValue.Address = Address
            inValue.Suburb = Suburb
            inValue.State = State
            inValue.Company = Company
            inValue.PostCode = PostCode
            inValue.Country = Country
            inValue.Email = Email
            inValue.Fax = Fax
            inValue.Phone = Phone
            inValue.Mobile = Mobile
            inValue.CustomerRef = CustomerRef
            inValue.JobDesc = JobDesc
            inValue.Comments = Comments
            inValue.URL = URL
            inValue.CCNumber = CCNumber
            inValue.CCNameOnCard = CCNameOnCard
            inValue.CCExpiryMonth = CCExpiryMonth
            inValue.CCExpiryYear = CCExpiryYear
            Dim retVal As UpdateCustomerResponse = CType(Me,managedCreditCardPaymentTestSoap).UpdateCustomer(inValue)
            Return retVal.UpdateCustomerResult
        End Function
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Overloads Function QueryCustomer(ByVal request As QueryCustomerRequest) As QueryCustomerResponse Implements managedCreditCardPaymentTestSoap.QueryCustomer
            Return MyBase.Channel.QueryCustomer(request)
        End Function
        
        ''' <summary>
        ''' Looks up a customer by its numeric managed ID and returns the CreditCard object held in
        ''' QueryCustomerResult.
        ''' </summary>
        Public Overloads Function QueryCustomer(ByVal eWAYHeader As eWAYHeader, ByVal managedCustomerID As Long) As CreditCard
            Dim inValue As QueryCustomerRequest = New QueryCustomerRequest()
            inValue.eWAYHeader = eWAYHeader
            inValue.managedCustomerID = managedCustomerID
            Dim retVal As QueryCustomerResponse = CType(Me,managedCreditCardPaymentTestSoap).QueryCustomer(inValue)
            Return retVal.QueryCustomerResult
        End Function
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Overloads Function QueryCustomerByReference(ByVal request As QueryCustomerByReferenceRequest) As QueryCustomerByReferenceResponse Implements managedCreditCardPaymentTestSoap.QueryCustomerByReference
            Return MyBase.Channel.QueryCustomerByReference(request)
        End Function
        
        ''' <summary>
        ''' Performs the same lookup as QueryCustomer, but keyed by the caller's CustomerReference
        ''' string instead of the numeric ID.
        ''' </summary>
        Public Overloads Function QueryCustomerByReference(ByVal eWAYHeader As eWAYHeader, ByVal CustomerReference As String) As CreditCard
            Dim inValue As QueryCustomerByReferenceRequest = New QueryCustomerByReferenceRequest()
            inValue.eWAYHeader = eWAYHeader
            inValue.CustomerReference = CustomerReference
            Dim retVal As QueryCustomerByReferenceResponse = CType(Me,managedCreditCardPaymentTestSoap).QueryCustomerByReference(inValue)
            Return retVal.QueryCustomerByReferenceResult
        End Function
        
        ''' <summary>
        ''' Every request-object overload has this same one-line body; only the message and response
        ''' types change between operations.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Overloads Function ProcessPayment(ByVal request As ProcessPaymentRequest) As ProcessPaymentResponse Implements managedCreditCardPaymentTestSoap.ProcessPayment
            Return MyBase.Channel.ProcessPayment(request)
        End Function
        
        ''' <summary>
        ''' Charges a stored customer. The amount is passed through exactly as the Integer given,
        ''' with no conversion, and the CCPaymentResponse is read from the response's ewayResponse
        ''' member.
        ''' </summary>
        Public Overloads Function ProcessPayment(ByVal eWAYHeader As eWAYHeader, ByVal managedCustomerID As Long, ByVal amount As Integer, ByVal invoiceReference As String, ByVal invoiceDescription As String) As CCPaymentResponse
            Dim inValue As ProcessPaymentRequest = New ProcessPaymentRequest()
            inValue.eWAYHeader = eWAYHeader
            inValue.managedCustomerID = managedCustomerID
            inValue.amount = amount
            inValue.invoiceReference = invoiceReference
            inValue.invoiceDescription = invoiceDescription
            Dim retVal As ProcessPaymentResponse = CType(Me,managedCreditCardPaymentTestSoap).ProcessPayment(inValue)
            Return retVal.ewayResponse
        End Function
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Overloads Function ProcessPaymentWithCVN(ByVal request As ProcessPaymentWithCVNRequest) As ProcessPaymentWithCVNResponse Implements managedCreditCardPaymentTestSoap.ProcessPaymentWithCVN
            Return MyBase.Channel.ProcessPaymentWithCVN(request)
        End Function
        
        ''' <summary>
        ''' Same as ProcessPayment with one extra cvn string. The three payment overloads differ
        ''' only in how many trailing fields they copy before making the call.
        ''' </summary>
        Public Overloads Function ProcessPaymentWithCVN(ByVal eWAYHeader As eWAYHeader, ByVal managedCustomerID As Long, ByVal amount As Integer, ByVal invoiceReference As String, ByVal invoiceDescription As String, ByVal cvn As String) As CCPaymentResponse
            Dim inValue As ProcessPaymentWithCVNRequest = New ProcessPaymentWithCVNRequest()
            inValue.eWAYHeader = eWAYHeader
            inValue.managedCustomerID = managedCustomerID
            inValue.amount = amount
            inValue.invoiceReference = invoiceReference
            inValue.invoiceDescription = invoiceDescription
            inValue.cvn = cvn
            Dim retVal As ProcessPaymentWithCVNResponse = CType(Me,managedCreditCardPaymentTestSoap).ProcessPaymentWithCVN(inValue)
            Return retVal.ewayResponse
        End Function
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Overloads Function ProcessPaymentWithBeagle(ByVal request As ProcessPaymentWithBeagleRequest) As ProcessPaymentWithBeagleResponse Implements managedCreditCardPaymentTestSoap.ProcessPaymentWithBeagle
            Return MyBase.Channel.ProcessPaymentWithBeagle(request)
        End Function
        
        ''' <summary>
        ''' The widest payment call: it adds ipAddress and billingCountry to the CVN variant and
        ''' fills all eight request fields one assignment at a time, rather than through the
        ''' request's eight-argument constructor.
        ''' </summary>
        Public Overloads Function ProcessPaymentWithBeagle(ByVal eWAYHeader As eWAYHeader, ByVal managedCustomerID As Long, ByVal amount As Integer, ByVal invoiceReference As String, ByVal invoiceDescription As String, ByVal cvn As String, ByVal ipAddress As String, ByVal billingCountry As String) As CCPaymentResponse
            Dim inValue As ProcessPaymentWithBeagleRequest = New ProcessPaymentWithBeagleRequest()
            inValue.eWAYHeader = eWAYHeader
            inValue.managedCustomerID = managedCustomerID
            inValue.amount = amount
            inValue.invoiceReference = invoiceReference
            inValue.invoiceDescription = invoiceDescription
            inValue.cvn = cvn
            inValue.ipAddress = ipAddress
            inValue.billingCountry = billingCountry
            Dim retVal As ProcessPaymentWithBeagleResponse = CType(Me,managedCreditCardPaymentTestSoap).ProcessPaymentWithBeagle(inValue)
            Return retVal.ewayResponse
        End Function
        
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Overloads Function QueryPayment(ByVal request As QueryPaymentRequest) As QueryPaymentResponse Implements managedCreditCardPaymentTestSoap.QueryPayment
            Return MyBase.Channel.QueryPayment(request)
        End Function
        
        ''' <summary>
        ''' Example: QueryPayment(header, 42) builds a QueryPaymentRequest for customer 42, sends it
        ''' through the interface path, and returns the ManagedTransaction array from
        ''' QueryPaymentResult as deserialized, with no filtering.
        ''' </summary>
        Public Overloads Function QueryPayment(ByVal eWAYHeader As eWAYHeader, ByVal managedCustomerID As Long) As ManagedTransaction()
            Dim inValue As QueryPaymentRequest = New QueryPaymentRequest()
            inValue.eWAYHeader = eWAYHeader
            inValue.managedCustomerID = managedCustomerID
            Dim retVal As QueryPaymentResponse = CType(Me,managedCreditCardPaymentTestSoap).QueryPayment(inValue)
            Return retVal.QueryPaymentResult
        End Function
    End Class
End Namespace
