Namespace RenvodexService
    
    ''' <summary>
    ''' Client proxy for the DataServiceEXSoap contract. Each operation appears twice. One form
    ''' takes and returns request and response wrapper objects. The other is an overload that builds
    ''' the request from its parameters and returns only the result field. Apart from HelloWorld and
    ''' Test_Login, every call takes an InterLinkCredentials object first and passes it on
    ''' unchanged. As with any ClientBase, a channel that faults after a communication error cannot
    ''' make further calls, so replace the instance rather than retry on it.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class DataServiceEXSoapClient
        Inherits System.ServiceModel.ClientBase(Of Global.RenvoDex.RenvodexService.DataServiceEXSoap)
        Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap
        
        ''' <summary>
        ''' Takes the endpoint for the DataServiceEXSoap contract from application configuration.
        ''' WCF throws if there is no such endpoint, or if there is more than one and none is chosen
        ''' by name.
        ''' </summary>
        Public Sub New()
            ' ClientBase builds its channel factory in this constructor but not the channel
            ' itself. The channel is created and opened when an operation below first reads
            ' Channel, so a service that cannot be reached is reported only at that first call,
            ' not here.
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' The name must match the name attribute of an endpoint element in configuration;
        ''' otherwise construction throws.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String)
            ' Each client instance owns its own channel. If one instance built from this endpoint
            ' name faults, another instance built from the same name is not affected.
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' The configured binding and behaviors are kept, and only the address is replaced by
        ''' remoteAddress.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            ' The string is turned into a new EndpointAddress, so it has to be an absolute URI. A
            ' malformed value throws during construction, before any operation is called.
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Same as the string overload, but the address is given as an EndpointAddress, which can
        ''' also carry an identity and headers.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            ' The caller has already built the address object, so no string parsing happens here.
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Needs no configuration entry. The binding must match the one the service exposes, or
        ''' calls fail at the first request.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            ' No configuration is read, so behaviors defined in configuration are not applied to
            ' this instance. Anything extra has to be added to the endpoint after construction and
            ' before the first call opens the channel.
            MyBase.New(binding, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' The only operation here with no parameters and no credentials.
        ''' </summary>
        Public Function HelloWorld() As String Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.HelloWorld
            ' The service's string is returned just as the channel delivers it. HelloWorld and
            ' Test_Login are the only operations in this class that call the channel with plain
            ' arguments instead of a request wrapper. Because HelloWorld sends no credentials, it
            ' also reaches the service without the client holding any InterLinkCredentials.
            Return MyBase.Channel.HelloWorld
        End Function
        
        ''' <summary>
        ''' Takes a client id and password directly instead of an InterLinkCredentials object. The
        ''' outcome is reported only as a Boolean.
        ''' </summary>
        Public Function Test_Login(ByVal intClientID As Integer, ByVal sPassword As String) As Boolean Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.Test_Login
            ' Neither argument is checked before it is sent. An empty password or a zero id still
            ' costs a full round trip, and the service decides the result. A communication failure
            ' throws here instead of producing False.
            Return MyBase.Channel.Test_Login(intClientID, sPassword)
        End Function
        
        ''' <summary>
        ''' The prefixed name means Test_Connection on this class is only the overload below. Code
        ''' holding a DataServiceEXSoap reference still sees this member as Test_Connection. The
        ''' same split applies to every prefixed member in this class, and each of them is an
        ''' operation whose overload takes only the credentials.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function RenvodexService_DataServiceEXSoap_Test_Connection(ByVal request As Global.RenvoDex.RenvodexService.Test_ConnectionRequest) As Global.RenvoDex.RenvodexService.Test_ConnectionResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.Test_Connection
            ' The caller's request object is forwarded untouched, and the full response comes
            ' back. Code that uses this form must read Test_ConnectionResult itself and must set
            ' InterLinkCredentials on the request, because nothing here fills it in.
            Return MyBase.Channel.Test_Connection(request)
        End Function
        
        ''' <summary>
        ''' A False result and a transport failure are different outcomes: a failure on the channel
        ''' surfaces as an exception, not as False.
        ''' </summary>
        Public Function Test_Connection(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials) As Boolean
            ' The request object is local to this call. Concurrent calls on one client therefore
            ' never share or overwrite each other's arguments through it.
            Dim inValue As Global.RenvoDex.RenvodexService.Test_ConnectionRequest = New Global.RenvoDex.RenvodexService.Test_ConnectionRequest()
            ' The credentials go into the request exactly as passed. Nothing is not rejected at
            ' this point, and what happens to a request without credentials is decided during
            ' serialization or by the service.
            inValue.InterLinkCredentials = InterLinkCredentials
            ' The cast sends the call through the interface. The message-form implementation is
            ' exposed on this class only under the prefixed name, and no class member named
            ' Test_Connection accepts a Test_ConnectionRequest. Without the cast the request
            ' object could not reach it.
            Dim retVal As Global.RenvoDex.RenvodexService.Test_ConnectionResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).Test_Connection(inValue)
            ' Only Test_ConnectionResult is read from the response and returned.
            Return retVal.Test_ConnectionResult
        End Function
        
        ''' <summary>
        ''' This message form keeps the operation name and sits beside an overload with different
        ''' parameters, so both are public under one name. EditorBrowsable Advanced only hides it
        ''' from default member listings; it still compiles and can be called.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function Update_ClientAccount(ByVal request As Global.RenvoDex.RenvodexService.Update_ClientAccountRequest) As Global.RenvoDex.RenvodexService.Update_ClientAccountResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.Update_ClientAccount
            ' The caller's request reaches the channel unchanged. In this class, each message form
            ' that keeps its operation name is paired with an overload of two or more parameters.
            ' Each prefixed form is paired with a credentials-only overload. A hand-built request
            ' must set both InterLinkCredentials and oClientAccount.
            Return MyBase.Channel.Update_ClientAccount(request)
        End Function
        
        ''' <summary>
        ''' The stDataError array is the only result. This code neither inspects it nor throws on
        ''' its contents, so the caller has to check it.
        ''' </summary>
        Public Function Update_ClientAccount(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials, ByVal oClientAccount As Global.RenvoDex.RenvodexService.stClientAccount) As Global.RenvoDex.RenvodexService.stDataError()
            ' A new request is built on every call, so nothing from an earlier update can carry
            ' into this one.
            Dim inValue As Global.RenvoDex.RenvodexService.Update_ClientAccountRequest = New Global.RenvoDex.RenvodexService.Update_ClientAccountRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            ' oClientAccount is sent whole. This method does not fill in or merge fields that were
            ' left unset, so the service receives them in whatever state the caller left them.
            inValue.oClientAccount = oClientAccount
            ' The call goes through the interface to the message-form member above, which forwards
            ' it to the channel. A SOAP fault arrives as a FaultException, a timeout as a
            ' TimeoutException and a transport failure as a CommunicationException. In each case
            ' no error array comes back, and the channel may be left unusable.
            Dim retVal As Global.RenvoDex.RenvodexService.Update_ClientAccountResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).Update_ClientAccount(inValue)
            ' The array is returned as deserialized. This method does not turn a missing array
            ' into an empty one, so callers should not assume it is Nothing or empty when there
            ' are no errors.
            Return retVal.Update_ClientAccountResult
        End Function
        
        ''' <summary>
        ''' Takes a prebuilt Get_ClientAccountRequest and returns the whole response. The
        ''' credentials-only overload below builds that request and returns just the account.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function RenvodexService_DataServiceEXSoap_Get_ClientAccount(ByVal request As Global.RenvoDex.RenvodexService.Get_ClientAccountRequest) As Global.RenvoDex.RenvodexService.Get_ClientAccountResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.Get_ClientAccount
            Return MyBase.Channel.Get_ClientAccount(request)
        End Function
        
        ''' <summary>
        ''' Only the credentials are sent. There is no account id or other selector in this request,
        ''' so the only input that can affect which account comes back is InterLinkCredentials.
        ''' </summary>
        Public Function Get_ClientAccount(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials) As Global.RenvoDex.RenvodexService.stClientAccount
            Dim inValue As Global.RenvoDex.RenvodexService.Get_ClientAccountRequest = New Global.RenvoDex.RenvodexService.Get_ClientAccountRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            Dim retVal As Global.RenvoDex.RenvodexService.Get_ClientAccountResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).Get_ClientAccount(inValue)
            ' The returned stClientAccount is the type Update_ClientAccount accepts, so an account
            ' fetched here can be changed and passed back to that call.
            Return retVal.Get_ClientAccountResult
        End Function
        
        ''' <summary>
        ''' Message form of List_BillingPeriods. The response wraps the stNameValue array in
        ''' List_BillingPeriodsResult, and the caller must unwrap it.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function RenvodexService_DataServiceEXSoap_List_BillingPeriods(ByVal request As Global.RenvoDex.RenvodexService.List_BillingPeriodsRequest) As Global.RenvoDex.RenvodexService.List_BillingPeriodsResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.List_BillingPeriods
            Return MyBase.Channel.List_BillingPeriods(request)
        End Function
        
        ''' <summary>
        ''' Returns stNameValue pairs, the same shape returned by List_ActionRequestTypes,
        ''' List_BankAccountTypes and List_ActionOptions.
        ''' </summary>
        Public Function List_BillingPeriods(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials) As Global.RenvoDex.RenvodexService.stNameValue()
            Dim inValue As Global.RenvoDex.RenvodexService.List_BillingPeriodsRequest = New Global.RenvoDex.RenvodexService.List_BillingPeriodsRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            Dim retVal As Global.RenvoDex.RenvodexService.List_BillingPeriodsResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).List_BillingPeriods(inValue)
            ' The array is returned as received. No sorting, filtering or caching happens on this
            ' side, so every call is a new round trip and the order is whatever the service sent.
            Return retVal.List_BillingPeriodsResult
        End Function
        
        ''' <summary>
        ''' Shares the name List_Customers with the overload below. The two are told apart by
        ''' parameter count and type, so a single List_CustomersRequest argument always binds to
        ''' this form. A hand-built request must set InterLinkCredentials and boolActive itself.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function List_Customers(ByVal request As Global.RenvoDex.RenvodexService.List_CustomersRequest) As Global.RenvoDex.RenvodexService.List_CustomersResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.List_Customers
            Return MyBase.Channel.List_Customers(request)
        End Function
        
        ''' <summary>
        ''' boolActive is sent as given, so the filtering is applied remotely.
        ''' </summary>
        Public Function List_Customers(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials, ByVal boolActive As Boolean) As Global.RenvoDex.RenvodexService.stCustomerDetail()
            ' Built fresh for each call, so the active flag from one listing never leaks into the
            ' next.
            Dim inValue As Global.RenvoDex.RenvodexService.List_CustomersRequest = New Global.RenvoDex.RenvodexService.List_CustomersRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            ' boolActive is a plain Boolean, so the request always carries a value for it. This
            ' overload offers no way to leave the filter unset.
            inValue.boolActive = boolActive
            ' The call reaches the message form above through the interface. Any transport error
            ' or SOAP fault throws here instead of returning an empty list.
            Dim retVal As Global.RenvoDex.RenvodexService.List_CustomersResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).List_Customers(inValue)
            ' Returns stCustomerDetail elements. Get_Customer returns the same type for one
            ' customer, and List_CustomersByUpdated and List_NewCustomers return it as arrays.
            Return retVal.List_CustomersResult
        End Function
        
        ''' <summary>
        ''' Shares its name with the four-parameter overload below. A hand-built request must set
        ''' InterLinkCredentials, boolActive, UpdatedFrom and UpdatedTo, because this form passes
        ''' the request on without filling in defaults.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function List_CustomersByUpdated(ByVal request As Global.RenvoDex.RenvodexService.List_CustomersByUpdatedRequest) As Global.RenvoDex.RenvodexService.List_CustomersByUpdatedResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.List_CustomersByUpdated
            Return MyBase.Channel.List_CustomersByUpdated(request)
        End Function
        
        ''' <summary>
        ''' UpdatedFrom and UpdatedTo are stDate values and are sent as given. Nothing here checks
        ''' their order or that they are set.
        ''' </summary>
        Public Function List_CustomersByUpdated(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials, ByVal boolActive As Boolean, ByVal UpdatedFrom As Global.RenvoDex.RenvodexService.stDate, ByVal UpdatedTo As Global.RenvoDex.RenvodexService.stDate) As Global.RenvoDex.RenvodexService.stCustomerDetail()
            Dim inValue As Global.RenvoDex.RenvodexService.List_CustomersByUpdatedRequest = New Global.RenvoDex.RenvodexService.List_CustomersByUpdatedRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            ' The same active flag as in List_Customers, sent together with the update range.
            inValue.boolActive = boolActive
            ' Both bounds travel as stDate, not as .NET Date. A Date value such as the ones
            ' List_NetRevenueForDateRange takes has to be converted before it can be used here.
            inValue.UpdatedFrom = UpdatedFrom
            inValue.UpdatedTo = UpdatedTo
            Dim retVal As Global.RenvoDex.RenvodexService.List_CustomersByUpdatedResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).List_CustomersByUpdated(inValue)
            ' Returned as received. Nothing here removes duplicates or compares the result with
            ' earlier listings, so callers that poll by update range must do that themselves.
            Return retVal.List_CustomersByUpdatedResult
        End Function
        
        ''' <summary>
        ''' Message form of List_OverdueCustomers. The credentials-only overload follows and reads
        ''' List_OverdueCustomersResult from the response this returns.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function RenvodexService_DataServiceEXSoap_List_OverdueCustomers(ByVal request As Global.RenvoDex.RenvodexService.List_OverdueCustomersRequest) As Global.RenvoDex.RenvodexService.List_OverdueCustomersResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.List_OverdueCustomers
            Return MyBase.Channel.List_OverdueCustomers(request)
        End Function
        
        ''' <summary>
        ''' Takes only the credentials and returns stOverdueCustomer. List_OverdueCustomersByRange
        ''' returns the same element type, so results from the two calls can be handled by one
        ''' routine.
        ''' </summary>
        Public Function List_OverdueCustomers(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials) As Global.RenvoDex.RenvodexService.stOverdueCustomer()
            Dim inValue As Global.RenvoDex.RenvodexService.List_OverdueCustomersRequest = New Global.RenvoDex.RenvodexService.List_OverdueCustomersRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            ' Goes through the interface to the prefixed message form above. Calling
            ' List_OverdueCustomers with a request object on this class would not compile, because
            ' no public member of that name takes one.
            Dim retVal As Global.RenvoDex.RenvodexService.List_OverdueCustomersResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).List_OverdueCustomers(inValue)
            Return retVal.List_OverdueCustomersResult
        End Function
        
        ''' <summary>
        ''' Shares its name with the two-parameter overload below. A prebuilt request must carry
        ''' DateFrom, because nothing here sets it.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function List_OverdueCustomersByRange(ByVal request As Global.RenvoDex.RenvodexService.List_OverdueCustomersByRangeRequest) As Global.RenvoDex.RenvodexService.List_OverdueCustomersByRangeResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.List_OverdueCustomersByRange
            Return MyBase.Channel.List_OverdueCustomersByRange(request)
        End Function
        
        ''' <summary>
        ''' Only a start date is sent; there is no end bound in this request.
        ''' </summary>
        Public Function List_OverdueCustomersByRange(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials, ByVal DateFrom As Global.RenvoDex.RenvodexService.stDate) As Global.RenvoDex.RenvodexService.stOverdueCustomer()
            Dim inValue As Global.RenvoDex.RenvodexService.List_OverdueCustomersByRangeRequest = New Global.RenvoDex.RenvodexService.List_OverdueCustomersByRangeRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            ' DateFrom is an stDate and goes into the request without conversion or any check that
            ' it is set.
            inValue.DateFrom = DateFrom
            Dim retVal As Global.RenvoDex.RenvodexService.List_OverdueCustomersByRangeResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).List_OverdueCustomersByRange(inValue)
            ' Returns stOverdueCustomer entries, the same type List_OverdueCustomers returns when
            ' no date is given.
            Return retVal.List_OverdueCustomersByRangeResult
        End Function
        
        ''' <summary>
        ''' Message form of List_NewCustomers. The overload below reaches it through the interface
        ''' cast.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function RenvodexService_DataServiceEXSoap_List_NewCustomers(ByVal request As Global.RenvoDex.RenvodexService.List_NewCustomersRequest) As Global.RenvoDex.RenvodexService.List_NewCustomersResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.List_NewCustomers
            Return MyBase.Channel.List_NewCustomers(request)
        End Function
        
        ''' <summary>
        ''' Returns stCustomerDetail like List_Customers, but takes no active flag and no date, only
        ''' the credentials.
        ''' </summary>
        Public Function List_NewCustomers(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials) As Global.RenvoDex.RenvodexService.stCustomerDetail()
            Dim inValue As Global.RenvoDex.RenvodexService.List_NewCustomersRequest = New Global.RenvoDex.RenvodexService.List_NewCustomersRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            Dim retVal As Global.RenvoDex.RenvodexService.List_NewCustomersResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).List_NewCustomers(inValue)
            ' Returned as received, with no local filtering, so the set of customers counted as
            ' new is entirely the service's choice.
            Return retVal.List_NewCustomersResult
        End Function
        
        ''' <summary>
        ''' Message form of List_SuspendedCustomers. Its response carries the array in
        ''' List_SuspendedCustomersResult.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function RenvodexService_DataServiceEXSoap_List_SuspendedCustomers(ByVal request As Global.RenvoDex.RenvodexService.List_SuspendedCustomersRequest) As Global.RenvoDex.RenvodexService.List_SuspendedCustomersResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.List_SuspendedCustomers
            Return MyBase.Channel.List_SuspendedCustomers(request)
        End Function
        
        ''' <summary>
        ''' Returns stSuspendedCustomer, an element type no other call in this class uses. Only the
        ''' credentials are sent.
        ''' </summary>
        Public Function List_SuspendedCustomers(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials) As Global.RenvoDex.RenvodexService.stSuspendedCustomer()
            Dim inValue As Global.RenvoDex.RenvodexService.List_SuspendedCustomersRequest = New Global.RenvoDex.RenvodexService.List_SuspendedCustomersRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            Dim retVal As Global.RenvoDex.RenvodexService.List_SuspendedCustomersResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).List_SuspendedCustomers(inValue)
            Return retVal.List_SuspendedCustomersResult
        End Function
        
        ''' <summary>
        ''' Message form of List_VariationCustomers. Its response carries the array in
        ''' List_VariationCustomersResult.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function RenvodexService_DataServiceEXSoap_List_VariationCustomers(ByVal request As Global.RenvoDex.RenvodexService.List_VariationCustomersRequest) As Global.RenvoDex.RenvodexService.List_VariationCustomersResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.List_VariationCustomers
            Return MyBase.Channel.List_VariationCustomers(request)
        End Function
        
        ''' <summary>
        ''' Returns stVariationCustomer, an element type no other call in this class uses. The
        ''' request carries only the credentials.
        ''' </summary>
        Public Function List_VariationCustomers(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials) As Global.RenvoDex.RenvodexService.stVariationCustomer()
            Dim inValue As Global.RenvoDex.RenvodexService.List_VariationCustomersRequest = New Global.RenvoDex.RenvodexService.List_VariationCustomersRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            Dim retVal As Global.RenvoDex.RenvodexService.List_VariationCustomersResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).List_VariationCustomers(inValue)
            Return retVal.List_VariationCustomersResult
        End Function
        
        ''' <summary>
        ''' Shares its name with the two-parameter overload below. Passing a
        ''' List_CustomerReferencesRequest selects this form, and the caller must set boolActive on
        ''' it.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function List_CustomerReferences(ByVal request As Global.RenvoDex.RenvodexService.List_CustomerReferencesRequest) As Global.RenvoDex.RenvodexService.List_CustomerReferencesResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.List_CustomerReferences
            Return MyBase.Channel.List_CustomerReferences(request)
        End Function
        
        ''' <summary>
        ''' Returns the same stCustomerReference type that Update_CustomerReferences accepts, so the
        ''' listed items can be sent back in.
        ''' </summary>
        Public Function List_CustomerReferences(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials, ByVal boolActive As Boolean) As Global.RenvoDex.RenvodexService.stCustomerReference()
            Dim inValue As Global.RenvoDex.RenvodexService.List_CustomerReferencesRequest = New Global.RenvoDex.RenvodexService.List_CustomerReferencesRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            ' The Boolean is always sent, so every request from this overload carries an explicit
            ' active filter.
            inValue.boolActive = boolActive
            Dim retVal As Global.RenvoDex.RenvodexService.List_CustomerReferencesResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).List_CustomerReferences(inValue)
            Return retVal.List_CustomerReferencesResult
        End Function
        
        ''' <summary>
        ''' Message form of Update_CustomerReferences. Callers using it read the revised references
        ''' from Update_CustomerReferencesResult, and they must set data and InterLinkCredentials on
        ''' the request themselves.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function Update_CustomerReferences(ByVal request As Global.RenvoDex.RenvodexService.Update_CustomerReferencesRequest) As Global.RenvoDex.RenvodexService.Update_CustomerReferencesResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.Update_CustomerReferences
            Return MyBase.Channel.Update_CustomerReferences(request)
        End Function
        
        ''' <summary>
        ''' data is passed ByVal, so the caller's array is not replaced. Any revised references come
        ''' back only in the return value, unlike Debits in Submit_DebitRequests.
        ''' </summary>
        Public Function Update_CustomerReferences(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials, ByVal data() As Global.RenvoDex.RenvodexService.stCustomerReference) As Global.RenvoDex.RenvodexService.stCustomerReference()
            Dim inValue As Global.RenvoDex.RenvodexService.Update_CustomerReferencesRequest = New Global.RenvoDex.RenvodexService.Update_CustomerReferencesRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            ' data goes into the request as given. An empty or Nothing array is not rejected here,
            ' and how it is treated is decided by the service.
            inValue.data = data
            Dim retVal As Global.RenvoDex.RenvodexService.Update_CustomerReferencesResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).Update_CustomerReferences(inValue)
            ' Nothing here matches returned entries with the ones sent, so their count and order
            ' are not checked against data.
            Return retVal.Update_CustomerReferencesResult
        End Function
        
        ''' <summary>
        ''' Message form of Get_WebExpressURL. The URL sits in Get_WebExpressURLResult of the
        ''' returned response.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function RenvodexService_DataServiceEXSoap_Get_WebExpressURL(ByVal request As Global.RenvoDex.RenvodexService.Get_WebExpressURLRequest) As Global.RenvoDex.RenvodexService.Get_WebExpressURLResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.Get_WebExpressURL
            Return MyBase.Channel.Get_WebExpressURL(request)
        End Function
        
        ''' <summary>
        ''' Returns the URL as a plain String, exactly as the service sent it.
        ''' </summary>
        Public Function Get_WebExpressURL(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials) As String
            ' Only the credentials are sent. This request has no customer or page selector.
            Dim inValue As Global.RenvoDex.RenvodexService.Get_WebExpressURLRequest = New Global.RenvoDex.RenvodexService.Get_WebExpressURLRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            Dim retVal As Global.RenvoDex.RenvodexService.Get_WebExpressURLResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).Get_WebExpressURL(inValue)
            ' The value is not parsed into a Uri here, so a malformed URL shows up only where the
            ' caller tries to use it.
            Return retVal.Get_WebExpressURLResult
        End Function
        
        ''' <summary>
        ''' Shares its name with the three-parameter overload below. In this form Pointer travels
        ''' inside the request and response objects instead of through a ByRef argument, so a caller
        ''' using it reads the new value from the response.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function Submit_ActionRequest(ByVal request As Global.RenvoDex.RenvodexService.Submit_ActionRequestRequest) As Global.RenvoDex.RenvodexService.Submit_ActionRequestResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.Submit_ActionRequest
            Return MyBase.Channel.Submit_ActionRequest(request)
        End Function
        
        ''' <summary>
        ''' Pointer is sent with the request, then overwritten with the value from the response. The
        ''' write-back comes after the call returns, so a call that throws leaves the caller's
        ''' variable as it was.
        ''' </summary>
        Public Function Submit_ActionRequest(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials, ByVal oActionRequest As Global.RenvoDex.RenvodexService.stActionRequest, ByRef Pointer As Integer) As Global.RenvoDex.RenvodexService.stDataError()
            Dim inValue As Global.RenvoDex.RenvodexService.Submit_ActionRequestRequest = New Global.RenvoDex.RenvodexService.Submit_ActionRequestRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            ' oActionRequest is sent as given. Nothing here validates the stActionRequest before
            ' it goes out.
            inValue.oActionRequest = oActionRequest
            ' The caller's current Pointer is read into the request here, before the call. For
            ' example, if Pointer is 0 on entry and the response carries 57, the caller's variable
            ' holds 57 after the write-back below.
            inValue.Pointer = Pointer
            ' A SOAP fault, timeout or transport error throws from here and skips both the
            ' write-back and the return, so the caller sees neither a new Pointer nor an error
            ' array.
            Dim retVal As Global.RenvoDex.RenvodexService.Submit_ActionRequestResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).Submit_ActionRequest(inValue)
            ' Pointer and the error array come from the same response, so they always belong to
            ' the same submission.
            Pointer = retVal.Pointer
            ' The error array is returned as received. As with Update_ClientAccount, a submission
            ' can come back with errors without any exception, so callers must inspect the array.
            Return retVal.Submit_ActionRequestResult
        End Function
        
        ''' <summary>
        ''' Shares its name with the three-parameter overload below. A hand-built request must set
        ''' sCustomerReference and boolProcessed.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function List_ActionRequests(ByVal request As Global.RenvoDex.RenvodexService.List_ActionRequestsRequest) As Global.RenvoDex.RenvodexService.List_ActionRequestsResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.List_ActionRequests
            Return MyBase.Channel.List_ActionRequests(request)
        End Function
        
        ''' <summary>
        ''' Unlike List_AccountActionRequests, this call is scoped to one customer reference.
        ''' </summary>
        Public Function List_ActionRequests(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials, ByVal sCustomerReference As String, ByVal boolProcessed As Boolean) As Global.RenvoDex.RenvodexService.stActionRequest()
            Dim inValue As Global.RenvoDex.RenvodexService.List_ActionRequestsRequest = New Global.RenvoDex.RenvodexService.List_ActionRequestsRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            ' sCustomerReference is sent without a check. An empty or Nothing reference is not
            ' rejected here.
            inValue.sCustomerReference = sCustomerReference
            ' boolProcessed is a plain Boolean and is always sent, so the filter cannot be left
            ' unset.
            inValue.boolProcessed = boolProcessed
            Dim retVal As Global.RenvoDex.RenvodexService.List_ActionRequestsResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).List_ActionRequests(inValue)
            ' Returns stActionRequest. Submit_ActionRequest takes this type, and
            ' List_AccountActionRequests and List_ActionRequestsByRange return it.
            Return retVal.List_ActionRequestsResult
        End Function
        
        ''' <summary>
        ''' Shares its name with the two-parameter overload below. A hand-built request needs only
        ''' InterLinkCredentials and boolProcessed.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function List_AccountActionRequests(ByVal request As Global.RenvoDex.RenvodexService.List_AccountActionRequestsRequest) As Global.RenvoDex.RenvodexService.List_AccountActionRequestsResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.List_AccountActionRequests
            Return MyBase.Channel.List_AccountActionRequests(request)
        End Function
        
        ''' <summary>
        ''' This call takes no customer reference, only the processed flag.
        ''' </summary>
        Public Function List_AccountActionRequests(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials, ByVal boolProcessed As Boolean) As Global.RenvoDex.RenvodexService.stActionRequest()
            Dim inValue As Global.RenvoDex.RenvodexService.List_AccountActionRequestsRequest = New Global.RenvoDex.RenvodexService.List_AccountActionRequestsRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            inValue.boolProcessed = boolProcessed
            Dim retVal As Global.RenvoDex.RenvodexService.List_AccountActionRequestsResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).List_AccountActionRequests(inValue)
            ' Returned as received, with the same element type as the per-customer listing.
            ' Nothing here groups entries by customer.
            Return retVal.List_AccountActionRequestsResult
        End Function
        
        ''' <summary>
        ''' Shares its name with the five-parameter overload below. A hand-built request must set
        ''' all four filters, because none of them is defaulted here.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function List_ActionRequestsByRange(ByVal request As Global.RenvoDex.RenvodexService.List_ActionRequestsByRangeRequest) As Global.RenvoDex.RenvodexService.List_ActionRequestsByRangeResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.List_ActionRequestsByRange
            Return MyBase.Channel.List_ActionRequestsByRange(request)
        End Function
        
        ''' <summary>
        ''' Filters by customer reference, processed flag and an stDate range together. The range
        ''' bounds are not checked here.
        ''' </summary>
        Public Function List_ActionRequestsByRange(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials, ByVal sCustomerReference As String, ByVal boolProcessed As Boolean, ByVal dDateFrom As Global.RenvoDex.RenvodexService.stDate, ByVal dDateTo As Global.RenvoDex.RenvodexService.stDate) As Global.RenvoDex.RenvodexService.stActionRequest()
            Dim inValue As Global.RenvoDex.RenvodexService.List_ActionRequestsByRangeRequest = New Global.RenvoDex.RenvodexService.List_ActionRequestsByRangeRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            ' The same reference and processed filters as in List_ActionRequests. This call adds
            ' the stDate bounds after them.
            inValue.sCustomerReference = sCustomerReference
            inValue.boolProcessed = boolProcessed
            inValue.dDateFrom = dDateFrom
            ' dDateTo is copied without conversion. Both bounds are stDate, not .NET Date.
            inValue.dDateTo = dDateTo
            Dim retVal As Global.RenvoDex.RenvodexService.List_ActionRequestsByRangeResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).List_ActionRequestsByRange(inValue)
            ' Returned as received, with the stActionRequest element type shared by the other
            ' action request listings.
            Return retVal.List_ActionRequestsByRangeResult
        End Function
        
        ''' <summary>
        ''' Message form of List_ActionRequestTypes. The stNameValue array is inside
        ''' List_ActionRequestTypesResult.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function RenvodexService_DataServiceEXSoap_List_ActionRequestTypes(ByVal request As Global.RenvoDex.RenvodexService.List_ActionRequestTypesRequest) As Global.RenvoDex.RenvodexService.List_ActionRequestTypesResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.List_ActionRequestTypes
            Return MyBase.Channel.List_ActionRequestTypes(request)
        End Function
        
        ''' <summary>
        ''' Credentials only. Returns stNameValue pairs like List_BillingPeriods and
        ''' List_BankAccountTypes.
        ''' </summary>
        Public Function List_ActionRequestTypes(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials) As Global.RenvoDex.RenvodexService.stNameValue()
            Dim inValue As Global.RenvoDex.RenvodexService.List_ActionRequestTypesRequest = New Global.RenvoDex.RenvodexService.List_ActionRequestTypesRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            Dim retVal As Global.RenvoDex.RenvodexService.List_ActionRequestTypesResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).List_ActionRequestTypes(inValue)
            Return retVal.List_ActionRequestTypesResult
        End Function
        
        ''' <summary>
        ''' Message form of List_BankAccountTypes. The stNameValue array is inside
        ''' List_BankAccountTypesResult.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function RenvodexService_DataServiceEXSoap_List_BankAccountTypes(ByVal request As Global.RenvoDex.RenvodexService.List_BankAccountTypesRequest) As Global.RenvoDex.RenvodexService.List_BankAccountTypesResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.List_BankAccountTypes
            Return MyBase.Channel.List_BankAccountTypes(request)
        End Function
        
        ''' <summary>
        ''' Credentials only. The list is not cached here, so each call is a separate round trip,
        ''' and callers that need it often should keep their own copy.
        ''' </summary>
        Public Function List_BankAccountTypes(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials) As Global.RenvoDex.RenvodexService.stNameValue()
            Dim inValue As Global.RenvoDex.RenvodexService.List_BankAccountTypesRequest = New Global.RenvoDex.RenvodexService.List_BankAccountTypesRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            Dim retVal As Global.RenvoDex.RenvodexService.List_BankAccountTypesResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).List_BankAccountTypes(inValue)
            Return retVal.List_BankAccountTypesResult
        End Function
        
        ''' <summary>
        ''' Shares its name with the two-parameter overload below. A hand-built request must set
        ''' intActionType.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function List_ActionOptions(ByVal request As Global.RenvoDex.RenvodexService.List_ActionOptionsRequest) As Global.RenvoDex.RenvodexService.List_ActionOptionsResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.List_ActionOptions
            Return MyBase.Channel.List_ActionOptions(request)
        End Function
        
        ''' <summary>
        ''' intActionType selects which options are listed. The same stNameValue shape is used by
        ''' the other lookup lists here.
        ''' </summary>
        Public Function List_ActionOptions(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials, ByVal intActionType As Integer) As Global.RenvoDex.RenvodexService.stNameValue()
            Dim inValue As Global.RenvoDex.RenvodexService.List_ActionOptionsRequest = New Global.RenvoDex.RenvodexService.List_ActionOptionsRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            ' intActionType is an Integer sent without a check. Zero or a negative value is not
            ' rejected here, and what it selects is decided by the service.
            inValue.intActionType = intActionType
            Dim retVal As Global.RenvoDex.RenvodexService.List_ActionOptionsResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).List_ActionOptions(inValue)
            Return retVal.List_ActionOptionsResult
        End Function
        
        ''' <summary>
        ''' Shares its name with the two-parameter overload below. A hand-built request must set
        ''' intFFAID.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function Delete_ActionRequest(ByVal request As Global.RenvoDex.RenvodexService.Delete_ActionRequestRequest) As Global.RenvoDex.RenvodexService.Delete_ActionRequestResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.Delete_ActionRequest
            Return MyBase.Channel.Delete_ActionRequest(request)
        End Function
        
        ''' <summary>
        ''' Deletes by intFFAID. The Boolean result is the only report of whether anything was
        ''' removed.
        ''' </summary>
        Public Function Delete_ActionRequest(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials, ByVal intFFAID As Integer) As Boolean
            Dim inValue As Global.RenvoDex.RenvodexService.Delete_ActionRequestRequest = New Global.RenvoDex.RenvodexService.Delete_ActionRequestRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            ' intFFAID is sent without a check. A zero or unknown id is passed on, and the service
            ' decides the result.
            inValue.intFFAID = intFFAID
            Dim retVal As Global.RenvoDex.RenvodexService.Delete_ActionRequestResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).Delete_ActionRequest(inValue)
            ' A communication failure throws instead of returning False. False can therefore only
            ' come from a response that actually arrived.
            Return retVal.Delete_ActionRequestResult
        End Function
        
        ''' <summary>
        ''' Message form of Get_CompanyDetails. The details sit in Get_CompanyDetailsResult of the
        ''' response.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function RenvodexService_DataServiceEXSoap_Get_CompanyDetails(ByVal request As Global.RenvoDex.RenvodexService.Get_CompanyDetailsRequest) As Global.RenvoDex.RenvodexService.Get_CompanyDetailsResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.Get_CompanyDetails
            Return MyBase.Channel.Get_CompanyDetails(request)
        End Function
        
        ''' <summary>
        ''' Credentials only. Returns a single stCompanyDetails, not an array.
        ''' </summary>
        Public Function Get_CompanyDetails(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials) As Global.RenvoDex.RenvodexService.stCompanyDetails
            Dim inValue As Global.RenvoDex.RenvodexService.Get_CompanyDetailsRequest = New Global.RenvoDex.RenvodexService.Get_CompanyDetailsRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            Dim retVal As Global.RenvoDex.RenvodexService.Get_CompanyDetailsResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).Get_CompanyDetails(inValue)
            Return retVal.Get_CompanyDetailsResult
        End Function
        
        ''' <summary>
        ''' Message form of List_ClientAccounts. The array is inside List_ClientAccountsResult.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function RenvodexService_DataServiceEXSoap_List_ClientAccounts(ByVal request As Global.RenvoDex.RenvodexService.List_ClientAccountsRequest) As Global.RenvoDex.RenvodexService.List_ClientAccountsResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.List_ClientAccounts
            Return MyBase.Channel.List_ClientAccounts(request)
        End Function
        
        ''' <summary>
        ''' Credentials only. Returns an array of stAccounts, a different type from the single
        ''' stClientAccount that Get_ClientAccount returns.
        ''' </summary>
        Public Function List_ClientAccounts(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials) As Global.RenvoDex.RenvodexService.stAccounts()
            Dim inValue As Global.RenvoDex.RenvodexService.List_ClientAccountsRequest = New Global.RenvoDex.RenvodexService.List_ClientAccountsRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            Dim retVal As Global.RenvoDex.RenvodexService.List_ClientAccountsResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).List_ClientAccounts(inValue)
            ' Returned as received and not cached, so a second call makes a new request.
            Return retVal.List_ClientAccountsResult
        End Function
        
        ''' <summary>
        ''' Shares its name with the two-parameter overload below. A hand-built request must set
        ''' boolActive.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function List_ClientCustomers(ByVal request As Global.RenvoDex.RenvodexService.List_ClientCustomersRequest) As Global.RenvoDex.RenvodexService.List_ClientCustomersResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.List_ClientCustomers
            Return MyBase.Channel.List_ClientCustomers(request)
        End Function
        
        ''' <summary>
        ''' Returns stGroupCustomer elements, not stCustomerDetail as List_Customers does.
        ''' </summary>
        Public Function List_ClientCustomers(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials, ByVal boolActive As Boolean) As Global.RenvoDex.RenvodexService.stGroupCustomer()
            Dim inValue As Global.RenvoDex.RenvodexService.List_ClientCustomersRequest = New Global.RenvoDex.RenvodexService.List_ClientCustomersRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            ' boolActive is always sent, and no other filter is part of this request.
            inValue.boolActive = boolActive
            Dim retVal As Global.RenvoDex.RenvodexService.List_ClientCustomersResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).List_ClientCustomers(inValue)
            Return retVal.List_ClientCustomersResult
        End Function
        
        ''' <summary>
        ''' Shares its name with the two-parameter overload below. A hand-built request must set
        ''' oCustomerUpdate and InterLinkCredentials.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function Update_Customer(ByVal request As Global.RenvoDex.RenvodexService.Update_CustomerRequest) As Global.RenvoDex.RenvodexService.Update_CustomerResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.Update_Customer
            Return MyBase.Channel.Update_Customer(request)
        End Function
        
        ''' <summary>
        ''' As with Update_ClientAccount, errors come back only in the returned stDataError array,
        ''' which this method passes through unchecked.
        ''' </summary>
        Public Function Update_Customer(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials, ByVal oCustomerUpdate As Global.RenvoDex.RenvodexService.stCustomerUpdate) As Global.RenvoDex.RenvodexService.stDataError()
            Dim inValue As Global.RenvoDex.RenvodexService.Update_CustomerRequest = New Global.RenvoDex.RenvodexService.Update_CustomerRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            ' This call takes stCustomerUpdate, not the stCustomerDetail that Get_Customer
            ' returns. A fetched customer cannot be passed back here without first building an
            ' update object from it.
            inValue.oCustomerUpdate = oCustomerUpdate
            Dim retVal As Global.RenvoDex.RenvodexService.Update_CustomerResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).Update_Customer(inValue)
            Return retVal.Update_CustomerResult
        End Function
        
        ''' <summary>
        ''' Shares its name with the two-parameter overload below. A hand-built request must set
        ''' sCustomerReference.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function Get_Customer(ByVal request As Global.RenvoDex.RenvodexService.Get_CustomerRequest) As Global.RenvoDex.RenvodexService.Get_CustomerResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.Get_Customer
            Return MyBase.Channel.Get_Customer(request)
        End Function
        
        ''' <summary>
        ''' sCustomerReference selects the customer and is sent without any check here.
        ''' </summary>
        Public Function Get_Customer(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials, ByVal sCustomerReference As String) As Global.RenvoDex.RenvodexService.stCustomerDetail
            Dim inValue As Global.RenvoDex.RenvodexService.Get_CustomerRequest = New Global.RenvoDex.RenvodexService.Get_CustomerRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            inValue.sCustomerReference = sCustomerReference
            Dim retVal As Global.RenvoDex.RenvodexService.Get_CustomerResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).Get_Customer(inValue)
            ' Returns a single stCustomerDetail, the element type List_Customers returns as an
            ' array. A transport error or fault throws instead of returning a value.
            Return retVal.Get_CustomerResult
        End Function
        
        ''' <summary>
        ''' Shares its name with the three-parameter overload below. A hand-built request must set
        ''' sCustomerReference and boolCurrentContract.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function List_CustomerPayments(ByVal request As Global.RenvoDex.RenvodexService.List_CustomerPaymentsRequest) As Global.RenvoDex.RenvodexService.List_CustomerPaymentsResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.List_CustomerPayments
            Return MyBase.Channel.List_CustomerPayments(request)
        End Function
        
        ''' <summary>
        ''' boolCurrentContract limits the listing to the current contract.
        ''' List_CustomerPaymentsForCurrentContract takes no such flag.
        ''' </summary>
        Public Function List_CustomerPayments(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials, ByVal sCustomerReference As String, ByVal boolCurrentContract As Boolean) As Global.RenvoDex.RenvodexService.stCustomerPayment()
            Dim inValue As Global.RenvoDex.RenvodexService.List_CustomerPaymentsRequest = New Global.RenvoDex.RenvodexService.List_CustomerPaymentsRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            inValue.sCustomerReference = sCustomerReference
            ' Both sCustomerReference and boolCurrentContract are sent unchecked, and the Boolean
            ' is always present in the request.
            inValue.boolCurrentContract = boolCurrentContract
            Dim retVal As Global.RenvoDex.RenvodexService.List_CustomerPaymentsResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).List_CustomerPayments(inValue)
            ' Returns stCustomerPayment, the element type shared by all four payment listings in
            ' this class.
            Return retVal.List_CustomerPaymentsResult
        End Function
        
        ''' <summary>
        ''' Shares its name with the four-parameter overload below. A hand-built request must set
        ''' ClearedOnly in addition to the fields List_CustomerPayments uses.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function List_CustomerPaymentsCleared(ByVal request As Global.RenvoDex.RenvodexService.List_CustomerPaymentsClearedRequest) As Global.RenvoDex.RenvodexService.List_CustomerPaymentsClearedResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.List_CustomerPaymentsCleared
            Return MyBase.Channel.List_CustomerPaymentsCleared(request)
        End Function
        
        ''' <summary>
        ''' Adds the ClearedOnly flag to the parameters of List_CustomerPayments. Both flags are
        ''' sent as given.
        ''' </summary>
        Public Function List_CustomerPaymentsCleared(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials, ByVal sCustomerReference As String, ByVal boolCurrentContract As Boolean, ByVal ClearedOnly As Boolean) As Global.RenvoDex.RenvodexService.stCustomerPayment()
            Dim inValue As Global.RenvoDex.RenvodexService.List_CustomerPaymentsClearedRequest = New Global.RenvoDex.RenvodexService.List_CustomerPaymentsClearedRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            inValue.sCustomerReference = sCustomerReference
            inValue.boolCurrentContract = boolCurrentContract
            inValue.ClearedOnly = ClearedOnly
            Dim retVal As Global.RenvoDex.RenvodexService.List_CustomerPaymentsClearedResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).List_CustomerPaymentsCleared(inValue)
            ' Returned as received. No filtering on ClearedOnly happens here, so the result
            ' depends entirely on the service applying the flag.
            Return retVal.List_CustomerPaymentsClearedResult
        End Function
        
        ''' <summary>
        ''' Shares its name with the two-parameter overload below. A hand-built request must set
        ''' sCustomerReference.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function List_CustomerPaymentsForCurrentContract(ByVal request As Global.RenvoDex.RenvodexService.List_CustomerPaymentsForCurrentContractRequest) As Global.RenvoDex.RenvodexService.List_CustomerPaymentsForCurrentContractResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.List_CustomerPaymentsForCurrentContract
            Return MyBase.Channel.List_CustomerPaymentsForCurrentContract(request)
        End Function
        
        ''' <summary>
        ''' Returns stCustomerPayment like the other payment listings. sCustomerReference is sent
        ''' without a check.
        ''' </summary>
        Public Function List_CustomerPaymentsForCurrentContract(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials, ByVal sCustomerReference As String) As Global.RenvoDex.RenvodexService.stCustomerPayment()
            Dim inValue As Global.RenvoDex.RenvodexService.List_CustomerPaymentsForCurrentContractRequest = New Global.RenvoDex.RenvodexService.List_CustomerPaymentsForCurrentContractRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            inValue.sCustomerReference = sCustomerReference
            Dim retVal As Global.RenvoDex.RenvodexService.List_CustomerPaymentsForCurrentContractResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).List_CustomerPaymentsForCurrentContract(inValue)
            Return retVal.List_CustomerPaymentsForCurrentContractResult
        End Function
        
        ''' <summary>
        ''' Shares its name with the three-parameter overload below. A hand-built request must set
        ''' sCustomerReference and ClearedOnly.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function List_CustomerPaymentsForCurrentContractCleared(ByVal request As Global.RenvoDex.RenvodexService.List_CustomerPaymentsForCurrentContractClearedRequest) As Global.RenvoDex.RenvodexService.List_CustomerPaymentsForCurrentContractClearedResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.List_CustomerPaymentsForCurrentContractCleared
            Return MyBase.Channel.List_CustomerPaymentsForCurrentContractCleared(request)
        End Function
        
        ''' <summary>
        ''' Same as List_CustomerPaymentsForCurrentContract, plus the ClearedOnly flag.
        ''' </summary>
        Public Function List_CustomerPaymentsForCurrentContractCleared(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials, ByVal sCustomerReference As String, ByVal ClearedOnly As Boolean) As Global.RenvoDex.RenvodexService.stCustomerPayment()
            Dim inValue As Global.RenvoDex.RenvodexService.List_CustomerPaymentsForCurrentContractClearedRequest = New Global.RenvoDex.RenvodexService.List_CustomerPaymentsForCurrentContractClearedRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            inValue.sCustomerReference = sCustomerReference
            ' ClearedOnly is always sent, so every request from this overload carries an explicit
            ' cleared filter.
            inValue.ClearedOnly = ClearedOnly
            Dim retVal As Global.RenvoDex.RenvodexService.List_CustomerPaymentsForCurrentContractClearedResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).List_CustomerPaymentsForCurrentContractCleared(inValue)
            Return retVal.List_CustomerPaymentsForCurrentContractClearedResult
        End Function
        
        ''' <summary>
        ''' Shares its name with the four-parameter overload below. A hand-built request must set
        ''' the reference, target account id and operator name.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function Transfer_Customer(ByVal request As Global.RenvoDex.RenvodexService.Transfer_CustomerRequest) As Global.RenvoDex.RenvodexService.Transfer_CustomerResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.Transfer_Customer
            Return MyBase.Channel.Transfer_Customer(request)
        End Function
        
        ''' <summary>
        ''' sOperatorName is sent with the transfer. The Boolean result is the only report of
        ''' success.
        ''' </summary>
        Public Function Transfer_Customer(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials, ByVal sCustomerReference As String, ByVal intToAccountID As Integer, ByVal sOperatorName As String) As Boolean
            Dim inValue As Global.RenvoDex.RenvodexService.Transfer_CustomerRequest = New Global.RenvoDex.RenvodexService.Transfer_CustomerRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            inValue.sCustomerReference = sCustomerReference
            ' intToAccountID is sent without a check. This method does not verify it against
            ' List_ClientAccounts or any other list.
            inValue.intToAccountID = intToAccountID
            inValue.sOperatorName = sOperatorName
            Dim retVal As Global.RenvoDex.RenvodexService.Transfer_CustomerResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).Transfer_Customer(inValue)
            ' False can only come from a response the service sent. Transport errors and faults
            ' throw instead, so callers have to handle the two outcomes separately.
            Return retVal.Transfer_CustomerResult
        End Function
        
        ''' <summary>
        ''' Shares its name with the two-parameter overload below. A hand-built request must set
        ''' sCustomerReference.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function List_CustomerRefunds(ByVal request As Global.RenvoDex.RenvodexService.List_CustomerRefundsRequest) As Global.RenvoDex.RenvodexService.List_CustomerRefundsResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.List_CustomerRefunds
            Return MyBase.Channel.List_CustomerRefunds(request)
        End Function
        
        ''' <summary>
        ''' Returns stCustomerRefund entries for one customer reference, which is sent without a
        ''' check.
        ''' </summary>
        Public Function List_CustomerRefunds(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials, ByVal sCustomerReference As String) As Global.RenvoDex.RenvodexService.stCustomerRefund()
            Dim inValue As Global.RenvoDex.RenvodexService.List_CustomerRefundsRequest = New Global.RenvoDex.RenvodexService.List_CustomerRefundsRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            inValue.sCustomerReference = sCustomerReference
            Dim retVal As Global.RenvoDex.RenvodexService.List_CustomerRefundsResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).List_CustomerRefunds(inValue)
            Return retVal.List_CustomerRefundsResult
        End Function
        
        ''' <summary>
        ''' Shares its name with the three-parameter overload below. In this form Pointer travels in
        ''' the request and response objects, so the caller must copy it back out.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function Submit_DDR(ByVal request As Global.RenvoDex.RenvodexService.Submit_DDRRequest) As Global.RenvoDex.RenvodexService.Submit_DDRResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.Submit_DDR
            Return MyBase.Channel.Submit_DDR(request)
        End Function
        
        ''' <summary>
        ''' Pointer round-trips as in Submit_ActionRequest: it is sent in, and overwritten only when
        ''' the call returns without throwing.
        ''' </summary>
        Public Function Submit_DDR(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials, ByVal oDDR As Global.RenvoDex.RenvodexService.stDDR, ByRef Pointer As Integer) As Global.RenvoDex.RenvodexService.stDataError()
            Dim inValue As Global.RenvoDex.RenvodexService.Submit_DDRRequest = New Global.RenvoDex.RenvodexService.Submit_DDRRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            ' oDDR is sent as given. Nothing here validates the stDDR before it goes out.
            inValue.oDDR = oDDR
            ' The caller's Pointer is captured into the request here. For example, passing 12
            ' sends 12, and if the response carries 13, the caller's variable holds 13 afterwards.
            inValue.Pointer = Pointer
            Dim retVal As Global.RenvoDex.RenvodexService.Submit_DDRResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).Submit_DDR(inValue)
            Pointer = retVal.Pointer
            ' As with the other submit calls, entries in the returned stDataError array raise no
            ' exception here.
            Return retVal.Submit_DDRResult
        End Function
        
        ''' <summary>
        ''' Shares its name with the two-parameter overload below. A hand-built request must set
        ''' sCustomerReference.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function List_DDRByReference(ByVal request As Global.RenvoDex.RenvodexService.List_DDRByReferenceRequest) As Global.RenvoDex.RenvodexService.List_DDRByReferenceResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.List_DDRByReference
            Return MyBase.Channel.List_DDRByReference(request)
        End Function
        
        ''' <summary>
        ''' Returns stDDR entries. Submit_DDR takes this type, and List_DDRByRange and
        ''' List_DDRByAccount return it.
        ''' </summary>
        Public Function List_DDRByReference(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials, ByVal sCustomerReference As String) As Global.RenvoDex.RenvodexService.stDDR()
            Dim inValue As Global.RenvoDex.RenvodexService.List_DDRByReferenceRequest = New Global.RenvoDex.RenvodexService.List_DDRByReferenceRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            inValue.sCustomerReference = sCustomerReference
            Dim retVal As Global.RenvoDex.RenvodexService.List_DDRByReferenceResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).List_DDRByReference(inValue)
            Return retVal.List_DDRByReferenceResult
        End Function
        
        ''' <summary>
        ''' Shares its name with the five-parameter overload below. A hand-built request must set
        ''' both stDate bounds and both flags.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function List_DDRByRange(ByVal request As Global.RenvoDex.RenvodexService.List_DDRByRangeRequest) As Global.RenvoDex.RenvodexService.List_DDRByRangeResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.List_DDRByRange
            Return MyBase.Channel.List_DDRByRange(request)
        End Function
        
        ''' <summary>
        ''' Processed and Rejected are sent as two separate flags, so the service receives each
        ''' combination as given.
        ''' </summary>
        Public Function List_DDRByRange(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials, ByVal DateFrom As Global.RenvoDex.RenvodexService.stDate, ByVal DateTo As Global.RenvoDex.RenvodexService.stDate, ByVal Processed As Boolean, ByVal Rejected As Boolean) As Global.RenvoDex.RenvodexService.stDDR()
            Dim inValue As Global.RenvoDex.RenvodexService.List_DDRByRangeRequest = New Global.RenvoDex.RenvodexService.List_DDRByRangeRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            inValue.DateFrom = DateFrom
            ' The range bounds are stDate values copied without conversion, and their order is not
            ' checked here.
            inValue.DateTo = DateTo
            inValue.Processed = Processed
            inValue.Rejected = Rejected
            Dim retVal As Global.RenvoDex.RenvodexService.List_DDRByRangeResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).List_DDRByRange(inValue)
            ' Returned as received as an array of stDDR. No local filtering is applied on
            ' Processed or Rejected.
            Return retVal.List_DDRByRangeResult
        End Function
        
        ''' <summary>
        ''' Message form of List_DDRByAccount. The array is inside List_DDRByAccountResult.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function RenvodexService_DataServiceEXSoap_List_DDRByAccount(ByVal request As Global.RenvoDex.RenvodexService.List_DDRByAccountRequest) As Global.RenvoDex.RenvodexService.List_DDRByAccountResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.List_DDRByAccount
            Return MyBase.Channel.List_DDRByAccount(request)
        End Function
        
        ''' <summary>
        ''' Credentials only. Unlike the other two stDDR listings, it takes no customer reference,
        ''' no dates and no flags.
        ''' </summary>
        Public Function List_DDRByAccount(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials) As Global.RenvoDex.RenvodexService.stDDR()
            Dim inValue As Global.RenvoDex.RenvodexService.List_DDRByAccountRequest = New Global.RenvoDex.RenvodexService.List_DDRByAccountRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            Dim retVal As Global.RenvoDex.RenvodexService.List_DDRByAccountResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).List_DDRByAccount(inValue)
            Return retVal.List_DDRByAccountResult
        End Function
        
        ''' <summary>
        ''' Shares its name with the three-parameter overload below. Pointer travels in the request
        ''' and response objects in this form.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function Renew_DDR(ByVal request As Global.RenvoDex.RenvodexService.Renew_DDRRequest) As Global.RenvoDex.RenvodexService.Renew_DDRResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.Renew_DDR
            Return MyBase.Channel.Renew_DDR(request)
        End Function
        
        ''' <summary>
        ''' The argument is an stDDRRenew, not an stDDR, but it travels in the request's oDDR field.
        ''' Pointer round-trips as in Submit_DDR.
        ''' </summary>
        Public Function Renew_DDR(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials, ByVal oDDR As Global.RenvoDex.RenvodexService.stDDRRenew, ByRef Pointer As Integer) As Global.RenvoDex.RenvodexService.stDataError()
            Dim inValue As Global.RenvoDex.RenvodexService.Renew_DDRRequest = New Global.RenvoDex.RenvodexService.Renew_DDRRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            inValue.oDDR = oDDR
            inValue.Pointer = Pointer
            Dim retVal As Global.RenvoDex.RenvodexService.Renew_DDRResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).Renew_DDR(inValue)
            Pointer = retVal.Pointer
            ' The returned stDataError array is passed through unchecked, as in the other submit
            ' calls.
            Return retVal.Renew_DDRResult
        End Function
        
        ''' <summary>
        ''' Message form of TermsAndConditions. The text sits in TermsAndConditionsResult of the
        ''' response.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function RenvodexService_DataServiceEXSoap_TermsAndConditions(ByVal request As Global.RenvoDex.RenvodexService.TermsAndConditionsRequest) As Global.RenvoDex.RenvodexService.TermsAndConditionsResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.TermsAndConditions
            Return MyBase.Channel.TermsAndConditions(request)
        End Function
        
        ''' <summary>
        ''' Credentials only. The text comes back as a String and is not cached here, so every call
        ''' fetches it again.
        ''' </summary>
        Public Function TermsAndConditions(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials) As String
            Dim inValue As Global.RenvoDex.RenvodexService.TermsAndConditionsRequest = New Global.RenvoDex.RenvodexService.TermsAndConditionsRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            Dim retVal As Global.RenvoDex.RenvodexService.TermsAndConditionsResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).TermsAndConditions(inValue)
            Return retVal.TermsAndConditionsResult
        End Function
        
        ''' <summary>
        ''' Shares its name with the two-parameter overload below. In this form Debits travels
        ''' inside the request and response objects, and the caller reads both arrays from the
        ''' response.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function Submit_DebitRequests(ByVal request As Global.RenvoDex.RenvodexService.Submit_DebitRequestsRequest) As Global.RenvoDex.RenvodexService.Submit_DebitRequestsResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.Submit_DebitRequests
            Return MyBase.Channel.Submit_DebitRequests(request)
        End Function
        
        ''' <summary>
        ''' Debits is replaced, not updated in place. After the call, the caller's variable refers
        ''' to the array from the response, and nothing is copied back into the array that was
        ''' passed in. A call that throws leaves the caller's reference untouched. The return value
        ''' is a separate array from a different field of the same response.
        ''' </summary>
        Public Function Submit_DebitRequests(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials, ByRef Debits() As Global.RenvoDex.RenvodexService.stDebitRequest) As Global.RenvoDex.RenvodexService.stDebitRequest()
            Dim inValue As Global.RenvoDex.RenvodexService.Submit_DebitRequestsRequest = New Global.RenvoDex.RenvodexService.Submit_DebitRequestsRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            ' The array the caller's variable refers to at this moment is what gets sent. Nothing
            ' is not rejected here.
            inValue.Debits = Debits
            Dim retVal As Global.RenvoDex.RenvodexService.Submit_DebitRequestsResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).Submit_DebitRequests(inValue)
            ' This must come after the call and before the return, or the caller would keep the
            ' array it sent in.
            Debits = retVal.Debits
            ' Nothing here relates Submit_DebitRequestsResult to the Debits array that was written
            ' back, so their lengths and order are not checked against each other.
            Return retVal.Submit_DebitRequestsResult
        End Function
        
        ''' <summary>
        ''' Shares its name with the two-parameter overload below. Debits travels inside the request
        ''' and response objects in this form.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function Get_DebitRequestStatus(ByVal request As Global.RenvoDex.RenvodexService.Get_DebitRequestStatusRequest) As Global.RenvoDex.RenvodexService.Get_DebitRequestStatusResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.Get_DebitRequestStatus
            Return MyBase.Channel.Get_DebitRequestStatus(request)
        End Function
        
        ''' <summary>
        ''' Same exchange as Submit_DebitRequests: Debits is sent and then swapped for the
        ''' response's array, and the result is a second, separate array.
        ''' </summary>
        Public Function Get_DebitRequestStatus(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials, ByRef Debits() As Global.RenvoDex.RenvodexService.stDebitRequest) As Global.RenvoDex.RenvodexService.stDebitRequest()
            Dim inValue As Global.RenvoDex.RenvodexService.Get_DebitRequestStatusRequest = New Global.RenvoDex.RenvodexService.Get_DebitRequestStatusRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            ' The caller's current Debits array is placed in the request unchanged.
            inValue.Debits = Debits
            Dim retVal As Global.RenvoDex.RenvodexService.Get_DebitRequestStatusResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).Get_DebitRequestStatus(inValue)
            ' The caller's array reference is replaced here only when the call returned normally.
            Debits = retVal.Debits
            ' Get_DebitRequestStatusResult is returned separately from the array written back into
            ' Debits, and neither is checked against the other.
            Return retVal.Get_DebitRequestStatusResult
        End Function
        
        ''' <summary>
        ''' Shares its name with the two-parameter overload below. A hand-built request must set
        ''' sCardNumber.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function Validate_CreditCard(ByVal request As Global.RenvoDex.RenvodexService.Validate_CreditCardRequest) As Global.RenvoDex.RenvodexService.Validate_CreditCardResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.Validate_CreditCard
            Return MyBase.Channel.Validate_CreditCard(request)
        End Function
        
        ''' <summary>
        ''' Validation happens remotely, so every check costs a round trip and sends the card number
        ''' to the service.
        ''' </summary>
        Public Function Validate_CreditCard(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials, ByVal sCardNumber As String) As Boolean
            Dim inValue As Global.RenvoDex.RenvodexService.Validate_CreditCardRequest = New Global.RenvoDex.RenvodexService.Validate_CreditCardRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            ' The card number is sent as given. Nothing here trims it or removes spaces or
            ' separators.
            inValue.sCardNumber = sCardNumber
            Dim retVal As Global.RenvoDex.RenvodexService.Validate_CreditCardResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).Validate_CreditCard(inValue)
            ' Only a Boolean comes back, so the caller gets no reason for a failed check.
            Return retVal.Validate_CreditCardResult
        End Function
        
        ''' <summary>
        ''' Shares its name with the two-parameter overload below. A hand-built request must set
        ''' sBSBNumber.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function Validate_BSB(ByVal request As Global.RenvoDex.RenvodexService.Validate_BSBRequest) As Global.RenvoDex.RenvodexService.Validate_BSBResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.Validate_BSB
            Return MyBase.Channel.Validate_BSB(request)
        End Function
        
        ''' <summary>
        ''' The BSB number is sent as a String, so leading zeros are kept. Validation is done by the
        ''' service, not here.
        ''' </summary>
        Public Function Validate_BSB(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials, ByVal sBSBNumber As String) As Boolean
            Dim inValue As Global.RenvoDex.RenvodexService.Validate_BSBRequest = New Global.RenvoDex.RenvodexService.Validate_BSBRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            ' Nothing here trims the value or checks its format, so "123-456" and "123456" are
            ' sent as two different strings.
            inValue.sBSBNumber = sBSBNumber
            Dim retVal As Global.RenvoDex.RenvodexService.Validate_BSBResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).Validate_BSB(inValue)
            Return retVal.Validate_BSBResult
        End Function
        
        ''' <summary>
        ''' Shares its name with the three-parameter overload below. A hand-built request must set
        ''' sCustomerReference and sMessage.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function SendMessage(ByVal request As Global.RenvoDex.RenvodexService.SendMessageRequest) As Global.RenvoDex.RenvodexService.SendMessageResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.SendMessage
            Return MyBase.Channel.SendMessage(request)
        End Function
        
        ''' <summary>
        ''' The Boolean result is the only report of delivery. sMessage is sent as given.
        ''' </summary>
        Public Function SendMessage(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials, ByVal sCustomerReference As String, ByVal sMessage As String) As Boolean
            Dim inValue As Global.RenvoDex.RenvodexService.SendMessageRequest = New Global.RenvoDex.RenvodexService.SendMessageRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            inValue.sCustomerReference = sCustomerReference
            ' sCustomerReference and sMessage are both sent unchecked. An empty message is not
            ' blocked here.
            inValue.sMessage = sMessage
            Dim retVal As Global.RenvoDex.RenvodexService.SendMessageResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).SendMessage(inValue)
            Return retVal.SendMessageResult
        End Function
        
        ''' <summary>
        ''' Shares its name with the two-parameter overload below. A hand-built request must set
        ''' dSettlementDate.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function List_ClientSettlementPaymentsForDate(ByVal request As Global.RenvoDex.RenvodexService.List_ClientSettlementPaymentsForDateRequest) As Global.RenvoDex.RenvodexService.List_ClientSettlementPaymentsForDateResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.List_ClientSettlementPaymentsForDate
            Return MyBase.Channel.List_ClientSettlementPaymentsForDate(request)
        End Function
        
        ''' <summary>
        ''' Returns stSettlementClientPayment elements. List_SettlementPaymentsForDate returns
        ''' stSettlementPayment for the same stDate argument.
        ''' </summary>
        Public Function List_ClientSettlementPaymentsForDate(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials, ByVal dSettlementDate As Global.RenvoDex.RenvodexService.stDate) As Global.RenvoDex.RenvodexService.stSettlementClientPayment()
            Dim inValue As Global.RenvoDex.RenvodexService.List_ClientSettlementPaymentsForDateRequest = New Global.RenvoDex.RenvodexService.List_ClientSettlementPaymentsForDateRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            ' dSettlementDate goes into the request without conversion or any check that it is
            ' set.
            inValue.dSettlementDate = dSettlementDate
            Dim retVal As Global.RenvoDex.RenvodexService.List_ClientSettlementPaymentsForDateResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).List_ClientSettlementPaymentsForDate(inValue)
            ' Returned as received, as stSettlementClientPayment entries.
            Return retVal.List_ClientSettlementPaymentsForDateResult
        End Function
        
        ''' <summary>
        ''' Message form of List_SettlementDates. The dates sit in List_SettlementDatesResult.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function RenvodexService_DataServiceEXSoap_List_SettlementDates(ByVal request As Global.RenvoDex.RenvodexService.List_SettlementDatesRequest) As Global.RenvoDex.RenvodexService.List_SettlementDatesResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.List_SettlementDates
            Return MyBase.Channel.List_SettlementDates(request)
        End Function
        
        ''' <summary>
        ''' The dates come back as stDate, the same type the per-date settlement calls take, so they
        ''' can be passed straight back in.
        ''' </summary>
        Public Function List_SettlementDates(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials) As Global.RenvoDex.RenvodexService.stDate()
            ' Credentials only. No range is sent, so nothing in this request limits which dates
            ' come back.
            Dim inValue As Global.RenvoDex.RenvodexService.List_SettlementDatesRequest = New Global.RenvoDex.RenvodexService.List_SettlementDatesRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            Dim retVal As Global.RenvoDex.RenvodexService.List_SettlementDatesResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).List_SettlementDates(inValue)
            Return retVal.List_SettlementDatesResult
        End Function
        
        ''' <summary>
        ''' Shares its name with the two-parameter overload below. A hand-built request must set
        ''' dSettlementDate.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function List_SettlementPaymentsForDate(ByVal request As Global.RenvoDex.RenvodexService.List_SettlementPaymentsForDateRequest) As Global.RenvoDex.RenvodexService.List_SettlementPaymentsForDateResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.List_SettlementPaymentsForDate
            Return MyBase.Channel.List_SettlementPaymentsForDate(request)
        End Function
        
        ''' <summary>
        ''' Takes one stDate and returns stSettlementPayment. List_SettlementPaymentsForRange and
        ''' List_UnClearedSettlementPayments return the same element type.
        ''' </summary>
        Public Function List_SettlementPaymentsForDate(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials, ByVal dSettlementDate As Global.RenvoDex.RenvodexService.stDate) As Global.RenvoDex.RenvodexService.stSettlementPayment()
            Dim inValue As Global.RenvoDex.RenvodexService.List_SettlementPaymentsForDateRequest = New Global.RenvoDex.RenvodexService.List_SettlementPaymentsForDateRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            inValue.dSettlementDate = dSettlementDate
            Dim retVal As Global.RenvoDex.RenvodexService.List_SettlementPaymentsForDateResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).List_SettlementPaymentsForDate(inValue)
            Return retVal.List_SettlementPaymentsForDateResult
        End Function
        
        ''' <summary>
        ''' Shares its name with the three-parameter overload below. A hand-built request must set
        ''' both bounds.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function List_SettlementPaymentsForRange(ByVal request As Global.RenvoDex.RenvodexService.List_SettlementPaymentsForRangeRequest) As Global.RenvoDex.RenvodexService.List_SettlementPaymentsForRangeResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.List_SettlementPaymentsForRange
            Return MyBase.Channel.List_SettlementPaymentsForRange(request)
        End Function
        
        ''' <summary>
        ''' Both bounds are stDate values. Their order is not checked here.
        ''' </summary>
        Public Function List_SettlementPaymentsForRange(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials, ByVal dDateFrom As Global.RenvoDex.RenvodexService.stDate, ByVal dDateTo As Global.RenvoDex.RenvodexService.stDate) As Global.RenvoDex.RenvodexService.stSettlementPayment()
            Dim inValue As Global.RenvoDex.RenvodexService.List_SettlementPaymentsForRangeRequest = New Global.RenvoDex.RenvodexService.List_SettlementPaymentsForRangeRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            ' dDateFrom and dDateTo are copied without conversion. A range with equal bounds is
            ' sent as is, and nothing here widens or narrows it.
            inValue.dDateFrom = dDateFrom
            inValue.dDateTo = dDateTo
            Dim retVal As Global.RenvoDex.RenvodexService.List_SettlementPaymentsForRangeResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).List_SettlementPaymentsForRange(inValue)
            Return retVal.List_SettlementPaymentsForRangeResult
        End Function
        
        ''' <summary>
        ''' Shares its name with the two-parameter overload below. A hand-built request must set
        ''' Active.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function List_UnClearedSettlementPayments(ByVal request As Global.RenvoDex.RenvodexService.List_UnClearedSettlementPaymentsRequest) As Global.RenvoDex.RenvodexService.List_UnClearedSettlementPaymentsResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.List_UnClearedSettlementPayments
            Return MyBase.Channel.List_UnClearedSettlementPayments(request)
        End Function
        
        ''' <summary>
        ''' Active is the only filter sent for uncleared settlement payments.
        ''' </summary>
        Public Function List_UnClearedSettlementPayments(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials, ByVal Active As Boolean) As Global.RenvoDex.RenvodexService.stSettlementPayment()
            Dim inValue As Global.RenvoDex.RenvodexService.List_UnClearedSettlementPaymentsRequest = New Global.RenvoDex.RenvodexService.List_UnClearedSettlementPaymentsRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            ' Active is a plain Boolean and is always sent. This request has no date bound.
            inValue.Active = Active
            Dim retVal As Global.RenvoDex.RenvodexService.List_UnClearedSettlementPaymentsResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).List_UnClearedSettlementPayments(inValue)
            Return retVal.List_UnClearedSettlementPaymentsResult
        End Function
        
        ''' <summary>
        ''' Shares its name with the two-parameter overload below. A hand-built request must set
        ''' SettlementDate.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function List_NetRevenueForDate(ByVal request As Global.RenvoDex.RenvodexService.List_NetRevenueForDateRequest) As Global.RenvoDex.RenvodexService.List_NetRevenueForDateResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.List_NetRevenueForDate
            Return MyBase.Channel.List_NetRevenueForDate(request)
        End Function
        
        ''' <summary>
        ''' SettlementDate here is a .NET Date. List_SettlementPaymentsForDate, Get_TaxInvoice and
        ''' the other settlement calls take stDate, so a value from one cannot be passed to the
        ''' other without conversion.
        ''' </summary>
        Public Function List_NetRevenueForDate(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials, ByVal SettlementDate As Date) As Global.RenvoDex.RenvodexService.stNetRevenue()
            Dim inValue As Global.RenvoDex.RenvodexService.List_NetRevenueForDateRequest = New Global.RenvoDex.RenvodexService.List_NetRevenueForDateRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            ' The Date is placed in the request as is. This method does not strip its time part or
            ' adjust its time zone, so both are sent with it.
            inValue.SettlementDate = SettlementDate
            Dim retVal As Global.RenvoDex.RenvodexService.List_NetRevenueForDateResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).List_NetRevenueForDate(inValue)
            ' Returns stNetRevenue entries, the same type List_NetRevenueForDateRange returns.
            Return retVal.List_NetRevenueForDateResult
        End Function
        
        ''' <summary>
        ''' Shares its name with the three-parameter overload below. A hand-built request must set
        ''' both Date bounds.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function List_NetRevenueForDateRange(ByVal request As Global.RenvoDex.RenvodexService.List_NetRevenueForDateRangeRequest) As Global.RenvoDex.RenvodexService.List_NetRevenueForDateRangeResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.List_NetRevenueForDateRange
            Return MyBase.Channel.List_NetRevenueForDateRange(request)
        End Function
        
        ''' <summary>
        ''' Both bounds are .NET Date values, unlike the stDate ranges elsewhere in this class.
        ''' Nothing here checks that the From date is not after the To date.
        ''' </summary>
        Public Function List_NetRevenueForDateRange(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials, ByVal SettlementDateFrom As Date, ByVal SettlementDateTo As Date) As Global.RenvoDex.RenvodexService.stNetRevenue()
            Dim inValue As Global.RenvoDex.RenvodexService.List_NetRevenueForDateRangeRequest = New Global.RenvoDex.RenvodexService.List_NetRevenueForDateRangeRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            ' Neither Date is trimmed to midnight here, so any time part in SettlementDateFrom or
            ' SettlementDateTo is sent along with it.
            inValue.SettlementDateFrom = SettlementDateFrom
            inValue.SettlementDateTo = SettlementDateTo
            Dim retVal As Global.RenvoDex.RenvodexService.List_NetRevenueForDateRangeResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).List_NetRevenueForDateRange(inValue)
            Return retVal.List_NetRevenueForDateRangeResult
        End Function
        
        ''' <summary>
        ''' Shares its name with the two-parameter overload below. A hand-built request must set
        ''' SettlementDate as an stDate.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Function Get_TaxInvoice(ByVal request As Global.RenvoDex.RenvodexService.Get_TaxInvoiceRequest) As Global.RenvoDex.RenvodexService.Get_TaxInvoiceResponse Implements Global.RenvoDex.RenvodexService.DataServiceEXSoap.Get_TaxInvoice
            Return MyBase.Channel.Get_TaxInvoice(request)
        End Function
        
        ''' <summary>
        ''' For one settlement date the result is an array of stTaxInvoice, not a single invoice.
        ''' </summary>
        Public Function Get_TaxInvoice(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials, ByVal SettlementDate As Global.RenvoDex.RenvodexService.stDate) As Global.RenvoDex.RenvodexService.stTaxInvoice()
            Dim inValue As Global.RenvoDex.RenvodexService.Get_TaxInvoiceRequest = New Global.RenvoDex.RenvodexService.Get_TaxInvoiceRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            ' The stDate is copied into the request without conversion or any check that it is
            ' set.
            inValue.SettlementDate = SettlementDate
            Dim retVal As Global.RenvoDex.RenvodexService.Get_TaxInvoiceResponse = CType(Me,Global.RenvoDex.RenvodexService.DataServiceEXSoap).Get_TaxInvoice(inValue)
            ' Returned as received. This method does not pick one invoice out of the array, so the
            ' caller chooses among the entries.
            Return retVal.Get_TaxInvoiceResult
        End Function
        
    End Class
    
End Namespace
