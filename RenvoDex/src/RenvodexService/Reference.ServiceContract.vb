Option Strict Off
Option Explicit On

Imports System.ServiceModel

' The service contract and the message classes that DataServiceEXSoapClient.vb calls, generated from the
' client the same way as the sibling pieces Reference.N.vb.
Namespace RenvodexService

    ''' <summary>
    ''' Describes to WCF the SOAP service that the client proxy calls: one shared XML namespace, an
    ''' interface listing the operations, and the message classes those operations send and receive.
    ''' A call begins with the caller filling a request object, which here holds only an
    ''' InterLinkCredentials value. The channel writes that value as a SOAP header inside a body
    ''' wrapper named after the operation and sends it with a namespaced action. The XmlSerializer
    ''' then reads the reply into a response object that holds a single result field. Every
    ''' attribute reads the same constant, so element names, header names and action strings stay
    ''' consistent and must match what the service expects.
    ''' </summary>
    Friend Module ServiceNamespace
        ''' <summary>
        ''' This value is put in front of each operation name to form its SOAPAction, and it is the
        ''' XML namespace of every wrapper, header and body member below. Because it already ends in
        ''' a slash, the concatenation adds no separator: the action is this text followed directly
        ''' by the operation name. It has to be a Const because attribute arguments must be constant
        ''' expressions. Editing it changes every element name and action at once, but not the
        ''' address messages are sent to.
        ''' </summary>
        Friend Const Ns As String = "https://interlink-test.ffarenvodex.com.au/"
    End Module

    ''' <summary>
    ''' ConfigurationName is the string a client endpoint's contract setting must use to bind to
    ''' this interface, independent of the VB interface name. Namespace sets the default namespace
    ''' for the contract and its messages. Because it is the same constant used in each action, the
    ''' two cannot drift apart.
    ''' </summary>
    <ServiceContract([Namespace]:=Ns, ConfigurationName:="RenvodexService.DataServiceEXSoap")>
    Public Interface DataServiceEXSoap
        ''' <summary>
        ''' ReplyAction "*" lets the proxy accept a reply with any action header instead of
        ''' requiring one specific string. XmlSerializerFormat makes the operation use XmlSerializer
        ''' rather than the data contract serializer, so the System.Xml.Serialization attributes on
        ''' the message classes take effect. SupportFaults lets SOAP faults be read with the same
        ''' serializer. HelloWorld sends no arguments, so no credentials header goes with it.
        ''' </summary>
        <OperationContract(Action:=Ns & "HelloWorld", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function HelloWorld() As String
        ''' <summary>
        ''' Test_Login and HelloWorld take plain parameters rather than a message class. Here the
        ''' client ID and password are written as elements of a body wrapper named after the
        ''' operation, not as a SOAP header. WCF does not allow an operation to mix plain parameters
        ''' with message contract types.
        ''' </summary>
        <OperationContract(Action:=Ns & "Test_Login", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function Test_Login(ByVal intClientID As Integer, ByVal sPassword As String) As Boolean
        ''' <summary>
        ''' Every operation from Test_Connection onward takes exactly one request message class and
        ''' returns exactly one response message class. That is what lets the credentials travel as
        ''' a header rather than in the body.
        ''' </summary>
        <OperationContract(Action:=Ns & "Test_Connection", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function Test_Connection(ByVal request As Test_ConnectionRequest) As Test_ConnectionResponse
        ''' <summary>
        ''' The reply is an array of stDataError values rather than a Boolean. Update_Customer
        ''' further down replies with the same shape.
        ''' </summary>
        <OperationContract(Action:=Ns & "Update_ClientAccount", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function Update_ClientAccount(ByVal request As Update_ClientAccountRequest) As Update_ClientAccountResponse
        ''' <summary>
        ''' Get_ClientAccount sends nothing but the credentials header. Its reply holds one
        ''' stClientAccount, not an array.
        ''' </summary>
        <OperationContract(Action:=Ns & "Get_ClientAccount", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function Get_ClientAccount(ByVal request As Get_ClientAccountRequest) As Get_ClientAccountResponse
        ''' <summary>
        ''' List_BillingPeriods, List_ActionRequestTypes, List_BankAccountTypes and
        ''' List_ActionOptions all reply with stNameValue arrays, so code reading one can read the
        ''' others the same way.
        ''' </summary>
        <OperationContract(Action:=Ns & "List_BillingPeriods", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function List_BillingPeriods(ByVal request As List_BillingPeriodsRequest) As List_BillingPeriodsResponse
        ''' <summary>
        ''' List_Customers, List_CustomersByUpdated and List_NewCustomers all return
        ''' stCustomerDetail arrays. Get_Customer returns one stCustomerDetail of that same type.
        ''' </summary>
        <OperationContract(Action:=Ns & "List_Customers", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function List_Customers(ByVal request As List_CustomersRequest) As List_CustomersResponse
        <OperationContract(Action:=Ns & "List_CustomersByUpdated", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function List_CustomersByUpdated(ByVal request As List_CustomersByUpdatedRequest) As List_CustomersByUpdatedResponse
        ''' <summary>
        ''' The two overdue operations share the stOverdueCustomer result type. The plain variant's
        ''' request carries only the credentials header.
        ''' </summary>
        <OperationContract(Action:=Ns & "List_OverdueCustomers", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function List_OverdueCustomers(ByVal request As List_OverdueCustomersRequest) As List_OverdueCustomersResponse
        <OperationContract(Action:=Ns & "List_OverdueCustomersByRange", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function List_OverdueCustomersByRange(ByVal request As List_OverdueCustomersByRangeRequest) As List_OverdueCustomersByRangeResponse
        <OperationContract(Action:=Ns & "List_NewCustomers", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function List_NewCustomers(ByVal request As List_NewCustomersRequest) As List_NewCustomersResponse
        <OperationContract(Action:=Ns & "List_SuspendedCustomers", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function List_SuspendedCustomers(ByVal request As List_SuspendedCustomersRequest) As List_SuspendedCustomersResponse
        <OperationContract(Action:=Ns & "List_VariationCustomers", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function List_VariationCustomers(ByVal request As List_VariationCustomersRequest) As List_VariationCustomersResponse
        ''' <summary>
        ''' List_CustomerReferences and Update_CustomerReferences both reply with
        ''' stCustomerReference arrays. After an update, its reply can be read with the same code as
        ''' the list.
        ''' </summary>
        <OperationContract(Action:=Ns & "List_CustomerReferences", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function List_CustomerReferences(ByVal request As List_CustomerReferencesRequest) As List_CustomerReferencesResponse
        <OperationContract(Action:=Ns & "Update_CustomerReferences", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function Update_CustomerReferences(ByVal request As Update_CustomerReferencesRequest) As Update_CustomerReferencesResponse
        ''' <summary>
        ''' The reply is a single string, which is Nothing on a fresh response object until a reply
        ''' fills it.
        ''' </summary>
        <OperationContract(Action:=Ns & "Get_WebExpressURL", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function Get_WebExpressURL(ByVal request As Get_WebExpressURLRequest) As Get_WebExpressURLResponse
        ''' <summary>
        ''' Submit_ActionRequest pairs with the three action-request listing operations that follow.
        ''' All three reply with stActionRequest arrays.
        ''' </summary>
        <OperationContract(Action:=Ns & "Submit_ActionRequest", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function Submit_ActionRequest(ByVal request As Submit_ActionRequestRequest) As Submit_ActionRequestResponse
        <OperationContract(Action:=Ns & "List_ActionRequests", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function List_ActionRequests(ByVal request As List_ActionRequestsRequest) As List_ActionRequestsResponse
        <OperationContract(Action:=Ns & "List_AccountActionRequests", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function List_AccountActionRequests(ByVal request As List_AccountActionRequestsRequest) As List_AccountActionRequestsResponse
        <OperationContract(Action:=Ns & "List_ActionRequestsByRange", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function List_ActionRequestsByRange(ByVal request As List_ActionRequestsByRangeRequest) As List_ActionRequestsByRangeResponse
        <OperationContract(Action:=Ns & "List_ActionRequestTypes", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function List_ActionRequestTypes(ByVal request As List_ActionRequestTypesRequest) As List_ActionRequestTypesResponse
        <OperationContract(Action:=Ns & "List_BankAccountTypes", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function List_BankAccountTypes(ByVal request As List_BankAccountTypesRequest) As List_BankAccountTypesResponse
        <OperationContract(Action:=Ns & "List_ActionOptions", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function List_ActionOptions(ByVal request As List_ActionOptionsRequest) As List_ActionOptionsResponse
        ''' <summary>
        ''' Delete_ActionRequest, Transfer_Customer, Validate_CreditCard, Validate_BSB and
        ''' SendMessage each reply with one Boolean in their response class.
        ''' </summary>
        <OperationContract(Action:=Ns & "Delete_ActionRequest", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function Delete_ActionRequest(ByVal request As Delete_ActionRequestRequest) As Delete_ActionRequestResponse
        ''' <summary>
        ''' Get_CompanyDetails sends only the credentials header and replies with one
        ''' stCompanyDetails.
        ''' </summary>
        <OperationContract(Action:=Ns & "Get_CompanyDetails", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function Get_CompanyDetails(ByVal request As Get_CompanyDetailsRequest) As Get_CompanyDetailsResponse
        ''' <summary>
        ''' List_ClientAccounts replies with stAccounts items. List_ClientCustomers replies with
        ''' stGroupCustomer items, a different type from the stCustomerDetail used by the other
        ''' customer lists.
        ''' </summary>
        <OperationContract(Action:=Ns & "List_ClientAccounts", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function List_ClientAccounts(ByVal request As List_ClientAccountsRequest) As List_ClientAccountsResponse
        <OperationContract(Action:=Ns & "List_ClientCustomers", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function List_ClientCustomers(ByVal request As List_ClientCustomersRequest) As List_ClientCustomersResponse
        <OperationContract(Action:=Ns & "Update_Customer", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function Update_Customer(ByVal request As Update_CustomerRequest) As Update_CustomerResponse
        <OperationContract(Action:=Ns & "Get_Customer", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function Get_Customer(ByVal request As Get_CustomerRequest) As Get_CustomerResponse
        ''' <summary>
        ''' The four payment-listing operations from here down all reply with stCustomerPayment
        ''' arrays, so one reader can serve all of them.
        ''' </summary>
        <OperationContract(Action:=Ns & "List_CustomerPayments", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function List_CustomerPayments(ByVal request As List_CustomerPaymentsRequest) As List_CustomerPaymentsResponse
        <OperationContract(Action:=Ns & "List_CustomerPaymentsCleared", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function List_CustomerPaymentsCleared(ByVal request As List_CustomerPaymentsClearedRequest) As List_CustomerPaymentsClearedResponse
        <OperationContract(Action:=Ns & "List_CustomerPaymentsForCurrentContract", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function List_CustomerPaymentsForCurrentContract(ByVal request As List_CustomerPaymentsForCurrentContractRequest) As List_CustomerPaymentsForCurrentContractResponse
        <OperationContract(Action:=Ns & "List_CustomerPaymentsForCurrentContractCleared", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function List_CustomerPaymentsForCurrentContractCleared(ByVal request As List_CustomerPaymentsForCurrentContractClearedRequest) As List_CustomerPaymentsForCurrentContractClearedResponse
        <OperationContract(Action:=Ns & "Transfer_Customer", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function Transfer_Customer(ByVal request As Transfer_CustomerRequest) As Transfer_CustomerResponse
        <OperationContract(Action:=Ns & "List_CustomerRefunds", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function List_CustomerRefunds(ByVal request As List_CustomerRefundsRequest) As List_CustomerRefundsResponse
        ''' <summary>
        ''' Submit_DDR is followed by three DDR listings (by reference, by range, by account), which
        ''' all reply with stDDR arrays.
        ''' </summary>
        <OperationContract(Action:=Ns & "Submit_DDR", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function Submit_DDR(ByVal request As Submit_DDRRequest) As Submit_DDRResponse
        <OperationContract(Action:=Ns & "List_DDRByReference", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function List_DDRByReference(ByVal request As List_DDRByReferenceRequest) As List_DDRByReferenceResponse
        <OperationContract(Action:=Ns & "List_DDRByRange", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function List_DDRByRange(ByVal request As List_DDRByRangeRequest) As List_DDRByRangeResponse
        <OperationContract(Action:=Ns & "List_DDRByAccount", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function List_DDRByAccount(ByVal request As List_DDRByAccountRequest) As List_DDRByAccountResponse
        <OperationContract(Action:=Ns & "Renew_DDR", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function Renew_DDR(ByVal request As Renew_DDRRequest) As Renew_DDRResponse
        ''' <summary>
        ''' TermsAndConditions sends only the credentials header and replies with one string.
        ''' </summary>
        <OperationContract(Action:=Ns & "TermsAndConditions", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function TermsAndConditions(ByVal request As TermsAndConditionsRequest) As TermsAndConditionsResponse
        ''' <summary>
        ''' Like every operation in this interface, the action is the namespace constant followed by
        ''' the operation name. The string must match exactly what the service expects, whatever the
        ''' VB method is called.
        ''' </summary>
        <OperationContract(Action:=Ns & "Submit_DebitRequests", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function Submit_DebitRequests(ByVal request As Submit_DebitRequestsRequest) As Submit_DebitRequestsResponse
        <OperationContract(Action:=Ns & "Get_DebitRequestStatus", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function Get_DebitRequestStatus(ByVal request As Get_DebitRequestStatusRequest) As Get_DebitRequestStatusResponse
        <OperationContract(Action:=Ns & "Validate_CreditCard", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function Validate_CreditCard(ByVal request As Validate_CreditCardRequest) As Validate_CreditCardResponse
        <OperationContract(Action:=Ns & "Validate_BSB", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function Validate_BSB(ByVal request As Validate_BSBRequest) As Validate_BSBResponse
        <OperationContract(Action:=Ns & "SendMessage", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function SendMessage(ByVal request As SendMessageRequest) As SendMessageResponse
        ''' <summary>
        ''' The client settlement listing replies with stSettlementClientPayment items. The date,
        ''' range and uncleared listings below reply with stSettlementPayment items, a separate
        ''' type.
        ''' </summary>
        <OperationContract(Action:=Ns & "List_ClientSettlementPaymentsForDate", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function List_ClientSettlementPaymentsForDate(ByVal request As List_ClientSettlementPaymentsForDateRequest) As List_ClientSettlementPaymentsForDateResponse
        ''' <summary>
        ''' List_SettlementDates sends only the credentials header and replies with an stDate array.
        ''' </summary>
        <OperationContract(Action:=Ns & "List_SettlementDates", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function List_SettlementDates(ByVal request As List_SettlementDatesRequest) As List_SettlementDatesResponse
        <OperationContract(Action:=Ns & "List_SettlementPaymentsForDate", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function List_SettlementPaymentsForDate(ByVal request As List_SettlementPaymentsForDateRequest) As List_SettlementPaymentsForDateResponse
        <OperationContract(Action:=Ns & "List_SettlementPaymentsForRange", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function List_SettlementPaymentsForRange(ByVal request As List_SettlementPaymentsForRangeRequest) As List_SettlementPaymentsForRangeResponse
        <OperationContract(Action:=Ns & "List_UnClearedSettlementPayments", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function List_UnClearedSettlementPayments(ByVal request As List_UnClearedSettlementPaymentsRequest) As List_UnClearedSettlementPaymentsResponse
        ''' <summary>
        ''' Both net revenue listings reply with stNetRevenue arrays.
        ''' </summary>
        <OperationContract(Action:=Ns & "List_NetRevenueForDate", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function List_NetRevenueForDate(ByVal request As List_NetRevenueForDateRequest) As List_NetRevenueForDateResponse
        <OperationContract(Action:=Ns & "List_NetRevenueForDateRange", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function List_NetRevenueForDateRange(ByVal request As List_NetRevenueForDateRangeRequest) As List_NetRevenueForDateRangeResponse
        ''' <summary>
        ''' Get_TaxInvoice returns an array of stTaxInvoice even though its name reads as a single
        ''' fetch.
        ''' </summary>
        <OperationContract(Action:=Ns & "Get_TaxInvoice", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function Get_TaxInvoice(ByVal request As Get_TaxInvoiceRequest) As Get_TaxInvoiceResponse
    End Interface

    ''' <summary>
    ''' The reply body must be an element named Update_ClientAccountResponse in the namespace
    ''' constant, because IsWrapped True requires that wrapper around the result. Each response
    ''' class below follows the same pattern: the operation name plus "Response".
    ''' </summary>
    <MessageContract(WrapperName:="Update_ClientAccountResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class Update_ClientAccountResponse
        ''' <summary>
        ''' Order 0 puts this member first in the wrapper, and it is the only member. XmlArrayItem
        ''' IsNullable False means the array's items are written as plain elements, without xsi:nil
        ''' markers. With no ElementName given, each item element takes its name from the
        ''' stDataError type.
        ''' </summary>
        <MessageBodyMember([Namespace]:=Ns, Order:=0), System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=False)> Public Update_ClientAccountResult As stDataError()
        ''' <summary>
        ''' The runtime uses this parameterless constructor to create an empty instance before
        ''' filling fields from the incoming reply. On a new instance the array field is Nothing, so
        ''' callers should test for Nothing before reading Length.
        ''' </summary>
        Public Sub New()
        End Sub
        ''' <summary>
        ''' This constructor stores the array reference as given. The caller and this object then
        ''' share the same array.
        ''' </summary>
        Public Sub New(ByVal Update_ClientAccountResult As stDataError())
            Me.Update_ClientAccountResult = Update_ClientAccountResult
        End Sub
    End Class

    ''' <summary>
    ''' Request wrappers are named after the operation itself, without a suffix. This class has no
    ''' body members, so the body is an empty Get_ClientAccount element and the only input the
    ''' service receives is the header.
    ''' </summary>
    <MessageContract(WrapperName:="Get_ClientAccount", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class Get_ClientAccountRequest
        ''' <summary>
        ''' MessageHeader sends this object as a SOAP header element in the namespace constant
        ''' rather than inside the body wrapper. A new instance leaves it Nothing until the caller
        ''' sets it.
        ''' </summary>
        <MessageHeader([Namespace]:=Ns)> Public InterLinkCredentials As InterLinkCredentials
        Public Sub New()
        End Sub
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials)
            Me.InterLinkCredentials = InterLinkCredentials
        End Sub
    End Class

    ''' <summary>
    ''' The result is a single stClientAccount rather than an array, so it carries no XmlArrayItem
    ''' attribute.
    ''' </summary>
    <MessageContract(WrapperName:="Get_ClientAccountResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class Get_ClientAccountResponse
        <MessageBodyMember([Namespace]:=Ns, Order:=0)> Public Get_ClientAccountResult As stClientAccount
        Public Sub New()
        End Sub
        Public Sub New(ByVal Get_ClientAccountResult As stClientAccount)
            Me.Get_ClientAccountResult = Get_ClientAccountResult
        End Sub
    End Class

    ''' <summary>
    ''' Again only the credentials header is sent, inside an empty List_BillingPeriods body wrapper.
    ''' </summary>
    <MessageContract(WrapperName:="List_BillingPeriods", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class List_BillingPeriodsRequest
        <MessageHeader([Namespace]:=Ns)> Public InterLinkCredentials As InterLinkCredentials
        Public Sub New()
        End Sub
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials)
            Me.InterLinkCredentials = InterLinkCredentials
        End Sub
    End Class

    <MessageContract(WrapperName:="List_BillingPeriodsResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class List_BillingPeriodsResponse
        ''' <summary>
        ''' The same IsNullable False item rule applies as in the other array results. On a new
        ''' instance the field is Nothing rather than an empty array.
        ''' </summary>
        <MessageBodyMember([Namespace]:=Ns, Order:=0), System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=False)> Public List_BillingPeriodsResult As stNameValue()
        Public Sub New()
        End Sub
        Public Sub New(ByVal List_BillingPeriodsResult As stNameValue())
            Me.List_BillingPeriodsResult = List_BillingPeriodsResult
        End Sub
    End Class

    ''' <summary>
    ''' This response has no matching request class in this file. The interface still requires
    ''' List_CustomersRequest for the call.
    ''' </summary>
    <MessageContract(WrapperName:="List_CustomersResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class List_CustomersResponse
        <MessageBodyMember([Namespace]:=Ns, Order:=0), System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=False)> Public List_CustomersResult As stCustomerDetail()
        Public Sub New()
        End Sub
        Public Sub New(ByVal List_CustomersResult As stCustomerDetail())
            Me.List_CustomersResult = List_CustomersResult
        End Sub
    End Class

    ''' <summary>
    ''' This has the same result type as List_CustomersResponse, but its wrapper name differs, and
    ''' that name is what the deserializer matches against the reply.
    ''' </summary>
    <MessageContract(WrapperName:="List_CustomersByUpdatedResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class List_CustomersByUpdatedResponse
        <MessageBodyMember([Namespace]:=Ns, Order:=0), System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=False)> Public List_CustomersByUpdatedResult As stCustomerDetail()
        Public Sub New()
        End Sub
        Public Sub New(ByVal List_CustomersByUpdatedResult As stCustomerDetail())
            Me.List_CustomersByUpdatedResult = List_CustomersByUpdatedResult
        End Sub
    End Class

    ''' <summary>
    ''' The overdue list takes only the credentials header.
    ''' </summary>
    <MessageContract(WrapperName:="List_OverdueCustomers", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class List_OverdueCustomersRequest
        <MessageHeader([Namespace]:=Ns)> Public InterLinkCredentials As InterLinkCredentials
        Public Sub New()
        End Sub
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials)
            Me.InterLinkCredentials = InterLinkCredentials
        End Sub
    End Class

    <MessageContract(WrapperName:="List_OverdueCustomersResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class List_OverdueCustomersResponse
        ''' <summary>
        ''' Both overdue responses hold stOverdueCustomer arrays. Only their wrapper and field names
        ''' differ.
        ''' </summary>
        <MessageBodyMember([Namespace]:=Ns, Order:=0), System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=False)> Public List_OverdueCustomersResult As stOverdueCustomer()
        Public Sub New()
        End Sub
        Public Sub New(ByVal List_OverdueCustomersResult As stOverdueCustomer())
            Me.List_OverdueCustomersResult = List_OverdueCustomersResult
        End Sub
    End Class

    <MessageContract(WrapperName:="List_OverdueCustomersByRangeResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class List_OverdueCustomersByRangeResponse
        ''' <summary>
        ''' The wrapper name must be List_OverdueCustomersByRangeResponse for the reply to bind to
        ''' this class rather than to the plain overdue response.
        ''' </summary>
        <MessageBodyMember([Namespace]:=Ns, Order:=0), System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=False)> Public List_OverdueCustomersByRangeResult As stOverdueCustomer()
        Public Sub New()
        End Sub
        Public Sub New(ByVal List_OverdueCustomersByRangeResult As stOverdueCustomer())
            Me.List_OverdueCustomersByRangeResult = List_OverdueCustomersByRangeResult
        End Sub
    End Class

    ''' <summary>
    ''' The new-customers list takes only the credentials header.
    ''' </summary>
    <MessageContract(WrapperName:="List_NewCustomers", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class List_NewCustomersRequest
        <MessageHeader([Namespace]:=Ns)> Public InterLinkCredentials As InterLinkCredentials
        Public Sub New()
        End Sub
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials)
            Me.InterLinkCredentials = InterLinkCredentials
        End Sub
    End Class

    <MessageContract(WrapperName:="List_NewCustomersResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class List_NewCustomersResponse
        ''' <summary>
        ''' The items are stCustomerDetail, the same type as in the other customer lists, so
        ''' existing handling for those results applies.
        ''' </summary>
        <MessageBodyMember([Namespace]:=Ns, Order:=0), System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=False)> Public List_NewCustomersResult As stCustomerDetail()
        Public Sub New()
        End Sub
        Public Sub New(ByVal List_NewCustomersResult As stCustomerDetail())
            Me.List_NewCustomersResult = List_NewCustomersResult
        End Sub
    End Class

    ''' <summary>
    ''' The suspended-customers list takes only the credentials header.
    ''' </summary>
    <MessageContract(WrapperName:="List_SuspendedCustomers", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class List_SuspendedCustomersRequest
        <MessageHeader([Namespace]:=Ns)> Public InterLinkCredentials As InterLinkCredentials
        Public Sub New()
        End Sub
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials)
            Me.InterLinkCredentials = InterLinkCredentials
        End Sub
    End Class

    <MessageContract(WrapperName:="List_SuspendedCustomersResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class List_SuspendedCustomersResponse
        ''' <summary>
        ''' The items are stSuspendedCustomer, a type used by no other response in this file.
        ''' </summary>
        <MessageBodyMember([Namespace]:=Ns, Order:=0), System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=False)> Public List_SuspendedCustomersResult As stSuspendedCustomer()
        Public Sub New()
        End Sub
        Public Sub New(ByVal List_SuspendedCustomersResult As stSuspendedCustomer())
            Me.List_SuspendedCustomersResult = List_SuspendedCustomersResult
        End Sub
    End Class

    ''' <summary>
    ''' The variation-customers list takes only the credentials header.
    ''' </summary>
    <MessageContract(WrapperName:="List_VariationCustomers", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class List_VariationCustomersRequest
        <MessageHeader([Namespace]:=Ns)> Public InterLinkCredentials As InterLinkCredentials
        Public Sub New()
        End Sub
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials)
            Me.InterLinkCredentials = InterLinkCredentials
        End Sub
    End Class

    <MessageContract(WrapperName:="List_VariationCustomersResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class List_VariationCustomersResponse
        ''' <summary>
        ''' The items are stVariationCustomer, a type used by no other response in this file.
        ''' </summary>
        <MessageBodyMember([Namespace]:=Ns, Order:=0), System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=False)> Public List_VariationCustomersResult As stVariationCustomer()
        Public Sub New()
        End Sub
        Public Sub New(ByVal List_VariationCustomersResult As stVariationCustomer())
            Me.List_VariationCustomersResult = List_VariationCustomersResult
        End Sub
    End Class

    ''' <summary>
    ''' The list and update reference responses share the stCustomerReference item type.
    ''' </summary>
    <MessageContract(WrapperName:="List_CustomerReferencesResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class List_CustomerReferencesResponse
        <MessageBodyMember([Namespace]:=Ns, Order:=0), System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=False)> Public List_CustomerReferencesResult As stCustomerReference()
        Public Sub New()
        End Sub
        Public Sub New(ByVal List_CustomerReferencesResult As stCustomerReference())
            Me.List_CustomerReferencesResult = List_CustomerReferencesResult
        End Sub
    End Class

    ''' <summary>
    ''' An update replies with reference records rather than a success flag. A caller checking the
    ''' outcome has to inspect this array, which may also be Nothing.
    ''' </summary>
    <MessageContract(WrapperName:="Update_CustomerReferencesResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class Update_CustomerReferencesResponse
        <MessageBodyMember([Namespace]:=Ns, Order:=0), System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=False)> Public Update_CustomerReferencesResult As stCustomerReference()
        Public Sub New()
        End Sub
        Public Sub New(ByVal Update_CustomerReferencesResult As stCustomerReference())
            Me.Update_CustomerReferencesResult = Update_CustomerReferencesResult
        End Sub
    End Class

    ''' <summary>
    ''' The request carries only the credentials header in an empty Get_WebExpressURL wrapper.
    ''' </summary>
    <MessageContract(WrapperName:="Get_WebExpressURL", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class Get_WebExpressURLRequest
        <MessageHeader([Namespace]:=Ns)> Public InterLinkCredentials As InterLinkCredentials
        Public Sub New()
        End Sub
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials)
            Me.InterLinkCredentials = InterLinkCredentials
        End Sub
    End Class

    <MessageContract(WrapperName:="Get_WebExpressURLResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class Get_WebExpressURLResponse
        ''' <summary>
        ''' This is a single string body member with no array attribute. It is Nothing until a reply
        ''' sets it.
        ''' </summary>
        <MessageBodyMember([Namespace]:=Ns, Order:=0)> Public Get_WebExpressURLResult As String
        Public Sub New()
        End Sub
        Public Sub New(ByVal Get_WebExpressURLResult As String)
            Me.Get_WebExpressURLResult = Get_WebExpressURLResult
        End Sub
    End Class

    ''' <summary>
    ''' The three action-request responses differ only in their wrapper and field names. All hold
    ''' stActionRequest arrays.
    ''' </summary>
    <MessageContract(WrapperName:="List_ActionRequestsResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class List_ActionRequestsResponse
        <MessageBodyMember([Namespace]:=Ns, Order:=0), System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=False)> Public List_ActionRequestsResult As stActionRequest()
        Public Sub New()
        End Sub
        Public Sub New(ByVal List_ActionRequestsResult As stActionRequest())
            Me.List_ActionRequestsResult = List_ActionRequestsResult
        End Sub
    End Class

    ''' <summary>
    ''' Binding depends on the wrapper name List_AccountActionRequestsResponse matching the reply
    ''' element.
    ''' </summary>
    <MessageContract(WrapperName:="List_AccountActionRequestsResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class List_AccountActionRequestsResponse
        <MessageBodyMember([Namespace]:=Ns, Order:=0), System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=False)> Public List_AccountActionRequestsResult As stActionRequest()
        Public Sub New()
        End Sub
        Public Sub New(ByVal List_AccountActionRequestsResult As stActionRequest())
            Me.List_AccountActionRequestsResult = List_AccountActionRequestsResult
        End Sub
    End Class

    ''' <summary>
    ''' This is the range variant of the action-request listing, with the same item type and item
    ''' rules.
    ''' </summary>
    <MessageContract(WrapperName:="List_ActionRequestsByRangeResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class List_ActionRequestsByRangeResponse
        <MessageBodyMember([Namespace]:=Ns, Order:=0), System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=False)> Public List_ActionRequestsByRangeResult As stActionRequest()
        Public Sub New()
        End Sub
        Public Sub New(ByVal List_ActionRequestsByRangeResult As stActionRequest())
            Me.List_ActionRequestsByRangeResult = List_ActionRequestsByRangeResult
        End Sub
    End Class

    ''' <summary>
    ''' The action request type list takes only the credentials header.
    ''' </summary>
    <MessageContract(WrapperName:="List_ActionRequestTypes", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class List_ActionRequestTypesRequest
        <MessageHeader([Namespace]:=Ns)> Public InterLinkCredentials As InterLinkCredentials
        Public Sub New()
        End Sub
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials)
            Me.InterLinkCredentials = InterLinkCredentials
        End Sub
    End Class

    <MessageContract(WrapperName:="List_ActionRequestTypesResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class List_ActionRequestTypesResponse
        ''' <summary>
        ''' The result is stNameValue pairs, the same type as in the billing-period,
        ''' bank-account-type and action-option lists.
        ''' </summary>
        <MessageBodyMember([Namespace]:=Ns, Order:=0), System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=False)> Public List_ActionRequestTypesResult As stNameValue()
        Public Sub New()
        End Sub
        Public Sub New(ByVal List_ActionRequestTypesResult As stNameValue())
            Me.List_ActionRequestTypesResult = List_ActionRequestTypesResult
        End Sub
    End Class

    ''' <summary>
    ''' The bank account type list takes only the credentials header.
    ''' </summary>
    <MessageContract(WrapperName:="List_BankAccountTypes", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class List_BankAccountTypesRequest
        <MessageHeader([Namespace]:=Ns)> Public InterLinkCredentials As InterLinkCredentials
        Public Sub New()
        End Sub
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials)
            Me.InterLinkCredentials = InterLinkCredentials
        End Sub
    End Class

    <MessageContract(WrapperName:="List_BankAccountTypesResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class List_BankAccountTypesResponse
        ''' <summary>
        ''' The result is stNameValue items, read the same way as the other name/value lists.
        ''' </summary>
        <MessageBodyMember([Namespace]:=Ns, Order:=0), System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=False)> Public List_BankAccountTypesResult As stNameValue()
        Public Sub New()
        End Sub
        Public Sub New(ByVal List_BankAccountTypesResult As stNameValue())
            Me.List_BankAccountTypesResult = List_BankAccountTypesResult
        End Sub
    End Class

    ''' <summary>
    ''' This response holds stNameValue items like the other lookup lists.
    ''' </summary>
    <MessageContract(WrapperName:="List_ActionOptionsResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class List_ActionOptionsResponse
        <MessageBodyMember([Namespace]:=Ns, Order:=0), System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=False)> Public List_ActionOptionsResult As stNameValue()
        Public Sub New()
        End Sub
        Public Sub New(ByVal List_ActionOptionsResult As stNameValue())
            Me.List_ActionOptionsResult = List_ActionOptionsResult
        End Sub
    End Class

    ''' <summary>
    ''' This response wraps a single Boolean.
    ''' </summary>
    <MessageContract(WrapperName:="Delete_ActionRequestResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class Delete_ActionRequestResponse
        ''' <summary>
        ''' Boolean is a value type, so a new instance holds False. The field cannot be Nothing the
        ''' way the array and string results can.
        ''' </summary>
        <MessageBodyMember([Namespace]:=Ns, Order:=0)> Public Delete_ActionRequestResult As Boolean
        Public Sub New()
        End Sub
        Public Sub New(ByVal Delete_ActionRequestResult As Boolean)
            Me.Delete_ActionRequestResult = Delete_ActionRequestResult
        End Sub
    End Class

    ''' <summary>
    ''' The company details request takes only the credentials header.
    ''' </summary>
    <MessageContract(WrapperName:="Get_CompanyDetails", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class Get_CompanyDetailsRequest
        <MessageHeader([Namespace]:=Ns)> Public InterLinkCredentials As InterLinkCredentials
        Public Sub New()
        End Sub
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials)
            Me.InterLinkCredentials = InterLinkCredentials
        End Sub
    End Class

    <MessageContract(WrapperName:="Get_CompanyDetailsResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class Get_CompanyDetailsResponse
        ''' <summary>
        ''' This is a single stCompanyDetails object, Nothing on a new instance.
        ''' </summary>
        <MessageBodyMember([Namespace]:=Ns, Order:=0)> Public Get_CompanyDetailsResult As stCompanyDetails
        Public Sub New()
        End Sub
        Public Sub New(ByVal Get_CompanyDetailsResult As stCompanyDetails)
            Me.Get_CompanyDetailsResult = Get_CompanyDetailsResult
        End Sub
    End Class

    ''' <summary>
    ''' The client accounts list takes only the credentials header.
    ''' </summary>
    <MessageContract(WrapperName:="List_ClientAccounts", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class List_ClientAccountsRequest
        <MessageHeader([Namespace]:=Ns)> Public InterLinkCredentials As InterLinkCredentials
        Public Sub New()
        End Sub
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials)
            Me.InterLinkCredentials = InterLinkCredentials
        End Sub
    End Class

    <MessageContract(WrapperName:="List_ClientAccountsResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class List_ClientAccountsResponse
        ''' <summary>
        ''' The items are stAccounts, a type used only by this response in this file.
        ''' </summary>
        <MessageBodyMember([Namespace]:=Ns, Order:=0), System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=False)> Public List_ClientAccountsResult As stAccounts()
        Public Sub New()
        End Sub
        Public Sub New(ByVal List_ClientAccountsResult As stAccounts())
            Me.List_ClientAccountsResult = List_ClientAccountsResult
        End Sub
    End Class

    <MessageContract(WrapperName:="List_ClientCustomersResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class List_ClientCustomersResponse
        ''' <summary>
        ''' The items are stGroupCustomer, not the stCustomerDetail type used by the other customer
        ''' lists.
        ''' </summary>
        <MessageBodyMember([Namespace]:=Ns, Order:=0), System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=False)> Public List_ClientCustomersResult As stGroupCustomer()
        Public Sub New()
        End Sub
        Public Sub New(ByVal List_ClientCustomersResult As stGroupCustomer())
            Me.List_ClientCustomersResult = List_ClientCustomersResult
        End Sub
    End Class

    <MessageContract(WrapperName:="Update_CustomerResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class Update_CustomerResponse
        ''' <summary>
        ''' This has the same stDataError array shape as Update_ClientAccountResponse.
        ''' </summary>
        <MessageBodyMember([Namespace]:=Ns, Order:=0), System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=False)> Public Update_CustomerResult As stDataError()
        Public Sub New()
        End Sub
        Public Sub New(ByVal Update_CustomerResult As stDataError())
            Me.Update_CustomerResult = Update_CustomerResult
        End Sub
    End Class

    <MessageContract(WrapperName:="Get_CustomerResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class Get_CustomerResponse
        ''' <summary>
        ''' This is one stCustomerDetail, the single-record counterpart of the customer list
        ''' results.
        ''' </summary>
        <MessageBodyMember([Namespace]:=Ns, Order:=0)> Public Get_CustomerResult As stCustomerDetail
        Public Sub New()
        End Sub
        Public Sub New(ByVal Get_CustomerResult As stCustomerDetail)
            Me.Get_CustomerResult = Get_CustomerResult
        End Sub
    End Class

    <MessageContract(WrapperName:="List_CustomerPaymentsResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class List_CustomerPaymentsResponse
        ''' <summary>
        ''' The four payment responses from here down all hold stCustomerPayment arrays and differ
        ''' only by wrapper and field name.
        ''' </summary>
        <MessageBodyMember([Namespace]:=Ns, Order:=0), System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=False)> Public List_CustomerPaymentsResult As stCustomerPayment()
        Public Sub New()
        End Sub
        Public Sub New(ByVal List_CustomerPaymentsResult As stCustomerPayment())
            Me.List_CustomerPaymentsResult = List_CustomerPaymentsResult
        End Sub
    End Class

    <MessageContract(WrapperName:="List_CustomerPaymentsClearedResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class List_CustomerPaymentsClearedResponse
        ''' <summary>
        ''' This response binds only when the reply element is List_CustomerPaymentsClearedResponse.
        ''' </summary>
        <MessageBodyMember([Namespace]:=Ns, Order:=0), System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=False)> Public List_CustomerPaymentsClearedResult As stCustomerPayment()
        Public Sub New()
        End Sub
        Public Sub New(ByVal List_CustomerPaymentsClearedResult As stCustomerPayment())
            Me.List_CustomerPaymentsClearedResult = List_CustomerPaymentsClearedResult
        End Sub
    End Class

    <MessageContract(WrapperName:="List_CustomerPaymentsForCurrentContractResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class List_CustomerPaymentsForCurrentContractResponse
        ''' <summary>
        ''' This response holds stCustomerPayment items, like the other payment lists.
        ''' </summary>
        <MessageBodyMember([Namespace]:=Ns, Order:=0), System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=False)> Public List_CustomerPaymentsForCurrentContractResult As stCustomerPayment()
        Public Sub New()
        End Sub
        Public Sub New(ByVal List_CustomerPaymentsForCurrentContractResult As stCustomerPayment())
            Me.List_CustomerPaymentsForCurrentContractResult = List_CustomerPaymentsForCurrentContractResult
        End Sub
    End Class

    <MessageContract(WrapperName:="List_CustomerPaymentsForCurrentContractClearedResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class List_CustomerPaymentsForCurrentContractClearedResponse
        ''' <summary>
        ''' This response holds stCustomerPayment items. It is the last of the four payment
        ''' variants.
        ''' </summary>
        <MessageBodyMember([Namespace]:=Ns, Order:=0), System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=False)> Public List_CustomerPaymentsForCurrentContractClearedResult As stCustomerPayment()
        Public Sub New()
        End Sub
        Public Sub New(ByVal List_CustomerPaymentsForCurrentContractClearedResult As stCustomerPayment())
            Me.List_CustomerPaymentsForCurrentContractClearedResult = List_CustomerPaymentsForCurrentContractClearedResult
        End Sub
    End Class

    <MessageContract(WrapperName:="Transfer_CustomerResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class Transfer_CustomerResponse
        ''' <summary>
        ''' This is a single Boolean, False on a new instance.
        ''' </summary>
        <MessageBodyMember([Namespace]:=Ns, Order:=0)> Public Transfer_CustomerResult As Boolean
        Public Sub New()
        End Sub
        Public Sub New(ByVal Transfer_CustomerResult As Boolean)
            Me.Transfer_CustomerResult = Transfer_CustomerResult
        End Sub
    End Class

    <MessageContract(WrapperName:="List_CustomerRefundsResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class List_CustomerRefundsResponse
        ''' <summary>
        ''' The items are stCustomerRefund, a type used only here in this file.
        ''' </summary>
        <MessageBodyMember([Namespace]:=Ns, Order:=0), System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=False)> Public List_CustomerRefundsResult As stCustomerRefund()
        Public Sub New()
        End Sub
        Public Sub New(ByVal List_CustomerRefundsResult As stCustomerRefund())
            Me.List_CustomerRefundsResult = List_CustomerRefundsResult
        End Sub
    End Class

    <MessageContract(WrapperName:="List_DDRByReferenceResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class List_DDRByReferenceResponse
        ''' <summary>
        ''' The three DDR responses hold stDDR arrays under different wrapper names.
        ''' </summary>
        <MessageBodyMember([Namespace]:=Ns, Order:=0), System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=False)> Public List_DDRByReferenceResult As stDDR()
        Public Sub New()
        End Sub
        Public Sub New(ByVal List_DDRByReferenceResult As stDDR())
            Me.List_DDRByReferenceResult = List_DDRByReferenceResult
        End Sub
    End Class

    <MessageContract(WrapperName:="List_DDRByRangeResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class List_DDRByRangeResponse
        ''' <summary>
        ''' This is the range variant of the DDR listing, with the same item type.
        ''' </summary>
        <MessageBodyMember([Namespace]:=Ns, Order:=0), System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=False)> Public List_DDRByRangeResult As stDDR()
        Public Sub New()
        End Sub
        Public Sub New(ByVal List_DDRByRangeResult As stDDR())
            Me.List_DDRByRangeResult = List_DDRByRangeResult
        End Sub
    End Class

    ''' <summary>
    ''' The by-account DDR request sends only the credentials header.
    ''' </summary>
    <MessageContract(WrapperName:="List_DDRByAccount", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class List_DDRByAccountRequest
        <MessageHeader([Namespace]:=Ns)> Public InterLinkCredentials As InterLinkCredentials
        Public Sub New()
        End Sub
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials)
            Me.InterLinkCredentials = InterLinkCredentials
        End Sub
    End Class

    <MessageContract(WrapperName:="List_DDRByAccountResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class List_DDRByAccountResponse
        ''' <summary>
        ''' This response holds stDDR items, matching the other two DDR listings.
        ''' </summary>
        <MessageBodyMember([Namespace]:=Ns, Order:=0), System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=False)> Public List_DDRByAccountResult As stDDR()
        Public Sub New()
        End Sub
        Public Sub New(ByVal List_DDRByAccountResult As stDDR())
            Me.List_DDRByAccountResult = List_DDRByAccountResult
        End Sub
    End Class

    ''' <summary>
    ''' The terms request takes only the credentials header.
    ''' </summary>
    <MessageContract(WrapperName:="TermsAndConditions", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class TermsAndConditionsRequest
        <MessageHeader([Namespace]:=Ns)> Public InterLinkCredentials As InterLinkCredentials
        Public Sub New()
        End Sub
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials)
            Me.InterLinkCredentials = InterLinkCredentials
        End Sub
    End Class

    <MessageContract(WrapperName:="TermsAndConditionsResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class TermsAndConditionsResponse
        ''' <summary>
        ''' This is one string, Nothing on a new instance.
        ''' </summary>
        <MessageBodyMember([Namespace]:=Ns, Order:=0)> Public TermsAndConditionsResult As String
        Public Sub New()
        End Sub
        Public Sub New(ByVal TermsAndConditionsResult As String)
            Me.TermsAndConditionsResult = TermsAndConditionsResult
        End Sub
    End Class

    <MessageContract(WrapperName:="Validate_CreditCardResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class Validate_CreditCardResponse
        ''' <summary>
        ''' This is one Boolean, False until a reply is read.
        ''' </summary>
        <MessageBodyMember([Namespace]:=Ns, Order:=0)> Public Validate_CreditCardResult As Boolean
        Public Sub New()
        End Sub
        Public Sub New(ByVal Validate_CreditCardResult As Boolean)
            Me.Validate_CreditCardResult = Validate_CreditCardResult
        End Sub
    End Class

    <MessageContract(WrapperName:="Validate_BSBResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class Validate_BSBResponse
        ''' <summary>
        ''' This is one Boolean, False until a reply is read.
        ''' </summary>
        <MessageBodyMember([Namespace]:=Ns, Order:=0)> Public Validate_BSBResult As Boolean
        Public Sub New()
        End Sub
        Public Sub New(ByVal Validate_BSBResult As Boolean)
            Me.Validate_BSBResult = Validate_BSBResult
        End Sub
    End Class

    <MessageContract(WrapperName:="SendMessageResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class SendMessageResponse
        ''' <summary>
        ''' This is one Boolean, False until a reply is read.
        ''' </summary>
        <MessageBodyMember([Namespace]:=Ns, Order:=0)> Public SendMessageResult As Boolean
        Public Sub New()
        End Sub
        Public Sub New(ByVal SendMessageResult As Boolean)
            Me.SendMessageResult = SendMessageResult
        End Sub
    End Class

    <MessageContract(WrapperName:="List_ClientSettlementPaymentsForDateResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class List_ClientSettlementPaymentsForDateResponse
        ''' <summary>
        ''' The items are stSettlementClientPayment, distinct from the stSettlementPayment type in
        ''' the settlement responses below.
        ''' </summary>
        <MessageBodyMember([Namespace]:=Ns, Order:=0), System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=False)> Public List_ClientSettlementPaymentsForDateResult As stSettlementClientPayment()
        Public Sub New()
        End Sub
        Public Sub New(ByVal List_ClientSettlementPaymentsForDateResult As stSettlementClientPayment())
            Me.List_ClientSettlementPaymentsForDateResult = List_ClientSettlementPaymentsForDateResult
        End Sub
    End Class

    ''' <summary>
    ''' The settlement dates request takes only the credentials header.
    ''' </summary>
    <MessageContract(WrapperName:="List_SettlementDates", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class List_SettlementDatesRequest
        <MessageHeader([Namespace]:=Ns)> Public InterLinkCredentials As InterLinkCredentials
        Public Sub New()
        End Sub
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials)
            Me.InterLinkCredentials = InterLinkCredentials
        End Sub
    End Class

    <MessageContract(WrapperName:="List_SettlementDatesResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class List_SettlementDatesResponse
        ''' <summary>
        ''' The items are stDate.
        ''' </summary>
        <MessageBodyMember([Namespace]:=Ns, Order:=0), System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=False)> Public List_SettlementDatesResult As stDate()
        Public Sub New()
        End Sub
        Public Sub New(ByVal List_SettlementDatesResult As stDate())
            Me.List_SettlementDatesResult = List_SettlementDatesResult
        End Sub
    End Class

    <MessageContract(WrapperName:="List_SettlementPaymentsForDateResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class List_SettlementPaymentsForDateResponse
        ''' <summary>
        ''' The date, range and uncleared settlement responses all hold stSettlementPayment arrays.
        ''' </summary>
        <MessageBodyMember([Namespace]:=Ns, Order:=0), System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=False)> Public List_SettlementPaymentsForDateResult As stSettlementPayment()
        Public Sub New()
        End Sub
        Public Sub New(ByVal List_SettlementPaymentsForDateResult As stSettlementPayment())
            Me.List_SettlementPaymentsForDateResult = List_SettlementPaymentsForDateResult
        End Sub
    End Class

    <MessageContract(WrapperName:="List_SettlementPaymentsForRangeResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class List_SettlementPaymentsForRangeResponse
        ''' <summary>
        ''' This response binds only when the reply element is
        ''' List_SettlementPaymentsForRangeResponse.
        ''' </summary>
        <MessageBodyMember([Namespace]:=Ns, Order:=0), System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=False)> Public List_SettlementPaymentsForRangeResult As stSettlementPayment()
        Public Sub New()
        End Sub
        Public Sub New(ByVal List_SettlementPaymentsForRangeResult As stSettlementPayment())
            Me.List_SettlementPaymentsForRangeResult = List_SettlementPaymentsForRangeResult
        End Sub
    End Class

    <MessageContract(WrapperName:="List_UnClearedSettlementPaymentsResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class List_UnClearedSettlementPaymentsResponse
        ''' <summary>
        ''' This response holds stSettlementPayment items, the third of the settlement listings.
        ''' </summary>
        <MessageBodyMember([Namespace]:=Ns, Order:=0), System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=False)> Public List_UnClearedSettlementPaymentsResult As stSettlementPayment()
        Public Sub New()
        End Sub
        Public Sub New(ByVal List_UnClearedSettlementPaymentsResult As stSettlementPayment())
            Me.List_UnClearedSettlementPaymentsResult = List_UnClearedSettlementPaymentsResult
        End Sub
    End Class

    <MessageContract(WrapperName:="List_NetRevenueForDateResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class List_NetRevenueForDateResponse
        ''' <summary>
        ''' Both net revenue responses hold stNetRevenue arrays.
        ''' </summary>
        <MessageBodyMember([Namespace]:=Ns, Order:=0), System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=False)> Public List_NetRevenueForDateResult As stNetRevenue()
        Public Sub New()
        End Sub
        Public Sub New(ByVal List_NetRevenueForDateResult As stNetRevenue())
            Me.List_NetRevenueForDateResult = List_NetRevenueForDateResult
        End Sub
    End Class

    <MessageContract(WrapperName:="List_NetRevenueForDateRangeResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class List_NetRevenueForDateRangeResponse
        ''' <summary>
        ''' This is the range variant, with the same item type and item rules as the single-date
        ''' response.
        ''' </summary>
        <MessageBodyMember([Namespace]:=Ns, Order:=0), System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=False)> Public List_NetRevenueForDateRangeResult As stNetRevenue()
        Public Sub New()
        End Sub
        Public Sub New(ByVal List_NetRevenueForDateRangeResult As stNetRevenue())
            Me.List_NetRevenueForDateRangeResult = List_NetRevenueForDateRangeResult
        End Sub
    End Class

    <MessageContract(WrapperName:="Get_TaxInvoiceResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class Get_TaxInvoiceResponse
        ''' <summary>
        ''' This is an array of stTaxInvoice, so callers should expect zero, one or many items, or
        ''' Nothing.
        ''' </summary>
        <MessageBodyMember([Namespace]:=Ns, Order:=0), System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=False)> Public Get_TaxInvoiceResult As stTaxInvoice()
        Public Sub New()
        End Sub
        Public Sub New(ByVal Get_TaxInvoiceResult As stTaxInvoice())
            Me.Get_TaxInvoiceResult = Get_TaxInvoiceResult
        End Sub
    End Class

End Namespace
