' Defines the request messages for six settlement, revenue and tax invoice operations on a SOAP
' service, each sent through WCF as a wrapped message contract. Every class puts an
' InterLinkCredentials object in a SOAP header and its query values in the body, inside an element
' named after the operation. Callers either set the public fields after the parameterless
' constructor or pass every value to the full constructor. No class checks its inputs, so the
' service receives whatever was set.
Imports System.ComponentModel
Imports System.Xml.Serialization

Namespace RenvodexService
    
    ''' <summary>
    ''' IsWrapped places the body members inside one element named by WrapperName in the service
    ''' namespace, so changing either value changes what the service receives. DebuggerStepThrough
    ''' makes the debugger step over these members, and EditorBrowsable Advanced hides the type from
    ''' the default IntelliSense list.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="List_SettlementPaymentsForDate", WrapperNamespace:="https://interlink-test.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Public Class List_SettlementPaymentsForDateRequest
        
        ''' <summary>
        ''' Credentials go in the SOAP header rather than the body, which keeps them out of the
        ''' ordered body members; every class below repeats this pattern.
        ''' </summary>
        <System.ServiceModel.MessageHeaderAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As InterLinkCredentials
        
        ''' <summary>
        ''' The only body value, typed as stDate rather than Date, unlike the NetRevenue requests
        ''' further down.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=0)>  _
        Public dSettlementDate As stDate
        
        ''' <summary>
        ''' Used by the serializer and by callers that set fields one at a time; until assigned, the
        ''' header field is Nothing and dSettlementDate holds its type's default.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Copies both arguments straight into the fields with no checks.
        ''' </summary>
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials, ByVal dSettlementDate As stDate)
            MyBase.New
            Me.InterLinkCredentials = InterLinkCredentials
            Me.dSettlementDate = dSettlementDate
        End Sub
    End Class
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="List_SettlementPaymentsForRange", WrapperNamespace:="https://interlink-test.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Public Class List_SettlementPaymentsForRangeRequest
        
        <System.ServiceModel.MessageHeaderAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As InterLinkCredentials
        
        ''' <summary>
        ''' Order 0 puts the start date first in the wrapped body and Order 1 puts the end date
        ''' second; swapping the Order values swaps the element order on the wire.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=0)>  _
        Public dDateFrom As stDate
        
        ''' <summary>
        ''' Nothing here checks that dDateTo falls on or after dDateFrom; any range rule is left to
        ''' the service.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=1)>  _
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
    ''' Apart from the credentials header, this request carries only a Boolean in its body.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="List_UnClearedSettlementPayments", WrapperNamespace:="https://interlink-test.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Public Class List_UnClearedSettlementPaymentsRequest
        
        <System.ServiceModel.MessageHeaderAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As InterLinkCredentials
        
        ''' <summary>
        ''' A Boolean field defaults to False, so a request built with the parameterless constructor
        ''' and never assigned sends Active as False.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=0)>  _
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
    ''' Single-date request whose body uses the plain .NET Date type, not stDate.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="List_NetRevenueForDate", WrapperNamespace:="https://interlink-test.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Public Class List_NetRevenueForDateRequest
        
        <System.ServiceModel.MessageHeaderAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As InterLinkCredentials
        
        ''' <summary>
        ''' If left unassigned, this Date holds Date.MinValue, and the body carries that value.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=0)>  _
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
    ''' Range form of the previous request, with both ends typed as Date.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="List_NetRevenueForDateRange", WrapperNamespace:="https://interlink-test.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Public Class List_NetRevenueForDateRangeRequest
        
        <System.ServiceModel.MessageHeaderAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As InterLinkCredentials
        
        ''' <summary>
        ''' Order 0 and Order 1 place the start date ahead of the end date in the body, as in the
        ''' settlement payment range request.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=0)>  _
        Public SettlementDateFrom As Date
        
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=1)>  _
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
    ''' Single-date request wrapped as Get_TaxInvoice; its header and constructor pattern match the
    ''' other classes.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="Get_TaxInvoice", WrapperNamespace:="https://interlink-test.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Public Class Get_TaxInvoiceRequest
        
        <System.ServiceModel.MessageHeaderAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As InterLinkCredentials
        
        ''' <summary>
        ''' Named SettlementDate like the NetRevenue field but typed stDate, so callers must build
        ''' an stDate value rather than pass a Date.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink-test.ffarenvodex.com.au/", Order:=0)>  _
        Public SettlementDate As stDate
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials, ByVal SettlementDate As stDate)
            MyBase.New
            Me.InterLinkCredentials = InterLinkCredentials
            Me.SettlementDate = SettlementDate
        End Sub
    End Class
End Namespace
