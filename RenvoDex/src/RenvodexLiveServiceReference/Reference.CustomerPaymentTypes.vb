' Defines five data-carrying classes whose public properties map one-to-one onto XML elements
' through XmlSerializer, so instances can be read from and written to service messages in that XML
' namespace. Each class keeps one private backing field per property. Each setter stores the
' incoming value and then raises PropertyChanged with the property's name, so bound views or other
' listeners see every assignment. No class holds logic beyond this, and the classes share no state
' with one another. The element order on the wire comes from each property's Order value, not from
' the declaration order in the file.
Imports System.ComponentModel
Imports System.Xml.Serialization

Namespace RenvodexLiveServiceReference

    ''' <summary>
    ''' Carries one payment record: a customer reference, several Decimal fee and amount values, a
    ''' Created stDate, an Integer Debit_ID and a Settled flag. XmlTypeAttribute puts its elements
    ''' in the service namespace, so changing that namespace would stop incoming elements from
    ''' matching these properties. The class has no explicit constructor, so the implicit public
    ''' parameterless one is what XmlSerializer uses to create instances. Adding a constructor with
    ''' parameters would remove that implicit one and break deserialization unless a parameterless
    ''' constructor is also declared.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://interlink.fennotra.com.au/")>  _
    Public Class stCustomerPayment
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' A String field starts as Nothing. While it is Nothing, XmlSerializer leaves the
        ''' CustomerReference element out of the output rather than writing an empty element.
        ''' </summary>
        Private customerReferenceField As String

        ''' <summary>
        ''' The Decimal fields here start at 0 and, with no matching Specified members,
        ''' XmlSerializer writes them on every serialization. An unset AdminFee therefore goes out
        ''' as 0, and a receiver cannot tell "not provided" from a real zero.
        ''' </summary>
        Private adminFeeField As Decimal

        Private billedField As Decimal

        Private cardFeeField As Decimal

        ''' <summary>
        ''' How Created appears in XML depends entirely on how the stDate type is serialized. This
        ''' class only stores and returns the value it is given.
        ''' </summary>
        Private createdField As stDate

        ''' <summary>
        ''' An Integer field starts at 0. Like the Decimal fields, it is serialized on every write,
        ''' so a record built without setting Debit_ID is sent with 0.
        ''' </summary>
        Private debit_IDField As Integer

        Private paymentField As Decimal

        Private receivedField As Decimal

        Private rejectionFeeField As Decimal

        Private setupFeeField As Decimal

        ''' <summary>
        ''' Starts as False and is written out as false when never assigned.
        ''' </summary>
        Private settledField As Boolean

        Private suspendFeeField As Decimal

        Private paidToDateField As Decimal

        ''' <summary>
        ''' Order values set the element sequence within this type. XmlSerializer requires every
        ''' serialized public member to carry an Order once any member has one, so a new property
        ''' added here needs its own Order value as well.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
        Public Property CustomerReference() As String
            Get
                Return Me.customerReferenceField
            End Get
            Set
                ' The field is assigned before the event is raised. A handler that reads
                ' CustomerReference from the sender therefore already sees the new value; raising
                ' first would show it the old one.
                Me.customerReferenceField = value
                ' No setter compares the old and new values, so assigning the same value again
                ' still raises PropertyChanged. XmlSerializer also goes through these setters when
                ' deserializing, so each element it reads raises the event for any handlers
                ' already attached.
                Me.RaisePropertyChanged("CustomerReference")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=1)>  _
        Public Property AdminFee() As Decimal
            Get
                Return Me.adminFeeField
            End Get
            Set
                Me.adminFeeField = value
                Me.RaisePropertyChanged("AdminFee")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=2)>  _
        Public Property Billed() As Decimal
            Get
                Return Me.billedField
            End Get
            Set
                Me.billedField = value
                Me.RaisePropertyChanged("Billed")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=3)>  _
        Public Property CardFee() As Decimal
            Get
                Return Me.cardFeeField
            End Get
            Set
                Me.cardFeeField = value
                Me.RaisePropertyChanged("CardFee")
            End Set
        End Property

        ''' <summary>
        ''' The event is raised only when Created itself is assigned. Changes made through the
        ''' object or value that the getter returns do not pass through this setter and raise
        ''' nothing here.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=4)>  _
        Public Property Created() As stDate
            Get
                Return Me.createdField
            End Get
            Set
                Me.createdField = value
                Me.RaisePropertyChanged("Created")
            End Set
        End Property

        ''' <summary>
        ''' The name passed to RaisePropertyChanged must match the property name exactly, including
        ''' the underscore. A listener waiting for "Debit_ID" would miss an update that was
        ''' announced under any other spelling.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=5)>  _
        Public Property Debit_ID() As Integer
            Get
                Return Me.debit_IDField
            End Get
            Set
                Me.debit_IDField = value
                Me.RaisePropertyChanged("Debit_ID")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=6)>  _
        Public Property Payment() As Decimal
            Get
                Return Me.paymentField
            End Get
            Set
                Me.paymentField = value
                Me.RaisePropertyChanged("Payment")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=7)>  _
        Public Property Received() As Decimal
            Get
                Return Me.receivedField
            End Get
            Set
                Me.receivedField = value
                Me.RaisePropertyChanged("Received")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=8)>  _
        Public Property RejectionFee() As Decimal
            Get
                Return Me.rejectionFeeField
            End Get
            Set
                Me.rejectionFeeField = value
                Me.RaisePropertyChanged("RejectionFee")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=9)>  _
        Public Property SetupFee() As Decimal
            Get
                Return Me.setupFeeField
            End Get
            Set
                Me.setupFeeField = value
                Me.RaisePropertyChanged("SetupFee")
            End Set
        End Property

        ''' <summary>
        ''' Settled has Order 10, so it is written after SetupFee (9) and before SuspendFee (11)
        ''' even though it is a Boolean among Decimals.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=10)>  _
        Public Property Settled() As Boolean
            Get
                Return Me.settledField
            End Get
            Set
                Me.settledField = value
                Me.RaisePropertyChanged("Settled")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=11)>  _
        Public Property SuspendFee() As Decimal
            Get
                Return Me.suspendFeeField
            End Get
            Set
                Me.suspendFeeField = value
                Me.RaisePropertyChanged("SuspendFee")
            End Set
        End Property

        ''' <summary>
        ''' PaidToDate has the highest Order in this class, 12. Appending a new member with Order 13
        ''' keeps every existing element in its current position on the wire.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=12)>  _
        Public Property PaidToDate() As Decimal
            Get
                Return Me.paidToDateField
            End Get
            Set
                Me.paidToDateField = value
                Me.RaisePropertyChanged("PaidToDate")
            End Set
        End Property

        ''' <summary>
        ''' PropertyChanged implements INotifyPropertyChanged, which lets data-binding and other
        ''' observers subscribe to changes without knowing the concrete class.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Protected so that a derived class can announce changes to its own added properties
        ''' through the same event.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' RaiseEvent does nothing when no handler is attached, so setting properties on an
            ' instance nobody observes is harmless. The sender passed to handlers is this
            ' instance, and the arguments carry only the property name.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    ''' <summary>
    ''' Holds the customer details sent as an update, including account, contact and address fields,
    ''' two stDate values and a PayCardFee flag. Its Order sequence is independent of the other
    ''' classes: CustomerReference is element 3 here but element 0 in stCustomerPayment.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://interlink.fennotra.com.au/")>  _
    Public Class stCustomerUpdate
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' AccountType is an Integer that starts at 0 and is serialized whether or not it was set.
        ''' A caller that builds an update without assigning it sends 0.
        ''' </summary>
        Private accountTypeField As Integer

        Private accountNameField As String

        Private accountNumberField As String

        Private customerReferenceField As String

        Private addressField As String

        Private bSBField As String

        ''' <summary>
        ''' The two stDate fields hold whatever the caller assigns. Their XML form comes from
        ''' stDate, not from this class.
        ''' </summary>
        Private cardExpiryDateField As stDate

        Private dOBField As stDate

        ''' <summary>
        ''' PayCardFee starts as False and is always written out, so an update that omits it sends
        ''' false.
        ''' </summary>
        Private payCardFeeField As Boolean

        Private driversLicenseField As String

        Private emailField As String

        Private firstNameField As String

        Private lastNameField As String

        Private loginNameField As String

        Private mobileField As String

        Private phoneHomeField As String

        Private phoneWorkField As String

        Private postCodeField As String

        Private stateField As String

        Private suburbField As String

        ''' <summary>
        ''' AccountType is first on the wire with Order 0, ahead of the account name and number
        ''' strings.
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
        Public Property AccountName() As String
            Get
                Return Me.accountNameField
            End Get
            Set
                Me.accountNameField = value
                Me.RaisePropertyChanged("AccountName")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=2)>  _
        Public Property AccountNumber() As String
            Get
                Return Me.accountNumberField
            End Get
            Set
                Me.accountNumberField = value
                Me.RaisePropertyChanged("AccountNumber")
            End Set
        End Property

        ''' <summary>
        ''' Any String property left as Nothing is omitted from the serialized update, while an
        ''' empty string is written as an empty element. Callers relying on either behaviour must
        ''' choose between Nothing and "" accordingly.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=3)>  _
        Public Property CustomerReference() As String
            Get
                Return Me.customerReferenceField
            End Get
            Set
                Me.customerReferenceField = value
                Me.RaisePropertyChanged("CustomerReference")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=4)>  _
        Public Property Address() As String
            Get
                Return Me.addressField
            End Get
            Set
                Me.addressField = value
                Me.RaisePropertyChanged("Address")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=5)>  _
        Public Property BSB() As String
            Get
                Return Me.bSBField
            End Get
            Set
                Me.bSBField = value
                Me.RaisePropertyChanged("BSB")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=6)>  _
        Public Property CardExpiryDate() As stDate
            Get
                Return Me.cardExpiryDateField
            End Get
            Set
                Me.cardExpiryDateField = value
                Me.RaisePropertyChanged("CardExpiryDate")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=7)>  _
        Public Property DOB() As stDate
            Get
                Return Me.dOBField
            End Get
            Set
                Me.dOBField = value
                Me.RaisePropertyChanged("DOB")
            End Set
        End Property

        ''' <summary>
        ''' Raises "PayCardFee" after storing the Boolean, for example when a bound checkbox toggles
        ''' it from False to True.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=8)>  _
        Public Property PayCardFee() As Boolean
            Get
                Return Me.payCardFeeField
            End Get
            Set
                Me.payCardFeeField = value
                Me.RaisePropertyChanged("PayCardFee")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=9)>  _
        Public Property DriversLicense() As String
            Get
                Return Me.driversLicenseField
            End Get
            Set
                Me.driversLicenseField = value
                Me.RaisePropertyChanged("DriversLicense")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=10)>  _
        Public Property Email() As String
            Get
                Return Me.emailField
            End Get
            Set
                Me.emailField = value
                Me.RaisePropertyChanged("Email")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=11)>  _
        Public Property FirstName() As String
            Get
                Return Me.firstNameField
            End Get
            Set
                Me.firstNameField = value
                Me.RaisePropertyChanged("FirstName")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=12)>  _
        Public Property LastName() As String
            Get
                Return Me.lastNameField
            End Get
            Set
                Me.lastNameField = value
                Me.RaisePropertyChanged("LastName")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=13)>  _
        Public Property LoginName() As String
            Get
                Return Me.loginNameField
            End Get
            Set
                Me.loginNameField = value
                Me.RaisePropertyChanged("LoginName")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=14)>  _
        Public Property Mobile() As String
            Get
                Return Me.mobileField
            End Get
            Set
                Me.mobileField = value
                Me.RaisePropertyChanged("Mobile")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=15)>  _
        Public Property PhoneHome() As String
            Get
                Return Me.phoneHomeField
            End Get
            Set
                Me.phoneHomeField = value
                Me.RaisePropertyChanged("PhoneHome")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=16)>  _
        Public Property PhoneWork() As String
            Get
                Return Me.phoneWorkField
            End Get
            Set
                Me.phoneWorkField = value
                Me.RaisePropertyChanged("PhoneWork")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=17)>  _
        Public Property PostCode() As String
            Get
                Return Me.postCodeField
            End Get
            Set
                Me.postCodeField = value
                Me.RaisePropertyChanged("PostCode")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=18)>  _
        Public Property State() As String
            Get
                Return Me.stateField
            End Get
            Set
                Me.stateField = value
                Me.RaisePropertyChanged("State")
            End Set
        End Property

        ''' <summary>
        ''' Suburb ends this type's sequence at Order 19. A new element placed after it would take
        ''' Order 20.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=19)>  _
        Public Property Suburb() As String
            Get
                Return Me.suburbField
            End Get
            Set
                Me.suburbField = value
                Me.RaisePropertyChanged("Suburb")
            End Set
        End Property

        ''' <summary>
        ''' Each class declares its own PropertyChanged event, so subscribing to one instance
        ''' reports changes on that instance only.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' This is a separate copy of the same helper used in the other classes. It raises
        ''' PropertyChanged on this stCustomerUpdate instance only.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    ''' <summary>
    ''' Describes one customer within a group: two Integer identifiers, names and a business name,
    ''' an Active flag, an Integer Status, and normal and exception payment amounts with start and
    ''' end stDate values. Every setter stores the value and then raises PropertyChanged, the same
    ''' as in the other classes.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://interlink.fennotra.com.au/")>  _
    Public Class stGroupCustomer
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' FFAID and AccountID are Integers that start at 0 and are serialized unconditionally. An
        ''' instance created without them is sent with 0 in both elements.
        ''' </summary>
        Private fFAIDField As Integer

        Private accountIDField As Integer

        Private businessNameField As String

        Private customerReferenceField As String

        Private firstNameField As String

        Private lastNameField As String

        Private activeField As Boolean

        ''' <summary>
        ''' Status is stored and serialized as a plain Integer. The class attaches no meaning to its
        ''' values and accepts any Integer.
        ''' </summary>
        Private statusField As Integer

        ''' <summary>
        ''' NormalPayment and ExceptionPayment are independent Decimal fields, and no setter relates
        ''' one to the other. Setting ExceptionPayment to 20.00D leaves NormalPayment at whatever it
        ''' held before.
        ''' </summary>
        Private normalPaymentField As Decimal

        Private exceptionPaymentField As Decimal

        ''' <summary>
        ''' StartException and EndException are set separately and compared nowhere in this class,
        ''' so any pairing of the two is stored as given.
        ''' </summary>
        Private startExceptionField As stDate

        Private endExceptionField As stDate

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
        Public Property AccountID() As Integer
            Get
                Return Me.accountIDField
            End Get
            Set
                Me.accountIDField = value
                Me.RaisePropertyChanged("AccountID")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=2)>  _
        Public Property BusinessName() As String
            Get
                Return Me.businessNameField
            End Get
            Set
                Me.businessNameField = value
                Me.RaisePropertyChanged("BusinessName")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=3)>  _
        Public Property CustomerReference() As String
            Get
                Return Me.customerReferenceField
            End Get
            Set
                Me.customerReferenceField = value
                Me.RaisePropertyChanged("CustomerReference")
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
        ''' Active (Order 6) and Status (Order 7) are separate elements. Setting one does not change
        ''' or announce the other.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=6)>  _
        Public Property Active() As Boolean
            Get
                Return Me.activeField
            End Get
            Set
                Me.activeField = value
                Me.RaisePropertyChanged("Active")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=7)>  _
        Public Property Status() As Integer
            Get
                Return Me.statusField
            End Get
            Set
                Me.statusField = value
                Me.RaisePropertyChanged("Status")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=8)>  _
        Public Property NormalPayment() As Decimal
            Get
                Return Me.normalPaymentField
            End Get
            Set
                Me.normalPaymentField = value
                Me.RaisePropertyChanged("NormalPayment")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=9)>  _
        Public Property ExceptionPayment() As Decimal
            Get
                Return Me.exceptionPaymentField
            End Get
            Set
                Me.exceptionPaymentField = value
                Me.RaisePropertyChanged("ExceptionPayment")
            End Set
        End Property

        ''' <summary>
        ''' Assigning StartException raises "StartException" alone. A listener that needs both ends
        ''' of the range must watch EndException too.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=10)>  _
        Public Property StartException() As stDate
            Get
                Return Me.startExceptionField
            End Get
            Set
                Me.startExceptionField = value
                Me.RaisePropertyChanged("StartException")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=11)>  _
        Public Property EndException() As stDate
            Get
                Return Me.endExceptionField
            End Get
            Set
                Me.endExceptionField = value
                Me.RaisePropertyChanged("EndException")
            End Set
        End Property

        ''' <summary>
        ''' Handlers attached here receive notifications from this stGroupCustomer instance alone.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Raises PropertyChanged with this instance as sender. It is called from each setter after
        ''' the backing field has been updated.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    ''' <summary>
    ''' Pairs an Integer Account_ID with a BusinessName. It is the smallest of these types and
    ''' follows the same store-then-notify pattern.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://interlink.fennotra.com.au/")>  _
    Public Class stAccounts
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged

        Private account_IDField As Integer

        Private businessNameField As String

        ''' <summary>
        ''' Account_ID starts at 0 and is written as element 0. BusinessName follows as element 1
        ''' and is omitted from the output while it is Nothing.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
        Public Property Account_ID() As Integer
            Get
                Return Me.account_IDField
            End Get
            Set
                Me.account_IDField = value
                Me.RaisePropertyChanged("Account_ID")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=1)>  _
        Public Property BusinessName() As String
            Get
                Return Me.businessNameField
            End Get
            Set
                Me.businessNameField = value
                Me.RaisePropertyChanged("BusinessName")
            End Set
        End Property

        ''' <summary>
        ''' Declared here so that this class satisfies INotifyPropertyChanged on its own,
        ''' independent of the other classes.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Assigning BusinessName = "X" stores "X" and then raises PropertyChanged with
        ''' "BusinessName" through this method.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    ''' <summary>
    ''' Holds company contact details. All twelve of its fields are Strings, so every element it
    ''' lacks (left as Nothing) is simply left out of the serialized output rather than written with
    ''' a default.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://interlink.fennotra.com.au/")>  _
    Public Class stCompanyDetails
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged

        Private bDMNameField As String

        Private bDMPhoneField As String

        Private companyNameField As String

        Private emailField As String

        Private faxField As String

        Private phoneField As String

        Private postCodeField As String

        Private stateField As String

        Private streetField As String

        Private suburbField As String

        Private tollFreeField As String

        Private webpageField As String

        ''' <summary>
        ''' BDMName is element 0 and Webpage is element 11. The elements go out in alphabetical
        ''' order of property name here, not in the order of the backing field declarations above.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
        Public Property BDMName() As String
            Get
                Return Me.bDMNameField
            End Get
            Set
                Me.bDMNameField = value
                Me.RaisePropertyChanged("BDMName")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=1)>  _
        Public Property BDMPhone() As String
            Get
                Return Me.bDMPhoneField
            End Get
            Set
                Me.bDMPhoneField = value
                Me.RaisePropertyChanged("BDMPhone")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=2)>  _
        Public Property CompanyName() As String
            Get
                Return Me.companyNameField
            End Get
            Set
                Me.companyNameField = value
                Me.RaisePropertyChanged("CompanyName")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=3)>  _
        Public Property Email() As String
            Get
                Return Me.emailField
            End Get
            Set
                Me.emailField = value
                Me.RaisePropertyChanged("Email")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=4)>  _
        Public Property Fax() As String
            Get
                Return Me.faxField
            End Get
            Set
                Me.faxField = value
                Me.RaisePropertyChanged("Fax")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=5)>  _
        Public Property Phone() As String
            Get
                Return Me.phoneField
            End Get
            Set
                Me.phoneField = value
                Me.RaisePropertyChanged("Phone")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=6)>  _
        Public Property PostCode() As String
            Get
                Return Me.postCodeField
            End Get
            Set
                Me.postCodeField = value
                Me.RaisePropertyChanged("PostCode")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=7)>  _
        Public Property State() As String
            Get
                Return Me.stateField
            End Get
            Set
                Me.stateField = value
                Me.RaisePropertyChanged("State")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=8)>  _
        Public Property Street() As String
            Get
                Return Me.streetField
            End Get
            Set
                Me.streetField = value
                Me.RaisePropertyChanged("Street")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=9)>  _
        Public Property Suburb() As String
            Get
                Return Me.suburbField
            End Get
            Set
                Me.suburbField = value
                Me.RaisePropertyChanged("Suburb")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=10)>  _
        Public Property TollFree() As String
            Get
                Return Me.tollFreeField
            End Get
            Set
                Me.tollFreeField = value
                Me.RaisePropertyChanged("TollFree")
            End Set
        End Property

        ''' <summary>
        ''' Webpage closes the Order sequence for this type. A new property would continue with
        ''' Order 12.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=11)>  _
        Public Property Webpage() As String
            Get
                Return Me.webpageField
            End Get
            Set
                Me.webpageField = value
                Me.RaisePropertyChanged("Webpage")
            End Set
        End Property

        ''' <summary>
        ''' Raised for each of the twelve properties whenever its setter runs, including when the
        ''' new value equals the old one.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Raises PropertyChanged for this class. Derived classes may call it for their own
        ''' properties, but only with names that match real properties, so that bound listeners
        ''' react correctly.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

End Namespace
