' Defines the message shapes a WCF client uses to exchange SOAP requests and replies with a remote
' service covering customer transfers and refunds, DDR submission, renewal and listing, debit
' request batches and their status, card and BSB validation, free-text messages and settlement
' payment listings. Each class is a wrapped message contract. Every request class carries
' InterLinkCredentials as a SOAP header and its data as ordered body members, and the four
' response classes here are read back from reply bodies. A caller builds a request through its
' constructor and the channel serializes it, so every element and wrapper name, namespace and
' Order value must stay matched to what the service expects.
Imports System.ServiceModel
Imports System.Xml.Serialization

Namespace RenvodexService
    
    ''' <summary>
    ''' Being wrapped, the three body members are nested inside a Transfer_Customer element in the
    ''' service namespace, while the credentials sit outside the body in the header. Changing
    ''' WrapperName or WrapperNamespace changes the element the service has to recognise.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="Transfer_Customer", WrapperNamespace:="https://interlink-test.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Public Class Transfer_CustomerRequest
        
        ''' <summary>
        ''' Sent as a SOAP header rather than a body element, so it takes no Order. The same header
        ''' declaration is repeated on every request class in this file, and each copy needs the
        ''' same namespace for the service to find the credentials.
        ''' </summary>
        <System.ServiceModel.MessageHeaderAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials
        
        ''' <summary>
        ''' The Order values set the element sequence inside the wrapper: sCustomerReference is 0,
        ''' intToAccountID is 1 and sOperatorName is 2. Field declaration order does not decide
        ''' this, so a new member needs an Order that fits the sequence the service reads.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=0)>  _
        Public sCustomerReference As String
        
        ''' <summary>
        ''' A non-nullable Integer, so an instance built without setting it still sends 0 rather
        ''' than leaving the element out.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=1)>  _
        Public intToAccountID As Integer
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=2)>  _
        Public sOperatorName As String
        
        ''' <summary>
        ''' Lets the serialization framework create an empty instance and fill the fields itself. A
        ''' caller using it gets only .NET defaults (Nothing for strings and references, 0 for
        ''' Integer) and must set every field before sending.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Copies each argument into the field of the same name with no checks, so Nothing for the
        ''' credentials or any string is accepted as it is. The arguments follow the
        ''' credentials-then-Order sequence used by every request constructor in this file.
        ''' </summary>
        Public Sub New(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials, ByVal sCustomerReference As String, ByVal intToAccountID As Integer, ByVal sOperatorName As String)
            MyBase.New
            Me.InterLinkCredentials = InterLinkCredentials
            Me.sCustomerReference = sCustomerReference
            Me.intToAccountID = intToAccountID
            Me.sOperatorName = sOperatorName
        End Sub
    End Class
    
    ''' <summary>
    ''' Same shape as Transfer_CustomerRequest but with one body member, wrapped in a
    ''' List_CustomerRefunds element.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="List_CustomerRefunds", WrapperNamespace:="https://interlink-test.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Public Class List_CustomerRefundsRequest
        
        <System.ServiceModel.MessageHeaderAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials
        
        ''' <summary>
        ''' The only body member, at Order 0, so it is the sole child of the wrapper element.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=0)>  _
        Public sCustomerReference As String
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' With the credentials and a customer reference, for example New(creds, "REF1"), both
        ''' fields are filled and the message is ready to send.
        ''' </summary>
        Public Sub New(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials, ByVal sCustomerReference As String)
            MyBase.New
            Me.InterLinkCredentials = InterLinkCredentials
            Me.sCustomerReference = sCustomerReference
        End Sub
    End Class
    
    ''' <summary>
    ''' Pairs with Submit_DDRResponse below. The request sends one stDDR plus a Pointer, and the
    ''' reply returns an error array plus a Pointer.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="Submit_DDR", WrapperNamespace:="https://interlink-test.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Public Class Submit_DDRRequest
        
        <System.ServiceModel.MessageHeaderAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials
        
        ''' <summary>
        ''' Placed at Order 0 so it precedes Pointer inside the Submit_DDR wrapper.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=0)>  _
        Public oDDR As Global.RenvoDex.RenvodexService.stDDR
        
        ''' <summary>
        ''' Also present as Order 1 in Submit_DDRResponse, so a caller that sends a Pointer value
        ''' can read a Pointer value back from the reply.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=1)>  _
        Public Pointer As Integer
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials, ByVal oDDR As Global.RenvoDex.RenvodexService.stDDR, ByVal Pointer As Integer)
            MyBase.New
            Me.InterLinkCredentials = InterLinkCredentials
            Me.oDDR = oDDR
            Me.Pointer = Pointer
        End Sub
    End Class
    
    ''' <summary>
    ''' Has no header member. The result array and Pointer are both read from the reply body inside
    ''' a Submit_DDRResponse wrapper element.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="Submit_DDRResponse", WrapperNamespace:="https://interlink-test.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Public Class Submit_DDRResponse
        
        ''' <summary>
        ''' An array of stDataError whose items are not marked nillable under XmlArrayItem. As a
        ''' reference field it is Nothing until the reply fills it, so callers should check for
        ''' Nothing before reading Length or looping.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=0),  _
         System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)>  _
        Public Submit_DDRResult() As Global.RenvoDex.RenvodexService.stDataError
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=1)>  _
        Public Pointer As Integer
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Stores the array reference rather than a copy, so later changes to the caller's array
        ''' are visible through this field.
        ''' </summary>
        Public Sub New(ByVal Submit_DDRResult() As Global.RenvoDex.RenvodexService.stDataError, ByVal Pointer As Integer)
            MyBase.New
            Me.Submit_DDRResult = Submit_DDRResult
            Me.Pointer = Pointer
        End Sub
    End Class
    
    ''' <summary>
    ''' Has the same members and Order as List_CustomerRefundsRequest. Only the wrapper name
    ''' List_DDRByReference differs, and that name sets which element the service receives.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="List_DDRByReference", WrapperNamespace:="https://interlink-test.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Public Class List_DDRByReferenceRequest
        
        <System.ServiceModel.MessageHeaderAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=0)>  _
        Public sCustomerReference As String
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials, ByVal sCustomerReference As String)
            MyBase.New
            Me.InterLinkCredentials = InterLinkCredentials
            Me.sCustomerReference = sCustomerReference
        End Sub
    End Class
    
    ''' <summary>
    ''' Requests a date-bounded DDR listing. Two stDate bounds and two Boolean flags travel as four
    ''' ordered body members.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="List_DDRByRange", WrapperNamespace:="https://interlink-test.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Public Class List_DDRByRangeRequest
        
        <System.ServiceModel.MessageHeaderAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials
        
        ''' <summary>
        ''' DateFrom is Order 0 and DateTo is Order 1, so passing the dates to the constructor in
        ''' the wrong order swaps the range the service receives.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=0)>  _
        Public DateFrom As Global.RenvoDex.RenvodexService.stDate
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=1)>  _
        Public DateTo As Global.RenvoDex.RenvodexService.stDate
        
        ''' <summary>
        ''' Processed and Rejected are plain Booleans at Order 2 and 3. After the parameterless
        ''' constructor both default to False, and False is sent as a value rather than left out.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=2)>  _
        Public Processed As Boolean
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=3)>  _
        Public Rejected As Boolean
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Arguments follow the body Order after the credentials. For example, New(creds, fromDate,
        ''' toDate, True, False) sends Processed as true and Rejected as false within the given
        ''' range.
        ''' </summary>
        Public Sub New(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials, ByVal DateFrom As Global.RenvoDex.RenvodexService.stDate, ByVal DateTo As Global.RenvoDex.RenvodexService.stDate, ByVal Processed As Boolean, ByVal Rejected As Boolean)
            MyBase.New
            Me.InterLinkCredentials = InterLinkCredentials
            Me.DateFrom = DateFrom
            Me.DateTo = DateTo
            Me.Processed = Processed
            Me.Rejected = Rejected
        End Sub
    End Class
    
    ''' <summary>
    ''' Mirrors Submit_DDRRequest in layout, with a Pointer at Order 1. Its oDDR member has a
    ''' different type, and its reply is Renew_DDRResponse.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="Renew_DDR", WrapperNamespace:="https://interlink-test.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Public Class Renew_DDRRequest
        
        <System.ServiceModel.MessageHeaderAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials
        
        ''' <summary>
        ''' Shares its name with the field in Submit_DDRRequest but is typed stDDRRenew, so an stDDR
        ''' built for submission cannot be assigned here.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=0)>  _
        Public oDDR As Global.RenvoDex.RenvodexService.stDDRRenew
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=1)>  _
        Public Pointer As Integer
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Copies the credentials, the renewal record and Pointer in that order, with no
        ''' validation.
        ''' </summary>
        Public Sub New(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials, ByVal oDDR As Global.RenvoDex.RenvodexService.stDDRRenew, ByVal Pointer As Integer)
            MyBase.New
            Me.InterLinkCredentials = InterLinkCredentials
            Me.oDDR = oDDR
            Me.Pointer = Pointer
        End Sub
    End Class
    
    ''' <summary>
    ''' Has the same layout as Submit_DDRResponse: an stDataError array at Order 0 and a Pointer at
    ''' Order 1, inside a Renew_DDRResponse wrapper.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="Renew_DDRResponse", WrapperNamespace:="https://interlink-test.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Public Class Renew_DDRResponse
        
        ''' <summary>
        ''' May be Nothing when the reply carries no result element, so check it before iterating.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=0),  _
         System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)>  _
        Public Renew_DDRResult() As Global.RenvoDex.RenvodexService.stDataError
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=1)>  _
        Public Pointer As Integer
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Stores the given array reference directly, as the Submit_DDRResponse constructor does.
        ''' </summary>
        Public Sub New(ByVal Renew_DDRResult() As Global.RenvoDex.RenvodexService.stDataError, ByVal Pointer As Integer)
            MyBase.New
            Me.Renew_DDRResult = Renew_DDRResult
            Me.Pointer = Pointer
        End Sub
    End Class
    
    ''' <summary>
    ''' Sends a whole batch of stDebitRequest records in one call, under the credentials header.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="Submit_DebitRequests", WrapperNamespace:="https://interlink-test.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Public Class Submit_DebitRequestsRequest
        
        <System.ServiceModel.MessageHeaderAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials
        
        ''' <summary>
        ''' Each array element becomes one item element inside Debits. Items are not marked
        ''' nillable, so the array should hold only populated entries.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=0),  _
         System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)>  _
        Public Debits() As Global.RenvoDex.RenvodexService.stDebitRequest
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Keeps a reference to the caller's array, not a copy, so changing that array after
        ''' construction and before the call changes what gets sent.
        ''' </summary>
        Public Sub New(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials, ByVal Debits() As Global.RenvoDex.RenvodexService.stDebitRequest)
            MyBase.New
            Me.InterLinkCredentials = InterLinkCredentials
            Me.Debits = Debits
        End Sub
    End Class
    
    ''' <summary>
    ''' The reply holds two stDebitRequest arrays: the operation result at Order 0 and a Debits
    ''' array at Order 1.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="Submit_DebitRequestsResponse", WrapperNamespace:="https://interlink-test.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Public Class Submit_DebitRequestsResponse
        
        ''' <summary>
        ''' Uses the same element type as the request's Debits, so a result entry can be handled
        ''' with the same code as the records that were submitted.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=0),  _
         System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)>  _
        Public Submit_DebitRequestsResult() As Global.RenvoDex.RenvodexService.stDebitRequest
        
        ''' <summary>
        ''' Carries the same member name as the request's Debits, so a caller reads two arrays from
        ''' the reply. Either can be Nothing if its element is absent.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=1),  _
         System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)>  _
        Public Debits() As Global.RenvoDex.RenvodexService.stDebitRequest
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Assigns both array references as given, in result-then-Debits order matching the body
        ''' Order.
        ''' </summary>
        Public Sub New(ByVal Submit_DebitRequestsResult() As Global.RenvoDex.RenvodexService.stDebitRequest, ByVal Debits() As Global.RenvoDex.RenvodexService.stDebitRequest)
            MyBase.New
            Me.Submit_DebitRequestsResult = Submit_DebitRequestsResult
            Me.Debits = Debits
        End Sub
    End Class
    
    ''' <summary>
    ''' Has the same members and Order as Submit_DebitRequestsRequest. Only the
    ''' Get_DebitRequestStatus wrapper name tells the two operations apart on the wire.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="Get_DebitRequestStatus", WrapperNamespace:="https://interlink-test.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Public Class Get_DebitRequestStatusRequest
        
        <System.ServiceModel.MessageHeaderAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials
        
        ''' <summary>
        ''' Takes an array of stDebitRequest records, like the submit call, rather than a list of
        ''' identifiers.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=0),  _
         System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)>  _
        Public Debits() As Global.RenvoDex.RenvodexService.stDebitRequest
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials, ByVal Debits() As Global.RenvoDex.RenvodexService.stDebitRequest)
            MyBase.New
            Me.InterLinkCredentials = InterLinkCredentials
            Me.Debits = Debits
        End Sub
    End Class
    
    ''' <summary>
    ''' Has the same layout as Submit_DebitRequestsResponse: the result array at Order 0 and Debits
    ''' at Order 1, both stDebitRequest arrays.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="Get_DebitRequestStatusResponse", WrapperNamespace:="https://interlink-test.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Public Class Get_DebitRequestStatusResponse
        
        ''' <summary>
        ''' Check for Nothing before use, as with the other result arrays in this file.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=0),  _
         System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)>  _
        Public Get_DebitRequestStatusResult() As Global.RenvoDex.RenvodexService.stDebitRequest
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=1),  _
         System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)>  _
        Public Debits() As Global.RenvoDex.RenvodexService.stDebitRequest
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Stores both array references without copying, in the order of the body members.
        ''' </summary>
        Public Sub New(ByVal Get_DebitRequestStatusResult() As Global.RenvoDex.RenvodexService.stDebitRequest, ByVal Debits() As Global.RenvoDex.RenvodexService.stDebitRequest)
            MyBase.New
            Me.Get_DebitRequestStatusResult = Get_DebitRequestStatusResult
            Me.Debits = Debits
        End Sub
    End Class
    
    ''' <summary>
    ''' Sends one card number string as the only body member. No trimming or formatting happens
    ''' here, so the string goes out exactly as the caller set it.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="Validate_CreditCard", WrapperNamespace:="https://interlink-test.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Public Class Validate_CreditCardRequest
        
        <System.ServiceModel.MessageHeaderAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=0)>  _
        Public sCardNumber As String
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Copies the credentials and card number as given. A Nothing card number is not rejected
        ''' at this point.
        ''' </summary>
        Public Sub New(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials, ByVal sCardNumber As String)
            MyBase.New
            Me.InterLinkCredentials = InterLinkCredentials
            Me.sCardNumber = sCardNumber
        End Sub
    End Class
    
    ''' <summary>
    ''' Has the same one-string shape as Validate_CreditCardRequest, wrapped as Validate_BSB.
    ''' sBSBNumber is sent unaltered, so any spacing or separators the caller includes stay in
    ''' place.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="Validate_BSB", WrapperNamespace:="https://interlink-test.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Public Class Validate_BSBRequest
        
        <System.ServiceModel.MessageHeaderAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=0)>  _
        Public sBSBNumber As String
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials, ByVal sBSBNumber As String)
            MyBase.New
            Me.InterLinkCredentials = InterLinkCredentials
            Me.sBSBNumber = sBSBNumber
        End Sub
    End Class
    
    ''' <summary>
    ''' Sends a free-text message tied to a customer reference. sCustomerReference is Order 0 and
    ''' sMessage is Order 1 inside the SendMessage wrapper.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="SendMessage", WrapperNamespace:="https://interlink-test.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Public Class SendMessageRequest
        
        <System.ServiceModel.MessageHeaderAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=0)>  _
        Public sCustomerReference As String
        
        ''' <summary>
        ''' Placed after the customer reference, so the message text is always the second body
        ''' element.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=1)>  _
        Public sMessage As String
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Arguments follow the body Order after the credentials, so swapping the two string
        ''' arguments would send the message text as the reference.
        ''' </summary>
        Public Sub New(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials, ByVal sCustomerReference As String, ByVal sMessage As String)
            MyBase.New
            Me.InterLinkCredentials = InterLinkCredentials
            Me.sCustomerReference = sCustomerReference
            Me.sMessage = sMessage
        End Sub
    End Class
    
    ''' <summary>
    ''' Requests the settlement payments for one date, using a single stDate body member under the
    ''' credentials header.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="List_ClientSettlementPaymentsForDate", WrapperNamespace:="https://interlink-test.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Public Class List_ClientSettlementPaymentsForDateRequest
        
        <System.ServiceModel.MessageHeaderAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials
        
        ''' <summary>
        ''' The only body member, at Order 0. It is an stDate value rather than a DateTime, so
        ''' callers must convert their dates into that type first.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=0)>  _
        Public dSettlementDate As Global.RenvoDex.RenvodexService.stDate
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Copies the credentials and settlement date without checks, like every other request
        ''' constructor in this file.
        ''' </summary>
        Public Sub New(ByVal InterLinkCredentials As Global.RenvoDex.RenvodexService.InterLinkCredentials, ByVal dSettlementDate As Global.RenvoDex.RenvodexService.stDate)
            MyBase.New
            Me.InterLinkCredentials = InterLinkCredentials
            Me.dSettlementDate = dSettlementDate
        End Sub
    End Class
End Namespace
