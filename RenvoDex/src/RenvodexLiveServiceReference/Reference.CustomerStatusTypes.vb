' Defines five data classes that carry customer records and action requests as XML elements, all
' in one shared XML namespace. Each class pairs private backing fields with public properties, and
' each property's XmlElement Order fixes where its element sits in the serialized sequence. Every
' setter stores the value first and then calls the class's own RaisePropertyChanged, so code
' listening through INotifyPropertyChanged sees each assignment. The classes share no state with
' each other, and several hold date values typed as stDate. Each class has only the implicit
' public parameterless constructor, so a serializer creates an empty instance and then fills it
' through the property setters.
Namespace RenvodexLiveServiceReference

    ''' <summary>
    ''' Bundles the inputs of one requested account action into a seventeen-element message: a
    ''' customer reference, an integer request type, three Decimal amounts, integer period, term,
    ''' flag and FFAID values, three stDate values, three Boolean switches, a login name and a
    ''' status string. The class applies no validation and stores any combination of values exactly
    ''' as set. DebuggerStepThrough makes the debugger step over these accessors, and Serializable
    ''' also allows runtime serialization alongside the XML form.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://interlink.ffarenvodex.com.au/")>  _
    Public Class stActionRequest
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' Backing fields hold their type defaults until set: Nothing for the strings, 0 for the
        ''' Integer and Decimal fields, and False for the Booleans. Integer, Decimal and Boolean are
        ''' value types with no matching Specified member, so XmlSerializer writes them even when
        ''' they were never assigned, and an unset AdminFee is sent as 0 rather than left out.
        ''' </summary>
        Private customerReferenceField As String

        Private actionRequestTypeField As Integer

        Private adminFeeField As Decimal

        Private amountField As Decimal

        Private billingPeriodField As Integer

        ''' <summary>
        ''' The setters below store whatever stDate value they receive, with no check that the
        ''' effective, processed and resume dates fall in any order relative to each other.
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
        ''' Order numbers here run from 0 to 16 and set the element sequence in the XML.
        ''' XmlSerializer rejects a type where some serialized members carry Order and others do
        ''' not, so any new property needs its own Order, and renumbering changes the XML the other
        ''' party must match.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
        Public Property CustomerReference() As String
            Get
                Return Me.customerReferenceField
            End Get
            Set
                ' The field is written before the event fires, so a handler that reads
                ' CustomerReference back gets the new value. If the two lines were swapped,
                ' listeners would see the old value.
                Me.customerReferenceField = value
                ' The event fires on every assignment, even when the new value equals the old one,
                ' so listeners that care only about real changes must compare values themselves.
                ' The name string must match the property name exactly, or listeners watching
                ' CustomerReference will not react.
                Me.RaisePropertyChanged("CustomerReference")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=1)>  _
        Public Property ActionRequestType() As Integer
            Get
                Return Me.actionRequestTypeField
            End Get
            Set
                Me.actionRequestTypeField = value
                Me.RaisePropertyChanged("ActionRequestType")
            End Set
        End Property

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
        ''' Amount is a separate Decimal from AdminFee and SetupFee, and nothing here adds them up
        ''' or limits their sign or scale. A value such as 12.345 is kept and serialized with all
        ''' three decimal places.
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
        ''' Flag is a plain Integer. The class defines no named values for it and passes any number
        ''' through unchanged.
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
        ''' FFAID sits at Order 11 here but at Order 0 in stCustomerReference. Order is counted
        ''' separately for each type, so the same property can appear at different positions in
        ''' different messages.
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
        ''' Status is the last element, at Order 16. When it is Nothing, XmlSerializer leaves the
        ''' element out instead of writing an empty one.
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
        ''' This declaration makes VB create a hidden PropertyChangedEvent delegate field, which
        ''' RaisePropertyChanged reads directly. Handlers added with AddHandler are combined into
        ''' that delegate.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Every setter of the class uses this method. It is Protected so a derived class can raise
        ''' the same notification for properties it adds. Handlers run synchronously on the thread
        ''' that made the assignment, before the setter returns.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' Reading the delegate once into a local means that a handler removed on another
            ' thread between the check and the call cannot cause a NullReferenceException.
            Dim propertyChangedHandler As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            ' With no subscribers, as with an object a serializer has just created and filled, the
            ' delegate is Nothing and the call is skipped, so deserialization raises no events.
            If (Not (propertyChangedHandler) Is Nothing) Then
                ' Each call creates a new PropertyChangedEventArgs that carries only the property
                ' name. The new value is not passed, so a listener reads it back from the sender.
                propertyChangedHandler(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Carries a customer identity: an integer FFAID, the current CustomerReference, a NewReference
    ''' string, first and last names, and a Success Boolean. Nothing in the class ties NewReference
    ''' to CustomerReference; both are free strings stored exactly as set.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://interlink.ffarenvodex.com.au/")>  _
    Public Class stCustomerReference
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged

        Private fFAIDField As Integer

        Private customerReferenceField As String

        Private newReferenceField As String

        Private firstNameField As String

        Private lastNameField As String

        ''' <summary>
        ''' Success starts False and, as a Boolean value type, is always serialized. An instance
        ''' that never set it is written with False rather than leaving the element out.
        ''' </summary>
        Private successField As Boolean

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
        ''' NewReference follows CustomerReference at Order 2. Either string may be Nothing, and
        ''' then only the element for the one that is set gets written.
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
                Me.successField = value
                Me.RaisePropertyChanged("Success")
            End Set
        End Property

        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            Dim propertyChangedHandler As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChangedHandler) Is Nothing) Then
                propertyChangedHandler(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Describes a change of amount for a customer: a Decimal VariationAmount at Order 0, the
    ''' customer reference, effective and resume dates, names, an integer flag, a FromWeb Boolean
    ''' and a login name. Its Orders 1 to 8 match stSuspendedCustomer's by name and type. The two
    ''' classes share no base type, though, so values must be copied property by property from one
    ''' to the other.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://interlink.ffarenvodex.com.au/")>  _
    Public Class stVariationCustomer
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged

        Private variationAmountField As Decimal

        Private customerReferenceField As String

        Private dateEffectiveField As stDate

        Private dateResumeField As stDate

        Private firstNameField As String

        Private flagField As Integer

        Private fromWebField As Boolean

        Private lastNameField As String

        Private loginNameField As String

        ''' <summary>
        ''' VariationAmount accepts any Decimal, including zero and negative values. No sign rule is
        ''' applied before the value is stored or sent.
        ''' </summary>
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

        ''' <summary>
        ''' DateEffective and DateResume are both kept here with no check that the resume date comes
        ''' after the effective date.
        ''' </summary>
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

        ''' <summary>
        ''' FromWeb defaults to False, so an instance built without setting it is written with
        ''' False, not omitted.
        ''' </summary>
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

        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            Dim propertyChangedHandler As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChangedHandler) Is Nothing) Then
                propertyChangedHandler(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Has the same layout as stVariationCustomer, except that slot 0 holds a Decimal SuspendFee
    ''' and an extra Boolean, SuspendFeeOnce, follows LoginName at Order 9. Like the other classes,
    ''' it keeps no state beyond its own fields.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://interlink.ffarenvodex.com.au/")>  _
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
        ''' suspendFeeOnceField starts False and is stored separately from SuspendFee. A zero fee
        ''' with this flag set True is accepted as is.
        ''' </summary>
        Private suspendFeeOnceField As Boolean

        <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
        Public Property SuspendFee() As Decimal
            Get
                Return Me.suspendFeeField
            End Get
            Set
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

        ''' <summary>
        ''' This property has the highest Order, so it is the last child element. A new property
        ''' after it needs Order 10 or higher, while inserting one earlier means renumbering the
        ''' elements that follow and so changing the element sequence.
        ''' </summary>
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
            Dim propertyChangedHandler As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChangedHandler) Is Nothing) Then
                propertyChangedHandler(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Describes an overdue record: an integer account type, the overdue Decimal amount, a count,
    ''' creation, overdue and re-debit stDate values, the customer reference, an integer Debit_ID,
    ''' names and a free-text reason. Its Orders happen to follow the alphabetical order of the
    ''' property names, but the Order values, not the names, fix the element sequence.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://interlink.ffarenvodex.com.au/")>  _
    Public Class stOverdueCustomer
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' All eleven fields hold their type defaults until set. The three stDate fields and the
        ''' four strings start unset, while the Integer and Decimal fields start at 0 and are still
        ''' written.
        ''' </summary>
        Private accountTypeField As Integer

        ''' <summary>
        ''' AmountOverdue and CountOverdue are independent. Nothing checks that they agree, so
        ''' CountOverdue 0 with AmountOverdue 50.00 is stored and sent as given.
        ''' </summary>
        Private amountOverdueField As Decimal

        Private countOverdueField As Integer

        Private createdField As stDate

        Private customerReferenceField As String

        Private dateOverdueField As stDate

        ''' <summary>
        ''' The element name comes from the property, so with no ElementName given, the XML element
        ''' is Debit_ID, underscore included.
        ''' </summary>
        Private debit_IDField As Integer

        Private firstNameField As String

        Private lastNameField As String

        Private reasonOverdueField As String

        Private redebitDateField As stDate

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

        ''' <summary>
        ''' CountOverdue is a plain Integer with no range check, so negative counts are stored and
        ''' serialized like any other value.
        ''' </summary>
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

        ''' <summary>
        ''' ReasonOverdue is free text with no length or content limit here. Setting it to Nothing
        ''' drops the element from the output.
        ''' </summary>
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
        ''' RedebitDate comes last, at Order 10, after the reason text. A reader expecting the
        ''' element sequence meets it only after ReasonOverdue.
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

        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            Dim propertyChangedHandler As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChangedHandler) Is Nothing) Then
                propertyChangedHandler(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class

End Namespace
