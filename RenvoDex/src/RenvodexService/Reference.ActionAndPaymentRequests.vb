' Defines the request messages a WCF client sends to list, delete, read and update action
' requests, customers and customer payments. Each class is a wrapped message contract. Its body
' fields are serialized inside one element named after the operation, in the sequence their Order
' values give. The credentials field travels separately as a SOAP header. A caller either uses the
' parameterless constructor and assigns fields afterwards, or passes every field to the full
' constructor; no constructor checks its arguments, so values are serialized exactly as given.
Imports System
Imports System.CodeDom.Compiler
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.ServiceModel
Imports System.Xml.Serialization

Namespace RenvodexService
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="List_AccountActionRequests", WrapperNamespace:="https://interlink-test.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Partial Public Class List_AccountActionRequestsRequest
        
        ''' <summary>
        ''' Marked as a message header, so the credentials go into the SOAP header of the
        ''' List_AccountActionRequests message rather than inside its wrapper element. Every request
        ''' class here declares this same header field in the same namespace, so credentials are
        ''' supplied the same way for every operation.
        ''' </summary>
        <System.ServiceModel.MessageHeaderAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As InterLinkCredentials
        
        ''' <summary>
        ''' As the only body member, Order 0 places it alone inside the wrapper. Being a Boolean, it
        ''' is sent as False when never assigned.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=0)>  _
        Public boolProcessed As Boolean
        
        ''' <summary>
        ''' Leaves the header Nothing and the flag False, so a caller using this constructor sets
        ''' the fields afterwards.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Copies both arguments straight into the public fields with no checks. VB names are
        ''' case-insensitive, so each parameter shadows the field of the same name, and Me. is what
        ''' makes the left side refer to the field.
        ''' </summary>
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials, ByVal boolProcessed As Boolean)
            MyBase.New
            Me.InterLinkCredentials = InterLinkCredentials
            Me.boolProcessed = boolProcessed
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="List_ActionRequestsByRange", WrapperNamespace:="https://interlink-test.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Partial Public Class List_ActionRequestsByRangeRequest
        
        ''' <summary>
        ''' Credentials again go in the SOAP header, apart from the four body members that follow.
        ''' </summary>
        <System.ServiceModel.MessageHeaderAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As InterLinkCredentials
        
        ''' <summary>
        ''' Order values 0 to 3 fix the element sequence inside the wrapper: reference, processed
        ''' flag, from date, to date. Renumbering them changes the wire order the service has to
        ''' read.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=0)>  _
        Public sCustomerReference As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=1)>  _
        Public boolProcessed As Boolean
        
        ''' <summary>
        ''' Both range ends are stDate values serialized as nested elements. Nothing here checks
        ''' that dDateFrom comes before dDateTo, so a reversed range is sent unchanged.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=2)>  _
        Public dDateFrom As stDate
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=3)>  _
        Public dDateTo As stDate
        
        ''' <summary>
        ''' Leaves the reference and header Nothing and the flag False; the two date fields keep
        ''' their type's default.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Parameters appear in the same order as the body Order values, so positional arguments
        ''' fill the fields one to one.
        ''' </summary>
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials, ByVal sCustomerReference As String, ByVal boolProcessed As Boolean, ByVal dDateFrom As stDate, ByVal dDateTo As stDate)
            MyBase.New
            Me.InterLinkCredentials = InterLinkCredentials
            Me.sCustomerReference = sCustomerReference
            Me.boolProcessed = boolProcessed
            Me.dDateFrom = dDateFrom
            Me.dDateTo = dDateTo
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="List_ActionOptions", WrapperNamespace:="https://interlink-test.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Partial Public Class List_ActionOptionsRequest
        
        <System.ServiceModel.MessageHeaderAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As InterLinkCredentials
        
        ''' <summary>
        ''' Sent as a plain Integer with no range check here. A request built with the parameterless
        ''' constructor sends 0 unless the field is assigned.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=0)>  _
        Public intActionType As Integer
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Only two fields to copy, so this constructor fully populates the message in one call.
        ''' </summary>
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials, ByVal intActionType As Integer)
            MyBase.New
            Me.InterLinkCredentials = InterLinkCredentials
            Me.intActionType = intActionType
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="Delete_ActionRequest", WrapperNamespace:="https://interlink-test.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Partial Public Class Delete_ActionRequestRequest
        
        <System.ServiceModel.MessageHeaderAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As InterLinkCredentials
        
        ''' <summary>
        ''' The single body member is an Integer. An instance made with the parameterless
        ''' constructor sends 0 here unless the field is assigned before sending.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=0)>  _
        Public intFFAID As Integer
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Assigns the header and the integer directly; the value is not validated before it is
        ''' sent.
        ''' </summary>
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials, ByVal intFFAID As Integer)
            MyBase.New
            Me.InterLinkCredentials = InterLinkCredentials
            Me.intFFAID = intFFAID
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="List_ClientCustomers", WrapperNamespace:="https://interlink-test.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Partial Public Class List_ClientCustomersRequest
        
        <System.ServiceModel.MessageHeaderAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As InterLinkCredentials
        
        ''' <summary>
        ''' Sole body member. With the parameterless constructor it stays False, so that request is
        ''' sent with False rather than with no value.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=0)>  _
        Public boolActive As Boolean
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Copies the credentials and the flag into the fields as given.
        ''' </summary>
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials, ByVal boolActive As Boolean)
            MyBase.New
            Me.InterLinkCredentials = InterLinkCredentials
            Me.boolActive = boolActive
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="Update_Customer", WrapperNamespace:="https://interlink-test.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Partial Public Class Update_CustomerRequest
        
        <System.ServiceModel.MessageHeaderAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As InterLinkCredentials
        
        ''' <summary>
        ''' One nested element holds the whole update, serialized from the stCustomerUpdate value
        ''' under the wrapper at Order 0.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=0)>  _
        Public oCustomerUpdate As stCustomerUpdate
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Stores the reference to the passed stCustomerUpdate as is; the constructor builds no
        ''' copy of its own.
        ''' </summary>
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials, ByVal oCustomerUpdate As stCustomerUpdate)
            MyBase.New
            Me.InterLinkCredentials = InterLinkCredentials
            Me.oCustomerUpdate = oCustomerUpdate
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="Get_Customer", WrapperNamespace:="https://interlink-test.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Partial Public Class Get_CustomerRequest
        
        <System.ServiceModel.MessageHeaderAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As InterLinkCredentials
        
        ''' <summary>
        ''' A single string body member; with the parameterless constructor it stays Nothing until
        ''' assigned.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=0)>  _
        Public sCustomerReference As String
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Sets the header and the reference, with no trimming or checks.
        ''' </summary>
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials, ByVal sCustomerReference As String)
            MyBase.New
            Me.InterLinkCredentials = InterLinkCredentials
            Me.sCustomerReference = sCustomerReference
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="List_CustomerPayments", WrapperNamespace:="https://interlink-test.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Partial Public Class List_CustomerPaymentsRequest
        
        <System.ServiceModel.MessageHeaderAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As InterLinkCredentials
        
        ''' <summary>
        ''' Reference first at Order 0, then the contract flag at Order 1.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=0)>  _
        Public sCustomerReference As String
        
        ''' <summary>
        ''' Defaults to False when the parameterless constructor is used, and that False is what
        ''' gets sent.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=1)>  _
        Public boolCurrentContract As Boolean
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Argument order mirrors the body order: reference, then contract flag.
        ''' </summary>
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials, ByVal sCustomerReference As String, ByVal boolCurrentContract As Boolean)
            MyBase.New
            Me.InterLinkCredentials = InterLinkCredentials
            Me.sCustomerReference = sCustomerReference
            Me.boolCurrentContract = boolCurrentContract
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="List_CustomerPaymentsCleared", WrapperNamespace:="https://interlink-test.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Partial Public Class List_CustomerPaymentsClearedRequest
        
        <System.ServiceModel.MessageHeaderAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As InterLinkCredentials
        
        ''' <summary>
        ''' This body carries the same first two members as List_CustomerPaymentsRequest. The
        ''' wrapper name differs, so it is a separate operation on the wire rather than an optional
        ''' extension of that message.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=0)>  _
        Public sCustomerReference As String
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=1)>  _
        Public boolCurrentContract As Boolean
        
        ''' <summary>
        ''' ClearedOnly is the third element at Order 2, following the reference and the contract
        ''' flag.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=2)>  _
        Public ClearedOnly As Boolean
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' All four values are copied unchanged; the two Booleans are independent and may be set in
        ''' any combination.
        ''' </summary>
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials, ByVal sCustomerReference As String, ByVal boolCurrentContract As Boolean, ByVal ClearedOnly As Boolean)
            MyBase.New
            Me.InterLinkCredentials = InterLinkCredentials
            Me.sCustomerReference = sCustomerReference
            Me.boolCurrentContract = boolCurrentContract
            Me.ClearedOnly = ClearedOnly
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="List_CustomerPaymentsForCurrentContract", WrapperNamespace:="https://interlink-test.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Partial Public Class List_CustomerPaymentsForCurrentContractRequest
        
        <System.ServiceModel.MessageHeaderAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As InterLinkCredentials
        
        ''' <summary>
        ''' Unlike List_CustomerPaymentsRequest, this body has no Boolean contract flag; only the
        ''' reference at Order 0 is sent.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=0)>  _
        Public sCustomerReference As String
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Assigns only the header and the reference, the message's only two fields.
        ''' </summary>
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials, ByVal sCustomerReference As String)
            MyBase.New
            Me.InterLinkCredentials = InterLinkCredentials
            Me.sCustomerReference = sCustomerReference
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="List_CustomerPaymentsForCurrentContractCleared", WrapperNamespace:="https://interlink-test.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Partial Public Class List_CustomerPaymentsForCurrentContractClearedRequest
        
        <System.ServiceModel.MessageHeaderAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As InterLinkCredentials
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=0)>  _
        Public sCustomerReference As String
        
        ''' <summary>
        ''' Here ClearedOnly sits at Order 1, not at Order 2 as in
        ''' List_CustomerPaymentsClearedRequest, because no contract flag comes before it. Moving
        ''' this field between those classes therefore needs its Order value changed too.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=1)>  _
        Public ClearedOnly As Boolean
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Copies the header, reference and flag in that order. With the parameterless constructor
        ''' instead, ClearedOnly stays False and is sent as False.
        ''' </summary>
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials, ByVal sCustomerReference As String, ByVal ClearedOnly As Boolean)
            MyBase.New
            Me.InterLinkCredentials = InterLinkCredentials
            Me.sCustomerReference = sCustomerReference
            Me.ClearedOnly = ClearedOnly
        End Sub
    End Class
    
End Namespace
