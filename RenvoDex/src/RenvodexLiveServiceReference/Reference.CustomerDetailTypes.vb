' Defines the data shapes exchanged with a remote SOAP service and serialized by XmlSerializer: a
' customer record, a text-and-integer pair, a data error record and a client account record. It
' also defines message contracts for a connection test call and a client account update call. Each
' data class keeps its values in private fields behind public properties, and every setter stores
' the value and then raises PropertyChanged, so bound controls see each assignment. The XmlElement
' Order numbers fix the element sequence on the wire, and the message classes send
' InterLinkCredentials as a SOAP header with the payload in the wrapped body. Option Strict On
' forbids implicit narrowing and late binding, so values assigned to the Integer, Decimal and
' Boolean properties must already have the exact type.
Option Strict On
Option Explicit On


Namespace RenvodexLiveServiceReference
    
    ''' <summary>
    ''' Holds one customer's details as a serializable record. XmlType puts the type in the
    ''' service's XML namespace, so the serializer qualifies it there. Serializable allows runtime
    ''' serialization, DebuggerStepThrough makes the debugger step over these accessors, and
    ''' DesignerCategory "code" makes the IDE open the class as code rather than in a designer.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="https://interlink.ffarenvodex.com.au/")>  _
    Public Class stCustomerDetail
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Each backing field keeps its type default until it is set: Integer and Decimal fields
        ''' start at 0, Boolean fields at False and String fields at Nothing. When a response omits
        ''' an element, XmlSerializer leaves the field at that default, so a missing AccountType
        ''' reads as 0, exactly like an explicit 0.
        ''' </summary>
        Private accountTypeField As Integer
        
        Private activeField As Boolean
        
        ''' <summary>
        ''' Money amounts use Decimal rather than Double, so a value such as 0.10 is held exactly
        ''' and adding several fees does not pick up binary rounding error.
        ''' </summary>
        Private adminFeeField As Decimal
        
        Private addressField As String
        
        Private amountOverdueField As Decimal
        
        Private amountPaidField As Decimal
        
        ''' <summary>
        ''' Date values are held as stDate rather than DateTime. This class never converts, compares
        ''' or adjusts them, so any date arithmetic has to happen in calling code.
        ''' </summary>
        Private dateArchivedField As stDate
        
        Private billingPeriodField As Integer
        
        Private contractByValueField As Boolean
        
        Private contractStartField As stDate
        
        Private contractValueField As Decimal
        
        Private customerReferenceField As String
        
        Private dOBField As stDate
        
        Private driversLicenseField As String
        
        Private emailField As String
        
        Private firstNameField As String
        
        ''' <summary>
        ''' FFAID is kept as a plain Integer with no range or uniqueness check, so whatever value
        ''' arrives is stored unchanged.
        ''' </summary>
        Private fFAIDField As Integer
        
        Private fTAField As Boolean
        
        Private lastNameField As String
        
        Private mobileField As String
        
        Private nextDebitField As stDate
        
        Private overdueField As Boolean
        
        Private payCardFeeField As Boolean
        
        Private paymentField As Decimal
        
        Private phoneHomeField As String
        
        Private phoneWorkField As String
        
        Private postCodeField As String
        
        Private reasonArchivedField As String
        
        Private setupFeeField As Decimal
        
        Private stateField As String
        
        Private suburbField As String
        
        Private suspendFeeField As Decimal
        
        Private termField As Integer
        
        Private updatedField As stDate
        
        Private webNotesField As String
        
        Private statusField As Integer
        
        ''' <summary>
        ''' The four exception fields are stored independently. Nothing in this class checks that
        ''' ExceptionStart comes before ExceptionEnd, and nothing ties ExceptionAmount to
        ''' ExceptionFlag.
        ''' </summary>
        Private exceptionStartField As stDate
        
        Private exceptionEndField As stDate
        
        Private exceptionAmountField As Decimal
        
        Private exceptionFlagField As Integer
        
        Private deferDaysField As Integer
        
        ''' <summary>
        ''' Order 0 makes AccountType the first child element of a serialized customer. The numbers
        ''' run without gaps up to DeferDays at 40, which gives 41 elements in a fixed sequence.
        ''' Once any member uses Order, XmlSerializer requires Order on every serialized member, so
        ''' any new property needs its own number too.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
        Public Property AccountType() As Integer
            Get
                ' Each getter returns its stored field directly, with no computation, so reading a
                ' property never raises PropertyChanged.
                Return Me.accountTypeField
            End Get
            Set
                ' The field is written before the event is raised, so a handler that reads
                ' AccountType inside its PropertyChanged callback sees the new value. Swapping
                ' these two lines would hand handlers the old value.
                Me.accountTypeField = value
                ' The event fires on every assignment, even when the new value equals the old one.
                ' Setting AccountType to 3 twice raises two notifications, each with PropertyName
                ' "AccountType".
                Me.RaisePropertyChanged("AccountType")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=1)>  _
        Public Property Active() As Boolean
            Get
                Return Me.activeField
            End Get
            Set
                Me.activeField = value
                ' The string passed here must match the property name exactly, including case,
                ' because binding engines compare PropertyName with the bound property's name. If
                ' Active were renamed without updating this string, bound controls would keep
                ' showing the old value.
                Me.RaisePropertyChanged("Active")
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
        ''' Address stays Nothing until assigned, and XmlSerializer writes no element for a Nothing
        ''' string, so an address that is Nothing and an address that was never set look the same on
        ''' the wire.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=3)>  _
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
        ''' AmountOverdue is independent of the Overdue flag at Order 21. Setting one never updates
        ''' the other, so callers that change one must set the other themselves if the two are to
        ''' agree.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=4)>  _
        Public Property AmountOverdue() As Decimal
            Get
                Return Me.amountOverdueField
            End Get
            Set
                Me.amountOverdueField = value
                Me.RaisePropertyChanged("AmountOverdue")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=5)>  _
        Public Property AmountPaid() As Decimal
            Get
                Return Me.amountPaidField
            End Get
            Set
                Me.amountPaidField = value
                Me.RaisePropertyChanged("AmountPaid")
            End Set
        End Property
        
        ''' <summary>
        ''' DateArchived sits at Order 6, between AmountPaid and BillingPeriod, so the wire sequence
        ''' follows these numbers rather than the alphabetical order of names. On reading, elements
        ''' are expected in this sequence, so renumbering changes the XML layout the class accepts.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=6)>  _
        Public Property DateArchived() As stDate
            Get
                Return Me.dateArchivedField
            End Get
            Set
                Me.dateArchivedField = value
                Me.RaisePropertyChanged("DateArchived")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=7)>  _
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
        ''' ContractByValue and ContractValue at Order 10 are stored separately. The class neither
        ''' clears nor checks ContractValue based on this flag.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=8)>  _
        Public Property ContractByValue() As Boolean
            Get
                Return Me.contractByValueField
            End Get
            Set
                Me.contractByValueField = value
                Me.RaisePropertyChanged("ContractByValue")
            End Set
        End Property
        
        ''' <summary>
        ''' ContractStart is one of seven stDate properties, along with DateArchived, DOB,
        ''' NextDebit, Updated, ExceptionStart and ExceptionEnd. Each raises its own notification,
        ''' and none is derived from another.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=9)>  _
        Public Property ContractStart() As stDate
            Get
                Return Me.contractStartField
            End Get
            Set
                Me.contractStartField = value
                Me.RaisePropertyChanged("ContractStart")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=10)>  _
        Public Property ContractValue() As Decimal
            Get
                Return Me.contractValueField
            End Get
            Set
                Me.contractValueField = value
                Me.RaisePropertyChanged("ContractValue")
            End Set
        End Property
        
        ''' <summary>
        ''' CustomerReference is a String, so letters and leading zeros survive a round trip that an
        ''' Integer would lose.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=11)>  _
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
        ''' The property and its notification string are both spelled DOB, while the backing field
        ''' is dOBField. Searches and renames have to use each of these exact spellings.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=12)>  _
        Public Property DOB() As stDate
            Get
                Return Me.dOBField
            End Get
            Set
                Me.dOBField = value
                Me.RaisePropertyChanged("DOB")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=13)>  _
        Public Property DriversLicense() As String
            Get
                Return Me.driversLicenseField
            End Get
            Set
                Me.driversLicenseField = value
                Me.RaisePropertyChanged("DriversLicense")
            End Set
        End Property
        
        ''' <summary>
        ''' Email is stored as given, with no format check, trimming or case change before
        ''' serialization.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=14)>  _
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
        ''' FirstName and LastName at Order 18 are separate elements with other properties between
        ''' them in the sequence, so code that shows a full name has to read both.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=15)>  _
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
        ''' FFAID at Order 16 falls between FirstName and FTA in the element sequence. The
        ''' notification string "FFAID" must keep this exact casing to stay matched to the property.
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
        
        ''' <summary>
        ''' FTA is a Boolean, so a missing element deserializes as False, the same as an explicit
        ''' False.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=17)>  _
        Public Property FTA() As Boolean
            Get
                Return Me.fTAField
            End Get
            Set
                Me.fTAField = value
                Me.RaisePropertyChanged("FTA")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=18)>  _
        Public Property LastName() As String
            Get
                Return Me.lastNameField
            End Get
            Set
                Me.lastNameField = value
                Me.RaisePropertyChanged("LastName")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=19)>  _
        Public Property Mobile() As String
            Get
                Return Me.mobileField
            End Get
            Set
                Me.mobileField = value
                Me.RaisePropertyChanged("Mobile")
            End Set
        End Property
        
        ''' <summary>
        ''' NextDebit is only stored. This class never moves it forward by BillingPeriod, Term or
        ''' DeferDays, since each of those is an independent value set by callers or by
        ''' deserialization.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=20)>  _
        Public Property NextDebit() As stDate
            Get
                Return Me.nextDebitField
            End Get
            Set
                Me.nextDebitField = value
                Me.RaisePropertyChanged("NextDebit")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=21)>  _
        Public Property Overdue() As Boolean
            Get
                Return Me.overdueField
            End Get
            Set
                Me.overdueField = value
                Me.RaisePropertyChanged("Overdue")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=22)>  _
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
        ''' Payment, AdminFee, SetupFee and SuspendFee are independent Decimal amounts, and no total
        ''' is computed here. A sum such as a 50.00 payment plus a 2.50 admin fee giving 52.50 has
        ''' to be worked out by callers.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=23)>  _
        Public Property Payment() As Decimal
            Get
                Return Me.paymentField
            End Get
            Set
                Me.paymentField = value
                Me.RaisePropertyChanged("Payment")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=24)>  _
        Public Property PhoneHome() As String
            Get
                Return Me.phoneHomeField
            End Get
            Set
                Me.phoneHomeField = value
                Me.RaisePropertyChanged("PhoneHome")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=25)>  _
        Public Property PhoneWork() As String
            Get
                Return Me.phoneWorkField
            End Get
            Set
                Me.phoneWorkField = value
                Me.RaisePropertyChanged("PhoneWork")
            End Set
        End Property
        
        ''' <summary>
        ''' PostCode is a String for the same reason as CustomerReference: an Integer would turn
        ''' "0800" into 800 and drop the leading zero.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=26)>  _
        Public Property PostCode() As String
            Get
                Return Me.postCodeField
            End Get
            Set
                Me.postCodeField = value
                Me.RaisePropertyChanged("PostCode")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=27)>  _
        Public Property ReasonArchived() As String
            Get
                Return Me.reasonArchivedField
            End Get
            Set
                Me.reasonArchivedField = value
                Me.RaisePropertyChanged("ReasonArchived")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=28)>  _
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
        ''' State, Suburb at Order 30 and PostCode at Order 26 are separate strings, and nothing
        ''' checks them against each other or against Address.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=29)>  _
        Public Property State() As String
            Get
                Return Me.stateField
            End Get
            Set
                Me.stateField = value
                Me.RaisePropertyChanged("State")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=30)>  _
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
        ''' SuspendFee is stored like the other fees. Nothing applies it automatically when Status
        ''' or Active changes.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=31)>  _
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
        ''' Term is an Integer with no unit attached in this class, and its meaning is applied only
        ''' by code that reads it.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=32)>  _
        Public Property Term() As Integer
            Get
                Return Me.termField
            End Get
            Set
                Me.termField = value
                Me.RaisePropertyChanged("Term")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=33)>  _
        Public Property Updated() As stDate
            Get
                Return Me.updatedField
            End Get
            Set
                Me.updatedField = value
                Me.RaisePropertyChanged("Updated")
            End Set
        End Property
        
        ''' <summary>
        ''' WebNotes is stored at whatever length it is given, with no trimming or limit before
        ''' serialization.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=34)>  _
        Public Property WebNotes() As String
            Get
                Return Me.webNotesField
            End Get
            Set
                Me.webNotesField = value
                Me.RaisePropertyChanged("WebNotes")
            End Set
        End Property
        
        ''' <summary>
        ''' Status is an Integer carried without interpretation. No enumeration is defined for it
        ''' here, so code must compare it by number.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=35)>  _
        Public Property Status() As Integer
            Get
                Return Me.statusField
            End Get
            Set
                Me.statusField = value
                Me.RaisePropertyChanged("Status")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=36)>  _
        Public Property ExceptionStart() As stDate
            Get
                Return Me.exceptionStartField
            End Get
            Set
                Me.exceptionStartField = value
                Me.RaisePropertyChanged("ExceptionStart")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=37)>  _
        Public Property ExceptionEnd() As stDate
            Get
                Return Me.exceptionEndField
            End Get
            Set
                Me.exceptionEndField = value
                Me.RaisePropertyChanged("ExceptionEnd")
            End Set
        End Property
        
        ''' <summary>
        ''' ExceptionAmount defaults to 0 when its element is absent, so an absent amount and a zero
        ''' amount cannot be told apart after deserialization.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=38)>  _
        Public Property ExceptionAmount() As Decimal
            Get
                Return Me.exceptionAmountField
            End Get
            Set
                Me.exceptionAmountField = value
                Me.RaisePropertyChanged("ExceptionAmount")
            End Set
        End Property
        
        ''' <summary>
        ''' ExceptionFlag is an Integer rather than a Boolean, so it can carry more than two values.
        ''' This class gives none of them a meaning.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=39)>  _
        Public Property ExceptionFlag() As Integer
            Get
                Return Me.exceptionFlagField
            End Get
            Set
                Me.exceptionFlagField = value
                Me.RaisePropertyChanged("ExceptionFlag")
            End Set
        End Property
        
        ''' <summary>
        ''' DeferDays is the last element, at Order 40. A property added later should take a higher
        ''' number so that the sequence stays unique and ascending and the existing layout is kept.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=40)>  _
        Public Property DeferDays() As Integer
            Get
                Return Me.deferDaysField
            End Get
            Set
                Me.deferDaysField = value
                Me.RaisePropertyChanged("DeferDays")
            End Set
        End Property
        
        ''' <summary>
        ''' Implements INotifyPropertyChanged.PropertyChanged so data binding can subscribe. In
        ''' Visual Basic, RaiseEvent does nothing when no handler is attached, so objects that
        ''' XmlSerializer fills during deserialization raise no visible notifications.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' The method is Protected so derived classes can raise the same event for their own
        ''' properties. Each call creates a new PropertyChangedEventArgs holding only the given
        ''' name.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' Me is passed as the sender, so one handler attached to many customer objects can
            ' tell which instance changed.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Pairs a Description string with an Integer Pointer, serialized as two elements in the
    ''' service's XML namespace. It uses the same store-then-notify property pattern as
    ''' stCustomerDetail.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="https://interlink.ffarenvodex.com.au/")>  _
    Public Class stNameValue
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Description starts as Nothing and Pointer as 0. After deserialization, a Pointer of 0
        ''' cannot be told apart from an absent Pointer element.
        ''' </summary>
        Private descriptionField As String
        
        Private pointerField As Integer
        
        ''' <summary>
        ''' Order 0 places Description before Pointer. Swapping the two numbers would reverse the
        ''' element order the class writes and expects.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
        Public Property Description() As String
            Get
                Return Me.descriptionField
            End Get
            Set
                Me.descriptionField = value
                Me.RaisePropertyChanged("Description")
            End Set
        End Property
        
        ''' <summary>
        ''' Pointer has no bounds check, so negative or out-of-range values are stored exactly as
        ''' given.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=1)>  _
        Public Property Pointer() As Integer
            Get
                Return Me.pointerField
            End Get
            Set
                Me.pointerField = value
                Me.RaisePropertyChanged("Pointer")
            End Set
        End Property
        
        ''' <summary>
        ''' The event follows the same contract as in stCustomerDetail: it is raised on every set
        ''' and is a no-op when no handler is attached.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' This class needs its own RaisePropertyChanged because it shares no base class with the
        ''' other data classes. Each of the four classes repeats the pattern independently.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Carries one error report as an Integer code, a field name and a message, serialized in that
    ''' order. It raises PropertyChanged on each assignment, like the other data classes.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="https://interlink.ffarenvodex.com.au/")>  _
    Public Class stDataError
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' ErrorCode defaults to 0 when the element is missing, so 0 on its own does not show
        ''' whether a code was actually sent.
        ''' </summary>
        Private errorCodeField As Integer
        
        Private errorFieldField As String
        
        Private errorMessageField As String
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
        Public Property ErrorCode() As Integer
            Get
                Return Me.errorCodeField
            End Get
            Set
                Me.errorCodeField = value
                Me.RaisePropertyChanged("ErrorCode")
            End Set
        End Property
        
        ''' <summary>
        ''' ErrorField is free text. Nothing here ties it to a property of stCustomerDetail or
        ''' stClientAccount, so any match against those names is up to the reader.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=1)>  _
        Public Property ErrorField() As String
            Get
                Return Me.errorFieldField
            End Get
            Set
                Me.errorFieldField = value
                Me.RaisePropertyChanged("ErrorField")
            End Set
        End Property
        
        ''' <summary>
        ''' ErrorMessage at Order 2 comes last in the sequence, after ErrorCode and ErrorField.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=2)>  _
        Public Property ErrorMessage() As String
            Get
                Return Me.errorMessageField
            End Get
            Set
                Me.errorMessageField = value
                Me.RaisePropertyChanged("ErrorMessage")
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' The same store-then-notify helper as in the other data classes, repeated because there
        ''' is no shared base class.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Holds a client account's contact, address, fee and card settings as 27 elements, from ABN at
    ''' Order 0 to MaxCardAmount at Order 26. Update_ClientAccountRequest sends it as the body
    ''' member of its message.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="https://interlink.ffarenvodex.com.au/")>  _
    Public Class stClientAccount
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' ABN is kept as a String, so any spacing and leading zeros in the value are preserved.
        ''' </summary>
        Private aBNField As String
        
        Private addressField As String
        
        Private businessNameField As String
        
        Private emailField As String
        
        Private faxField As String
        
        Private loginNameField As String
        
        Private mobileField As String
        
        Private phone1Field As String
        
        Private phone2Field As String
        
        Private postCodeField As String
        
        Private primaryContactFirstNameField As String
        
        Private primaryContactLastNameField As String
        
        ''' <summary>
        ''' ReportEmail is stored separately from Email, and neither is ever copied into the other.
        ''' </summary>
        Private reportEmailField As String
        
        ''' <summary>
        ''' The five secondary contact fields are independent. Any of them may be Nothing, and
        ''' XmlSerializer then leaves out that element.
        ''' </summary>
        Private secondaryContactEmailField As String
        
        Private secondaryContactFirstNameField As String
        
        Private secondaryContactLastNameField As String
        
        Private secondaryContactMobileField As String
        
        Private secondaryContactPhoneField As String
        
        Private stateField As String
        
        Private suburbField As String
        
        ''' <summary>
        ''' This SetupFee is a separate member from stCustomerDetail.SetupFee, so changing one
        ''' type's value or Order never affects the other.
        ''' </summary>
        Private setupFeeField As Decimal
        
        ''' <summary>
        ''' There is one admin fee for each period name: weekly, fortnightly, monthly and quarterly.
        ''' This class does not choose among them, so picking the one that applies is left to
        ''' callers.
        ''' </summary>
        Private weeklyAdminFeeField As Decimal
        
        Private fortnightlyAdminFeeField As Decimal
        
        Private monthlyAdminFeeField As Decimal
        
        Private quarterlyAdminFeeField As Decimal
        
        ''' <summary>
        ''' DoNotAllowCreditCard and MaxCardAmount are stored independently. Setting the flag does
        ''' not zero or ignore MaxCardAmount.
        ''' </summary>
        Private doNotAllowCreditCardField As Boolean
        
        Private maxCardAmountField As Decimal
        
        ''' <summary>
        ''' ABN comes first at Order 0. Elements follow the Order numbers rather than the order of
        ''' the backing fields, though in this class the two happen to match.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
        Public Property ABN() As String
            Get
                Return Me.aBNField
            End Get
            Set
                Me.aBNField = value
                Me.RaisePropertyChanged("ABN")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=1)>  _
        Public Property Address() As String
            Get
                Return Me.addressField
            End Get
            Set
                Me.addressField = value
                Me.RaisePropertyChanged("Address")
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
        
        ''' <summary>
        ''' LoginName is carried as plain text within the account record, and no check is applied to
        ''' it.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=5)>  _
        Public Property LoginName() As String
            Get
                Return Me.loginNameField
            End Get
            Set
                Me.loginNameField = value
                Me.RaisePropertyChanged("LoginName")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=6)>  _
        Public Property Mobile() As String
            Get
                Return Me.mobileField
            End Get
            Set
                Me.mobileField = value
                Me.RaisePropertyChanged("Mobile")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=7)>  _
        Public Property Phone1() As String
            Get
                Return Me.phone1Field
            End Get
            Set
                Me.phone1Field = value
                Me.RaisePropertyChanged("Phone1")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=8)>  _
        Public Property Phone2() As String
            Get
                Return Me.phone2Field
            End Get
            Set
                Me.phone2Field = value
                Me.RaisePropertyChanged("Phone2")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=9)>  _
        Public Property PostCode() As String
            Get
                Return Me.postCodeField
            End Get
            Set
                Me.postCodeField = value
                Me.RaisePropertyChanged("PostCode")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=10)>  _
        Public Property PrimaryContactFirstName() As String
            Get
                Return Me.primaryContactFirstNameField
            End Get
            Set
                Me.primaryContactFirstNameField = value
                Me.RaisePropertyChanged("PrimaryContactFirstName")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=11)>  _
        Public Property PrimaryContactLastName() As String
            Get
                Return Me.primaryContactLastNameField
            End Get
            Set
                Me.primaryContactLastNameField = value
                Me.RaisePropertyChanged("PrimaryContactLastName")
            End Set
        End Property
        
        ''' <summary>
        ''' ReportEmail at Order 12 sits between the primary and secondary contact elements in the
        ''' sequence.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=12)>  _
        Public Property ReportEmail() As String
            Get
                Return Me.reportEmailField
            End Get
            Set
                Me.reportEmailField = value
                Me.RaisePropertyChanged("ReportEmail")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=13)>  _
        Public Property SecondaryContactEmail() As String
            Get
                Return Me.secondaryContactEmailField
            End Get
            Set
                Me.secondaryContactEmailField = value
                Me.RaisePropertyChanged("SecondaryContactEmail")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=14)>  _
        Public Property SecondaryContactFirstName() As String
            Get
                Return Me.secondaryContactFirstNameField
            End Get
            Set
                Me.secondaryContactFirstNameField = value
                Me.RaisePropertyChanged("SecondaryContactFirstName")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=15)>  _
        Public Property SecondaryContactLastName() As String
            Get
                Return Me.secondaryContactLastNameField
            End Get
            Set
                Me.secondaryContactLastNameField = value
                Me.RaisePropertyChanged("SecondaryContactLastName")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=16)>  _
        Public Property SecondaryContactMobile() As String
            Get
                Return Me.secondaryContactMobileField
            End Get
            Set
                Me.secondaryContactMobileField = value
                Me.RaisePropertyChanged("SecondaryContactMobile")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=17)>  _
        Public Property SecondaryContactPhone() As String
            Get
                Return Me.secondaryContactPhoneField
            End Get
            Set
                Me.secondaryContactPhoneField = value
                Me.RaisePropertyChanged("SecondaryContactPhone")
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
        ''' SetupFee at Order 20 starts the run of five Decimal fee elements that continues to
        ''' QuarterlyAdminFee at Order 24.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=20)>  _
        Public Property SetupFee() As Decimal
            Get
                Return Me.setupFeeField
            End Get
            Set
                Me.setupFeeField = value
                Me.RaisePropertyChanged("SetupFee")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=21)>  _
        Public Property WeeklyAdminFee() As Decimal
            Get
                Return Me.weeklyAdminFeeField
            End Get
            Set
                Me.weeklyAdminFeeField = value
                Me.RaisePropertyChanged("WeeklyAdminFee")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=22)>  _
        Public Property FortnightlyAdminFee() As Decimal
            Get
                Return Me.fortnightlyAdminFeeField
            End Get
            Set
                Me.fortnightlyAdminFeeField = value
                Me.RaisePropertyChanged("FortnightlyAdminFee")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=23)>  _
        Public Property MonthlyAdminFee() As Decimal
            Get
                Return Me.monthlyAdminFeeField
            End Get
            Set
                Me.monthlyAdminFeeField = value
                Me.RaisePropertyChanged("MonthlyAdminFee")
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Order:=24)>  _
        Public Property QuarterlyAdminFee() As Decimal
            Get
                Return Me.quarterlyAdminFeeField
            End Get
            Set
                Me.quarterlyAdminFeeField = value
                Me.RaisePropertyChanged("QuarterlyAdminFee")
            End Set
        End Property
        
        ''' <summary>
        ''' As a Boolean, DoNotAllowCreditCard deserializes as False when its element is absent, the
        ''' same as an explicit False.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=25)>  _
        Public Property DoNotAllowCreditCard() As Boolean
            Get
                Return Me.doNotAllowCreditCardField
            End Get
            Set
                Me.doNotAllowCreditCardField = value
                Me.RaisePropertyChanged("DoNotAllowCreditCard")
            End Set
        End Property
        
        ''' <summary>
        ''' MaxCardAmount is the last element, at Order 26, and is stored without comparison against
        ''' any fee.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=26)>  _
        Public Property MaxCardAmount() As Decimal
            Get
                Return Me.maxCardAmountField
            End Get
            Set
                Me.maxCardAmountField = value
                Me.RaisePropertyChanged("MaxCardAmount")
            End Set
        End Property
        
        ''' <summary>
        ''' The same notification contract as the other data classes: raised on every set, and a
        ''' no-op with no handlers.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' A separate copy of the helper, because stClientAccount inherits only from Object.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' A message contract for the connection test. IsWrapped makes the body a Test_Connection
    ''' element in the service's XML namespace, and since there are no body members, the request
    ''' carries only the credentials header. EditorBrowsable Advanced hides the class from default
    ''' IntelliSense lists.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="Test_Connection", WrapperNamespace:="https://interlink.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Public Class Test_ConnectionRequest
        
        ''' <summary>
        ''' MessageHeader sends InterLinkCredentials as a SOAP header, outside the body wrapper,
        ''' under the service's XML namespace.
        ''' </summary>
        <System.ServiceModel.MessageHeaderAttribute(Namespace:="https://interlink.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As InterLinkCredentials
        
        ''' <summary>
        ''' The parameterless constructor lets the message formatter create an empty instance and
        ''' then fill its members.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Assigns the credentials header in one step, so the request is ready to send as soon as
        ''' it is built.
        ''' </summary>
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials)
            MyBase.New
            Me.InterLinkCredentials = InterLinkCredentials
        End Sub
    End Class
    
    ''' <summary>
    ''' The reply contract, wrapped in a Test_ConnectionResponse element in the same XML namespace
    ''' as the request.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="Test_ConnectionResponse", WrapperNamespace:="https://interlink.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Public Class Test_ConnectionResponse
        
        ''' <summary>
        ''' Test_ConnectionResult is the single body member, at Order 0. As a Boolean it reads False
        ''' when the element is absent, so a missing result and a False result look the same.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink.ffarenvodex.com.au/", Order:=0)>  _
        Public Test_ConnectionResult As Boolean
        
        ''' <summary>
        ''' The formatter uses this parameterless constructor when it reads a reply, before it sets
        ''' Test_ConnectionResult.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Builds a response with the result already set, for example
        ''' Test_ConnectionResponse(True).
        ''' </summary>
        Public Sub New(ByVal Test_ConnectionResult As Boolean)
            MyBase.New
            Me.Test_ConnectionResult = Test_ConnectionResult
        End Sub
    End Class
    
    ''' <summary>
    ''' Wraps one stClientAccount in an Update_ClientAccount body element and sends the credentials
    ''' as a header beside it.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="Update_ClientAccount", WrapperNamespace:="https://interlink.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Public Class Update_ClientAccountRequest
        
        ''' <summary>
        ''' The credentials travel as a SOAP header, just as in Test_ConnectionRequest, so both
        ''' calls carry them the same way.
        ''' </summary>
        <System.ServiceModel.MessageHeaderAttribute(Namespace:="https://interlink.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As InterLinkCredentials
        
        ''' <summary>
        ''' oClientAccount is the only body member, at Order 0. Its properties are written in
        ''' stClientAccount's own Order sequence inside this element.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute(Namespace:="https://interlink.ffarenvodex.com.au/", Order:=0)>  _
        Public oClientAccount As stClientAccount
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Sets the header and body together, so the request carries both credentials and account
        ''' data without further assignments.
        ''' </summary>
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials, ByVal oClientAccount As stClientAccount)
            MyBase.New
            Me.InterLinkCredentials = InterLinkCredentials
            Me.oClientAccount = oClientAccount
        End Sub
    End Class
End Namespace
