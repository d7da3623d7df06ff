Imports System
Imports System.ServiceModel

Namespace RenvodexLiveServiceReference
    
    ''' <summary>
    ''' Each contract operation appears in two forms. The message-contract method passes a ready
    ''' request object straight to MyBase.Channel and returns its response object. The public
    ''' overload builds that request from plain arguments, sends it through the DataServiceEXSoap
    ''' cast and returns one field of the response. The class keeps no state beyond what ClientBase
    ''' holds, and nothing here catches or retries. A SOAP fault, timeout or transport error from
    ''' any call reaches the caller, and once the ClientBase channel has faulted, later calls on the
    ''' same instance fail as well.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")>  _
    Public Class DataServiceEXSoapClient
        Inherits System.ServiceModel.ClientBase(Of Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap)
        Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap
        
        ''' <summary>
        ''' Uses the one client endpoint configured for this contract in the application
        ''' configuration. ClientBase throws when there is none or more than one, so a configuration
        ''' with several endpoints needs the named overload.
        ''' </summary>
        Public Sub New()
            ' Construction makes no network connection. ClientBase opens the channel on the first
            ' operation call or on an explicit Open.
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' endpointConfigurationName must match the name of an endpoint element in the client
        ''' configuration. The binding, address and behaviors all come from that element.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String)
            ' A name that matches no endpoint element makes this constructor throw before any
            ' operation is tried.
            MyBase.New(endpointConfigurationName)
        End Sub
        
        ''' <summary>
        ''' Binding and behaviors still come from the named configuration, but this address string
        ''' replaces the configured address. The string must form a valid absolute URI or
        ''' construction fails.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            ' The constructor body only forwards both arguments. The address's URI scheme must
            ' still suit the transport of the configured binding, and WCF, not this code, rejects
            ' a mismatch.
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Same as the string overload, but takes a ready EndpointAddress, which can also carry
        ''' identity and headers along with the URI.
        ''' </summary>
        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            ' Use this form when the address must carry an identity or headers. The string
            ' overload gives ClientBase a bare URI only.
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Needs no configuration at all, since binding and address are supplied in code. Message
        ''' size limits, timeouts and security are whatever the passed Binding object sets.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            ' Neither argument is checked here. A Nothing binding or address goes straight to
            ' ClientBase, which rejects it.
            MyBase.New(binding, remoteAddress)
        End Sub
        
        ''' <summary>
        ''' Takes no credentials and has no request wrapper; the string is returned from the channel
        ''' as is.
        ''' </summary>
        Public Function HelloWorld() As String Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.HelloWorld
            ' Calling this opens the channel like any other operation, so a bad address or binding
            ' fails here as an exception before any credentials are involved.
            Return MyBase.Channel.HelloWorld
        End Function
        
        ''' <summary>
        ''' The only operation that takes a client ID and password as plain arguments instead of
        ''' InterLinkCredentials, and it has no message-contract form. The Boolean comes straight
        ''' from the channel. Whatever protects the password on the wire is the binding's security,
        ''' not this method.
        ''' </summary>
        Public Function Test_Login(ByVal intClientID As Integer, ByVal sPassword As String) As Boolean Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.Test_Login
            ' A False answer from the service and a failed call reach the caller as two different
            ' outcomes: a returned value in one case, an exception in the other.
            Return MyBase.Channel.Test_Login(intClientID, sPassword)
        End Function
        
        ''' <summary>
        ''' Message-contract form. Its prefixed name differs from the interface member, so code
        ''' reaches it only through a DataServiceEXSoap reference, as the overload below does.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function RenvodexLiveServiceReference_DataServiceEXSoap_Test_Connection(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.Test_ConnectionRequest) As Global.RenvoDex.RenvodexLiveServiceReference.Test_ConnectionResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.Test_Connection
            ' The request goes on unchanged, including a Nothing request. No field is filled in or
            ' checked here.
            Return MyBase.Channel.Test_Connection(request)
        End Function
        
        ''' <summary>
        ''' Unwraps Test_ConnectionResult from the response. A failure in the channel surfaces here
        ''' as an exception, not as False.
        ''' </summary>
        Public Function Test_Connection(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials) As Boolean
            ' A fresh request object is built for every call, so nothing from an earlier call on
            ' the same client carries over. Only InterLinkCredentials is set before sending.
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.Test_ConnectionRequest = New Global.RenvoDex.RenvodexLiveServiceReference.Test_ConnectionRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            ' The call goes through the DataServiceEXSoap cast because the message-form
            ' implementation carries a prefixed name. It cannot be reached as Test_Connection on
            ' the class itself, only through its interface mapping.
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.Test_ConnectionResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).Test_Connection(inValue)
            ' Only Test_ConnectionResult is read. If the response object were Nothing, this line
            ' would throw NullReferenceException instead of returning False.
            Return retVal.Test_ConnectionResult
        End Function
        
        ''' <summary>
        ''' EditorBrowsable(Advanced) hides this from IntelliSense by default. Having no access
        ''' modifier, the method is Public in a class, so callers may pass a ready
        ''' Update_ClientAccountRequest to it directly, and overload resolution picks it by argument
        ''' type.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function Update_ClientAccount(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.Update_ClientAccountRequest) As Global.RenvoDex.RenvodexLiveServiceReference.Update_ClientAccountResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.Update_ClientAccount
            Return MyBase.Channel.Update_ClientAccount(request)
        End Function
        
        ''' <summary>
        ''' Problems with the update come back as a stDataError array, not as an exception. This
        ''' wrapper returns the array untouched, so nothing here throws on its entries.
        ''' </summary>
        Public Function Update_ClientAccount(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials, ByVal oClientAccount As Global.RenvoDex.RenvodexLiveServiceReference.stClientAccount) As Global.RenvoDex.RenvodexLiveServiceReference.stDataError()
            ' Both inputs travel in the one request object. The account data is not examined or
            ' given defaults before sending.
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.Update_ClientAccountRequest = New Global.RenvoDex.RenvodexLiveServiceReference.Update_ClientAccountRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            inValue.oClientAccount = oClientAccount
            ' Here the message-form overload shares this method's name and differs only by
            ' parameter type. The cast sends the call through the contract mapping, the same path
            ' the prefixed operations take.
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.Update_ClientAccountResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).Update_ClientAccount(inValue)
            ' The stDataError array is the whole outcome. Nothing, an empty array and an array
            ' with entries are all returned the same way, so judging success is left to the
            ' caller.
            Return retVal.Update_ClientAccountResult
        End Function
        
        ''' <summary>
        ''' The message form is prefixed exactly where the public overload takes only
        ''' InterLinkCredentials. Every overload that takes more arguments keeps the plain operation
        ''' name for its message form.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function RenvodexLiveServiceReference_DataServiceEXSoap_Get_ClientAccount(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.Get_ClientAccountRequest) As Global.RenvoDex.RenvodexLiveServiceReference.Get_ClientAccountResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.Get_ClientAccount
            Return MyBase.Channel.Get_ClientAccount(request)
        End Function
        
        ''' <summary>
        ''' The credentials are the only input sent, so the service decides from them alone which
        ''' stClientAccount comes back.
        ''' </summary>
        Public Function Get_ClientAccount(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials) As Global.RenvoDex.RenvodexLiveServiceReference.stClientAccount
            ' Only the credentials field is set. Every other member of the request keeps the value
            ' its constructor gives it.
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.Get_ClientAccountRequest = New Global.RenvoDex.RenvodexLiveServiceReference.Get_ClientAccountRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.Get_ClientAccountResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).Get_ClientAccount(inValue)
            ' The single stClientAccount is returned as the response holds it, with no validation
            ' here.
            Return retVal.Get_ClientAccountResult
        End Function
        
        ''' <summary>
        ''' Like the other prefixed forms, this is reached only through a DataServiceEXSoap
        ''' reference, which is exactly what the List_BillingPeriods overload below uses.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function RenvodexLiveServiceReference_DataServiceEXSoap_List_BillingPeriods(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.List_BillingPeriodsRequest) As Global.RenvoDex.RenvodexLiveServiceReference.List_BillingPeriodsResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.List_BillingPeriods
            Return MyBase.Channel.List_BillingPeriods(request)
        End Function
        
        ''' <summary>
        ''' Credentials only; the periods come back as stNameValue pairs.
        ''' </summary>
        Public Function List_BillingPeriods(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials) As Global.RenvoDex.RenvodexLiveServiceReference.stNameValue()
            ' The list depends on the credentials alone, so repeated calls with the same
            ' credentials send identical requests.
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.List_BillingPeriodsRequest = New Global.RenvoDex.RenvodexLiveServiceReference.List_BillingPeriodsRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.List_BillingPeriodsResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).List_BillingPeriods(inValue)
            ' The stNameValue array is returned as received. This wrapper neither sorts nor
            ' filters it.
            Return retVal.List_BillingPeriodsResult
        End Function
        
        ''' <summary>
        ''' Plain-named and Public, so List_Customers has two overloads on the class: one taking a
        ''' List_CustomersRequest, the other taking credentials and a flag.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function List_Customers(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.List_CustomersRequest) As Global.RenvoDex.RenvodexLiveServiceReference.List_CustomersResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.List_Customers
            Return MyBase.Channel.List_Customers(request)
        End Function
        
        ''' <summary>
        ''' boolActive is sent as given, and the array comes back with no filtering or null check
        ''' here.
        ''' </summary>
        Public Function List_Customers(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials, ByVal boolActive As Boolean) As Global.RenvoDex.RenvodexLiveServiceReference.stCustomerDetail()
            ' boolActive is a plain Boolean, so the request always carries a definite True or
            ' False. There is no way to leave the flag unset.
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.List_CustomersRequest = New Global.RenvoDex.RenvodexLiveServiceReference.List_CustomersRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            inValue.boolActive = boolActive
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.List_CustomersResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).List_Customers(inValue)
            ' The elements are stCustomerDetail, the same type Get_Customer returns singly for one
            ' reference, so both results can go through the same handling code.
            Return retVal.List_CustomersResult
        End Function
        
        ''' <summary>
        ''' This message form also keeps the plain name, so a ready List_CustomersByUpdatedRequest
        ''' can be passed directly on the class.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function List_CustomersByUpdated(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.List_CustomersByUpdatedRequest) As Global.RenvoDex.RenvodexLiveServiceReference.List_CustomersByUpdatedResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.List_CustomersByUpdated
            Return MyBase.Channel.List_CustomersByUpdated(request)
        End Function
        
        ''' <summary>
        ''' UpdatedFrom and UpdatedTo travel as stDate structures. Their order is not checked here,
        ''' so a reversed range reaches the service unchanged.
        ''' </summary>
        Public Function List_CustomersByUpdated(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials, ByVal boolActive As Boolean, ByVal UpdatedFrom As Global.RenvoDex.RenvodexLiveServiceReference.stDate, ByVal UpdatedTo As Global.RenvoDex.RenvodexLiveServiceReference.stDate) As Global.RenvoDex.RenvodexLiveServiceReference.stCustomerDetail()
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.List_CustomersByUpdatedRequest = New Global.RenvoDex.RenvodexLiveServiceReference.List_CustomersByUpdatedRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            inValue.boolActive = boolActive
            ' Both bounds must already be stDate values, because they are copied into the request
            ' without conversion. Unlike the net-revenue calls, this operation has no System Date
            ' form.
            inValue.UpdatedFrom = UpdatedFrom
            inValue.UpdatedTo = UpdatedTo
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.List_CustomersByUpdatedResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).List_CustomersByUpdated(inValue)
            ' The result has the same element type as List_Customers, so a full list and a list
            ' filtered by update date are handled alike.
            Return retVal.List_CustomersByUpdatedResult
        End Function
        
        ''' <summary>
        ''' Prefixed, because its public overload below takes credentials only.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function RenvodexLiveServiceReference_DataServiceEXSoap_List_OverdueCustomers(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.List_OverdueCustomersRequest) As Global.RenvoDex.RenvodexLiveServiceReference.List_OverdueCustomersResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.List_OverdueCustomers
            Return MyBase.Channel.List_OverdueCustomers(request)
        End Function
        
        ''' <summary>
        ''' Credentials only; returns stOverdueCustomer entries.
        ''' </summary>
        Public Function List_OverdueCustomers(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials) As Global.RenvoDex.RenvodexLiveServiceReference.stOverdueCustomer()
            ' The request holds only credentials, so which customers count as overdue is decided
            ' wholly by the service at call time.
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.List_OverdueCustomersRequest = New Global.RenvoDex.RenvodexLiveServiceReference.List_OverdueCustomersRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.List_OverdueCustomersResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).List_OverdueCustomers(inValue)
            Return retVal.List_OverdueCustomersResult
        End Function
        
        ''' <summary>
        ''' Plain-named, so it overloads List_OverdueCustomersByRange on the class alongside the
        ''' two-argument form below.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function List_OverdueCustomersByRange(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.List_OverdueCustomersByRangeRequest) As Global.RenvoDex.RenvodexLiveServiceReference.List_OverdueCustomersByRangeResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.List_OverdueCustomersByRange
            Return MyBase.Channel.List_OverdueCustomersByRange(request)
        End Function
        
        ''' <summary>
        ''' Despite the ByRange name, only DateFrom is sent; there is no end date parameter.
        ''' </summary>
        Public Function List_OverdueCustomersByRange(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials, ByVal DateFrom As Global.RenvoDex.RenvodexLiveServiceReference.stDate) As Global.RenvoDex.RenvodexLiveServiceReference.stOverdueCustomer()
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.List_OverdueCustomersByRangeRequest = New Global.RenvoDex.RenvodexLiveServiceReference.List_OverdueCustomersByRangeRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            inValue.DateFrom = DateFrom
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.List_OverdueCustomersByRangeResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).List_OverdueCustomersByRange(inValue)
            ' This returns the same stOverdueCustomer type as List_OverdueCustomers, so the
            ' results of both calls can be compared element for element.
            Return retVal.List_OverdueCustomersByRangeResult
        End Function
        
        ''' <summary>
        ''' Prefixed, because the overload below takes credentials only.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function RenvodexLiveServiceReference_DataServiceEXSoap_List_NewCustomers(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.List_NewCustomersRequest) As Global.RenvoDex.RenvodexLiveServiceReference.List_NewCustomersResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.List_NewCustomers
            Return MyBase.Channel.List_NewCustomers(request)
        End Function
        
        ''' <summary>
        ''' Credentials only; returns stCustomerDetail, the same shape as List_Customers.
        ''' </summary>
        Public Function List_NewCustomers(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials) As Global.RenvoDex.RenvodexLiveServiceReference.stCustomerDetail()
            ' Unlike List_Customers, this request has no boolActive field to set, so the
            ' credentials are the only filter sent.
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.List_NewCustomersRequest = New Global.RenvoDex.RenvodexLiveServiceReference.List_NewCustomersRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.List_NewCustomersResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).List_NewCustomers(inValue)
            Return retVal.List_NewCustomersResult
        End Function
        
        ''' <summary>
        ''' Prefixed, following the same credentials-only rule as the other list operations without
        ''' filters.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function RenvodexLiveServiceReference_DataServiceEXSoap_List_SuspendedCustomers(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.List_SuspendedCustomersRequest) As Global.RenvoDex.RenvodexLiveServiceReference.List_SuspendedCustomersResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.List_SuspendedCustomers
            Return MyBase.Channel.List_SuspendedCustomers(request)
        End Function
        
        ''' <summary>
        ''' Credentials only; returns stSuspendedCustomer entries.
        ''' </summary>
        Public Function List_SuspendedCustomers(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials) As Global.RenvoDex.RenvodexLiveServiceReference.stSuspendedCustomer()
            ' The request holds one field. The suspended list reflects only what the service
            ' reports for these credentials.
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.List_SuspendedCustomersRequest = New Global.RenvoDex.RenvodexLiveServiceReference.List_SuspendedCustomersRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.List_SuspendedCustomersResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).List_SuspendedCustomers(inValue)
            Return retVal.List_SuspendedCustomersResult
        End Function
        
        ''' <summary>
        ''' Prefixed, because the overload below takes credentials only.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function RenvodexLiveServiceReference_DataServiceEXSoap_List_VariationCustomers(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.List_VariationCustomersRequest) As Global.RenvoDex.RenvodexLiveServiceReference.List_VariationCustomersResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.List_VariationCustomers
            Return MyBase.Channel.List_VariationCustomers(request)
        End Function
        
        ''' <summary>
        ''' Credentials only; returns stVariationCustomer entries.
        ''' </summary>
        Public Function List_VariationCustomers(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials) As Global.RenvoDex.RenvodexLiveServiceReference.stVariationCustomer()
            ' The request holds only credentials. The element type, stVariationCustomer, differs
            ' from every other customer list in this class.
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.List_VariationCustomersRequest = New Global.RenvoDex.RenvodexLiveServiceReference.List_VariationCustomersRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.List_VariationCustomersResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).List_VariationCustomers(inValue)
            Return retVal.List_VariationCustomersResult
        End Function
        
        ''' <summary>
        ''' Plain-named, so List_CustomerReferences can be called on the class with either a ready
        ''' request or credentials and a flag.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function List_CustomerReferences(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.List_CustomerReferencesRequest) As Global.RenvoDex.RenvodexLiveServiceReference.List_CustomerReferencesResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.List_CustomerReferences
            Return MyBase.Channel.List_CustomerReferences(request)
        End Function
        
        ''' <summary>
        ''' The boolActive flag is passed through, and the reference array is returned unfiltered.
        ''' </summary>
        Public Function List_CustomerReferences(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials, ByVal boolActive As Boolean) As Global.RenvoDex.RenvodexLiveServiceReference.stCustomerReference()
            ' The request sets InterLinkCredentials and boolActive, matching the inputs of
            ' List_Customers, but the result type differs.
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.List_CustomerReferencesRequest = New Global.RenvoDex.RenvodexLiveServiceReference.List_CustomerReferencesRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            inValue.boolActive = boolActive
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.List_CustomerReferencesResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).List_CustomerReferences(inValue)
            ' The elements are stCustomerReference, the same type Update_CustomerReferences
            ' accepts and returns, so a listed array can be edited and sent straight back.
            Return retVal.List_CustomerReferencesResult
        End Function
        
        ''' <summary>
        ''' Plain-named and Public, like the other message forms whose overloads take more than
        ''' credentials.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function Update_CustomerReferences(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.Update_CustomerReferencesRequest) As Global.RenvoDex.RenvodexLiveServiceReference.Update_CustomerReferencesResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.Update_CustomerReferences
            Return MyBase.Channel.Update_CustomerReferences(request)
        End Function
        
        ''' <summary>
        ''' The whole data array goes in one request. A separate stCustomerReference array comes
        ''' back, and this wrapper never writes into data, because data is not ByRef.
        ''' </summary>
        Public Function Update_CustomerReferences(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials, ByVal data() As Global.RenvoDex.RenvodexLiveServiceReference.stCustomerReference) As Global.RenvoDex.RenvodexLiveServiceReference.stCustomerReference()
            ' One request carries every reference to update, so the array size sets the size of
            ' the single message sent.
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.Update_CustomerReferencesRequest = New Global.RenvoDex.RenvodexLiveServiceReference.Update_CustomerReferencesRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            ' The caller's array reference is placed in the request as is. A Nothing array is not
            ' replaced by an empty one before sending.
            inValue.data = data
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.Update_CustomerReferencesResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).Update_CustomerReferences(inValue)
            ' The result is a distinct array from the data that was sent. Callers who need the
            ' service's version of the references must read this return value rather than their
            ' input.
            Return retVal.Update_CustomerReferencesResult
        End Function
        
        ''' <summary>
        ''' Prefixed, because the overload below takes credentials only.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function RenvodexLiveServiceReference_DataServiceEXSoap_Get_WebExpressURL(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.Get_WebExpressURLRequest) As Global.RenvoDex.RenvodexLiveServiceReference.Get_WebExpressURLResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.Get_WebExpressURL
            Return MyBase.Channel.Get_WebExpressURL(request)
        End Function
        
        ''' <summary>
        ''' The URL arrives as a plain string and is neither parsed nor checked here.
        ''' </summary>
        Public Function Get_WebExpressURL(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials) As String
            ' The URL depends only on the credentials. No other parameter can change which URL
            ' comes back.
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.Get_WebExpressURLRequest = New Global.RenvoDex.RenvodexLiveServiceReference.Get_WebExpressURLRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.Get_WebExpressURLResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).Get_WebExpressURL(inValue)
            ' A Nothing or empty string from the service is returned unchanged, so a caller
            ' building a link from it must check it first.
            Return retVal.Get_WebExpressURLResult
        End Function
        
        ''' <summary>
        ''' Plain-named. Calling this with a ready request leaves Pointer handling to the caller,
        ''' since only the overload below copies the response's Pointer back.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function Submit_ActionRequest(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.Submit_ActionRequestRequest) As Global.RenvoDex.RenvodexLiveServiceReference.Submit_ActionRequestResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.Submit_ActionRequest
            Return MyBase.Channel.Submit_ActionRequest(request)
        End Function
        
        ''' <summary>
        ''' The action request, credentials and Pointer go out together in one message. The
        ''' stDataError array is returned unexamined.
        ''' </summary>
        Public Function Submit_ActionRequest(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials, ByVal oActionRequest As Global.RenvoDex.RenvodexLiveServiceReference.stActionRequest, ByRef Pointer As Integer) As Global.RenvoDex.RenvodexLiveServiceReference.stDataError()
            ' Unlike most wrappers here, three fields are filled in, and the order of these
            ' assignments does not matter because nothing is sent until the cast call.
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.Submit_ActionRequestRequest = New Global.RenvoDex.RenvodexLiveServiceReference.Submit_ActionRequestRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            inValue.oActionRequest = oActionRequest
            ' Pointer is ByRef, so the value the caller holds going in is sent, not a fresh zero.
            ' Reusing a variable from an earlier call therefore sends that call's returned value.
            inValue.Pointer = Pointer
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.Submit_ActionRequestResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).Submit_ActionRequest(inValue)
            ' The caller's Pointer is overwritten only after the service call has returned. If the
            ' call throws, the caller keeps the value it passed in. On success it always takes the
            ' service's value, even when the returned stDataError array has entries.
            Pointer = retVal.Pointer
            ' The stDataError array is returned after Pointer has already been written back, so a
            ' caller sees the new Pointer even when it then finds errors in the array.
            Return retVal.Submit_ActionRequestResult
        End Function
        
        ''' <summary>
        ''' Plain-named, so List_ActionRequests also has a request-object overload on the class.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function List_ActionRequests(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.List_ActionRequestsRequest) As Global.RenvoDex.RenvodexLiveServiceReference.List_ActionRequestsResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.List_ActionRequests
            Return MyBase.Channel.List_ActionRequests(request)
        End Function
        
        ''' <summary>
        ''' The customer reference and processed flag are both always sent; passing Nothing for the
        ''' reference is not guarded here.
        ''' </summary>
        Public Function List_ActionRequests(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials, ByVal sCustomerReference As String, ByVal boolProcessed As Boolean) As Global.RenvoDex.RenvodexLiveServiceReference.stActionRequest()
            ' All three inputs go into the one request. sCustomerReference narrows the list to one
            ' customer, unlike List_AccountActionRequests, which has no reference field.
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.List_ActionRequestsRequest = New Global.RenvoDex.RenvodexLiveServiceReference.List_ActionRequestsRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            inValue.sCustomerReference = sCustomerReference
            inValue.boolProcessed = boolProcessed
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.List_ActionRequestsResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).List_ActionRequests(inValue)
            Return retVal.List_ActionRequestsResult
        End Function
        
        ''' <summary>
        ''' Plain-named, like List_ActionRequests, whose filters it shares apart from the customer
        ''' reference.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function List_AccountActionRequests(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.List_AccountActionRequestsRequest) As Global.RenvoDex.RenvodexLiveServiceReference.List_AccountActionRequestsResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.List_AccountActionRequests
            Return MyBase.Channel.List_AccountActionRequests(request)
        End Function
        
        ''' <summary>
        ''' Same as List_ActionRequests, but without a customer reference.
        ''' </summary>
        Public Function List_AccountActionRequests(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials, ByVal boolProcessed As Boolean) As Global.RenvoDex.RenvodexLiveServiceReference.stActionRequest()
            ' Only the credentials and boolProcessed are set, so the list covers every request the
            ' service associates with these credentials.
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.List_AccountActionRequestsRequest = New Global.RenvoDex.RenvodexLiveServiceReference.List_AccountActionRequestsRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            inValue.boolProcessed = boolProcessed
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.List_AccountActionRequestsResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).List_AccountActionRequests(inValue)
            Return retVal.List_AccountActionRequestsResult
        End Function
        
        ''' <summary>
        ''' Plain-named. This is the widest action-request query, taking reference, flag and dates
        ''' together.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function List_ActionRequestsByRange(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.List_ActionRequestsByRangeRequest) As Global.RenvoDex.RenvodexLiveServiceReference.List_ActionRequestsByRangeResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.List_ActionRequestsByRange
            Return MyBase.Channel.List_ActionRequestsByRange(request)
        End Function
        
        ''' <summary>
        ''' Filters on customer reference, processed flag and an stDate range all at once. All four
        ''' values are sent exactly as given, with no defaults filled in.
        ''' </summary>
        Public Function List_ActionRequestsByRange(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials, ByVal sCustomerReference As String, ByVal boolProcessed As Boolean, ByVal dDateFrom As Global.RenvoDex.RenvodexLiveServiceReference.stDate, ByVal dDateTo As Global.RenvoDex.RenvodexLiveServiceReference.stDate) As Global.RenvoDex.RenvodexLiveServiceReference.stActionRequest()
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.List_ActionRequestsByRangeRequest = New Global.RenvoDex.RenvodexLiveServiceReference.List_ActionRequestsByRangeRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            inValue.sCustomerReference = sCustomerReference
            inValue.boolProcessed = boolProcessed
            ' dDateFrom and dDateTo are copied without conversion or comparison, so an inverted
            ' pair reaches the service as an inverted pair.
            inValue.dDateFrom = dDateFrom
            inValue.dDateTo = dDateTo
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.List_ActionRequestsByRangeResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).List_ActionRequestsByRange(inValue)
            ' The element type is stActionRequest, the same as the other two action-request lists
            ' and the same structure Submit_ActionRequest sends, so results of all three can be
            ' handled alike.
            Return retVal.List_ActionRequestsByRangeResult
        End Function
        
        ''' <summary>
        ''' Prefixed, because the overload below takes credentials only.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function RenvodexLiveServiceReference_DataServiceEXSoap_List_ActionRequestTypes(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.List_ActionRequestTypesRequest) As Global.RenvoDex.RenvodexLiveServiceReference.List_ActionRequestTypesResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.List_ActionRequestTypes
            Return MyBase.Channel.List_ActionRequestTypes(request)
        End Function
        
        ''' <summary>
        ''' Credentials only; action request types come back as stNameValue pairs.
        ''' </summary>
        Public Function List_ActionRequestTypes(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials) As Global.RenvoDex.RenvodexLiveServiceReference.stNameValue()
            ' This request and the List_BankAccountTypes request below both carry only
            ' credentials. The two calls differ only in which list the service returns.
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.List_ActionRequestTypesRequest = New Global.RenvoDex.RenvodexLiveServiceReference.List_ActionRequestTypesRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.List_ActionRequestTypesResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).List_ActionRequestTypes(inValue)
            Return retVal.List_ActionRequestTypesResult
        End Function
        
        ''' <summary>
        ''' Prefixed, following the credentials-only rule.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function RenvodexLiveServiceReference_DataServiceEXSoap_List_BankAccountTypes(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.List_BankAccountTypesRequest) As Global.RenvoDex.RenvodexLiveServiceReference.List_BankAccountTypesResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.List_BankAccountTypes
            Return MyBase.Channel.List_BankAccountTypes(request)
        End Function
        
        ''' <summary>
        ''' Credentials only; bank account types come back as stNameValue pairs.
        ''' </summary>
        Public Function List_BankAccountTypes(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials) As Global.RenvoDex.RenvodexLiveServiceReference.stNameValue()
            ' This mirrors List_ActionRequestTypes field for field, with a different request type.
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.List_BankAccountTypesRequest = New Global.RenvoDex.RenvodexLiveServiceReference.List_BankAccountTypesRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.List_BankAccountTypesResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).List_BankAccountTypes(inValue)
            Return retVal.List_BankAccountTypesResult
        End Function
        
        ''' <summary>
        ''' Plain-named, so List_ActionOptions is callable on the class with a ready request as
        ''' well.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function List_ActionOptions(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.List_ActionOptionsRequest) As Global.RenvoDex.RenvodexLiveServiceReference.List_ActionOptionsResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.List_ActionOptions
            Return MyBase.Channel.List_ActionOptions(request)
        End Function
        
        ''' <summary>
        ''' The integer action type is sent as is, with no local range check.
        ''' </summary>
        Public Function List_ActionOptions(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials, ByVal intActionType As Integer) As Global.RenvoDex.RenvodexLiveServiceReference.stNameValue()
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.List_ActionOptionsRequest = New Global.RenvoDex.RenvodexLiveServiceReference.List_ActionOptionsRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            ' intActionType is copied as given. A value that matches none of the types from
            ' List_ActionRequestTypes is still sent.
            inValue.intActionType = intActionType
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.List_ActionOptionsResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).List_ActionOptions(inValue)
            Return retVal.List_ActionOptionsResult
        End Function
        
        ''' <summary>
        ''' Plain-named. Both Delete_ActionRequest overloads are Public on the class.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function Delete_ActionRequest(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.Delete_ActionRequestRequest) As Global.RenvoDex.RenvodexLiveServiceReference.Delete_ActionRequestResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.Delete_ActionRequest
            Return MyBase.Channel.Delete_ActionRequest(request)
        End Function
        
        ''' <summary>
        ''' The action request is picked by intFFAID alone. The Boolean result is passed through,
        ''' and a channel failure throws instead of returning False.
        ''' </summary>
        Public Function Delete_ActionRequest(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials, ByVal intFFAID As Integer) As Boolean
            ' The request carries credentials and the id only. Nothing here confirms that the id
            ' belongs to a listed action request.
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.Delete_ActionRequestRequest = New Global.RenvoDex.RenvodexLiveServiceReference.Delete_ActionRequestRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            inValue.intFFAID = intFFAID
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.Delete_ActionRequestResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).Delete_ActionRequest(inValue)
            ' The Boolean is the service's answer as received. No local state is changed whatever
            ' its value.
            Return retVal.Delete_ActionRequestResult
        End Function
        
        ''' <summary>
        ''' Prefixed, because the overload below takes credentials only.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function RenvodexLiveServiceReference_DataServiceEXSoap_Get_CompanyDetails(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.Get_CompanyDetailsRequest) As Global.RenvoDex.RenvodexLiveServiceReference.Get_CompanyDetailsResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.Get_CompanyDetails
            Return MyBase.Channel.Get_CompanyDetails(request)
        End Function
        
        ''' <summary>
        ''' Credentials only; a single stCompanyDetails is returned.
        ''' </summary>
        Public Function Get_CompanyDetails(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials) As Global.RenvoDex.RenvodexLiveServiceReference.stCompanyDetails
            ' One field request: the company details returned depend only on the credentials.
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.Get_CompanyDetailsRequest = New Global.RenvoDex.RenvodexLiveServiceReference.Get_CompanyDetailsRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.Get_CompanyDetailsResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).Get_CompanyDetails(inValue)
            Return retVal.Get_CompanyDetailsResult
        End Function
        
        ''' <summary>
        ''' Prefixed, following the credentials-only rule.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function RenvodexLiveServiceReference_DataServiceEXSoap_List_ClientAccounts(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.List_ClientAccountsRequest) As Global.RenvoDex.RenvodexLiveServiceReference.List_ClientAccountsResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.List_ClientAccounts
            Return MyBase.Channel.List_ClientAccounts(request)
        End Function
        
        ''' <summary>
        ''' Credentials only; an array of stAccounts is returned.
        ''' </summary>
        Public Function List_ClientAccounts(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials) As Global.RenvoDex.RenvodexLiveServiceReference.stAccounts()
            ' The request holds only credentials. Every stAccounts entry the service returns for
            ' them comes back in one array.
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.List_ClientAccountsRequest = New Global.RenvoDex.RenvodexLiveServiceReference.List_ClientAccountsRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.List_ClientAccountsResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).List_ClientAccounts(inValue)
            Return retVal.List_ClientAccountsResult
        End Function
        
        ''' <summary>
        ''' Plain-named, so List_ClientCustomers has both a request overload and a
        ''' credentials-and-flag overload on the class.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function List_ClientCustomers(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.List_ClientCustomersRequest) As Global.RenvoDex.RenvodexLiveServiceReference.List_ClientCustomersResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.List_ClientCustomers
            Return MyBase.Channel.List_ClientCustomers(request)
        End Function
        
        ''' <summary>
        ''' Returns stGroupCustomer entries, a different shape from the stCustomerDetail that
        ''' List_Customers returns for the same boolActive flag.
        ''' </summary>
        Public Function List_ClientCustomers(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials, ByVal boolActive As Boolean) As Global.RenvoDex.RenvodexLiveServiceReference.stGroupCustomer()
            ' The flag is set exactly as in List_Customers, so a caller can compare the two shapes
            ' by sending the same boolActive to both.
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.List_ClientCustomersRequest = New Global.RenvoDex.RenvodexLiveServiceReference.List_ClientCustomersRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            inValue.boolActive = boolActive
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.List_ClientCustomersResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).List_ClientCustomers(inValue)
            Return retVal.List_ClientCustomersResult
        End Function
        
        ''' <summary>
        ''' Plain-named and Public, sharing the Update_Customer name with the overload below.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function Update_Customer(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.Update_CustomerRequest) As Global.RenvoDex.RenvodexLiveServiceReference.Update_CustomerResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.Update_Customer
            Return MyBase.Channel.Update_Customer(request)
        End Function
        
        ''' <summary>
        ''' As with Update_ClientAccount, outcomes come back as stDataError entries that this
        ''' wrapper passes through without looking at them.
        ''' </summary>
        Public Function Update_Customer(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials, ByVal oCustomerUpdate As Global.RenvoDex.RenvodexLiveServiceReference.stCustomerUpdate) As Global.RenvoDex.RenvodexLiveServiceReference.stDataError()
            ' The request carries the credentials and one stCustomerUpdate. There is no customer
            ' reference parameter, so which customer changes is decided by the update structure
            ' itself.
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.Update_CustomerRequest = New Global.RenvoDex.RenvodexLiveServiceReference.Update_CustomerRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            ' oCustomerUpdate is placed in the request unexamined. Missing or inconsistent fields
            ' surface, if at all, as entries in the returned stDataError array.
            inValue.oCustomerUpdate = oCustomerUpdate
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.Update_CustomerResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).Update_Customer(inValue)
            Return retVal.Update_CustomerResult
        End Function
        
        ''' <summary>
        ''' Plain-named, so Get_Customer can also be called with a ready Get_CustomerRequest.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function Get_Customer(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.Get_CustomerRequest) As Global.RenvoDex.RenvodexLiveServiceReference.Get_CustomerResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.Get_Customer
            Return MyBase.Channel.Get_Customer(request)
        End Function
        
        ''' <summary>
        ''' Looks up a single stCustomerDetail by sCustomerReference. The reference is not checked
        ''' here.
        ''' </summary>
        Public Function Get_Customer(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials, ByVal sCustomerReference As String) As Global.RenvoDex.RenvodexLiveServiceReference.stCustomerDetail
            ' The request holds the credentials and sCustomerReference. A Nothing or empty
            ' reference is still sent.
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.Get_CustomerRequest = New Global.RenvoDex.RenvodexLiveServiceReference.Get_CustomerRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            inValue.sCustomerReference = sCustomerReference
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.Get_CustomerResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).Get_Customer(inValue)
            ' A single stCustomerDetail is returned as received. If the service finds no customer,
            ' what comes back depends on the service, and this line passes it through either way.
            Return retVal.Get_CustomerResult
        End Function
        
        ''' <summary>
        ''' Plain-named. This is the first of four payment-listing operations that differ only in
        ''' their flags.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function List_CustomerPayments(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.List_CustomerPaymentsRequest) As Global.RenvoDex.RenvodexLiveServiceReference.List_CustomerPaymentsResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.List_CustomerPayments
            Return MyBase.Channel.List_CustomerPayments(request)
        End Function
        
        ''' <summary>
        ''' boolCurrentContract chooses the scope of the listed payments. The flag is passed through
        ''' without change.
        ''' </summary>
        Public Function List_CustomerPayments(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials, ByVal sCustomerReference As String, ByVal boolCurrentContract As Boolean) As Global.RenvoDex.RenvodexLiveServiceReference.stCustomerPayment()
            ' sCustomerReference and boolCurrentContract are both always set. With
            ' boolCurrentContract True this request matches what
            ' List_CustomerPaymentsForCurrentContract sends implicitly.
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.List_CustomerPaymentsRequest = New Global.RenvoDex.RenvodexLiveServiceReference.List_CustomerPaymentsRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            inValue.sCustomerReference = sCustomerReference
            inValue.boolCurrentContract = boolCurrentContract
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.List_CustomerPaymentsResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).List_CustomerPayments(inValue)
            Return retVal.List_CustomerPaymentsResult
        End Function
        
        ''' <summary>
        ''' Plain-named, like the other payment listings.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function List_CustomerPaymentsCleared(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.List_CustomerPaymentsClearedRequest) As Global.RenvoDex.RenvodexLiveServiceReference.List_CustomerPaymentsClearedResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.List_CustomerPaymentsCleared
            Return MyBase.Channel.List_CustomerPaymentsCleared(request)
        End Function
        
        ''' <summary>
        ''' Adds ClearedOnly to the List_CustomerPayments inputs; all three values are sent as
        ''' given.
        ''' </summary>
        Public Function List_CustomerPaymentsCleared(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials, ByVal sCustomerReference As String, ByVal boolCurrentContract As Boolean, ByVal ClearedOnly As Boolean) As Global.RenvoDex.RenvodexLiveServiceReference.stCustomerPayment()
            ' Four fields are set: credentials, reference and two flags. ClearedOnly is the only
            ' field that List_CustomerPayments lacks.
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.List_CustomerPaymentsClearedRequest = New Global.RenvoDex.RenvodexLiveServiceReference.List_CustomerPaymentsClearedRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            inValue.sCustomerReference = sCustomerReference
            inValue.boolCurrentContract = boolCurrentContract
            inValue.ClearedOnly = ClearedOnly
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.List_CustomerPaymentsClearedResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).List_CustomerPaymentsCleared(inValue)
            Return retVal.List_CustomerPaymentsClearedResult
        End Function
        
        ''' <summary>
        ''' Plain-named. The request type has no contract flag to fill in.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function List_CustomerPaymentsForCurrentContract(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.List_CustomerPaymentsForCurrentContractRequest) As Global.RenvoDex.RenvodexLiveServiceReference.List_CustomerPaymentsForCurrentContractResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.List_CustomerPaymentsForCurrentContract
            Return MyBase.Channel.List_CustomerPaymentsForCurrentContract(request)
        End Function
        
        ''' <summary>
        ''' Fixed to the current contract, so it takes no boolCurrentContract flag.
        ''' </summary>
        Public Function List_CustomerPaymentsForCurrentContract(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials, ByVal sCustomerReference As String) As Global.RenvoDex.RenvodexLiveServiceReference.stCustomerPayment()
            ' Only credentials and reference are set, so the current-contract scope comes from the
            ' operation itself.
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.List_CustomerPaymentsForCurrentContractRequest = New Global.RenvoDex.RenvodexLiveServiceReference.List_CustomerPaymentsForCurrentContractRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            inValue.sCustomerReference = sCustomerReference
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.List_CustomerPaymentsForCurrentContractResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).List_CustomerPaymentsForCurrentContract(inValue)
            Return retVal.List_CustomerPaymentsForCurrentContractResult
        End Function
        
        ''' <summary>
        ''' Plain-named, completing the four payment-listing variants.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function List_CustomerPaymentsForCurrentContractCleared(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.List_CustomerPaymentsForCurrentContractClearedRequest) As Global.RenvoDex.RenvodexLiveServiceReference.List_CustomerPaymentsForCurrentContractClearedResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.List_CustomerPaymentsForCurrentContractCleared
            Return MyBase.Channel.List_CustomerPaymentsForCurrentContractCleared(request)
        End Function
        
        ''' <summary>
        ''' Current-contract listing with the extra ClearedOnly flag.
        ''' </summary>
        Public Function List_CustomerPaymentsForCurrentContractCleared(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials, ByVal sCustomerReference As String, ByVal ClearedOnly As Boolean) As Global.RenvoDex.RenvodexLiveServiceReference.stCustomerPayment()
            ' This sends the reference and ClearedOnly. All four payment listings return
            ' stCustomerPayment, so the same code can read any of them.
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.List_CustomerPaymentsForCurrentContractClearedRequest = New Global.RenvoDex.RenvodexLiveServiceReference.List_CustomerPaymentsForCurrentContractClearedRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            inValue.sCustomerReference = sCustomerReference
            inValue.ClearedOnly = ClearedOnly
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.List_CustomerPaymentsForCurrentContractClearedResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).List_CustomerPaymentsForCurrentContractCleared(inValue)
            Return retVal.List_CustomerPaymentsForCurrentContractClearedResult
        End Function
        
        ''' <summary>
        ''' Plain-named. A ready Transfer_CustomerRequest can be sent directly on the class.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function Transfer_Customer(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.Transfer_CustomerRequest) As Global.RenvoDex.RenvodexLiveServiceReference.Transfer_CustomerResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.Transfer_Customer
            Return MyBase.Channel.Transfer_Customer(request)
        End Function
        
        ''' <summary>
        ''' Moves the customer named by sCustomerReference to intToAccountID, recording
        ''' sOperatorName. Only a Boolean comes back, and this wrapper attempts no undo if the
        ''' caller needs one.
        ''' </summary>
        Public Function Transfer_Customer(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials, ByVal sCustomerReference As String, ByVal intToAccountID As Integer, ByVal sOperatorName As String) As Boolean
            ' Four fields go in one request: credentials, the reference, the target account id and
            ' the operator name. None is checked locally, so an unknown target id is still sent.
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.Transfer_CustomerRequest = New Global.RenvoDex.RenvodexLiveServiceReference.Transfer_CustomerRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            inValue.sCustomerReference = sCustomerReference
            inValue.intToAccountID = intToAccountID
            inValue.sOperatorName = sOperatorName
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.Transfer_CustomerResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).Transfer_Customer(inValue)
            ' Only a Boolean comes back, so the caller learns whether the service accepted the
            ' transfer but gets no detail on why it did not.
            Return retVal.Transfer_CustomerResult
        End Function
        
        ''' <summary>
        ''' Plain-named, sharing the name with the reference-based overload below.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function List_CustomerRefunds(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.List_CustomerRefundsRequest) As Global.RenvoDex.RenvodexLiveServiceReference.List_CustomerRefundsResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.List_CustomerRefunds
            Return MyBase.Channel.List_CustomerRefunds(request)
        End Function
        
        ''' <summary>
        ''' Refunds are selected by sCustomerReference alone.
        ''' </summary>
        Public Function List_CustomerRefunds(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials, ByVal sCustomerReference As String) As Global.RenvoDex.RenvodexLiveServiceReference.stCustomerRefund()
            ' The request holds the credentials and the one reference, with no date range or
            ' flags.
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.List_CustomerRefundsRequest = New Global.RenvoDex.RenvodexLiveServiceReference.List_CustomerRefundsRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            inValue.sCustomerReference = sCustomerReference
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.List_CustomerRefundsResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).List_CustomerRefunds(inValue)
            Return retVal.List_CustomerRefundsResult
        End Function
        
        ''' <summary>
        ''' Plain-named. Calling this form directly skips the Pointer write-back that the overload
        ''' below performs.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function Submit_DDR(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.Submit_DDRRequest) As Global.RenvoDex.RenvodexLiveServiceReference.Submit_DDRResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.Submit_DDR
            Return MyBase.Channel.Submit_DDR(request)
        End Function
        
        ''' <summary>
        ''' The stDDR and Pointer are sent in one request. Errors come back as data in the returned
        ''' array rather than as exceptions.
        ''' </summary>
        Public Function Submit_DDR(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials, ByVal oDDR As Global.RenvoDex.RenvodexLiveServiceReference.stDDR, ByRef Pointer As Integer) As Global.RenvoDex.RenvodexLiveServiceReference.stDataError()
            ' Three fields are filled: credentials, the stDDR and Pointer. The stDDR is sent as
            ' built by the caller, with no validation here.
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.Submit_DDRRequest = New Global.RenvoDex.RenvodexLiveServiceReference.Submit_DDRRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            inValue.oDDR = oDDR
            ' The incoming Pointer is sent as the caller holds it. A variable reused across calls
            ' carries the previous response's value into this request.
            inValue.Pointer = Pointer
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.Submit_DDRResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).Submit_DDR(inValue)
            ' Same ByRef rule as Submit_ActionRequest. The caller's Pointer changes only after a
            ' successful round trip and always takes the response's value; a thrown exception
            ' leaves it as passed.
            Pointer = retVal.Pointer
            ' Errors are returned only after Pointer has been updated, so on a successful round
            ' trip both outputs are set before the caller inspects either.
            Return retVal.Submit_DDRResult
        End Function
        
        ''' <summary>
        ''' Plain-named, so List_DDRByReference has a request overload on the class.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function List_DDRByReference(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.List_DDRByReferenceRequest) As Global.RenvoDex.RenvodexLiveServiceReference.List_DDRByReferenceResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.List_DDRByReference
            Return MyBase.Channel.List_DDRByReference(request)
        End Function
        
        ''' <summary>
        ''' Lists stDDR records for one customer reference.
        ''' </summary>
        Public Function List_DDRByReference(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials, ByVal sCustomerReference As String) As Global.RenvoDex.RenvodexLiveServiceReference.stDDR()
            ' Only credentials and one customer reference are sent. The result is an array, so a
            ' reference with several stDDR records returns them all.
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.List_DDRByReferenceRequest = New Global.RenvoDex.RenvodexLiveServiceReference.List_DDRByReferenceRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            inValue.sCustomerReference = sCustomerReference
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.List_DDRByReferenceResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).List_DDRByReference(inValue)
            Return retVal.List_DDRByReferenceResult
        End Function
        
        ''' <summary>
        ''' Plain-named; this is the filtered counterpart of List_DDRByAccount.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function List_DDRByRange(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.List_DDRByRangeRequest) As Global.RenvoDex.RenvodexLiveServiceReference.List_DDRByRangeResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.List_DDRByRange
            Return MyBase.Channel.List_DDRByRange(request)
        End Function
        
        ''' <summary>
        ''' Processed and Rejected are both always sent. There is no way here to leave either flag
        ''' out of the filter.
        ''' </summary>
        Public Function List_DDRByRange(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials, ByVal DateFrom As Global.RenvoDex.RenvodexLiveServiceReference.stDate, ByVal DateTo As Global.RenvoDex.RenvodexLiveServiceReference.stDate, ByVal Processed As Boolean, ByVal Rejected As Boolean) As Global.RenvoDex.RenvodexLiveServiceReference.stDDR()
            ' Five fields are set, more than any other list request here: two stDate bounds and
            ' two flags besides the credentials.
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.List_DDRByRangeRequest = New Global.RenvoDex.RenvodexLiveServiceReference.List_DDRByRangeRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            inValue.DateFrom = DateFrom
            inValue.DateTo = DateTo
            inValue.Processed = Processed
            ' Both flags are always sent, each True or False. A caller wanting every status in the
            ' range must choose a flag combination the service treats that way.
            inValue.Rejected = Rejected
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.List_DDRByRangeResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).List_DDRByRange(inValue)
            Return retVal.List_DDRByRangeResult
        End Function
        
        ''' <summary>
        ''' Prefixed, because the overload below takes credentials only.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function RenvodexLiveServiceReference_DataServiceEXSoap_List_DDRByAccount(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.List_DDRByAccountRequest) As Global.RenvoDex.RenvodexLiveServiceReference.List_DDRByAccountResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.List_DDRByAccount
            Return MyBase.Channel.List_DDRByAccount(request)
        End Function
        
        ''' <summary>
        ''' Credentials are the only input, so the service alone decides the scope.
        ''' </summary>
        Public Function List_DDRByAccount(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials) As Global.RenvoDex.RenvodexLiveServiceReference.stDDR()
            ' With no range or flag fields, this sends strictly less than List_DDRByRange and
            ' returns the same stDDR type.
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.List_DDRByAccountRequest = New Global.RenvoDex.RenvodexLiveServiceReference.List_DDRByAccountRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.List_DDRByAccountResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).List_DDRByAccount(inValue)
            Return retVal.List_DDRByAccountResult
        End Function
        
        ''' <summary>
        ''' Plain-named. Like Submit_DDR's message form, calling it directly leaves the caller to
        ''' read Pointer from the response.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function Renew_DDR(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.Renew_DDRRequest) As Global.RenvoDex.RenvodexLiveServiceReference.Renew_DDRResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.Renew_DDR
            Return MyBase.Channel.Renew_DDR(request)
        End Function
        
        ''' <summary>
        ''' Takes an stDDRRenew, not an stDDR, so renewals are built from a separate structure.
        ''' </summary>
        Public Function Renew_DDR(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials, ByVal oDDR As Global.RenvoDex.RenvodexLiveServiceReference.stDDRRenew, ByRef Pointer As Integer) As Global.RenvoDex.RenvodexLiveServiceReference.stDataError()
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.Renew_DDRRequest = New Global.RenvoDex.RenvodexLiveServiceReference.Renew_DDRRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            ' The renewal structure is stored in a field named oDDR, the same field name
            ' Submit_DDR uses, though the type here is stDDRRenew.
            inValue.oDDR = oDDR
            ' As in Submit_DDR, the caller's current Pointer goes out with the request, so its
            ' value before the call matters.
            inValue.Pointer = Pointer
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.Renew_DDRResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).Renew_DDR(inValue)
            ' Pointer is rebound from the response only once the call has returned, so a failed
            ' call leaves the caller's variable untouched. A successful one always replaces it,
            ' whatever the error array holds.
            Pointer = retVal.Pointer
            ' The stDataError array is returned last, after Pointer has already taken the
            ' response's value.
            Return retVal.Renew_DDRResult
        End Function
        
        ''' <summary>
        ''' Prefixed, because the overload below takes credentials only.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function RenvodexLiveServiceReference_DataServiceEXSoap_TermsAndConditions(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.TermsAndConditionsRequest) As Global.RenvoDex.RenvodexLiveServiceReference.TermsAndConditionsResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.TermsAndConditions
            Return MyBase.Channel.TermsAndConditions(request)
        End Function
        
        ''' <summary>
        ''' Credentials only; the text is returned as a plain string.
        ''' </summary>
        Public Function TermsAndConditions(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials) As String
            ' Only credentials are set. The text returned depends on nothing else the caller can
            ' pass.
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.TermsAndConditionsRequest = New Global.RenvoDex.RenvodexLiveServiceReference.TermsAndConditionsRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.TermsAndConditionsResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).TermsAndConditions(inValue)
            ' The string is returned as received, with no trimming or Nothing check.
            Return retVal.TermsAndConditionsResult
        End Function
        
        ''' <summary>
        ''' Plain-named. Calling this directly returns the whole response, so the caller reads both
        ''' the Debits field and the result field from it.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function Submit_DebitRequests(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.Submit_DebitRequestsRequest) As Global.RenvoDex.RenvodexLiveServiceReference.Submit_DebitRequestsResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.Submit_DebitRequests
            Return MyBase.Channel.Submit_DebitRequests(request)
        End Function
        
        ''' <summary>
        ''' The caller's Debits array is placed in the request as is; the ByRef write-back happens
        ''' only after the call returns.
        ''' </summary>
        Public Function Submit_DebitRequests(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials, ByRef Debits() As Global.RenvoDex.RenvodexLiveServiceReference.stDebitRequest) As Global.RenvoDex.RenvodexLiveServiceReference.stDebitRequest()
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.Submit_DebitRequestsRequest = New Global.RenvoDex.RenvodexLiveServiceReference.Submit_DebitRequestsRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            ' The array reference is placed in the request before the call. Whether the channel
            ' changes that array's contents is up to the channel, but the caller's variable is
            ' rebound afterwards regardless.
            inValue.Debits = Debits
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.Submit_DebitRequestsResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).Submit_DebitRequests(inValue)
            ' Debits is ByRef, so the caller's array variable is rebound to the array the response
            ' carries. Any other variable still pointing at the array that was sent keeps the old
            ' one. The rebinding happens only after a successful call; a thrown exception leaves
            ' the caller's variable as it was.
            Debits = retVal.Debits
            ' Two arrays come back from one call: the rebound Debits and this separate result. The
            ' wrapper neither merges nor compares them, so callers must pick which one they read.
            Return retVal.Submit_DebitRequestsResult
        End Function
        
        ''' <summary>
        ''' Plain-named. It shares Submit_DebitRequests' request shape and ByRef pattern.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function Get_DebitRequestStatus(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.Get_DebitRequestStatusRequest) As Global.RenvoDex.RenvodexLiveServiceReference.Get_DebitRequestStatusResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.Get_DebitRequestStatus
            Return MyBase.Channel.Get_DebitRequestStatus(request)
        End Function
        
        ''' <summary>
        ''' Sends the caller's current Debits array to ask for its status; the same ByRef write-back
        ''' applies.
        ''' </summary>
        Public Function Get_DebitRequestStatus(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials, ByRef Debits() As Global.RenvoDex.RenvodexLiveServiceReference.stDebitRequest) As Global.RenvoDex.RenvodexLiveServiceReference.stDebitRequest()
            ' The request takes the same two fields as Submit_DebitRequests: credentials and the
            ' Debits array.
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.Get_DebitRequestStatusRequest = New Global.RenvoDex.RenvodexLiveServiceReference.Get_DebitRequestStatusRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            inValue.Debits = Debits
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.Get_DebitRequestStatusResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).Get_DebitRequestStatus(inValue)
            ' Same ByRef rule as Submit_DebitRequests. The caller's Debits variable is replaced by
            ' the response's array only when the call returns normally.
            Debits = retVal.Debits
            ' The status result is returned apart from the rebound Debits array. Nothing here
            ' checks that the two line up.
            Return retVal.Get_DebitRequestStatusResult
        End Function
        
        ''' <summary>
        ''' Plain-named, so Validate_CreditCard accepts a ready request on the class.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function Validate_CreditCard(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.Validate_CreditCardRequest) As Global.RenvoDex.RenvodexLiveServiceReference.Validate_CreditCardResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.Validate_CreditCard
            Return MyBase.Channel.Validate_CreditCard(request)
        End Function
        
        ''' <summary>
        ''' sCardNumber is sent as the caller gives it. No trimming, digit filtering or length check
        ''' happens locally.
        ''' </summary>
        Public Function Validate_CreditCard(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials, ByVal sCardNumber As String) As Boolean
            ' The card number travels in the request alongside the credentials. It is never stored
            ' in this class beyond the request object for this call.
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.Validate_CreditCardRequest = New Global.RenvoDex.RenvodexLiveServiceReference.Validate_CreditCardRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            inValue.sCardNumber = sCardNumber
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.Validate_CreditCardResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).Validate_CreditCard(inValue)
            ' True or False is the service's verdict. A channel failure throws instead, so False
            ' always means the service answered.
            Return retVal.Validate_CreditCardResult
        End Function
        
        ''' <summary>
        ''' Plain-named, like Validate_CreditCard, whose pattern it follows.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function Validate_BSB(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.Validate_BSBRequest) As Global.RenvoDex.RenvodexLiveServiceReference.Validate_BSBResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.Validate_BSB
            Return MyBase.Channel.Validate_BSB(request)
        End Function
        
        ''' <summary>
        ''' sBSBNumber is sent exactly as passed; any format check is left to the service.
        ''' </summary>
        Public Function Validate_BSB(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials, ByVal sBSBNumber As String) As Boolean
            ' The BSB string goes into the request unchanged. Ddr.Bsb is also a String, so no
            ' conversion is needed to send it.
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.Validate_BSBRequest = New Global.RenvoDex.RenvodexLiveServiceReference.Validate_BSBRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            inValue.sBSBNumber = sBSBNumber
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.Validate_BSBResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).Validate_BSB(inValue)
            Return retVal.Validate_BSBResult
        End Function
        
        ''' <summary>
        ''' Plain-named. SendMessage can be called with a ready SendMessageRequest directly.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function SendMessage(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.SendMessageRequest) As Global.RenvoDex.RenvodexLiveServiceReference.SendMessageResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.SendMessage
            Return MyBase.Channel.SendMessage(request)
        End Function
        
        ''' <summary>
        ''' The message text and customer reference go out unchanged. A channel failure throws
        ''' rather than returning False.
        ''' </summary>
        Public Function SendMessage(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials, ByVal sCustomerReference As String, ByVal sMessage As String) As Boolean
            ' Three fields are set: credentials, the reference that picks the customer, and the
            ' message text.
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.SendMessageRequest = New Global.RenvoDex.RenvodexLiveServiceReference.SendMessageRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            inValue.sCustomerReference = sCustomerReference
            inValue.sMessage = sMessage
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.SendMessageResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).SendMessage(inValue)
            ' The Boolean is returned unchanged. Nothing is retried or logged here when it is
            ' False.
            Return retVal.SendMessageResult
        End Function
        
        ''' <summary>
        ''' Plain-named. This is one of three settlement-date queries taking stDate values.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function List_ClientSettlementPaymentsForDate(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.List_ClientSettlementPaymentsForDateRequest) As Global.RenvoDex.RenvodexLiveServiceReference.List_ClientSettlementPaymentsForDateResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.List_ClientSettlementPaymentsForDate
            Return MyBase.Channel.List_ClientSettlementPaymentsForDate(request)
        End Function
        
        ''' <summary>
        ''' Takes one settlement stDate and returns the client-level stSettlementClientPayment
        ''' records for it.
        ''' </summary>
        Public Function List_ClientSettlementPaymentsForDate(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials, ByVal dSettlementDate As Global.RenvoDex.RenvodexLiveServiceReference.stDate) As Global.RenvoDex.RenvodexLiveServiceReference.stSettlementClientPayment()
            ' Only credentials and the single stDate are set. A date taken from
            ' List_SettlementDates can be passed straight in.
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.List_ClientSettlementPaymentsForDateRequest = New Global.RenvoDex.RenvodexLiveServiceReference.List_ClientSettlementPaymentsForDateRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            inValue.dSettlementDate = dSettlementDate
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.List_ClientSettlementPaymentsForDateResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).List_ClientSettlementPaymentsForDate(inValue)
            Return retVal.List_ClientSettlementPaymentsForDateResult
        End Function
        
        ''' <summary>
        ''' Prefixed, because the overload below takes credentials only.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function RenvodexLiveServiceReference_DataServiceEXSoap_List_SettlementDates(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.List_SettlementDatesRequest) As Global.RenvoDex.RenvodexLiveServiceReference.List_SettlementDatesResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.List_SettlementDates
            Return MyBase.Channel.List_SettlementDates(request)
        End Function
        
        ''' <summary>
        ''' Credentials only; returns the settlement dates as stDate values, which the date-based
        ''' settlement calls accept directly.
        ''' </summary>
        Public Function List_SettlementDates(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials) As Global.RenvoDex.RenvodexLiveServiceReference.stDate()
            ' One field request. The dates it returns are the stDate type that the settlement and
            ' tax-invoice calls accept.
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.List_SettlementDatesRequest = New Global.RenvoDex.RenvodexLiveServiceReference.List_SettlementDatesRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.List_SettlementDatesResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).List_SettlementDates(inValue)
            Return retVal.List_SettlementDatesResult
        End Function
        
        ''' <summary>
        ''' Plain-named, sharing its name with the date overload below.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function List_SettlementPaymentsForDate(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.List_SettlementPaymentsForDateRequest) As Global.RenvoDex.RenvodexLiveServiceReference.List_SettlementPaymentsForDateResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.List_SettlementPaymentsForDate
            Return MyBase.Channel.List_SettlementPaymentsForDate(request)
        End Function
        
        ''' <summary>
        ''' Same input as the client form above, but returns stSettlementPayment records.
        ''' </summary>
        Public Function List_SettlementPaymentsForDate(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials, ByVal dSettlementDate As Global.RenvoDex.RenvodexLiveServiceReference.stDate) As Global.RenvoDex.RenvodexLiveServiceReference.stSettlementPayment()
            ' The request has the same fields as List_ClientSettlementPaymentsForDate, but its
            ' type differs, so the two cannot be swapped.
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.List_SettlementPaymentsForDateRequest = New Global.RenvoDex.RenvodexLiveServiceReference.List_SettlementPaymentsForDateRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            inValue.dSettlementDate = dSettlementDate
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.List_SettlementPaymentsForDateResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).List_SettlementPaymentsForDate(inValue)
            Return retVal.List_SettlementPaymentsForDateResult
        End Function
        
        ''' <summary>
        ''' Plain-named, the range counterpart of List_SettlementPaymentsForDate.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function List_SettlementPaymentsForRange(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.List_SettlementPaymentsForRangeRequest) As Global.RenvoDex.RenvodexLiveServiceReference.List_SettlementPaymentsForRangeResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.List_SettlementPaymentsForRange
            Return MyBase.Channel.List_SettlementPaymentsForRange(request)
        End Function
        
        ''' <summary>
        ''' The stDate bounds are sent without an order check.
        ''' </summary>
        Public Function List_SettlementPaymentsForRange(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials, ByVal dDateFrom As Global.RenvoDex.RenvodexLiveServiceReference.stDate, ByVal dDateTo As Global.RenvoDex.RenvodexLiveServiceReference.stDate) As Global.RenvoDex.RenvodexLiveServiceReference.stSettlementPayment()
            ' Both bounds are copied as given. The result uses the same stSettlementPayment type
            ' as the single-date call, so one handler can serve both.
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.List_SettlementPaymentsForRangeRequest = New Global.RenvoDex.RenvodexLiveServiceReference.List_SettlementPaymentsForRangeRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            inValue.dDateFrom = dDateFrom
            inValue.dDateTo = dDateTo
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.List_SettlementPaymentsForRangeResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).List_SettlementPaymentsForRange(inValue)
            Return retVal.List_SettlementPaymentsForRangeResult
        End Function
        
        ''' <summary>
        ''' Plain-named. It returns the same stSettlementPayment type as the settlement-date calls.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function List_UnClearedSettlementPayments(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.List_UnClearedSettlementPaymentsRequest) As Global.RenvoDex.RenvodexLiveServiceReference.List_UnClearedSettlementPaymentsResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.List_UnClearedSettlementPayments
            Return MyBase.Channel.List_UnClearedSettlementPayments(request)
        End Function
        
        ''' <summary>
        ''' Active is sent as given; no filtering happens in this wrapper.
        ''' </summary>
        Public Function List_UnClearedSettlementPayments(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials, ByVal Active As Boolean) As Global.RenvoDex.RenvodexLiveServiceReference.stSettlementPayment()
            ' Only credentials and the Active flag are set. No date narrows this query.
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.List_UnClearedSettlementPaymentsRequest = New Global.RenvoDex.RenvodexLiveServiceReference.List_UnClearedSettlementPaymentsRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            inValue.Active = Active
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.List_UnClearedSettlementPaymentsResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).List_UnClearedSettlementPayments(inValue)
            Return retVal.List_UnClearedSettlementPaymentsResult
        End Function
        
        ''' <summary>
        ''' Plain-named. This is the first operation here whose date parameter is a System Date.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function List_NetRevenueForDate(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.List_NetRevenueForDateRequest) As Global.RenvoDex.RenvodexLiveServiceReference.List_NetRevenueForDateResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.List_NetRevenueForDate
            Return MyBase.Channel.List_NetRevenueForDate(request)
        End Function
        
        ''' <summary>
        ''' SettlementDate is a System Date here, unlike the stDate structures the other date-taking
        ''' operations send. Callers mixing both kinds must convert between them themselves.
        ''' </summary>
        Public Function List_NetRevenueForDate(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials, ByVal SettlementDate As Date) As Global.RenvoDex.RenvodexLiveServiceReference.stNetRevenue()
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.List_NetRevenueForDateRequest = New Global.RenvoDex.RenvodexLiveServiceReference.List_NetRevenueForDateRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            ' The Date value is copied as given, including its time part and Kind. Nothing here
            ' strips the time or converts time zones.
            inValue.SettlementDate = SettlementDate
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.List_NetRevenueForDateResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).List_NetRevenueForDate(inValue)
            Return retVal.List_NetRevenueForDateResult
        End Function
        
        ''' <summary>
        ''' Plain-named, the range counterpart of List_NetRevenueForDate.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function List_NetRevenueForDateRange(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.List_NetRevenueForDateRangeRequest) As Global.RenvoDex.RenvodexLiveServiceReference.List_NetRevenueForDateRangeResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.List_NetRevenueForDateRange
            Return MyBase.Channel.List_NetRevenueForDateRange(request)
        End Function
        
        ''' <summary>
        ''' Both ends of the range are System Date values, not stDate. Their order is not checked,
        ''' so a reversed range is sent as is.
        ''' </summary>
        Public Function List_NetRevenueForDateRange(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials, ByVal SettlementDateFrom As Date, ByVal SettlementDateTo As Date) As Global.RenvoDex.RenvodexLiveServiceReference.stNetRevenue()
            ' Two Date bounds are set next to the credentials, as copied values, with no
            ' truncation to whole days.
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.List_NetRevenueForDateRangeRequest = New Global.RenvoDex.RenvodexLiveServiceReference.List_NetRevenueForDateRangeRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            inValue.SettlementDateFrom = SettlementDateFrom
            inValue.SettlementDateTo = SettlementDateTo
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.List_NetRevenueForDateRangeResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).List_NetRevenueForDateRange(inValue)
            Return retVal.List_NetRevenueForDateRangeResult
        End Function
        
        ''' <summary>
        ''' Plain-named, the last operation of the contract, and it takes an stDate rather than a
        ''' System Date.
        ''' </summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Function Get_TaxInvoice(ByVal request As Global.RenvoDex.RenvodexLiveServiceReference.Get_TaxInvoiceRequest) As Global.RenvoDex.RenvodexLiveServiceReference.Get_TaxInvoiceResponse Implements Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap.Get_TaxInvoice
            Return MyBase.Channel.Get_TaxInvoice(request)
        End Function
        
        ''' <summary>
        ''' Despite the singular name, the result is an array of stTaxInvoice for the given
        ''' settlement stDate.
        ''' </summary>
        Public Function Get_TaxInvoice(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexLiveServiceReference.InterLinkCredentials, ByVal SettlementDate As Global.RenvoDex.RenvodexLiveServiceReference.stDate) As Global.RenvoDex.RenvodexLiveServiceReference.stTaxInvoice()
            ' The request holds the credentials and one settlement stDate, so dates from
            ' List_SettlementDates fit without conversion.
            Dim inValue As Global.RenvoDex.RenvodexLiveServiceReference.Get_TaxInvoiceRequest = New Global.RenvoDex.RenvodexLiveServiceReference.Get_TaxInvoiceRequest()
            inValue.InterLinkCredentials = InterLinkCredentials
            inValue.SettlementDate = SettlementDate
            Dim retVal As Global.RenvoDex.RenvodexLiveServiceReference.Get_TaxInvoiceResponse = CType(Me,Global.RenvoDex.RenvodexLiveServiceReference.DataServiceEXSoap).Get_TaxInvoice(inValue)
            ' The stTaxInvoice array is returned as received. A date with no invoices yields
            ' whatever the service sends, passed through unchanged.
            Return retVal.Get_TaxInvoiceResult
        End Function
    End Class
End Namespace
