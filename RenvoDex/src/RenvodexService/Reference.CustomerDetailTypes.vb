' Defines the data carried to and from a SOAP web service: four XML-serializable record classes
' (customer detail, description and pointer pair, data error, client account) and a request and
' response pair for a connection test. Each record class keeps one private backing field per value
' and exposes it through a property. Each setter stores the value and then calls that class's own
' RaisePropertyChanged, so bound views or other listeners hear every assignment. The
' XmlElementAttribute Order values fix the element sequence the XmlSerializer writes and expects
' back. The two message classes put a credentials object in a SOAP header on the request and
' return a single Boolean body member on the response.
Option Strict On
Option Explicit On


Namespace RenvodexService
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://interlink-test.ffarenvodex.com.au/")>  _
    Partial Public Class stCustomerDetail
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Value-type fields such as this one start at 0, False or 0D. An object that was created
        ''' but never filled therefore reports AccountType 0, and nothing in the class tells an
        ''' unset value apart from a real zero.
        ''' </summary>
        Private accountTypeField As Integer
        
        ''' <summary>
        ''' Active defaults to False, so a freshly created customer object reads as inactive until
        ''' something assigns True.
        ''' </summary>
        Private activeField As Boolean
        
        Private adminFeeField As Decimal
        
        ''' <summary>
        ''' String fields start as Nothing. The XmlSerializer leaves out an element whose string is
        ''' Nothing, so an unset Address travels as a missing element rather than an empty one. A
        ''' reply that lacks the element leaves the field Nothing when it is read back.
        ''' </summary>
        Private addressField As String
        
        ''' <summary>
        ''' AmountOverdue and the Overdue flag are stored independently. Nothing here keeps them in
        ''' step, so a caller that changes one must set the other itself; for example, AmountOverdue
        ''' 50 with Overdue False is accepted as is.
        ''' </summary>
        Private amountOverdueField As Decimal
        
        Private amountPaidField As Decimal
        
        ''' <summary>
        ''' stDate members are stored and returned as given. The class does no date checks,
        ''' conversion or range rules of its own on DateArchived or on any other stDate value.
        ''' </summary>
        Private dateArchivedField As stDate
        
        Private billingPeriodField As Integer
        
        ''' <summary>
        ''' ContractByValue, ContractValue and Term are separate settings. The class enforces no
        ''' relation between them, so a Term of 12 alongside ContractByValue True and a
        ''' ContractValue of 0 is held exactly as supplied.
        ''' </summary>
        Private contractByValueField As Boolean
        
        Private contractStartField As stDate
        
        Private contractValueField As Decimal
        
        ''' <summary>
        ''' CustomerReference is free text with no uniqueness or format rule enforced here, and it
        ''' is Nothing until assigned.
        ''' </summary>
        Private customerReferenceField As String
        
        Private dOBField As stDate
        
        Private driversLicenseField As String
        
        Private emailField As String
        
        Private firstNameField As String
        
        ''' <summary>
        ''' FFAID is a plain Integer defaulting to 0. The class checks no range or uniqueness, so
        ''' negative values pass through untouched.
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
        
        ''' <summary>
        ''' This SetupFee belongs only to the customer record. stClientAccount has its own SetupFee,
        ''' and setting one never changes the other.
        ''' </summary>
        Private setupFeeField As Decimal
        
        Private stateField As String
        
        Private suburbField As String
        
        Private suspendFeeField As Decimal
        
        Private termField As Integer
        
        Private updatedField As stDate
        
        Private webNotesField As String
        
        ''' <summary>
        ''' Status, AccountType, BillingPeriod and ExceptionFlag are raw Integers that accept any
        ''' value. The meaning of each code is not defined in this class.
        ''' </summary>
        Private statusField As Integer
        
        ''' <summary>
        ''' ExceptionStart and ExceptionEnd are not compared anywhere in this class, so an end date
        ''' earlier than the start is stored without complaint.
        ''' </summary>
        Private exceptionStartField As stDate
        
        Private exceptionEndField As stDate
        
        ''' <summary>
        ''' ExceptionAmount is a Decimal, so money values keep exact base-ten digits such as 19.95
        ''' with no binary rounding. It reads 0 until set.
        ''' </summary>
        Private exceptionAmountField As Decimal
        
        Private exceptionFlagField As Integer
        
        ''' <summary>
        ''' DeferDays accepts any Integer, including zero and negatives. Zero is also what it holds
        ''' before the first assignment.
        ''' </summary>
        Private deferDaysField As Integer
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
        Public Property AccountType() As Integer
            Get
                ' Getters return the backing field directly with no computation, so reading a
                ' property never raises PropertyChanged. The class's DebuggerStepThroughAttribute
                ' makes step-into pass over these accessors.
                Return Me.accountTypeField
            End Get
            Set
                ' The field is written before RaisePropertyChanged runs, so a handler that reads
                ' AccountType inside the event already sees the new value. Swapping the two lines
                ' would hand listeners the old value.
                Me.accountTypeField = value
                ' The event fires on every assignment, including one that repeats the current
                ' value, because no equality check comes first. The string must match the property
                ' name exactly, or listeners that filter on the name will miss the change.
                Me.RaisePropertyChanged("AccountType")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Order:=1)>  _
        Public Property Active() As Boolean
            Get
                ' Order:=1 places Active second in the serialized sequence. Once any member of a
                ' class carries Order, the XmlSerializer requires it on every serialized member,
                ' so a new property needs its own unique Order value.
                Return Me.activeField
            End Get
            Set
                ' Assigning False to a new object still raises PropertyChanged, even though False
                ' is already the default.
                Me.activeField = value
                Me.RaisePropertyChanged("Active")
            End Set
        End Property
        
        '''<remarks/>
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
        
        '''<remarks/>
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
        
        '''<remarks/>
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
        
        '''<remarks/>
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
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Order:=6)>  _
        Public Property DateArchived() As stDate
            Get
                Return Me.dateArchivedField
            End Get
            Set
                ' When the XmlSerializer reads a reply, it creates the object and then assigns
                ' through these setters. The events fire on an instance nobody has subscribed to
                ' yet, so they reach no handler.
                Me.dateArchivedField = value
                Me.RaisePropertyChanged("DateArchived")
            End Set
        End Property
        
        '''<remarks/>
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
        
        '''<remarks/>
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
        
        '''<remarks/>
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
        
        '''<remarks/>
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
        
        '''<remarks/>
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
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Order:=12)>  _
        Public Property DOB() As stDate
            Get
                Return Me.dOBField
            End Get
            Set
                ' DOB uses the same stDate type as the other date members. Changing it notifies
                ' only "DOB", not any derived value, because the class computes nothing from it.
                Me.dOBField = value
                Me.RaisePropertyChanged("DOB")
            End Set
        End Property
        
        '''<remarks/>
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
        
        '''<remarks/>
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
        
        '''<remarks/>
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
        
        '''<remarks/>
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
        
        '''<remarks/>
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
        
        '''<remarks/>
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
        
        '''<remarks/>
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
        
        '''<remarks/>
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
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Order:=21)>  _
        Public Property Overdue() As Boolean
            Get
                Return Me.overdueField
            End Get
            Set
                ' Setting Overdue raises only its own notification. A listener that also shows
                ' AmountOverdue gets no event for that property unless it is assigned as well.
                Me.overdueField = value
                Me.RaisePropertyChanged("Overdue")
            End Set
        End Property
        
        '''<remarks/>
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
        
        '''<remarks/>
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
        
        '''<remarks/>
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
        
        '''<remarks/>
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
        
        '''<remarks/>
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
        
        '''<remarks/>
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
        
        '''<remarks/>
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
        
        '''<remarks/>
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
        
        '''<remarks/>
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
        
        '''<remarks/>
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
        
        '''<remarks/>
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
        
        '''<remarks/>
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
        
        '''<remarks/>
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
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Order:=35)>  _
        Public Property Status() As Integer
            Get
                Return Me.statusField
            End Get
            Set
                Me.statusField = value
                ' Status carries Order 35 and comes after WebNotes in the XML. A reply whose
                ' elements arrive in a different sequence may not bind to these members.
                Me.RaisePropertyChanged("Status")
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Order:=36)>  _
        Public Property ExceptionStart() As stDate
            Get
                Return Me.exceptionStartField
            End Get
            Set
                ' The exception members take Orders 36 through 39 in the sequence Start, End,
                ' Amount, Flag. Inserting a property between them means renumbering every later
                ' Order to keep the sequence unique.
                Me.exceptionStartField = value
                Me.RaisePropertyChanged("ExceptionStart")
            End Set
        End Property
        
        '''<remarks/>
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
        
        '''<remarks/>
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
        
        '''<remarks/>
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
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Order:=40)>  _
        Public Property DeferDays() As Integer
            Get
                Return Me.deferDaysField
            End Get
            Set
                ' DeferDays has Order 40, the last in this class, so a member appended after it
                ' would take 41.
                Me.deferDaysField = value
                Me.RaisePropertyChanged("DeferDays")
            End Set
        End Property
        
        ''' <summary>
        ''' Implementing INotifyPropertyChanged.PropertyChanged lets data binding subscribe. VB
        ''' backs this event with a hidden delegate field named PropertyChangedEvent, which
        ''' RaisePropertyChanged reads directly.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Protected, so only this class and classes derived from it can raise the notification.
        ''' Every setter above routes through here, passing its own property name.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' Copying the delegate into a local before testing it means a handler removed on
            ' another thread between the test and the call cannot cause a null reference.
            ' Delegates are immutable, so the local keeps the invocation list as it stood.
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            ' With no subscribers the delegate is Nothing and the method returns at once, so when
            ' nothing listens a setter costs only the assignment.
            If (Not (propertyChanged) Is Nothing) Then
                ' Handlers run synchronously on the setter's thread, with Me as sender and a new
                ' PropertyChangedEventArgs for each call. An exception thrown by a handler
                ' propagates out of the property assignment after the field has already changed.
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://interlink-test.ffarenvodex.com.au/")>  _
    Partial Public Class stNameValue
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Description and Pointer sit side by side with no link enforced between them. Any
        ''' Description can accompany any Pointer, including the default 0.
        ''' </summary>
        Private descriptionField As String
        
        ''' <summary>
        ''' Pointer is an ordinary Integer value, not an object reference, and it reads 0 until
        ''' assigned.
        ''' </summary>
        Private pointerField As Integer
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
        Public Property Description() As String
            Get
                ' Description is element Order 0 and Pointer Order 1, so in the XML the text comes
                ' before the number.
                Return Me.descriptionField
            End Get
            Set
                Me.descriptionField = value
                ' As in the other classes, the notification goes out after the store, and it goes
                ' out even when the same text is assigned again.
                Me.RaisePropertyChanged("Description")
            End Set
        End Property
        
        '''<remarks/>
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
        ''' Each class declares its own event, so a listener attached to one stNameValue hears only
        ''' that object's changes, never those of another instance.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' Same copy-then-test step as in stCustomerDetail. It reads this class's own hidden
            ' PropertyChangedEvent field.
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://interlink-test.ffarenvodex.com.au/")>  _
    Partial Public Class stDataError
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' An instance describes exactly one problem through a code, a field name and a message. A
        ''' caller reporting several problems needs several instances.
        ''' </summary>
        Private errorCodeField As Integer
        
        ''' <summary>
        ''' The property is named ErrorField, which is why its backing field reads errorFieldField,
        ''' following the same pattern used for every other field.
        ''' </summary>
        Private errorFieldField As String
        
        Private errorMessageField As String
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
        Public Property ErrorCode() As Integer
            Get
                ' ErrorCode defaults to 0, so an error object created but never filled is
                ' indistinguishable by code from one carrying a real 0.
                Return Me.errorCodeField
            End Get
            Set
                Me.errorCodeField = value
                Me.RaisePropertyChanged("ErrorCode")
            End Set
        End Property
        
        '''<remarks/>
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
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Order:=2)>  _
        Public Property ErrorMessage() As String
            Get
                Return Me.errorMessageField
            End Get
            Set
                ' ErrorMessage is stored as received, with no trimming or length limit applied
                ' here.
                Me.errorMessageField = value
                Me.RaisePropertyChanged("ErrorMessage")
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Identical in behaviour to the helper in the other classes. Keeping a separate copy per
        ''' class means each record class can raise its own event without a shared base class.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://interlink-test.ffarenvodex.com.au/")>  _
    Partial Public Class stClientAccount
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' ABN is held as a String, so leading zeros and spacing survive a round trip. The class
        ''' applies no format check to it.
        ''' </summary>
        Private aBNField As String
        
        Private addressField As String
        
        Private businessNameField As String
        
        Private emailField As String
        
        Private faxField As String
        
        ''' <summary>
        ''' LoginName is serialized like any other string member, and it is left out of the XML
        ''' while it is Nothing.
        ''' </summary>
        Private loginNameField As String
        
        Private mobileField As String
        
        Private phone1Field As String
        
        Private phone2Field As String
        
        Private postCodeField As String
        
        ''' <summary>
        ''' Primary and secondary contact details are flat fields rather than nested objects. Each
        ''' appears as its own element in the Order sequence, from Order 10 through Order 17.
        ''' </summary>
        Private primaryContactFirstNameField As String
        
        Private primaryContactLastNameField As String
        
        Private reportEmailField As String
        
        Private secondaryContactEmailField As String
        
        Private secondaryContactFirstNameField As String
        
        Private secondaryContactLastNameField As String
        
        Private secondaryContactMobileField As String
        
        Private secondaryContactPhoneField As String
        
        Private stateField As String
        
        Private suburbField As String
        
        Private setupFeeField As Decimal
        
        ''' <summary>
        ''' The four admin fee fields, one per period, are independent Decimals. The class derives
        ''' none from another, so a weekly fee of 10 says nothing about the fortnightly, monthly or
        ''' quarterly values.
        ''' </summary>
        Private weeklyAdminFeeField As Decimal
        
        Private fortnightlyAdminFeeField As Decimal
        
        Private monthlyAdminFeeField As Decimal
        
        Private quarterlyAdminFeeField As Decimal
        
        ''' <summary>
        ''' DoNotAllowCreditCard and MaxCardAmount are stored separately and are not tied together
        ''' here. A MaxCardAmount of 0 is both the default and a value a caller may set on purpose.
        ''' </summary>
        Private doNotAllowCreditCardField As Boolean
        
        Private maxCardAmountField As Decimal
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
        Public Property ABN() As String
            Get
                ' ABN is Order 0, the first element written for a client account. The Order values
                ' run without gaps from 0 to 26 in this class.
                Return Me.aBNField
            End Get
            Set
                Me.aBNField = value
                Me.RaisePropertyChanged("ABN")
            End Set
        End Property
        
        '''<remarks/>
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
        
        '''<remarks/>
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
        
        '''<remarks/>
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
        
        '''<remarks/>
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
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Order:=5)>  _
        Public Property LoginName() As String
            Get
                Return Me.loginNameField
            End Get
            Set
                ' Each setter names its own property in the notification, so listeners to a client
                ' account can react to LoginName alone without rereading every field.
                Me.loginNameField = value
                Me.RaisePropertyChanged("LoginName")
            End Set
        End Property
        
        '''<remarks/>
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
        
        '''<remarks/>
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
        
        '''<remarks/>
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
        
        '''<remarks/>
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
        
        '''<remarks/>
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
        
        '''<remarks/>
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
        
        '''<remarks/>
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
        
        '''<remarks/>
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
        
        '''<remarks/>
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
        
        '''<remarks/>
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
        
        '''<remarks/>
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
        
        '''<remarks/>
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
        
        '''<remarks/>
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
        
        '''<remarks/>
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
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Order:=20)>  _
        Public Property SetupFee() As Decimal
            Get
                Return Me.setupFeeField
            End Get
            Set
                ' Setting SetupFee here raises "SetupFee" only on this client account instance. A
                ' listener on a customer object with the same property name hears nothing.
                Me.setupFeeField = value
                Me.RaisePropertyChanged("SetupFee")
            End Set
        End Property
        
        '''<remarks/>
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
        
        '''<remarks/>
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
        
        '''<remarks/>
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
        
        '''<remarks/>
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
        
        '''<remarks/>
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
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Order:=26)>  _
        Public Property MaxCardAmount() As Decimal
            Get
                Return Me.maxCardAmountField
            End Get
            Set
                ' MaxCardAmount carries Order 26, the last in this class, so a member appended
                ' after it would take 27.
                Me.maxCardAmountField = value
                Me.RaisePropertyChanged("MaxCardAmount")
            End Set
        End Property
        
        ''' <summary>
        ''' The event starts with no subscribers. Until a listener attaches, every setter in this
        ''' class skips the notification call.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' Reads the hidden delegate field once, so the test and the invocation below both use
            ' the same snapshot.
            Dim propertyChanged As System.ComponentModel.PropertyChangedEventHandler = Me.PropertyChangedEvent
            If (Not (propertyChanged) Is Nothing) Then
                propertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
            End If
        End Sub
    End Class
    
    '''<remarks/>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="Test_Connection", WrapperNamespace:="https://interlink-test.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Partial Public Class Test_ConnectionRequest
        
        '''<remarks/>
        <System.ServiceModel.MessageHeaderAttribute([Namespace]:="https://interlink-test.ffarenvodex.com.au/")>  _
        Public InterLinkCredentials As InterLinkCredentials
        
        ''' <summary>
        ''' The request has no body members, so with IsWrapped its body is just an empty
        ''' Test_Connection element. This parameterless constructor lets the message be created
        ''' before the header is filled, leaving InterLinkCredentials Nothing until assigned.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' The constructor for sending stores the given credentials. Because the field carries
        ''' MessageHeaderAttribute, WCF writes it into the SOAP header rather than the body.
        ''' </summary>
        Public Sub New(ByVal InterLinkCredentials As InterLinkCredentials)
            MyBase.New
            ' Me. is required because the parameter shares the field's name. Without it the
            ' assignment would target the parameter and leave the field unset.
            Me.InterLinkCredentials = InterLinkCredentials
        End Sub
    End Class
    
    '''<remarks/>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="Test_ConnectionResponse", WrapperNamespace:="https://interlink-test.ffarenvodex.com.au/", IsWrapped:=true)>  _
    Partial Public Class Test_ConnectionResponse
        
        '''<remarks/>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="https://interlink-test.ffarenvodex.com.au/", Order:=0)>  _
        Public Test_ConnectionResult As Boolean
        
        ''' <summary>
        ''' Lets the reply object be created before its body member is read in.
        ''' Test_ConnectionResult holds False until something assigns it.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' The reply's only body member, at Order 0, is wrapped in a Test_ConnectionResponse
        ''' element because IsWrapped is True. This constructor sets that value directly.
        ''' </summary>
        Public Sub New(ByVal Test_ConnectionResult As Boolean)
            MyBase.New
            Me.Test_ConnectionResult = Test_ConnectionResult
        End Sub
    End Class
End Namespace
