' Defines five data classes that XmlSerializer writes to and reads from XML, all under one XML
' namespace. Each class is a flat set of private fields exposed through properties. Every setter
' stores the value and then raises PropertyChanged with the property's own name, so a binding or
' other listener sees each assignment as it happens. The XmlElement Order values fix the sequence
' in which child elements are written and expected, and members typed stDate nest that type's
' elements inside these ones. The classes share no state, and same-named members such as
' CustomerReference or LoginName live separately in each class.
Imports System.ComponentModel
Imports System.ServiceModel
Imports System.Xml.Serialization

Namespace RenvodexService
    
    ''' <summary>
    ''' Carries one request record whose seventeen elements are written in Order 0 through 16. The
    ''' XmlType namespace qualifies the type and its elements, so changing it changes the namespace
    ''' of every element written and read. DebuggerStepThrough makes the debugger step over these
    ''' accessors. DesignerCategory("code") keeps the class opening in the code view rather than a
    ''' designer.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://interlink-test.ffarenvodex.com.au/")>  _
    Public Class stActionRequest
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Each property is backed by one private field named after it with a Field suffix. Setters
        ''' write only here and getters read only here, so code inside the class that assigns a
        ''' field directly skips the PropertyChanged notification.
        ''' </summary>
        Private customerReferenceField As String
        
        ''' <summary>
        ''' Integer fields start at 0, Decimal fields at 0 and Boolean fields at False.
        ''' XmlSerializer writes them even when never set, because no companion Specified member
        ''' exists, so a request built without setting ActionRequestType still sends 0.
        ''' </summary>
        Private actionRequestTypeField As Integer
        
        Private adminFeeField As Decimal
        
        Private amountField As Decimal
        
        Private billingPeriodField As Integer
        
        ''' <summary>
        ''' Members typed stDate serialize as a nested element named after the property, with
        ''' content laid out by stDate itself; DateEffective, DateProcessed and DateResume each hold
        ''' their own value.
        ''' </summary>
        Private dateEffectiveField As stDate
        
        Private dateProcessedField As stDate
        
        Private dateResumeField As stDate
        
        Private flagField As Integer
        
        Private fromWebField As Boolean
        
        Private fTAField As Boolean
        
        Private fFAIDField As Integer
        
        Private loginNameField As String
        
        Private oneShotSuspendField As Boolean
        
        Private setupFeeField As Decimal
        
        Private termField As Integer
        
        Private statusField As String
        
        ''' <summary>
        ''' XmlSerializer requires that once any member of a class uses Order, every serialized
        ''' member of that class does too. A new property added here needs its own Order value, or
        ''' serializing the whole type fails. Order 0 makes CustomerReference the first child
        ''' element.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
        Public Property CustomerReference() As String
            Get
                Return Me.customerReferenceField
            End Get
            Set
                ' The field is assigned before the event is raised, so a handler that reads
                ' CustomerReference sees the new value. Assigning the same string again still
                ' raises the event, because the setter does not compare old and new values.
                Me.customerReferenceField = value
                Me.RaisePropertyChanged("CustomerReference")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=1)>  _
        Public Property ActionRequestType() As Integer
            Get
                Return Me.actionRequestTypeField
            End Get
            Set
                ' The setter accepts any Integer, including negative values, with no range check,
                ' and the value is sent unchanged.
                Me.actionRequestTypeField = value
                Me.RaisePropertyChanged("ActionRequestType")
            End Set
        End Property
        
        ''' <summary>
        ''' Decimal values keep their scale when written: an AdminFee of 2.50 is serialized as 2.50
        ''' rather than 2.5.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=2)>  _
        Public Property AdminFee() As Decimal
            Get
                Return Me.adminFeeField
            End Get
            Set
                Me.adminFeeField = value
                Me.RaisePropertyChanged("AdminFee")
            End Set
        End Property
        
        ''' <summary>
        ''' Amount follows AdminFee at Order 3. Swapping the two Order values would swap the
        ''' elements in the written XML and change which element a reader expects at each position.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=3)>  _
        Public Property Amount() As Decimal
            Get
                Return Me.amountField
            End Get
            Set
                Me.amountField = value
                Me.RaisePropertyChanged("Amount")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=4)>  _
        Public Property BillingPeriod() As Integer
            Get
                Return Me.billingPeriodField
            End Get
            Set
                Me.billingPeriodField = value
                Me.RaisePropertyChanged("BillingPeriod")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=5)>  _
        Public Property DateEffective() As stDate
            Get
                Return Me.dateEffectiveField
            End Get
            Set
                Me.dateEffectiveField = value
                Me.RaisePropertyChanged("DateEffective")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=6)>  _
        Public Property DateProcessed() As stDate
            Get
                Return Me.dateProcessedField
            End Get
            Set
                Me.dateProcessedField = value
                Me.RaisePropertyChanged("DateProcessed")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=7)>  _
        Public Property DateResume() As stDate
            Get
                Return Me.dateResumeField
            End Get
            Set
                Me.dateResumeField = value
                Me.RaisePropertyChanged("DateResume")
            End Set
        End Property
        
        ''' <summary>
        ''' Flag is an unrestricted Integer that this class passes through unchanged; nothing here
        ''' checks or interprets its value.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=8)>  _
        Public Property Flag() As Integer
            Get
                Return Me.flagField
            End Get
            Set
                Me.flagField = value
                Me.RaisePropertyChanged("Flag")
            End Set
        End Property
        
        ''' <summary>
        ''' Boolean properties are written as true or false, and FromWeb reads as False when the
        ''' caller never sets it.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=9)>  _
        Public Property FromWeb() As Boolean
            Get
                Return Me.fromWebField
            End Get
            Set
                Me.fromWebField = value
                Me.RaisePropertyChanged("FromWeb")
            End Set
        End Property
        
        ''' <summary>
        ''' The element name comes from the property name, so it is written exactly as FTA in upper
        ''' case. XML element matching is case-sensitive, so renaming the property changes the
        ''' element the serializer writes and looks for.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=10)>  _
        Public Property FTA() As Boolean
            Get
                Return Me.fTAField
            End Get
            Set
                Me.fTAField = value
                Me.RaisePropertyChanged("FTA")
            End Set
        End Property
        
        ''' <summary>
        ''' FFAID sits at Order 11 here but at Order 0 in stCustomerReference, because each class
        ''' keeps its own independent sequence.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=11)>  _
        Public Property FFAID() As Integer
            Get
                Return Me.fFAIDField
            End Get
            Set
                Me.fFAIDField = value
                Me.RaisePropertyChanged("FFAID")
            End Set
        End Property
        
        ''' <summary>
        ''' LoginName and the other String members start as Nothing. XmlSerializer leaves out the
        ''' element for a Nothing string, so an unset LoginName does not appear in the output.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=12)>  _
        Public Property LoginName() As String
            Get
                Return Me.loginNameField
            End Get
            Set
                Me.loginNameField = value
                Me.RaisePropertyChanged("LoginName")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=13)>  _
        Public Property OneShotSuspend() As Boolean
            Get
                Return Me.oneShotSuspendField
            End Get
            Set
                Me.oneShotSuspendField = value
                Me.RaisePropertyChanged("OneShotSuspend")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=14)>  _
        Public Property SetupFee() As Decimal
            Get
                Return Me.setupFeeField
            End Get
            Set
                Me.setupFeeField = value
                Me.RaisePropertyChanged("SetupFee")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=15)>  _
        Public Property Term() As Integer
            Get
                Return Me.termField
            End Get
            Set
                Me.termField = value
                Me.RaisePropertyChanged("Term")
            End Set
        End Property
        
        ''' <summary>
        ''' Status is the last element, at Order 16. A member appended after it needs Order 17 or
        ''' higher to keep the existing sequence intact.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=16)>  _
        Public Property Status() As String
            Get
                Return Me.statusField
            End Get
            Set
                Me.statusField = value
                Me.RaisePropertyChanged("Status")
            End Set
        End Property
        
        ''' <summary>
        ''' Listeners attach here. The event carries only the property name, not the old or new
        ''' value, so a handler must read the property to learn what changed.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' VB's RaiseEvent does nothing when no handler is attached, so setters can call this at
        ''' any time. The method is Protected: a derived class can announce its own properties
        ''' through the same event, while outside code cannot raise it.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' The name passed in is a plain string that must match the property name exactly, or
            ' bindings listening for that property will not refresh.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Carries six elements in Order 0 through 5: FFAID, CustomerReference, NewReference,
    ''' FirstName, LastName and Success. It uses the same namespace and notification pattern as
    ''' stActionRequest but shares none of its fields.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://interlink-test.ffarenvodex.com.au/")>  _
    Public Class stCustomerReference
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        Private fFAIDField As Integer
        
        Private customerReferenceField As String
        
        Private newReferenceField As String
        
        Private firstNameField As String
        
        Private lastNameField As String
        
        ''' <summary>
        ''' Success defaults to False. XmlSerializer leaves a member at its default when the element
        ''' is absent, so a record read from XML without a Success element reads as False.
        ''' </summary>
        Private successField As Boolean
        
        ''' <summary>
        ''' FFAID comes first here at Order 0, so in this type's XML it precedes CustomerReference,
        ''' the reverse of the order in stActionRequest.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
        Public Property FFAID() As Integer
            Get
                Return Me.fFAIDField
            End Get
            Set
                Me.fFAIDField = value
                Me.RaisePropertyChanged("FFAID")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=1)>  _
        Public Property CustomerReference() As String
            Get
                Return Me.customerReferenceField
            End Get
            Set
                Me.customerReferenceField = value
                Me.RaisePropertyChanged("CustomerReference")
            End Set
        End Property
        
        ''' <summary>
        ''' NewReference is a separate field from CustomerReference, and setting one raises
        ''' PropertyChanged only for that one.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=2)>  _
        Public Property NewReference() As String
            Get
                Return Me.newReferenceField
            End Get
            Set
                Me.newReferenceField = value
                Me.RaisePropertyChanged("NewReference")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=3)>  _
        Public Property FirstName() As String
            Get
                Return Me.firstNameField
            End Get
            Set
                Me.firstNameField = value
                Me.RaisePropertyChanged("FirstName")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=4)>  _
        Public Property LastName() As String
            Get
                Return Me.lastNameField
            End Get
            Set
                Me.lastNameField = value
                Me.RaisePropertyChanged("LastName")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=5)>  _
        Public Property Success() As Boolean
            Get
                Return Me.successField
            End Get
            Set
                ' As in every setter, the event fires after the store, so a handler reading
                ' Success inside the event sees the value just assigned.
                Me.successField = value
                Me.RaisePropertyChanged("Success")
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Same helper as in the other classes. Each object raises only its own PropertyChanged
        ''' event, so a listener on one object hears nothing from another.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Carries nine elements, with VariationAmount first at Order 0 and LoginName last at Order 8.
    ''' The eight members after VariationAmount are ordered alphabetically by name.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://interlink-test.ffarenvodex.com.au/")>  _
    Public Class stVariationCustomer
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' An unset VariationAmount is sent as 0, which the XML cannot tell apart from an explicit
        ''' zero.
        ''' </summary>
        Private variationAmountField As Decimal
        
        Private customerReferenceField As String
        
        Private dateEffectiveField As stDate
        
        Private dateResumeField As stDate
        
        Private firstNameField As String
        
        Private flagField As Integer
        
        Private fromWebField As Boolean
        
        Private lastNameField As String
        
        Private loginNameField As String
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
        Public Property VariationAmount() As Decimal
            Get
                Return Me.variationAmountField
            End Get
            Set
                Me.variationAmountField = value
                Me.RaisePropertyChanged("VariationAmount")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=1)>  _
        Public Property CustomerReference() As String
            Get
                Return Me.customerReferenceField
            End Get
            Set
                Me.customerReferenceField = value
                Me.RaisePropertyChanged("CustomerReference")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=2)>  _
        Public Property DateEffective() As stDate
            Get
                Return Me.dateEffectiveField
            End Get
            Set
                Me.dateEffectiveField = value
                Me.RaisePropertyChanged("DateEffective")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=3)>  _
        Public Property DateResume() As stDate
            Get
                Return Me.dateResumeField
            End Get
            Set
                Me.dateResumeField = value
                Me.RaisePropertyChanged("DateResume")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=4)>  _
        Public Property FirstName() As String
            Get
                Return Me.firstNameField
            End Get
            Set
                Me.firstNameField = value
                Me.RaisePropertyChanged("FirstName")
            End Set
        End Property
        
        ''' <summary>
        ''' Flag is Order 5 here, not 8 as in stActionRequest, so the same-named element sits at a
        ''' different position in each type.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=5)>  _
        Public Property Flag() As Integer
            Get
                Return Me.flagField
            End Get
            Set
                Me.flagField = value
                Me.RaisePropertyChanged("Flag")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=6)>  _
        Public Property FromWeb() As Boolean
            Get
                Return Me.fromWebField
            End Get
            Set
                Me.fromWebField = value
                Me.RaisePropertyChanged("FromWeb")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=7)>  _
        Public Property LastName() As String
            Get
                Return Me.lastNameField
            End Get
            Set
                Me.lastNameField = value
                Me.RaisePropertyChanged("LastName")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=8)>  _
        Public Property LoginName() As String
            Get
                Return Me.loginNameField
            End Get
            Set
                Me.loginNameField = value
                Me.RaisePropertyChanged("LoginName")
            End Set
        End Property
        
        ''' <summary>
        ''' Each class declares its own PropertyChanged event; no base type supplies it.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Carries ten elements: SuspendFee at Order 0, then at Orders 1 through 8 the same eight
    ''' members in the same order as stVariationCustomer, then SuspendFeeOnce at Order 9. The two
    ''' classes share no base type, so a change to one layout must be repeated in the other by hand.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://interlink-test.ffarenvodex.com.au/")>  _
    Public Class stSuspendedCustomer
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        Private suspendFeeField As Decimal
        
        Private customerReferenceField As String
        
        Private dateEffectiveField As stDate
        
        Private dateResumeField As stDate
        
        Private firstNameField As String
        
        Private flagField As Integer
        
        Private fromWebField As Boolean
        
        Private lastNameField As String
        
        Private loginNameField As String
        
        ''' <summary>
        ''' SuspendFeeOnce defaults to False and is written after LoginName at Order 9, not in
        ''' alphabetical position.
        ''' </summary>
        Private suspendFeeOnceField As Boolean
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
        Public Property SuspendFee() As Decimal
            Get
                Return Me.suspendFeeField
            End Get
            Set
                ' The fee is stored as given. Nothing here ties SuspendFee to SuspendFeeOnce, so
                ' any combination of the two is sent as set.
                Me.suspendFeeField = value
                Me.RaisePropertyChanged("SuspendFee")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=1)>  _
        Public Property CustomerReference() As String
            Get
                Return Me.customerReferenceField
            End Get
            Set
                Me.customerReferenceField = value
                Me.RaisePropertyChanged("CustomerReference")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=2)>  _
        Public Property DateEffective() As stDate
            Get
                Return Me.dateEffectiveField
            End Get
            Set
                Me.dateEffectiveField = value
                Me.RaisePropertyChanged("DateEffective")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=3)>  _
        Public Property DateResume() As stDate
            Get
                Return Me.dateResumeField
            End Get
            Set
                Me.dateResumeField = value
                Me.RaisePropertyChanged("DateResume")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=4)>  _
        Public Property FirstName() As String
            Get
                Return Me.firstNameField
            End Get
            Set
                Me.firstNameField = value
                Me.RaisePropertyChanged("FirstName")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=5)>  _
        Public Property Flag() As Integer
            Get
                Return Me.flagField
            End Get
            Set
                Me.flagField = value
                Me.RaisePropertyChanged("Flag")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=6)>  _
        Public Property FromWeb() As Boolean
            Get
                Return Me.fromWebField
            End Get
            Set
                Me.fromWebField = value
                Me.RaisePropertyChanged("FromWeb")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=7)>  _
        Public Property LastName() As String
            Get
                Return Me.lastNameField
            End Get
            Set
                Me.lastNameField = value
                Me.RaisePropertyChanged("LastName")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=8)>  _
        Public Property LoginName() As String
            Get
                Return Me.loginNameField
            End Get
            Set
                Me.loginNameField = value
                Me.RaisePropertyChanged("LoginName")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=9)>  _
        Public Property SuspendFeeOnce() As Boolean
            Get
                Return Me.suspendFeeOnceField
            End Get
            Set
                Me.suspendFeeOnceField = value
                Me.RaisePropertyChanged("SuspendFeeOnce")
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Carries eleven elements in Order 0 through 10, in alphabetical order by name, including
    ''' three stDate members: Created, DateOverdue and RedebitDate.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://interlink-test.ffarenvodex.com.au/")>  _
    Public Class stOverdueCustomer
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        Private accountTypeField As Integer
        
        Private amountOverdueField As Decimal
        
        ''' <summary>
        ''' CountOverdue and AmountOverdue are stored independently, and nothing here keeps them
        ''' consistent with each other.
        ''' </summary>
        Private countOverdueField As Integer
        
        Private createdField As stDate
        
        Private customerReferenceField As String
        
        Private dateOverdueField As stDate
        
        ''' <summary>
        ''' The underscore is part of the name, so the element is written as Debit_ID. The field
        ''' keeps the property name with a lowercase first letter and a Field suffix.
        ''' </summary>
        Private debit_IDField As Integer
        
        Private firstNameField As String
        
        Private lastNameField As String
        
        Private reasonOverdueField As String
        
        Private redebitDateField As stDate
        
        ''' <summary>
        ''' AccountType is a plain Integer at Order 0 that this class does not check or map.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
        Public Property AccountType() As Integer
            Get
                Return Me.accountTypeField
            End Get
            Set
                Me.accountTypeField = value
                Me.RaisePropertyChanged("AccountType")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=1)>  _
        Public Property AmountOverdue() As Decimal
            Get
                Return Me.amountOverdueField
            End Get
            Set
                Me.amountOverdueField = value
                Me.RaisePropertyChanged("AmountOverdue")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=2)>  _
        Public Property CountOverdue() As Integer
            Get
                Return Me.countOverdueField
            End Get
            Set
                Me.countOverdueField = value
                Me.RaisePropertyChanged("CountOverdue")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=3)>  _
        Public Property Created() As stDate
            Get
                Return Me.createdField
            End Get
            Set
                Me.createdField = value
                Me.RaisePropertyChanged("Created")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=4)>  _
        Public Property CustomerReference() As String
            Get
                Return Me.customerReferenceField
            End Get
            Set
                Me.customerReferenceField = value
                Me.RaisePropertyChanged("CustomerReference")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=5)>  _
        Public Property DateOverdue() As stDate
            Get
                Return Me.dateOverdueField
            End Get
            Set
                Me.dateOverdueField = value
                Me.RaisePropertyChanged("DateOverdue")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=6)>  _
        Public Property Debit_ID() As Integer
            Get
                Return Me.debit_IDField
            End Get
            Set
                Me.debit_IDField = value
                Me.RaisePropertyChanged("Debit_ID")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=7)>  _
        Public Property FirstName() As String
            Get
                Return Me.firstNameField
            End Get
            Set
                Me.firstNameField = value
                Me.RaisePropertyChanged("FirstName")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=8)>  _
        Public Property LastName() As String
            Get
                Return Me.lastNameField
            End Get
            Set
                Me.lastNameField = value
                Me.RaisePropertyChanged("LastName")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=9)>  _
        Public Property ReasonOverdue() As String
            Get
                Return Me.reasonOverdueField
            End Get
            Set
                Me.reasonOverdueField = value
                Me.RaisePropertyChanged("ReasonOverdue")
            End Set
        End Property
        
        ''' <summary>
        ''' RedebitDate is the last element, at Order 10. An appended member needs Order 11 or
        ''' higher.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=10)>  _
        Public Property RedebitDate() As stDate
            Get
                Return Me.redebitDateField
            End Get
            Set
                Me.redebitDateField = value
                Me.RaisePropertyChanged("RedebitDate")
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' The notification runs synchronously on the thread that called the setter, so a slow
        ''' handler delays the assignment's return.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
End Namespace
