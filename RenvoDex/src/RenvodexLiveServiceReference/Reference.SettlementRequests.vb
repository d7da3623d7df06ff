' These classes are the request message contracts for six service operations: settlement payments
' for one date or a date range, uncleared settlement payments, net revenue for one date or a
' range, and a tax invoice. Each class is wrapped in an element named after its operation. The
' credentials go in a message header, and the operation parameters go in the body, in the order
' set by Order. Callers either fill the public fields after the parameterless constructor or pass
' every value to the full constructor, and then hand the instance to the matching client
' operation.
Option Strict On
Option Explicit On

Imports System
Imports System.ServiceModel

Namespace RenvodexLiveServiceReference
    
    ''' <summary>
    ''' With IsWrapped set to true, the body members are written inside one element named
    ''' List_SettlementPaymentsForDate in the given namespace. Changing WrapperName or
    ''' WrapperNamespace changes the XML on the wire, so it would no longer match what the service
    ''' expects. DebuggerStepThrough makes the debugger step over these members, and EditorBrowsable
    ''' Advanced can hide the class from code completion.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="List_SettlementPaymentsForDate", WrapperNamespace:="https://interlink.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Public Class List_SettlementPaymentsForDateRequest
        
        ''' <summary>
        ''' The credentials go in a message header instead of the body, so every request class
        ''' declares this field on its own.
        ''' </summary>
        <System.ServiceModel.MessageHeaderAttribute(Namespace:="https://interlink.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As InterLinkCredentials
        
        ''' <summary>
        ''' This is the only body member, so Order 0 puts dSettlementDate directly inside the
        ''' wrapper element.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink.ffarenvodex.com.au/", Order:=0)>  _
        Public dSettlementDate As stDate
        
        ''' <summary>
        ''' WCF uses the parameterless constructor to create the object when reading a message, and
        ''' callers can use it to set fields one at a time.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' The arguments are stored exactly as given, with no check, so Nothing passes straight
        ''' through to serialization.
        ''' </summary>
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials, ByVal dSettlementDate As stDate)
            MyBase.New
            Me.InterLinkCredentials = InterLinkCredentials
            Me.dSettlementDate = dSettlementDate
        End Sub
    End Class
    
    ''' <summary>
    ''' This has the same shape as the single-date request, but the wrapper element is
    ''' List_SettlementPaymentsForRange and the body holds two dates.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="List_SettlementPaymentsForRange", WrapperNamespace:="https://interlink.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Public Class List_SettlementPaymentsForRangeRequest
        
        <System.ServiceModel.MessageHeaderAttribute(Namespace:="https://interlink.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As InterLinkCredentials
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink.ffarenvodex.com.au/", Order:=0)>  _
        Public dDateFrom As stDate
        
        ''' <summary>
        ''' Order 1 puts dDateTo after dDateFrom in the body. Nothing here checks that the start
        ''' date comes before the end date.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink.ffarenvodex.com.au/", Order:=1)>  _
        Public dDateTo As stDate
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials, ByVal dDateFrom As stDate, ByVal dDateTo As stDate)
            MyBase.New
            Me.InterLinkCredentials = InterLinkCredentials
            Me.dDateFrom = dDateFrom
            Me.dDateTo = dDateTo
        End Sub
    End Class
    
    ''' <summary>
    ''' This wraps the List_UnClearedSettlementPayments operation, and its only body value is a
    ''' Boolean flag.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="List_UnClearedSettlementPayments", WrapperNamespace:="https://interlink.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Public Class List_UnClearedSettlementPaymentsRequest
        
        <System.ServiceModel.MessageHeaderAttribute(Namespace:="https://interlink.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As InterLinkCredentials
        
        ''' <summary>
        ''' Boolean is a value type, so after the parameterless constructor Active is False and is
        ''' sent as false unless a caller sets it.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink.ffarenvodex.com.au/", Order:=0)>  _
        Public Active As Boolean
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials, ByVal Active As Boolean)
            MyBase.New
            Me.InterLinkCredentials = InterLinkCredentials
            Me.Active = Active
        End Sub
    End Class
    
    ''' <summary>
    ''' Unlike the settlement-payment requests, this one uses the framework Date type instead of
    ''' stDate for its body value.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="List_NetRevenueForDate", WrapperNamespace:="https://interlink.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Public Class List_NetRevenueForDateRequest
        
        <System.ServiceModel.MessageHeaderAttribute(Namespace:="https://interlink.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As InterLinkCredentials
        
        ''' <summary>
        ''' If this field is never set, it keeps the default Date value of 1 January 0001 and is
        ''' serialized as that date. It cannot be Nothing.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink.ffarenvodex.com.au/", Order:=0)>  _
        Public SettlementDate As Date
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials, ByVal SettlementDate As Date)
            MyBase.New
            Me.InterLinkCredentials = InterLinkCredentials
            Me.SettlementDate = SettlementDate
        End Sub
    End Class
    
    ''' <summary>
    ''' This is the date-range form of the net revenue request, with both bounds typed as the
    ''' framework Date.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="List_NetRevenueForDateRange", WrapperNamespace:="https://interlink.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Public Class List_NetRevenueForDateRangeRequest
        
        <System.ServiceModel.MessageHeaderAttribute(Namespace:="https://interlink.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As InterLinkCredentials
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink.ffarenvodex.com.au/", Order:=0)>  _
        Public SettlementDateFrom As Date
        
        ''' <summary>
        ''' Order 1 puts SettlementDateTo after SettlementDateFrom. Either bound left unset is sent
        ''' as the minimum Date value.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink.ffarenvodex.com.au/", Order:=1)>  _
        Public SettlementDateTo As Date
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials, ByVal SettlementDateFrom As Date, ByVal SettlementDateTo As Date)
            MyBase.New
            Me.InterLinkCredentials = InterLinkCredentials
            Me.SettlementDateFrom = SettlementDateFrom
            Me.SettlementDateTo = SettlementDateTo
        End Sub
    End Class
    
    ''' <summary>
    ''' This wraps the Get_TaxInvoice operation and carries one settlement date in the body.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="Get_TaxInvoice", WrapperNamespace:="https://interlink.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Public Class Get_TaxInvoiceRequest
        
        <System.ServiceModel.MessageHeaderAttribute(Namespace:="https://interlink.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As InterLinkCredentials
        
        ''' <summary>
        ''' This field shares its name with the SettlementDate field in
        ''' List_NetRevenueForDateRequest, but it is typed stDate instead of Date, so a value from
        ''' one cannot be assigned to the other without conversion.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink.ffarenvodex.com.au/", Order:=0)>  _
        Public SettlementDate As stDate
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' The header credentials and the date are stored as given, the same way as in the other
        ''' request constructors.
        ''' </summary>
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials, ByVal SettlementDate As stDate)
            MyBase.New
            Me.InterLinkCredentials = InterLinkCredentials
            Me.SettlementDate = SettlementDate
        End Sub
    End Class
End Namespace
