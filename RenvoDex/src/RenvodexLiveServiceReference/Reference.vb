' Data types for the service's XML messages: the credentials sent with every request, one
' tax-invoice line, and the net revenue of one settlement. Each class pairs a private field with a
' public property, and every setter stores the value and then raises PropertyChanged with the
' property's name. XmlSerializer follows the Order on each XmlElementAttribute, so elements are
' written and read in a fixed sequence within the service's XML namespace. RenvodexLive fills
' InterLinkCredentials from Creds and passes that one instance into each request.
Namespace RenvodexLiveServiceReference
    
    ''' <summary>
    ''' SerializableAttribute also allows runtime serialization, not just XML, and
    ''' DebuggerStepThrough makes the debugger step over these accessors.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://interlink.ffarenvodex.com.au/")>  _
    Public Class InterLinkCredentials
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Backing field for Client_ID. The next two fields likewise back Account_ID and Password.
        ''' </summary>
        Private client_IDField As Integer
        
        Private account_IDField As Integer
        
        Private passwordField As String
        
        ''' <summary>
        ''' XmlAnyAttribute gathers attributes on the credentials element that match no property
        ''' when a message is read, and writes them out again when it is serialized.
        ''' </summary>
        Private anyAttrField() As System.Xml.XmlAttribute
        
        ''' <summary>
        ''' Orders 0 to 2 make Client_ID, Account_ID and Password appear in that sequence in the
        ''' XML.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
        Public Property Client_ID() As Integer
            Get
                Return Me.client_IDField
            End Get
            Set
                Me.client_IDField = value
                ' The name passed must match the property name exactly, because listeners use it
                ' to tell which value changed.
                Me.RaisePropertyChanged("Client_ID")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=1)>  _
        Public Property Account_ID() As Integer
            Get
                Return Me.account_IDField
            End Get
            Set
                Me.account_IDField = value
                Me.RaisePropertyChanged("Account_ID")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=2)>  _
        Public Property Password() As String
            Get
                Return Me.passwordField
            End Get
            Set
                Me.passwordField = value
                Me.RaisePropertyChanged("Password")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
        Public Property AnyAttr() As System.Xml.XmlAttribute()
            Get
                Return Me.anyAttrField
            End Get
            Set
                Me.anyAttrField = value
                Me.RaisePropertyChanged("AnyAttr")
            End Set
        End Property
        
        ''' <summary>
        ''' VB backs this event with the hidden field PropertyChangedEvent, which
        ''' RaisePropertyChanged reads directly.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' Copying the handler to a local first means a handler removed on another thread
            ' between the check and the call cannot leave a null delegate to invoke.
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    ''' <summary>
    ''' One line of a tax invoice. All four values, the amounts included, stay strings exactly as
    ''' the service sends them, since nothing here parses or formats them.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://interlink.ffarenvodex.com.au/")>  _
    Public Class stTaxInvoice
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        Private detailField As String
        
        Private debitField As String
        
        Private creditField As String
        
        Private subTotalField As String
        
        ''' <summary>
        ''' Orders 0 to 3 fix Detail, Debit, Credit and SubTotal in that sequence in the XML.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
        Public Property Detail() As String
            Get
                Return Me.detailField
            End Get
            Set
                Me.detailField = value
                Me.RaisePropertyChanged("Detail")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=1)>  _
        Public Property Debit() As String
            Get
                Return Me.debitField
            End Get
            Set
                Me.debitField = value
                Me.RaisePropertyChanged("Debit")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=2)>  _
        Public Property Credit() As String
            Get
                Return Me.creditField
            End Get
            Set
                Me.creditField = value
                Me.RaisePropertyChanged("Credit")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=3)>  _
        Public Property SubTotal() As String
            Get
                Return Me.subTotalField
            End Get
            Set
                Me.subTotalField = value
                Me.RaisePropertyChanged("SubTotal")
            End Set
        End Property
        
        ''' <summary>
        ''' Each setter in this class raises this event after storing its value, even when the new
        ''' value equals the old one.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    ''' <summary>
    ''' Net payment of one settlement, identified by SettlementID and dated with the service's
    ''' stDate structure rather than a DateTime.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://interlink.ffarenvodex.com.au/")>  _
    Public Class stNetRevenue
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        Private settlementIDField As Integer
        
        ''' <summary>
        ''' stDate carries separate Day, Month and Year fields plus DateValue and DateValid, the
        ''' same fields CreateStDate in RenvodexLive fills.
        ''' </summary>
        Private settlementDateField As stDate
        
        ''' <summary>
        ''' Decimal keeps the amount exact, with no binary floating-point rounding.
        ''' </summary>
        Private netPaymentField As Decimal
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
        Public Property SettlementID() As Integer
            Get
                Return Me.settlementIDField
            End Get
            Set
                Me.settlementIDField = value
                Me.RaisePropertyChanged("SettlementID")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=1)>  _
        Public Property SettlementDate() As stDate
            Get
                Return Me.settlementDateField
            End Get
            Set
                Me.settlementDateField = value
                Me.RaisePropertyChanged("SettlementDate")
            End Set
        End Property
        
        ''' <summary>
        ''' Order 2 places NetPayment after SettlementID and SettlementDate in the XML.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=2)>  _
        Public Property NetPayment() As Decimal
            Get
                Return Me.netPaymentField
            End Get
            Set
                Me.netPaymentField = value
                Me.RaisePropertyChanged("NetPayment")
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
End Namespace
