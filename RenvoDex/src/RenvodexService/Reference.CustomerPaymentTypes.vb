' Declares five data classes that carry payment, customer update, group customer, account and
' company contact records to and from an XML web service, each mapping its properties to ordered
' XML elements in the service's namespace. Every class has the same shape: private backing fields,
' public properties whose setters store the value and then raise PropertyChanged with the
' property's own name, and a protected helper that fires that event. No field depends on another
' and no method has to be called first. XmlSerializer fills the objects through the same setters,
' and data-binding clients see every assignment through INotifyPropertyChanged.
Option Strict On
Option Explicit On


Namespace RenvodexService
    
    ''' <summary>
    ''' Holds one payment record in the form the service sends it. The XmlType namespace must match
    ''' the one the service uses, or XmlSerializer will not treat incoming elements as belonging to
    ''' this type. DebuggerStepThrough makes the debugger step over these accessors, so put
    ''' breakpoints in the calling code instead.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://interlink-test.ffarenvodex.com.au/")>  _
    Public Class stCustomerPayment
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' A String starts as Nothing until it is set. XmlSerializer leaves a null string element
        ''' out of its output, so an unset reference is not sent at all.
        ''' </summary>
        Private customerReferenceField As String
        
        ''' <summary>
        ''' Money amounts use Decimal, which keeps cents exact in base ten: 0.10D + 0.20D is exactly
        ''' 0.30D, where Double would give 0.30000000000000004. Under Option Strict a Double has to
        ''' go through CDec before it can be assigned to these properties.
        ''' </summary>
        Private adminFeeField As Decimal
        
        Private billedField As Decimal
        
        Private cardFeeField As Decimal
        
        Private createdField As stDate
        
        ''' <summary>
        ''' Value-typed fields start at 0 or False. None of them is nullable, so when an element is
        ''' missing from incoming XML the field keeps its default and cannot be told apart from a
        ''' real 0.
        ''' </summary>
        Private debit_IDField As Integer
        
        Private paymentField As Decimal
        
        Private receivedField As Decimal
        
        Private rejectionFeeField As Decimal
        
        Private setupFeeField As Decimal
        
        ''' <summary>
        ''' A missing Settled element deserializes as False, so an absent value reads the same as an
        ''' explicit false.
        ''' </summary>
        Private settledField As Boolean
        
        Private suspendFeeField As Decimal
        
        Private paidToDateField As Decimal
        
        ''' <summary>
        ''' Order values fix the sequence in which XmlSerializer writes elements, from
        ''' CustomerReference at 0 to PaidToDate at 12. Once any member carries an Order, every
        ''' serialized member must carry one. A new property therefore needs its own number, placed
        ''' where the service schema expects the element.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
        Public Property CustomerReference() As String
            Get
                Return Me.customerReferenceField
            End Get
            Set
                ' Setters do no validation and no equality check. Any value is stored, including
                ' Nothing, an empty string or a negative amount, and the event fires even when the
                ' new value equals the old one.
                Me.customerReferenceField = value
                ' The string must match the property name exactly. A bound control listening for
                ' CustomerReference misses an update sent under any other spelling, so renaming
                ' the property means changing this literal too.
                Me.RaisePropertyChanged("CustomerReference")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=1)>  _
        Public Property AdminFee() As Decimal
            Get
                Return Me.adminFeeField
            End Get
            Set
                ' The value is stored before the event is raised. Handlers run synchronously
                ' inside this setter and may read the property back, so swapping these two lines
                ' would show them the old value. Example: setting AdminFee to 2.50D stores 2.50
                ' first, so a handler reading AdminFee sees 2.50.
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
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=4)>  _
        Public Property Created() As stDate
            Get
                Return Me.createdField
            End Get
            Set
                ' The stDate value is kept exactly as given; this class neither inspects nor
                ' converts it.
                Me.createdField = value
                Me.RaisePropertyChanged("Created")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=5)>  _
        Public Property Debit_ID() As Integer
            Get
                Return Me.debit_IDField
            End Get
            Set
                ' The XML element name is taken from the property name, underscore included.
                ' Renaming this property would also rename the element the service receives,
                ' unless an ElementName is added to the attribute.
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
                ' Payment, Received, Billed and the fee properties are independent. No code here
                ' adds them up or checks one against another.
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
                ' Like every other amount here, RejectionFee accepts any Decimal, including
                ' negative values.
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
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=10)>  _
        Public Property Settled() As Boolean
            Get
                Return Me.settledField
            End Get
            Set
                ' Assigning False explicitly still raises PropertyChanged, even though False is
                ' already the default.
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
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=12)>  _
        Public Property PaidToDate() As Decimal
            Get
                Return Me.paidToDateField
            End Get
            Set
                ' PaidToDate is the last element in the sequence, so a new trailing property would
                ' take Order 13.
                Me.paidToDateField = value
                Me.RaisePropertyChanged("PaidToDate")
            End Set
        End Property
        
        ''' <summary>
        ''' Handlers subscribe here. Each setter raises this event once per assignment, so setting
        ''' three properties in a row sends three separate notifications.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Protected, so a derived class can announce changes to its own added properties through
        ''' the same event. VB's RaiseEvent does nothing when no handler is attached, so properties
        ''' set during deserialization of a fresh object raise events that no one receives.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' A new PropertyChangedEventArgs is created on every raise. If a handler throws, the
            ' exception leaves through the setter that triggered it, and by then the new value is
            ' already stored.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Carries the customer and account details sent in an update, as twenty ordered elements from
    ''' AccountType at 0 to Suburb at 19. It follows the same store-then-notify pattern as the
    ''' payment class, with its own event and helper.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://interlink-test.ffarenvodex.com.au/")>  _
    Public Class stCustomerUpdate
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' AccountType is a bare Integer with no enumeration, so this code gives no meaning to
        ''' particular values and accepts any Int32.
        ''' </summary>
        Private accountTypeField As Integer
        
        Private accountNameField As String
        
        ''' <summary>
        ''' Kept as a String rather than a number, which preserves leading zeros: "012345" survives
        ''' intact, whereas an Integer would turn it into 12345.
        ''' </summary>
        Private accountNumberField As String
        
        Private customerReferenceField As String
        
        Private addressField As String
        
        ''' <summary>
        ''' BSB is stored as text, so its digits and any separator are kept exactly as supplied,
        ''' with no length or format check.
        ''' </summary>
        Private bSBField As String
        
        ''' <summary>
        ''' CardExpiryDate and DOB share the stDate type with the payment class, so any change to
        ''' that type affects all three classes.
        ''' </summary>
        Private cardExpiryDateField As stDate
        
        Private dOBField As stDate
        
        ''' <summary>
        ''' PayCardFee defaults to False when it is never set or its element is missing from the
        ''' XML.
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
        
        ''' <summary>
        ''' PostCode is a String, so a value such as "0800" keeps its leading zero.
        ''' </summary>
        Private postCodeField As String
        
        Private stateField As String
        
        Private suburbField As String
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
        Public Property AccountType() As Integer
            Get
                Return Me.accountTypeField
            End Get
            Set
                ' Assigning an out-of-range or unknown code is not rejected; the integer is stored
                ' and announced like any other value.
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
                ' AccountName and AccountNumber are separate setters. Changing both sends two
                ' notifications, and nothing keeps them consistent with each other.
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
        
        ''' <summary>
        ''' The element name is taken from the property, so the service sees "BSB" in capitals. XML
        ''' element names are case-sensitive, so changing the case of this property changes the
        ''' element on the wire.
        ''' </summary>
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
        
        ''' <summary>
        ''' DOB is written as its own element, in position 7 between CardExpiryDate and PayCardFee.
        ''' </summary>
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
                ' Stored as plain text with no check of its contents or length.
                Me.driversLicenseField = value
                Me.RaisePropertyChanged("DriversLicense")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=10)>  _
        Public Property Email() As String
            Get
                ' No email format check happens here; an empty string is stored and serialized as
                ' an empty element, while Nothing omits the element.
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
                ' LoginName is a String like the contact fields, and an unset value is left out of
                ' the update that is sent.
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
                ' Mobile, PhoneHome and PhoneWork are independent strings. None is required, and
                ' none is checked or normalised.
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
                ' State is free text, not a fixed list, so any spelling or abbreviation is
                ' accepted.
                Me.stateField = value
                Me.RaisePropertyChanged("State")
            End Set
        End Property
        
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
        ''' This event belongs to this class alone; subscribing to a payment object's event does not
        ''' observe update objects.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' The same pattern as the payment class: one new args object per raise, and the
            ' handler runs on the thread that called the setter.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Describes one customer within a group listing: two integer identifiers, names, an active
    ''' flag, a status code, two payment amounts and a start and end date, as twelve ordered
    ''' elements.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://interlink-test.ffarenvodex.com.au/")>  _
    Public Class stGroupCustomer
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Integer identifiers default to 0 when their element is absent. A caller cannot tell "not
        ''' sent" from an actual ID of 0.
        ''' </summary>
        Private fFAIDField As Integer
        
        Private accountIDField As Integer
        
        ''' <summary>
        ''' BusinessName and the personal name fields can be filled together or separately; nothing
        ''' here requires either one.
        ''' </summary>
        Private businessNameField As String
        
        Private customerReferenceField As String
        
        Private firstNameField As String
        
        Private lastNameField As String
        
        Private activeField As Boolean
        
        ''' <summary>
        ''' Status is a plain Integer, separate from Active, and the code assigns no meaning to its
        ''' values.
        ''' </summary>
        Private statusField As Integer
        
        ''' <summary>
        ''' NormalPayment and ExceptionPayment are stored side by side. No code here picks between
        ''' them or uses the dates to choose one.
        ''' </summary>
        Private normalPaymentField As Decimal
        
        Private exceptionPaymentField As Decimal
        
        ''' <summary>
        ''' StartException and EndException are independent. Neither setter compares them, so an end
        ''' earlier than the start is accepted as given.
        ''' </summary>
        Private startExceptionField As stDate
        
        Private endExceptionField As stDate
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
        Public Property FFAID() As Integer
            Get
                Return Me.fFAIDField
            End Get
            Set
                ' The property name FFAID becomes the element name, in capitals and at position 0.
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
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=6)>  _
        Public Property Active() As Boolean
            Get
                Return Me.activeField
            End Get
            Set
                ' Setting Active does not touch Status, and setting Status does not touch Active;
                ' keeping the two consistent is up to the caller.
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
                ' The Decimal is stored exactly as given, for example 125.50D, with no rounding
                ' applied.
                Me.exceptionPaymentField = value
                Me.RaisePropertyChanged("ExceptionPayment")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=10)>  _
        Public Property StartException() As stDate
            Get
                Return Me.startExceptionField
            End Get
            Set
                Me.startExceptionField = value
                ' Setting StartException raises PropertyChanged for StartException only. Listeners
                ' that care about the date range must also watch EndException.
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
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Pairs an account number with a business name, as two ordered elements. Presumably it is used
    ''' for listing accounts.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://interlink-test.ffarenvodex.com.au/")>  _
    Public Class stAccounts
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Account_ID defaults to 0 and keeps its underscore in the element name, unlike AccountID
        ''' in the group customer class. The two classes therefore produce differently named
        ''' elements.
        ''' </summary>
        Private account_IDField As Integer
        
        Private businessNameField As String
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
        Public Property Account_ID() As Integer
            Get
                Return Me.account_IDField
            End Get
            Set
                ' The event fires after each store, as in the other classes, so a bound list row
                ' refreshes once for every changed property.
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
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' RaiseEvent with no subscribers is a no-op, so plain deserialization into a new
            ' instance costs only the event-args allocations.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Holds a company's contact block as twelve string elements, from BDMName at 0 to Webpage at
    ''' 11.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://interlink-test.ffarenvodex.com.au/")>  _
    Public Class stCompanyDetails
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Every field here is a String. A new object therefore has all properties Nothing and
        ''' serializes to an element with no children until values are set.
        ''' </summary>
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
        ''' The capitalised BDM prefix goes onto the wire unchanged as the element names BDMName and
        ''' BDMPhone.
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
                ' CompanyName is not required; Nothing is stored and omitted from output like any
                ' other unset string.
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
        
        ''' <summary>
        ''' Fax, Phone and TollFree are independent strings with no format or length rules.
        ''' </summary>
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
                ' PostCode uses text, as in the update class, so leading zeros are preserved.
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
                ' Street, Suburb, State and PostCode are set one at a time. Changing a whole
                ' address sends four notifications, and listeners may see a partly updated address
                ' in between.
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
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=11)>  _
        Public Property Webpage() As String
            Get
                Return Me.webpageField
            End Get
            Set
                ' Webpage is stored as plain text; no URI parsing or checking happens here.
                Me.webpageField = value
                Me.RaisePropertyChanged("Webpage")
            End Set
        End Property
        
        ''' <summary>
        ''' As in every class here, this event carries only the property name. Listeners read the
        ''' new value back from the object.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' A name passed to this helper is not checked against the class's properties, so a
            ' misspelled name raises an event that no bound property matches.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
End Namespace
