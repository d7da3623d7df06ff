' Defines the SOAP message shapes for direct-debit, debit-request, validation, messaging and
' listing calls on a remote service. Each class is a wrapped message contract. Its body members go
' inside an element named by WrapperName in the given namespace, in ascending Order, so the wire
' layout depends on those attribute values, not on field names or declaration order. Every request
' class also carries the same credentials type as a SOAP header outside that wrapper. The submit
' and renew pairs both declare an Integer Pointer, and the debit-request pairs declare a Debits
' array on both the request and the response.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.ServiceModel
Imports System.Xml.Serialization

Namespace RenvodexLiveServiceReference
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="List_CustomerRefunds", WrapperNamespace:="https://interlink.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Partial Public Class List_CustomerRefundsRequest
        
        ''' <summary>
        ''' Marked as a message header, so it is written into the SOAP header block in the service
        ''' namespace rather than inside the List_CustomerRefunds wrapper element that holds the
        ''' body.
        ''' </summary>
        <System.ServiceModel.MessageHeaderAttribute(Namespace:="https://interlink.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As InterLinkCredentials
        
        ''' <summary>
        ''' The only body member, so Order 0 simply makes it the first and sole child of the wrapper
        ''' element.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink.ffarenvodex.com.au/", Order:=0)>  _
        Public sCustomerReference As String
        
        ''' <summary>
        ''' Leaves both fields at Nothing so the message formatter can create an instance and fill
        ''' it afterwards; callers using this constructor must assign the fields before sending.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Copies the arguments as given with no checks, so a Nothing credentials object or
        ''' reference string passes straight through to serialization.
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
     System.ServiceModel.MessageContractAttribute(WrapperName:="Submit_DDR", WrapperNamespace:="https://interlink.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Partial Public Class Submit_DDRRequest
        
        ''' <summary>
        ''' Placed in the header as in every request class here; its namespace must match the one
        ''' the service reads headers from, or the service will not see the credentials.
        ''' </summary>
        <System.ServiceModel.MessageHeaderAttribute(Namespace:="https://interlink.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As InterLinkCredentials
        
        ''' <summary>
        ''' Order 0 puts the stDDR element ahead of Pointer; swapping the two Order values would
        ''' reverse the XML sequence the service receives.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink.ffarenvodex.com.au/", Order:=0)>  _
        Public oDDR As stDDR
        
        ''' <summary>
        ''' Submit_DDRResponse declares a Pointer at the same Order, so a caller can compare the
        ''' value it sent with the one that comes back; a default-constructed request sends 0.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink.ffarenvodex.com.au/", Order:=1)>  _
        Public Pointer As Integer
        
        ''' <summary>
        ''' Fields start as Nothing, Nothing and 0 until the caller or formatter sets them.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Assignment order here has no effect on the wire; only the Order values on the fields
        ''' decide element sequence.
        ''' </summary>
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials, ByVal oDDR As stDDR, ByVal Pointer As Integer)
            MyBase.New
            Me.InterLinkCredentials = InterLinkCredentials
            Me.oDDR = oDDR
            Me.Pointer = Pointer
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="Submit_DDRResponse", WrapperNamespace:="https://interlink.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Partial Public Class Submit_DDRResponse
        
        ''' <summary>
        ''' IsNullable False on the item attribute means Nothing entries are skipped rather than
        ''' written as nil elements. On receipt, callers should therefore test the array for Nothing
        ''' as well as for zero length.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink.ffarenvodex.com.au/", Order:=0),  _
         System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)>  _
        Public Submit_DDRResult As stDataError()
        
        ''' <summary>
        ''' Filled from the reply's second body element; it stays 0 if the reply omits it.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink.ffarenvodex.com.au/", Order:=1)>  _
        Public Pointer As Integer
        
        ''' <summary>
        ''' Used by the formatter when reading the reply, before it assigns either field.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Stores the error array reference and Pointer without copying or validating them.
        ''' </summary>
        Public Sub New(ByVal Submit_DDRResult As stDataError(), ByVal Pointer As Integer)
            MyBase.New
            Me.Submit_DDRResult = Submit_DDRResult
            Me.Pointer = Pointer
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="List_DDRByReference", WrapperNamespace:="https://interlink.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Partial Public Class List_DDRByReferenceRequest
        
        ''' <summary>
        ''' Header placement matches List_CustomerRefundsRequest, and the body layout is the same;
        ''' only WrapperName differs, and that element name is what selects the operation.
        ''' </summary>
        <System.ServiceModel.MessageHeaderAttribute(Namespace:="https://interlink.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As InterLinkCredentials
        
        ''' <summary>
        ''' Sent as a single string element at Order 0; no trimming or format checking happens here.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink.ffarenvodex.com.au/", Order:=0)>  _
        Public sCustomerReference As String
        
        ''' <summary>
        ''' Leaves the credentials and reference at Nothing.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Plain field assignment, mirroring the List_CustomerRefundsRequest constructor.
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
     System.ServiceModel.MessageContractAttribute(WrapperName:="List_DDRByRange", WrapperNamespace:="https://interlink.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Partial Public Class List_DDRByRangeRequest
        
        ''' <summary>
        ''' Header shared by all request classes; it is not part of the range filter carried in the
        ''' body.
        ''' </summary>
        <System.ServiceModel.MessageHeaderAttribute(Namespace:="https://interlink.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As InterLinkCredentials
        
        ''' <summary>
        ''' Start of the range and first body element.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink.ffarenvodex.com.au/", Order:=0)>  _
        Public DateFrom As stDate
        
        ''' <summary>
        ''' End of the range, written second; nothing here checks that it falls after DateFrom.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink.ffarenvodex.com.au/", Order:=1)>  _
        Public DateTo As stDate
        
        ''' <summary>
        ''' Booleans are value types, so Processed is always written, as false when unset.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink.ffarenvodex.com.au/", Order:=2)>  _
        Public Processed As Boolean
        
        ''' <summary>
        ''' Written last at Order 3. For example, New List_DDRByRangeRequest(creds, fromDate,
        ''' toDate, True, False) sends DateFrom, DateTo, Processed=true and Rejected=false in that
        ''' order.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink.ffarenvodex.com.au/", Order:=3)>  _
        Public Rejected As Boolean
        
        ''' <summary>
        ''' Both flags default to False and both dates to Nothing.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Takes all five values positionally; passing the two Boolean arguments in swapped order
        ''' compiles without error but changes the filter sent.
        ''' </summary>
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials, ByVal DateFrom As stDate, ByVal DateTo As stDate, ByVal Processed As Boolean, ByVal Rejected As Boolean)
            MyBase.New
            Me.InterLinkCredentials = InterLinkCredentials
            Me.DateFrom = DateFrom
            Me.DateTo = DateTo
            Me.Processed = Processed
            Me.Rejected = Rejected
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="Renew_DDR", WrapperNamespace:="https://interlink.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Partial Public Class Renew_DDRRequest
        
        ''' <summary>
        ''' Same credentials header as the other request classes.
        ''' </summary>
        <System.ServiceModel.MessageHeaderAttribute(Namespace:="https://interlink.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As InterLinkCredentials
        
        ''' <summary>
        ''' Uses stDDRRenew rather than the stDDR type that Submit_DDRRequest carries, so the renew
        ''' and submit calls are not interchangeable.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink.ffarenvodex.com.au/", Order:=0)>  _
        Public oDDR As stDDRRenew
        
        ''' <summary>
        ''' Paired with Renew_DDRResponse.Pointer at the same Order, as in the submit pair.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink.ffarenvodex.com.au/", Order:=1)>  _
        Public Pointer As Integer
        
        ''' <summary>
        ''' Starts with Nothing, Nothing and 0.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Stores the arguments directly; oDDR is held by reference, not copied.
        ''' </summary>
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials, ByVal oDDR As stDDRRenew, ByVal Pointer As Integer)
            MyBase.New
            Me.InterLinkCredentials = InterLinkCredentials
            Me.oDDR = oDDR
            Me.Pointer = Pointer
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="Renew_DDRResponse", WrapperNamespace:="https://interlink.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Partial Public Class Renew_DDRResponse
        
        ''' <summary>
        ''' Error records for the renew call; Nothing items are skipped when written, as with
        ''' Submit_DDRResult.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink.ffarenvodex.com.au/", Order:=0),  _
         System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)>  _
        Public Renew_DDRResult As stDataError()
        
        ''' <summary>
        ''' Read from the second body element of the reply.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink.ffarenvodex.com.au/", Order:=1)>  _
        Public Pointer As Integer
        
        ''' <summary>
        ''' Lets the formatter build the object before reading the reply body.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Assigns both fields unchanged.
        ''' </summary>
        Public Sub New(ByVal Renew_DDRResult As stDataError(), ByVal Pointer As Integer)
            MyBase.New
            Me.Renew_DDRResult = Renew_DDRResult
            Me.Pointer = Pointer
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="Submit_DebitRequests", WrapperNamespace:="https://interlink.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Partial Public Class Submit_DebitRequestsRequest
        
        ''' <summary>
        ''' Header credentials for the batch submission.
        ''' </summary>
        <System.ServiceModel.MessageHeaderAttribute(Namespace:="https://interlink.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As InterLinkCredentials
        
        ''' <summary>
        ''' Batch of debit requests sent as one array element; Nothing entries are dropped on output
        ''' because IsNullable is False.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink.ffarenvodex.com.au/", Order:=0),  _
         System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)>  _
        Public Debits As stDebitRequest()
        
        ''' <summary>
        ''' Debits stays Nothing until set, so a request sent this way has no debits.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Keeps the caller's array reference; later changes to that array before sending affect
        ''' what goes out.
        ''' </summary>
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials, ByVal Debits As stDebitRequest())
            MyBase.New
            Me.InterLinkCredentials = InterLinkCredentials
            Me.Debits = Debits
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="Submit_DebitRequestsResponse", WrapperNamespace:="https://interlink.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Partial Public Class Submit_DebitRequestsResponse
        
        ''' <summary>
        ''' The result uses the same stDebitRequest type as the input, so it comes back in the shape
        ''' the caller sent.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink.ffarenvodex.com.au/", Order:=0),  _
         System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)>  _
        Public Submit_DebitRequestsResult As stDebitRequest()
        
        ''' <summary>
        ''' The reply carries a Debits array as a second element after the result; it is built from
        ''' the reply XML and is not the array object passed in the request.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink.ffarenvodex.com.au/", Order:=1),  _
         System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)>  _
        Public Debits As stDebitRequest()
        
        ''' <summary>
        ''' Used when reading the reply.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Assigns both arrays unchanged.
        ''' </summary>
        Public Sub New(ByVal Submit_DebitRequestsResult As stDebitRequest(), ByVal Debits As stDebitRequest())
            MyBase.New
            Me.Submit_DebitRequestsResult = Submit_DebitRequestsResult
            Me.Debits = Debits
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="Get_DebitRequestStatus", WrapperNamespace:="https://interlink.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Partial Public Class Get_DebitRequestStatusRequest
        
        ''' <summary>
        ''' Header credentials for the status lookup.
        ''' </summary>
        <System.ServiceModel.MessageHeaderAttribute(Namespace:="https://interlink.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As InterLinkCredentials
        
        ''' <summary>
        ''' Same array shape as Submit_DebitRequestsRequest.Debits, so the same stDebitRequest
        ''' values can be passed to both calls.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink.ffarenvodex.com.au/", Order:=0),  _
         System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)>  _
        Public Debits As stDebitRequest()
        
        ''' <summary>
        ''' Debits starts as Nothing.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Stores the array reference as given.
        ''' </summary>
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials, ByVal Debits As stDebitRequest())
            MyBase.New
            Me.InterLinkCredentials = InterLinkCredentials
            Me.Debits = Debits
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="Get_DebitRequestStatusResponse", WrapperNamespace:="https://interlink.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Partial Public Class Get_DebitRequestStatusResponse
        
        ''' <summary>
        ''' Status results, typed as stDebitRequest like the input array.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink.ffarenvodex.com.au/", Order:=0),  _
         System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)>  _
        Public Get_DebitRequestStatusResult As stDebitRequest()
        
        ''' <summary>
        ''' Second array in the reply, read from its own element after the result, as in
        ''' Submit_DebitRequestsResponse.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink.ffarenvodex.com.au/", Order:=1),  _
         System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)>  _
        Public Debits As stDebitRequest()
        
        ''' <summary>
        ''' Used by the formatter before it fills the arrays.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Assigns both arrays unchanged.
        ''' </summary>
        Public Sub New(ByVal Get_DebitRequestStatusResult As stDebitRequest(), ByVal Debits As stDebitRequest())
            MyBase.New
            Me.Get_DebitRequestStatusResult = Get_DebitRequestStatusResult
            Me.Debits = Debits
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="Validate_CreditCard", WrapperNamespace:="https://interlink.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Partial Public Class Validate_CreditCardRequest
        
        ''' <summary>
        ''' Header credentials for the card check.
        ''' </summary>
        <System.ServiceModel.MessageHeaderAttribute(Namespace:="https://interlink.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As InterLinkCredentials
        
        ''' <summary>
        ''' Kept as a String, so leading zeros and any spaces are sent exactly as supplied; nothing
        ''' is stripped or validated here.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink.ffarenvodex.com.au/", Order:=0)>  _
        Public sCardNumber As String
        
        ''' <summary>
        ''' sCardNumber starts as Nothing.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Plain assignment of credentials and card number.
        ''' </summary>
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials, ByVal sCardNumber As String)
            MyBase.New
            Me.InterLinkCredentials = InterLinkCredentials
            Me.sCardNumber = sCardNumber
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="Validate_BSB", WrapperNamespace:="https://interlink.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Partial Public Class Validate_BSBRequest
        
        ''' <summary>
        ''' Header credentials for the BSB check.
        ''' </summary>
        <System.ServiceModel.MessageHeaderAttribute(Namespace:="https://interlink.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As InterLinkCredentials
        
        ''' <summary>
        ''' String rather than a number, so leading zeros and separators survive as given.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink.ffarenvodex.com.au/", Order:=0)>  _
        Public sBSBNumber As String
        
        ''' <summary>
        ''' sBSBNumber starts as Nothing.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Plain assignment of credentials and BSB value.
        ''' </summary>
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials, ByVal sBSBNumber As String)
            MyBase.New
            Me.InterLinkCredentials = InterLinkCredentials
            Me.sBSBNumber = sBSBNumber
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="SendMessage", WrapperNamespace:="https://interlink.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Partial Public Class SendMessageRequest
        
        ''' <summary>
        ''' Header credentials for the message call.
        ''' </summary>
        <System.ServiceModel.MessageHeaderAttribute(Namespace:="https://interlink.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As InterLinkCredentials
        
        ''' <summary>
        ''' First body element; pairs the message with a customer reference.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink.ffarenvodex.com.au/", Order:=0)>  _
        Public sCustomerReference As String
        
        ''' <summary>
        ''' Second body element at Order 1; its length and content are not checked here.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink.ffarenvodex.com.au/", Order:=1)>  _
        Public sMessage As String
        
        ''' <summary>
        ''' Both strings start as Nothing.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Arguments map by position, so swapping the two strings compiles without error but sends
        ''' the message text as the reference.
        ''' </summary>
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials, ByVal sCustomerReference As String, ByVal sMessage As String)
            MyBase.New
            Me.InterLinkCredentials = InterLinkCredentials
            Me.sCustomerReference = sCustomerReference
            Me.sMessage = sMessage
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="List_ClientSettlementPaymentsForDate", WrapperNamespace:="https://interlink.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Partial Public Class List_ClientSettlementPaymentsForDateRequest
        
        ''' <summary>
        ''' Header credentials for the settlement listing.
        ''' </summary>
        <System.ServiceModel.MessageHeaderAttribute(Namespace:="https://interlink.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As InterLinkCredentials
        
        ''' <summary>
        ''' Single body element holding the settlement date.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink.ffarenvodex.com.au/", Order:=0)>  _
        Public dSettlementDate As stDate
        
        ''' <summary>
        ''' dSettlementDate starts as Nothing.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Stores the credentials and date as given.
        ''' </summary>
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials, ByVal dSettlementDate As stDate)
            MyBase.New
            Me.InterLinkCredentials = InterLinkCredentials
            Me.dSettlementDate = dSettlementDate
        End Sub
    End Class
End Namespace
