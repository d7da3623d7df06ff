' Defines three data classes that carry records to and from an XML web service: two variants of a
' record with 38 and 37 properties, and a five-property record of an ID, an amount, a creation
' date and a reason. Each class keeps its values in private backing fields. Each class exposes
' those fields through public properties whose setters store the value and then raise
' PropertyChanged, so data-bound views see every assignment. XmlElementAttribute Order numbers fix
' the sequence in which XmlSerializer writes the elements. XmlTypeAttribute places all three types
' in one service namespace, so the element names and that namespace must stay matched to the
' service's schema.
Option Strict On
Option Explicit On


Namespace RenvodexService
    
    ''' <summary>
    ''' Record type whose element sequence runs from Order 0 (AccountType) to Order 37
    ''' (UseExistingBankDetails). Unlike stDDR it has DDRType, MemberID and Processed, and it has no
    ''' CustomerID or FirstPayment. DebuggerStepThrough makes the debugger step over these accessors
    ''' instead of into them, so place a breakpoint inside one when it has to be inspected.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://interlink-test.ffarenvodex.com.au/")>  _
    Public Class stDDRRenew
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Integer fields start at 0, and XmlSerializer always writes a value-type member. A record
        ''' whose AccountType was never assigned is therefore sent as 0, and the service cannot tell
        ''' that apart from an explicit 0.
        ''' </summary>
        Private accountTypeField As Integer
        
        ''' <summary>
        ''' Boolean fields default to False and are written as the lowercase XML text "false" when
        ''' never set, so an unset flag reads as a deliberate False on the other side.
        ''' </summary>
        Private acceptedField As Boolean
        
        ''' <summary>
        ''' String fields start as Nothing, and XmlSerializer leaves a Nothing string out of the XML
        ''' entirely. An empty string "" is different: it is written as an empty element, so the two
        ''' cases reach the service differently.
        ''' </summary>
        Private accountNameField As String
        
        Private accountNumberField As String
        
        Private addressField As String
        
        ''' <summary>
        ''' Decimal keeps base-10 amounts exact: 0.1D + 0.2D is exactly 0.3D, whereas Double gives
        ''' 0.30000000000000004. Keep fee and payment fields as Decimal so values survive
        ''' serialization without rounding drift.
        ''' </summary>
        Private adminFeeField As Decimal
        
        Private billingPeriodField As Integer
        
        Private bSBField As String
        
        ''' <summary>
        ''' Dates are held as the stDate type rather than System.DateTime, so their XML shape is
        ''' whatever stDate itself defines. The field stays at stDate's default until it is
        ''' assigned.
        ''' </summary>
        Private cardExpiryDateField As stDate
        
        Private contractByValueField As Boolean
        
        Private contractStartField As stDate
        
        Private contractValueField As Decimal
        
        Private customerReferenceField As String
        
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
        
        Private dOBField As stDate
        
        Private setupFeeField As Decimal
        
        Private stateField As String
        
        Private suburbField As String
        
        Private statusField As String
        
        Private termField As Integer
        
        Private useExistingBankDetailsField As Boolean
        
        ''' <summary>
        ''' Order sets the position of this element in the written XML, independent of the order in
        ''' which the backing fields are declared above. Every element property in the class carries
        ''' an Order, and the numbers must stay unique.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
        Public Property AccountType() As Integer
            Get
                Return Me.accountTypeField
            End Get
            Set
                ' The field is assigned before the event is raised, so a handler that reads
                ' AccountType back inside its callback already sees the new value. Swapping these
                ' two lines would hand listeners the stale value.
                Me.accountTypeField = value
                ' The string passed must match the property name exactly, because listeners such
                ' as data bindings look up the property by this text. Renaming the property
                ' without updating the literal silently stops those updates. The event also fires
                ' when the new value equals the old one, since no comparison is made.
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
        
        ''' <summary>
        ''' AdminFee, ContractValue, Payment and SetupFee are the Decimal members of this type. Each
        ''' is written as a plain decimal number, for example 12.50D becomes the text 12.50 in the
        ''' element.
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
        
        ''' <summary>
        ''' CardExpiryDate, ContractStart and DOB all hold stDate values. Each setter replaces the
        ''' whole stDate reference and raises the event once, so changing a member of an existing
        ''' stDate does not notify listeners of this record.
        ''' </summary>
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
        ''' DDRType sits at Order 13 here, while stDDR uses Order 13 for CustomerID. Equal Order
        ''' numbers across the two record types therefore name different elements, and copying
        ''' properties between them has to go by name, not by position.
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
        ''' FFAID is the one member that all three classes in the file share. Here it sits at Order
        ''' 16, in stDDR at 17 and in stCustomerRefund at 1.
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
        ''' MemberID appears only in this type. stDDR carries CustomerID in its place, so code
        ''' converting one record to the other has to map these two by hand.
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
        ''' Processed exists only in this type. It is written as false on every record where it was
        ''' never set, because a Boolean member is always serialized.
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
        ''' DOB comes late here at Order 31, after Rejected, whereas stDDR places DOB at Order 14
        ''' right after CustomerID. Element order therefore differs between the two types even for
        ''' shared members.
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
        ''' This is the last element, at Order 37, giving 38 elements numbered 0 to 37. A new member
        ''' added to this class should take the next free number so that the existing positions stay
        ''' unchanged.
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
        ''' Listeners subscribe here. Because every setter raises this event, a handler attached
        ''' before deserialization runs would be called once for each element the XmlSerializer
        ''' reads, since the serializer fills the object through these property setters.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Protected lets a derived class raise change notices for its own added properties through
        ''' the same event.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' VB's RaiseEvent does nothing when no handler is attached, so no null check is
            ' needed. Handlers run synchronously on the caller's thread, and an exception thrown
            ' by a handler escapes from the property setter that triggered it.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Record type whose element sequence runs from Order 0 (AccountType) to Order 36
    ''' (UseExistingBankDetails). Compared with stDDRRenew it adds CustomerID and FirstPayment and
    ''' drops DDRType, MemberID and Processed, so the two types cannot be serialized
    ''' interchangeably.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://interlink-test.ffarenvodex.com.au/")>  _
    Public Class stDDR
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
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
        
        ''' <summary>
        ''' CustomerID defaults to 0 like the other Integer fields. It is always present in the
        ''' output, so a new record sent without assigning it carries the value 0.
        ''' </summary>
        Private customerIDField As Integer
        
        Private dOBField As stDate
        
        Private driversLicenseField As String
        
        Private emailField As String
        
        Private fFAIDField As Integer
        
        Private firstNameField As String
        
        ''' <summary>
        ''' FirstPayment is a second Decimal amount next to Payment, and it appears only in this
        ''' type. It defaults to 0D and is written as 0 when not assigned.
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
        
        ''' <summary>
        ''' This type has a Rejected flag but no Processed flag, unlike stDDRRenew, so any state
        ''' logic that checks both flags works only on the renew type.
        ''' </summary>
        Private rejectedField As Boolean
        
        Private setupFeeField As Decimal
        
        Private stateField As String
        
        Private suburbField As String
        
        Private statusField As String
        
        Private termField As Integer
        
        Private useExistingBankDetailsField As Boolean
        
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
        ''' CustomerID takes Order 13, which pushes DOB to 14 and DriversLicense to 15. This
        ''' numbering is why the shared members after this point sit at different positions than in
        ''' stDDRRenew.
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
        ''' DOB is placed early in this type's sequence. A service that expects the stDDRRenew order
        ''' (DOB at 31) would meet this element at a different place in the sequence.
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
        ''' FirstPayment at Order 19 shifts every later element by one compared with stDDRRenew. For
        ''' example, FTA is at 20 here but at 18 there, because CustomerID and FirstPayment both
        ''' come before it.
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
        
        ''' <summary>
        ''' Payment follows PayCardFee at Order 26. Its setter stores and notifies in the same way
        ''' as FirstPayment, and no relation between the two amounts is enforced.
        ''' </summary>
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
        ''' This is the final element at Order 36, so the type has 37 elements numbered 0 to 36.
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
        ''' The event has the same shape as in stDDRRenew. Each class declares its own event and
        ''' raiser, because the three types share no base class beyond Object.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' The sender passed is this record. A handler that listens to several records can cast
            ' the sender back to stDDR to tell which one changed.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Five-member record: ID, FFAID, Amount, Created and Reason, at Orders 0 to 4. It follows the
    ''' same store-then-notify pattern and uses the same XML namespace as the two record types
    ''' above.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://interlink-test.ffarenvodex.com.au/")>  _
    Public Class stCustomerRefund
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' ID and FFAID are both Integer fields that default to 0. A freshly created refund is
        ''' therefore serialized with ID 0 unless a value is assigned.
        ''' </summary>
        Private idField As Integer
        
        Private fFAIDField As Integer
        
        ''' <summary>
        ''' Amount is a Decimal, so a value such as 19.95D is written and read back exactly. Nothing
        ''' here restricts its sign or range beyond the limits of Decimal.
        ''' </summary>
        Private amountField As Decimal
        
        ''' <summary>
        ''' Created uses stDate like the date members of the other types. It is the only date in
        ''' this record.
        ''' </summary>
        Private createdField As stDate
        
        ''' <summary>
        ''' Reason is the only String member of this record. It is left out of the XML when it is
        ''' Nothing and written as an empty element when it is "".
        ''' </summary>
        Private reasonField As String
        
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
        ''' Handlers attached here receive one notification per setter call, with the property name
        ''' as the event argument.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' As in the other two classes, raising with no subscribers is a no-op, and a handler
            ' that throws makes the assignment that triggered it throw as well. The field has
            ' already been updated by that point, so the new value stays in place.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
End Namespace
