' Message contracts for SOAP calls to a remote customer service, one class per message. A typed
' client builds one of these per call, and the serializer writes the class as a single wrapper
' element. The InterLinkCredentials field goes into the SOAP header, and the remaining fields go
' into the body in their Order sequence. Most classes are requests. Submit_ActionRequestResponse
' carries the reply for one operation and returns Pointer alongside the result array. No class
' keeps state beyond its public fields, so every value the service needs must be set before the
' call.
Namespace RenvodexService
    
    ''' <summary>
    ''' With IsWrapped set to true, the body members are nested inside one element named by
    ''' WrapperName in WrapperNamespace. The service matches incoming messages by that name and
    ''' namespace, so editing either breaks the call. DebuggerStepThrough makes the debugger step
    ''' over these constructors.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="Update_ClientAccount", WrapperNamespace:="https://interlink-test.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Public Class Update_ClientAccountRequest
        
        ''' <summary>
        ''' Because of MessageHeaderAttribute, the credentials travel as a SOAP header rather than
        ''' inside the wrapper element. Each request class here repeats this member with the same
        ''' namespace.
        ''' </summary>
        <System.ServiceModel.MessageHeaderAttribute([Namespace]:="https://interlink-test.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As InterLinkCredentials
        
        ''' <summary>
        ''' Order fixes this member's position inside the wrapper. A schema-bound service can reject
        ''' a body whose elements arrive in another sequence, so keep the Order values aligned with
        ''' the service's contract.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="https://interlink-test.ffarenvodex.com.au/", Order:=0)>  _
        Public oClientAccount As stClientAccount
        
        ''' <summary>
        ''' The parameterless constructor lets the framework create an instance before it fills the
        ''' fields. Objects built this way hold Nothing in reference fields until they are assigned.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Stores both arguments as given, with no checks, so a Nothing argument is simply carried
        ''' into the message.
        ''' </summary>
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials, ByVal oClientAccount As stClientAccount)
            MyBase.New
            Me.InterLinkCredentials = InterLinkCredentials
            Me.oClientAccount = oClientAccount
        End Sub
    End Class
    
    ''' <summary>
    ''' Only the wrapper name and the body members tell this message apart from the other request
    ''' classes on the wire.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="List_Customers", WrapperNamespace:="https://interlink-test.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Public Class List_CustomersRequest
        
        <System.ServiceModel.MessageHeaderAttribute([Namespace]:="https://interlink-test.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As InterLinkCredentials
        
        ''' <summary>
        ''' boolActive is a value type, so it is always present in the body. When the parameterless
        ''' constructor is used, it is sent as False, and the service cannot see it as unset.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="https://interlink-test.ffarenvodex.com.au/", Order:=0)>  _
        Public boolActive As Boolean
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' The argument order matches the Order values, so callers fill header first, then body.
        ''' </summary>
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials, ByVal boolActive As Boolean)
            MyBase.New
            Me.InterLinkCredentials = InterLinkCredentials
            Me.boolActive = boolActive
        End Sub
    End Class
    
    ''' <summary>
    ''' Three body members, ordered 0, 1 and 2, follow the credentials header.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="List_CustomersByUpdated", WrapperNamespace:="https://interlink-test.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Public Class List_CustomersByUpdatedRequest
        
        <System.ServiceModel.MessageHeaderAttribute([Namespace]:="https://interlink-test.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As InterLinkCredentials
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="https://interlink-test.ffarenvodex.com.au/", Order:=0)>  _
        Public boolActive As Boolean
        
        ''' <summary>
        ''' UpdatedFrom is serialized second, after boolActive and before UpdatedTo, as its Order of
        ''' 1 requires.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="https://interlink-test.ffarenvodex.com.au/", Order:=1)>  _
        Public UpdatedFrom As stDate
        
        ''' <summary>
        ''' UpdatedTo takes Order 2, so it is the last element inside the wrapper.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="https://interlink-test.ffarenvodex.com.au/", Order:=2)>  _
        Public UpdatedTo As stDate
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Assigns the four values in the same sequence as their Order numbers.
        ''' </summary>
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials, ByVal boolActive As Boolean, ByVal UpdatedFrom As stDate, ByVal UpdatedTo As stDate)
            MyBase.New
            Me.InterLinkCredentials = InterLinkCredentials
            Me.boolActive = boolActive
            Me.UpdatedFrom = UpdatedFrom
            Me.UpdatedTo = UpdatedTo
        End Sub
    End Class
    
    ''' <summary>
    ''' This message carries a single body member after the header.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="List_OverdueCustomersByRange", WrapperNamespace:="https://interlink-test.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Public Class List_OverdueCustomersByRangeRequest
        
        <System.ServiceModel.MessageHeaderAttribute([Namespace]:="https://interlink-test.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As InterLinkCredentials
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="https://interlink-test.ffarenvodex.com.au/", Order:=0)>  _
        Public DateFrom As stDate
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials, ByVal DateFrom As stDate)
            MyBase.New
            Me.InterLinkCredentials = InterLinkCredentials
            Me.DateFrom = DateFrom
        End Sub
    End Class
    
    ''' <summary>
    ''' This class has the same shape as List_CustomersRequest, a header plus one Boolean. Only
    ''' WrapperName routes it to a different operation, so copying one class into the other without
    ''' changing that attribute sends the wrong call.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="List_CustomerReferences", WrapperNamespace:="https://interlink-test.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Public Class List_CustomerReferencesRequest
        
        <System.ServiceModel.MessageHeaderAttribute([Namespace]:="https://interlink-test.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As InterLinkCredentials
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="https://interlink-test.ffarenvodex.com.au/", Order:=0)>  _
        Public boolActive As Boolean
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials, ByVal boolActive As Boolean)
            MyBase.New
            Me.InterLinkCredentials = InterLinkCredentials
            Me.boolActive = boolActive
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="Update_CustomerReferences", WrapperNamespace:="https://interlink-test.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Public Class Update_CustomerReferencesRequest
        
        <System.ServiceModel.MessageHeaderAttribute([Namespace]:="https://interlink-test.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As InterLinkCredentials
        
        ''' <summary>
        ''' With IsNullable set to false, an element whose value is Nothing is written without any
        ''' element for it. A data array holding Nothing entries therefore reaches the service with
        ''' fewer items than its Length.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="https://interlink-test.ffarenvodex.com.au/", Order:=0), System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)>  _
        Public data() As stCustomerReference
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' The array reference is stored directly, so changes a caller makes to it before sending
        ''' show up in the message.
        ''' </summary>
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials, ByVal data() As stCustomerReference)
            MyBase.New
            Me.InterLinkCredentials = InterLinkCredentials
            Me.data = data
        End Sub
    End Class
    
    ''' <summary>
    ''' The class name adds Request to the operation name, while the wrapper element keeps the
    ''' operation name itself.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="Submit_ActionRequest", WrapperNamespace:="https://interlink-test.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Public Class Submit_ActionRequestRequest
        
        <System.ServiceModel.MessageHeaderAttribute([Namespace]:="https://interlink-test.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As InterLinkCredentials
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="https://interlink-test.ffarenvodex.com.au/", Order:=0)>  _
        Public oActionRequest As stActionRequest
        
        ''' <summary>
        ''' Pointer also appears at Order 1 in Submit_ActionRequestResponse, so the value goes out
        ''' here and a value comes back there. Read the returned value from the response object.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="https://interlink-test.ffarenvodex.com.au/", Order:=1)>  _
        Public Pointer As Integer
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials, ByVal oActionRequest As stActionRequest, ByVal Pointer As Integer)
            MyBase.New
            Me.InterLinkCredentials = InterLinkCredentials
            Me.oActionRequest = oActionRequest
            Me.Pointer = Pointer
        End Sub
    End Class
    
    ''' <summary>
    ''' The reply contract has no header member, so credentials are not read back from the response.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="Submit_ActionRequestResponse", WrapperNamespace:="https://interlink-test.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Public Class Submit_ActionRequestResponse
        
        ''' <summary>
        ''' The result array uses the same non-nullable item rule as the request data. Each element
        ''' the serializer reads becomes one entry, and if the response carries no elements, this
        ''' field may stay Nothing or be empty.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="https://interlink-test.ffarenvodex.com.au/", Order:=0), System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)>  _
        Public Submit_ActionRequestResult() As stDataError
        
        ''' <summary>
        ''' Pointer holds the value returned by the service for this call. It sits second in the
        ''' body, after the result array.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="https://interlink-test.ffarenvodex.com.au/", Order:=1)>  _
        Public Pointer As Integer
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' This constructor is for building a reply in code. When a message is read, the framework
        ''' uses the parameterless constructor instead.
        ''' </summary>
        Public Sub New(ByVal Submit_ActionRequestResult() As stDataError, ByVal Pointer As Integer)
            MyBase.New
            Me.Submit_ActionRequestResult = Submit_ActionRequestResult
            Me.Pointer = Pointer
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="List_ActionRequests", WrapperNamespace:="https://interlink-test.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Public Class List_ActionRequestsRequest
        
        <System.ServiceModel.MessageHeaderAttribute([Namespace]:="https://interlink-test.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As InterLinkCredentials
        
        ''' <summary>
        ''' sCustomerReference is a String and may be Nothing, while boolProcessed, a Boolean, is
        ''' always serialized, defaulting to False.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="https://interlink-test.ffarenvodex.com.au/", Order:=0)>  _
        Public sCustomerReference As String
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="https://interlink-test.ffarenvodex.com.au/", Order:=1)>  _
        Public boolProcessed As Boolean
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Fills the header and both body members in their Order sequence. The string is passed
        ''' through without trimming or checks.
        ''' </summary>
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials, ByVal sCustomerReference As String, ByVal boolProcessed As Boolean)
            MyBase.New
            Me.InterLinkCredentials = InterLinkCredentials
            Me.sCustomerReference = sCustomerReference
            Me.boolProcessed = boolProcessed
        End Sub
    End Class
    
End Namespace
