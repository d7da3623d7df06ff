' Declares three XML-serializable data classes: stDDRRenew, stDDR and stCustomerRefund. Each is a
' flat record of public read/write properties, and each property is backed by a private field.
' XmlSerializer writes and reads the properties, not the fields, as child elements in the sequence
' set by each XmlElement Order value, under the XML type namespace given on each class. Every
' setter stores its value and then calls the class's own RaisePropertyChanged, which raises
' INotifyPropertyChanged.PropertyChanged with the property's name so bound views can refresh. The
' classes share no state. stDDRRenew and stDDR overlap heavily but order their elements
' differently, and each has a few members the other lacks.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Xml.Serialization

Namespace RenvodexLiveServiceReference
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://interlink.ffarenvodex.com.au/")>  _
    Partial Public Class stDDRRenew
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Backing store for AccountType. XmlSerializer handles only public members, so these
        ''' private fields never appear in the XML themselves; element names come from the
        ''' properties. Until a setter or deserialization assigns them, Integer fields hold 0,
        ''' Boolean fields False, Decimal fields 0 and String fields Nothing.
        ''' </summary>
        Private accountTypeField As Integer
        
        Private acceptedField As Boolean
        
        Private accountNameField As String
        
        Private accountNumberField As String
        
        Private addressField As String
        
        ''' <summary>
        ''' AdminFee, ContractValue, Payment and SetupFee are Decimal, which keeps base-10 fractions
        ''' exact: 0.1D + 0.2D equals exactly 0.3D, where the same sum in Double does not, so adding
        ''' these amounts does not drift.
        ''' </summary>
        Private adminFeeField As Decimal
        
        Private billingPeriodField As Integer
        
        Private bSBField As String
        
        ''' <summary>
        ''' Typed as stDate rather than System.DateTime, so the XML shape of this value follows
        ''' stDate's own mapping rather than the standard date format XmlSerializer uses for
        ''' DateTime.
        ''' </summary>
        Private cardExpiryDateField As stDate
        
        Private contractByValueField As Boolean
        
        Private contractStartField As stDate
        
        Private contractValueField As Decimal
        
        Private customerReferenceField As String
        
        ''' <summary>
        ''' DDRType is an Integer with no range check, so any value, including 0 when unset, is
        ''' stored and serialized as given.
        ''' </summary>
        Private dDRTypeField As Integer
        
        Private driversLicenseField As String
        
        Private emailField As String
        
        Private fFAIDField As Integer
        
        Private firstNameField As String
        
        Private fTAField As Boolean
        
        Private lastNameField As String
        
        Private loginNameField As String
        
        Private memberIDField As Integer
        
        Private mobileField As String
        
        Private notesField As String
        
        Private payCardFeeField As Boolean
        
        Private paymentField As Decimal
        
        Private phoneHomeField As String
        
        Private phoneWorkField As String
        
        Private postCodeField As String
        
        Private processedField As Boolean
        
        Private rejectedField As Boolean
        
        ''' <summary>
        ''' Declared after rejectedField to match DOB's Order 31 in this class. Declaration order
        ''' has no effect on the XML; only the Order values decide where DOB appears.
        ''' </summary>
        Private dOBField As stDate
        
        Private setupFeeField As Decimal
        
        Private stateField As String
        
        Private suburbField As String
        
        Private statusField As String
        
        Private termField As Integer
        
        Private useExistingBankDetailsField As Boolean
        
        ''' <summary>
        ''' Order 0 makes AccountType the first child element. XmlSerializer requires every
        ''' serialized member of a type to carry Order once any member does, so a property added to
        ''' this class needs its own Order value. Renumbering changes the element sequence the
        ''' service side reads.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
        Public Property AccountType() As Integer
            Get
                ' The class is marked DebuggerStepThrough, so stepping into this getter or the
                ' others in the debugger steps over them rather than into them.
                Return Me.accountTypeField
            End Get
            Set
                ' The field is assigned before notifying, so a PropertyChanged handler that reads
                ' AccountType back already sees the new value. Notification fires on every
                ' assignment, including one that stores the value the field already holds.
                Me.accountTypeField = value
                Me.RaisePropertyChanged("AccountType")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=1)>  _
        Public Property Accepted() As Boolean
            Get
                Return Me.acceptedField
            End Get
            Set
                Me.acceptedField = value
                Me.RaisePropertyChanged("Accepted")
            End Set
        End Property
        
        ''' <summary>
        ''' XmlElement here does not set IsNullable, so a String property left at Nothing is left
        ''' out of the serialized XML entirely, while an empty string is written as an empty
        ''' element. A reader can therefore tell "never set" from "set to empty".
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=2)>  _
        Public Property AccountName() As String
            Get
                Return Me.accountNameField
            End Get
            Set
                Me.accountNameField = value
                ' The property name is passed as a string literal. Renaming the property without
                ' changing this text leaves bound listeners waiting on the old name, and they stop
                ' refreshing.
                Me.RaisePropertyChanged("AccountName")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=3)>  _
        Public Property AccountNumber() As String
            Get
                Return Me.accountNumberField
            End Get
            Set
                Me.accountNumberField = value
                Me.RaisePropertyChanged("AccountNumber")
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
        ''' Value-type properties such as this Decimal cannot be Nothing, so they are always
        ''' written, even at 0. A receiver cannot tell an AdminFee that was never set from one
        ''' deliberately set to zero.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=5)>  _
        Public Property AdminFee() As Decimal
            Get
                Return Me.adminFeeField
            End Get
            Set
                Me.adminFeeField = value
                Me.RaisePropertyChanged("AdminFee")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=6)>  _
        Public Property BillingPeriod() As Integer
            Get
                Return Me.billingPeriodField
            End Get
            Set
                Me.billingPeriodField = value
                Me.RaisePropertyChanged("BillingPeriod")
            End Set
        End Property
        
        ''' <summary>
        ''' BSB is kept as a String, so leading zeros and any formatting survive unchanged; nothing
        ''' here checks its length or content.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=7)>  _
        Public Property BSB() As String
            Get
                Return Me.bSBField
            End Get
            Set
                Me.bSBField = value
                Me.RaisePropertyChanged("BSB")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=8)>  _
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
        ''' ContractByValue is a plain Boolean with no link to ContractValue in this class; setting
        ''' one does not touch the other.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=9)>  _
        Public Property ContractByValue() As Boolean
            Get
                Return Me.contractByValueField
            End Get
            Set
                Me.contractByValueField = value
                Me.RaisePropertyChanged("ContractByValue")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=10)>  _
        Public Property ContractStart() As stDate
            Get
                Return Me.contractStartField
            End Get
            Set
                Me.contractStartField = value
                Me.RaisePropertyChanged("ContractStart")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=11)>  _
        Public Property ContractValue() As Decimal
            Get
                Return Me.contractValueField
            End Get
            Set
                Me.contractValueField = value
                Me.RaisePropertyChanged("ContractValue")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=12)>  _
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
        ''' Order 13 holds DDRType in this class, while stDDR uses Order 13 for CustomerID. Code
        ''' that copies between the two classes must match properties by name, not by element
        ''' position.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=13)>  _
        Public Property DDRType() As Integer
            Get
                Return Me.dDRTypeField
            End Get
            Set
                Me.dDRTypeField = value
                Me.RaisePropertyChanged("DDRType")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=14)>  _
        Public Property DriversLicense() As String
            Get
                Return Me.driversLicenseField
            End Get
            Set
                Me.driversLicenseField = value
                Me.RaisePropertyChanged("DriversLicense")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=15)>  _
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
        ''' FFAID appears on all three classes in this namespace as an Integer, so values can be
        ''' copied across them without conversion.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=16)>  _
        Public Property FFAID() As Integer
            Get
                Return Me.fFAIDField
            End Get
            Set
                Me.fFAIDField = value
                Me.RaisePropertyChanged("FFAID")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=17)>  _
        Public Property FirstName() As String
            Get
                Return Me.firstNameField
            End Get
            Set
                Me.firstNameField = value
                Me.RaisePropertyChanged("FirstName")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=18)>  _
        Public Property FTA() As Boolean
            Get
                Return Me.fTAField
            End Get
            Set
                Me.fTAField = value
                Me.RaisePropertyChanged("FTA")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=19)>  _
        Public Property LastName() As String
            Get
                Return Me.lastNameField
            End Get
            Set
                Me.lastNameField = value
                Me.RaisePropertyChanged("LastName")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=20)>  _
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
        ''' MemberID exists only on stDDRRenew. stDDR has CustomerID and FirstPayment instead, and
        ''' Processed is likewise found only here.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=21)>  _
        Public Property MemberID() As Integer
            Get
                Return Me.memberIDField
            End Get
            Set
                Me.memberIDField = value
                Me.RaisePropertyChanged("MemberID")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=22)>  _
        Public Property Mobile() As String
            Get
                Return Me.mobileField
            End Get
            Set
                Me.mobileField = value
                Me.RaisePropertyChanged("Mobile")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=23)>  _
        Public Property Notes() As String
            Get
                Return Me.notesField
            End Get
            Set
                Me.notesField = value
                Me.RaisePropertyChanged("Notes")
            End Set
        End Property
        
        ''' <summary>
        ''' PayCardFee is independent of the fee amounts; setting it True changes no Decimal
        ''' property.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=24)>  _
        Public Property PayCardFee() As Boolean
            Get
                Return Me.payCardFeeField
            End Get
            Set
                Me.payCardFeeField = value
                Me.RaisePropertyChanged("PayCardFee")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=25)>  _
        Public Property Payment() As Decimal
            Get
                Return Me.paymentField
            End Get
            Set
                Me.paymentField = value
                Me.RaisePropertyChanged("Payment")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=26)>  _
        Public Property PhoneHome() As String
            Get
                Return Me.phoneHomeField
            End Get
            Set
                Me.phoneHomeField = value
                Me.RaisePropertyChanged("PhoneHome")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=27)>  _
        Public Property PhoneWork() As String
            Get
                Return Me.phoneWorkField
            End Get
            Set
                Me.phoneWorkField = value
                Me.RaisePropertyChanged("PhoneWork")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=28)>  _
        Public Property PostCode() As String
            Get
                Return Me.postCodeField
            End Get
            Set
                Me.postCodeField = value
                Me.RaisePropertyChanged("PostCode")
            End Set
        End Property
        
        ''' <summary>
        ''' Accepted, Processed and Rejected are independent Booleans, so this class allows any
        ''' combination, such as both Accepted and Rejected True. Any rule tying them together must
        ''' be enforced by the code that fills them in.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=29)>  _
        Public Property Processed() As Boolean
            Get
                Return Me.processedField
            End Get
            Set
                Me.processedField = value
                Me.RaisePropertyChanged("Processed")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=30)>  _
        Public Property Rejected() As Boolean
            Get
                Return Me.rejectedField
            End Get
            Set
                Me.rejectedField = value
                Me.RaisePropertyChanged("Rejected")
            End Set
        End Property
        
        ''' <summary>
        ''' DOB follows Rejected (Order 30) and precedes SetupFee (Order 32) here. In stDDR the same
        ''' property is Order 14, between CustomerID and DriversLicense, so the two XML shapes place
        ''' DOB differently.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=31)>  _
        Public Property DOB() As stDate
            Get
                Return Me.dOBField
            End Get
            Set
                Me.dOBField = value
                Me.RaisePropertyChanged("DOB")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=32)>  _
        Public Property SetupFee() As Decimal
            Get
                Return Me.setupFeeField
            End Get
            Set
                Me.setupFeeField = value
                Me.RaisePropertyChanged("SetupFee")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=33)>  _
        Public Property State() As String
            Get
                Return Me.stateField
            End Get
            Set
                Me.stateField = value
                Me.RaisePropertyChanged("State")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=34)>  _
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
        ''' Status is free text with no list of allowed values here; Nothing omits it from the XML,
        ''' as with the other String properties.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=35)>  _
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
        ''' Term and BillingPeriod are plain Integers. Nothing here checks one against the other or
        ''' against ContractStart, and negative values are stored as given.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=36)>  _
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
        ''' Order 37 is the last position, so an instance writes at most 38 child elements (Orders 0
        ''' through 37), minus any String properties left at Nothing.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=37)>  _
        Public Property UseExistingBankDetails() As Boolean
            Get
                Return Me.useExistingBankDetailsField
            End Get
            Set
                Me.useExistingBankDetailsField = value
                Me.RaisePropertyChanged("UseExistingBankDetails")
            End Set
        End Property
        
        ''' <summary>
        ''' Declaring the event makes Visual Basic create a hidden delegate field named
        ''' PropertyChangedEvent, which RaisePropertyChanged reads directly. Handlers attached with
        ''' AddHandler or through data binding are combined into that delegate.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Protected, so a derived class can raise the notification for values it computes itself.
        ''' Every setter in this class funnels through here.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' The delegate is copied to a local before it is tested. A handler removed on another
            ' thread between the test and the call therefore cannot leave Nothing to be invoked.
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            ' With no subscribers the delegate is Nothing and the call is skipped. This is the
            ' case throughout XmlSerializer deserialization: the serializer creates the object and
            ' sets its properties before any caller can attach a handler, so loading an instance
            ' raises no events.
            If (Not (propertyChanged) Is Nothing) Then
                ' Handlers run synchronously on the setter's thread, in the order they were
                ' attached, before the setter returns. If a handler throws, the exception leaves
                ' the property assignment after the field has already changed, and later handlers
                ' do not run.
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://interlink.ffarenvodex.com.au/")>  _
    Partial Public Class stDDR
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Same field layout and defaults as stDDRRenew, apart from three differences: CustomerID
        ''' and FirstPayment are added, DDRType, MemberID and Processed are absent, and DOB sits
        ''' earlier.
        ''' </summary>
        Private accountTypeField As Integer
        
        Private acceptedField As Boolean
        
        Private accountNameField As String
        
        Private accountNumberField As String
        
        Private addressField As String
        
        Private adminFeeField As Decimal
        
        Private billingPeriodField As Integer
        
        Private bSBField As String
        
        Private cardExpiryDateField As stDate
        
        Private contractByValueField As Boolean
        
        Private contractStartField As stDate
        
        Private contractValueField As Decimal
        
        Private customerReferenceField As String
        
        Private customerIDField As Integer
        
        ''' <summary>
        ''' Declared next to customerIDField to match DOB's Order 14, which is earlier in the
        ''' sequence than in stDDRRenew.
        ''' </summary>
        Private dOBField As stDate
        
        Private driversLicenseField As String
        
        Private emailField As String
        
        Private fFAIDField As Integer
        
        Private firstNameField As String
        
        ''' <summary>
        ''' FirstPayment is separate from Payment; nothing in this class derives either from the
        ''' other or from the fees.
        ''' </summary>
        Private firstPaymentField As Decimal
        
        Private fTAField As Boolean
        
        Private lastNameField As String
        
        Private loginNameField As String
        
        Private mobileField As String
        
        Private notesField As String
        
        Private payCardFeeField As Boolean
        
        Private paymentField As Decimal
        
        Private phoneHomeField As String
        
        Private phoneWorkField As String
        
        Private postCodeField As String
        
        Private rejectedField As Boolean
        
        Private setupFeeField As Decimal
        
        Private stateField As String
        
        Private suburbField As String
        
        Private statusField As String
        
        Private termField As Integer
        
        Private useExistingBankDetailsField As Boolean
        
        ''' <summary>
        ''' Orders 0 through 12, AccountType through CustomerReference, match stDDRRenew property
        ''' for property. From Order 13 onward the two sequences diverge, so XML for one class
        ''' cannot be read as the other.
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
        Public Property Accepted() As Boolean
            Get
                Return Me.acceptedField
            End Get
            Set
                Me.acceptedField = value
                Me.RaisePropertyChanged("Accepted")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=2)>  _
        Public Property AccountName() As String
            Get
                Return Me.accountNameField
            End Get
            Set
                Me.accountNameField = value
                Me.RaisePropertyChanged("AccountName")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=3)>  _
        Public Property AccountNumber() As String
            Get
                Return Me.accountNumberField
            End Get
            Set
                Me.accountNumberField = value
                Me.RaisePropertyChanged("AccountNumber")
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
        Public Property AdminFee() As Decimal
            Get
                Return Me.adminFeeField
            End Get
            Set
                Me.adminFeeField = value
                Me.RaisePropertyChanged("AdminFee")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=6)>  _
        Public Property BillingPeriod() As Integer
            Get
                Return Me.billingPeriodField
            End Get
            Set
                Me.billingPeriodField = value
                Me.RaisePropertyChanged("BillingPeriod")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=7)>  _
        Public Property BSB() As String
            Get
                Return Me.bSBField
            End Get
            Set
                Me.bSBField = value
                Me.RaisePropertyChanged("BSB")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=8)>  _
        Public Property CardExpiryDate() As stDate
            Get
                Return Me.cardExpiryDateField
            End Get
            Set
                Me.cardExpiryDateField = value
                Me.RaisePropertyChanged("CardExpiryDate")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=9)>  _
        Public Property ContractByValue() As Boolean
            Get
                Return Me.contractByValueField
            End Get
            Set
                Me.contractByValueField = value
                Me.RaisePropertyChanged("ContractByValue")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=10)>  _
        Public Property ContractStart() As stDate
            Get
                Return Me.contractStartField
            End Get
            Set
                Me.contractStartField = value
                Me.RaisePropertyChanged("ContractStart")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=11)>  _
        Public Property ContractValue() As Decimal
            Get
                Return Me.contractValueField
            End Get
            Set
                Me.contractValueField = value
                Me.RaisePropertyChanged("ContractValue")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=12)>  _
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
        ''' CustomerID takes Order 13, the slot DDRType holds in stDDRRenew. Like the other
        ''' Integers, it is written as 0 when never set.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=13)>  _
        Public Property CustomerID() As Integer
            Get
                Return Me.customerIDField
            End Get
            Set
                Me.customerIDField = value
                Me.RaisePropertyChanged("CustomerID")
            End Set
        End Property
        
        ''' <summary>
        ''' DOB at Order 14 shifts every following shared property one place later than in a
        ''' sequence without it. For example, DriversLicense is 15 here against 14 in stDDRRenew.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=14)>  _
        Public Property DOB() As stDate
            Get
                Return Me.dOBField
            End Get
            Set
                Me.dOBField = value
                Me.RaisePropertyChanged("DOB")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=15)>  _
        Public Property DriversLicense() As String
            Get
                Return Me.driversLicenseField
            End Get
            Set
                Me.driversLicenseField = value
                Me.RaisePropertyChanged("DriversLicense")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=16)>  _
        Public Property Email() As String
            Get
                Return Me.emailField
            End Get
            Set
                Me.emailField = value
                Me.RaisePropertyChanged("Email")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=17)>  _
        Public Property FFAID() As Integer
            Get
                Return Me.fFAIDField
            End Get
            Set
                Me.fFAIDField = value
                Me.RaisePropertyChanged("FFAID")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=18)>  _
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
        ''' FirstPayment at Order 19 falls between FirstName and FTA. Because it is a Decimal, it is
        ''' always written, even at 0.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=19)>  _
        Public Property FirstPayment() As Decimal
            Get
                Return Me.firstPaymentField
            End Get
            Set
                Me.firstPaymentField = value
                Me.RaisePropertyChanged("FirstPayment")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=20)>  _
        Public Property FTA() As Boolean
            Get
                Return Me.fTAField
            End Get
            Set
                Me.fTAField = value
                Me.RaisePropertyChanged("FTA")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=21)>  _
        Public Property LastName() As String
            Get
                Return Me.lastNameField
            End Get
            Set
                Me.lastNameField = value
                Me.RaisePropertyChanged("LastName")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=22)>  _
        Public Property LoginName() As String
            Get
                Return Me.loginNameField
            End Get
            Set
                Me.loginNameField = value
                Me.RaisePropertyChanged("LoginName")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=23)>  _
        Public Property Mobile() As String
            Get
                Return Me.mobileField
            End Get
            Set
                Me.mobileField = value
                Me.RaisePropertyChanged("Mobile")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=24)>  _
        Public Property Notes() As String
            Get
                Return Me.notesField
            End Get
            Set
                Me.notesField = value
                Me.RaisePropertyChanged("Notes")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=25)>  _
        Public Property PayCardFee() As Boolean
            Get
                Return Me.payCardFeeField
            End Get
            Set
                Me.payCardFeeField = value
                Me.RaisePropertyChanged("PayCardFee")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=26)>  _
        Public Property Payment() As Decimal
            Get
                Return Me.paymentField
            End Get
            Set
                Me.paymentField = value
                Me.RaisePropertyChanged("Payment")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=27)>  _
        Public Property PhoneHome() As String
            Get
                Return Me.phoneHomeField
            End Get
            Set
                Me.phoneHomeField = value
                Me.RaisePropertyChanged("PhoneHome")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=28)>  _
        Public Property PhoneWork() As String
            Get
                Return Me.phoneWorkField
            End Get
            Set
                Me.phoneWorkField = value
                Me.RaisePropertyChanged("PhoneWork")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=29)>  _
        Public Property PostCode() As String
            Get
                Return Me.postCodeField
            End Get
            Set
                Me.postCodeField = value
                Me.RaisePropertyChanged("PostCode")
            End Set
        End Property
        
        ''' <summary>
        ''' Rejected is Order 30 in both classes, but its neighbours differ. Here SetupFee follows
        ''' directly at 31, while stDDRRenew places DOB at 31 and SetupFee at 32.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=30)>  _
        Public Property Rejected() As Boolean
            Get
                Return Me.rejectedField
            End Get
            Set
                Me.rejectedField = value
                Me.RaisePropertyChanged("Rejected")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=31)>  _
        Public Property SetupFee() As Decimal
            Get
                Return Me.setupFeeField
            End Get
            Set
                Me.setupFeeField = value
                Me.RaisePropertyChanged("SetupFee")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=32)>  _
        Public Property State() As String
            Get
                Return Me.stateField
            End Get
            Set
                Me.stateField = value
                Me.RaisePropertyChanged("State")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=33)>  _
        Public Property Suburb() As String
            Get
                Return Me.suburbField
            End Get
            Set
                Me.suburbField = value
                Me.RaisePropertyChanged("Suburb")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=34)>  _
        Public Property Status() As String
            Get
                Return Me.statusField
            End Get
            Set
                Me.statusField = value
                Me.RaisePropertyChanged("Status")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=35)>  _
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
        ''' Order 36 is last here, giving at most 37 child elements, one fewer than stDDRRenew.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=36)>  _
        Public Property UseExistingBankDetails() As Boolean
            Get
                Return Me.useExistingBankDetailsField
            End Get
            Set
                Me.useExistingBankDetailsField = value
                Me.RaisePropertyChanged("UseExistingBankDetails")
            End Set
        End Property
        
        ''' <summary>
        ''' Backed by its own hidden PropertyChangedEvent field. Subscribers to an stDDR instance
        ''' receive nothing from stDDRRenew or stCustomerRefund instances.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' Same local-copy pattern as stDDRRenew, for the same reason: the delegate is tested
            ' and invoked through one unchanging reference.
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://interlink.ffarenvodex.com.au/")>  _
    Partial Public Class stCustomerRefund
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' ID and FFAID are separate Integer keys, both 0 until set. Since Integer elements are
        ''' always written, an unassigned ID goes out as 0 rather than being omitted.
        ''' </summary>
        Private idField As Integer
        
        Private fFAIDField As Integer
        
        ''' <summary>
        ''' Amount has no sign or range rule here; zero or negative values are stored and serialized
        ''' as given.
        ''' </summary>
        Private amountField As Decimal
        
        ''' <summary>
        ''' Created uses the same stDate type as the date properties of the other two classes, so
        ''' its XML follows stDate's mapping.
        ''' </summary>
        Private createdField As stDate
        
        ''' <summary>
        ''' Reason left at Nothing is omitted from the XML, while an empty string is written as an
        ''' empty element.
        ''' </summary>
        Private reasonField As String
        
        ''' <summary>
        ''' The five properties serialize as Orders 0 to 4 in the order ID, FFAID, Amount, Created,
        ''' Reason. A new property must take its own Order value.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
        Public Property ID() As Integer
            Get
                Return Me.idField
            End Get
            Set
                Me.idField = value
                Me.RaisePropertyChanged("ID")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=1)>  _
        Public Property FFAID() As Integer
            Get
                Return Me.fFAIDField
            End Get
            Set
                Me.fFAIDField = value
                Me.RaisePropertyChanged("FFAID")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=2)>  _
        Public Property Amount() As Decimal
            Get
                Return Me.amountField
            End Get
            Set
                Me.amountField = value
                Me.RaisePropertyChanged("Amount")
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
        Public Property Reason() As String
            Get
                Return Me.reasonField
            End Get
            Set
                Me.reasonField = value
                Me.RaisePropertyChanged("Reason")
            End Set
        End Property
        
        ''' <summary>
        ''' This class raises the event the same way as the other two, through RaisePropertyChanged
        ''' after each field assignment.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' Copying the delegate first keeps the test and the invocation on one reference, even
            ' if subscriptions change concurrently.
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                ' Handlers run on the setter's thread before the property assignment completes;
                ' each gets a fresh PropertyChangedEventArgs carrying the literal property name.
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
End Namespace
