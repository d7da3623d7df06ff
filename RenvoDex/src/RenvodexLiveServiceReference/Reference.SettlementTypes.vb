' Defines four XML-serializable data classes that carry date parts, settlement payment rows,
' per-client settlement payments and debit requests to and from a web service. Each class keeps
' one private backing field per public property. Every setter stores the new value and then raises
' PropertyChanged with the property's name, so bound views refresh after each assignment. The
' Order values on the XmlElement attributes fix the sequence of child elements when XmlSerializer
' writes or reads an instance. stDate is held by reference inside the other classes, so a payment
' or debit object uses whatever stDate instance was assigned to it. No setter validates or
' converts its input.
Namespace RenvodexLiveServiceReference

    ''' <summary>
    ''' Holds a date both as separate Day, Month and Year integers and as a Date value, plus a
    ''' validity flag and an untyped Value. Nothing in this class keeps those parts consistent:
    ''' setting Day does not change DateValue or DateValid, so callers must fill each member they
    ''' rely on. A new instance has zero day, month and year, False validity and the default Date.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://interlink.ffarenvodex.com.au/")>  _
    Public Class stDate
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged

        Private dayField As Integer

        Private monthField As Integer

        Private yearField As Integer

        ''' <summary>
        ''' DateValid is a plain stored flag, not computed from the other members. An instance with
        ''' Month set to 13 still reports whatever was last assigned here.
        ''' </summary>
        Private dateValidField As Boolean

        ''' <summary>
        ''' A Date structure cannot be Nothing, so an unset DateValue holds Date's default value
        ''' rather than being absent, and XmlSerializer still writes it.
        ''' </summary>
        Private dateValueField As Date

        ''' <summary>
        ''' Typed as Object, so XmlSerializer writes the runtime type with an xsi:type attribute and
        ''' can only round-trip types it knows how to serialize. A Nothing value is left out of the
        ''' output.
        ''' </summary>
        Private valueField As Object

        ''' <summary>
        ''' Orders 0 to 5 give the element sequence Day, Month, Year, DateValid, DateValue, Value.
        ''' Once one member uses Order, XmlSerializer expects every serialized member to have one,
        ''' so any new property needs an Order too.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
        Public Property Day() As Integer
            Get
                Return Me.dayField
            End Get
            Set
                Me.dayField = value
                ' The field is written before the event fires, so handlers that read Day see the
                ' new value. The event fires even when the assigned value equals the old one.
                Me.RaisePropertyChanged("Day")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=1)>  _
        Public Property Month() As Integer
            Get
                Return Me.monthField
            End Get
            Set
                Me.monthField = value
                Me.RaisePropertyChanged("Month")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=2)>  _
        Public Property Year() As Integer
            Get
                Return Me.yearField
            End Get
            Set
                Me.yearField = value
                Me.RaisePropertyChanged("Year")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=3)>  _
        Public Property DateValid() As Boolean
            Get
                Return Me.dateValidField
            End Get
            Set
                Me.dateValidField = value
                Me.RaisePropertyChanged("DateValid")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=4)>  _
        Public Property DateValue() As Date
            Get
                Return Me.dateValueField
            End Get
            Set
                Me.dateValueField = value
                Me.RaisePropertyChanged("DateValue")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=5)>  _
        Public Property Value() As Object
            Get
                Return Me.valueField
            End Get
            Set
                ' Assigning a mutable object stores only the reference. Later changes made inside
                ' that object do not raise PropertyChanged here.
                Me.valueField = value
                Me.RaisePropertyChanged("Value")
            End Set
        End Property

        ''' <summary>
        ''' Handlers receive the sender and the property name. RaiseEvent does nothing when no
        ''' handler is attached, so setters work the same before any binding exists.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Protected, so derived classes can raise the notification too. propertyName must match
        ''' the public property name exactly, because listeners match on the string. Renaming a
        ''' property without updating its literal leaves those listeners stale.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    ''' <summary>
    ''' A flat record of one settled contract: fees, balances and payment amounts, customer
    ''' reference and names, term, transaction number and three stDate members. Money is held as
    ''' Decimal to avoid binary rounding of currency values. Every Decimal starts at zero, so an
    ''' element missing from incoming XML leaves that property at zero rather than marking it
    ''' absent.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://interlink.ffarenvodex.com.au/")>  _
    Public Class stSettlementPayment
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged

        Private adminFeeField As Decimal

        Private amountOverdueField As Decimal

        Private cardFeeField As Decimal

        Private contractBalanceField As Decimal

        ''' <summary>
        ''' The stDate fields start as Nothing, and XmlSerializer omits a Nothing element on write.
        ''' Code reading ContractStart, DateSettled or DOB must check for Nothing before touching
        ''' Day, Month or Year.
        ''' </summary>
        Private contractStartField As stDate

        Private contractValueField As Decimal

        ''' <summary>
        ''' String fields also start as Nothing and are left out of the XML until assigned. An empty
        ''' string, by contrast, is written as an empty element.
        ''' </summary>
        Private customerReferenceField As String

        Private dateSettledField As stDate

        Private firstNameField As String

        Private lastNameField As String

        Private normalPaymentField As Decimal

        Private paymentBilledField As Decimal

        Private paymentReceivedField As Decimal

        Private paymentTypeField As String

        Private setupFeeField As Decimal

        Private suspendFeeField As Decimal

        ''' <summary>
        ''' Term is an Integer, unlike the money members, so it cannot carry a fractional value.
        ''' </summary>
        Private termField As Integer

        Private totalPaidField As Decimal

        Private transactionIDField As Integer

        ''' <summary>
        ''' Declared last and serialized last (Order 19), after TransactionID. The element order is
        ''' therefore positional, not alphabetical, and the Order numbers must be kept when members
        ''' are moved in the source.
        ''' </summary>
        Private dOBField As stDate

        ''' <summary>
        ''' Orders 0 to 19 follow the field declaration order. The serializer writes elements in
        ''' this sequence, so renumbering changes the XML layout.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
        Public Property AdminFee() As Decimal
            Get
                Return Me.adminFeeField
            End Get
            Set
                Me.adminFeeField = value
                Me.RaisePropertyChanged("AdminFee")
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
        Public Property CardFee() As Decimal
            Get
                Return Me.cardFeeField
            End Get
            Set
                Me.cardFeeField = value
                Me.RaisePropertyChanged("CardFee")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=3)>  _
        Public Property ContractBalance() As Decimal
            Get
                Return Me.contractBalanceField
            End Get
            Set
                Me.contractBalanceField = value
                Me.RaisePropertyChanged("ContractBalance")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=4)>  _
        Public Property ContractStart() As stDate
            Get
                Return Me.contractStartField
            End Get
            Set
                ' The setter stores the reference it is given. Two payments assigned the same
                ' stDate share it, and editing that stDate's Day raises its own PropertyChanged,
                ' not ContractStart's.
                Me.contractStartField = value
                Me.RaisePropertyChanged("ContractStart")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=5)>  _
        Public Property ContractValue() As Decimal
            Get
                Return Me.contractValueField
            End Get
            Set
                Me.contractValueField = value
                Me.RaisePropertyChanged("ContractValue")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=6)>  _
        Public Property CustomerReference() As String
            Get
                Return Me.customerReferenceField
            End Get
            Set
                Me.customerReferenceField = value
                Me.RaisePropertyChanged("CustomerReference")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=7)>  _
        Public Property DateSettled() As stDate
            Get
                Return Me.dateSettledField
            End Get
            Set
                Me.dateSettledField = value
                Me.RaisePropertyChanged("DateSettled")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=8)>  _
        Public Property FirstName() As String
            Get
                Return Me.firstNameField
            End Get
            Set
                Me.firstNameField = value
                Me.RaisePropertyChanged("FirstName")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=9)>  _
        Public Property LastName() As String
            Get
                Return Me.lastNameField
            End Get
            Set
                Me.lastNameField = value
                Me.RaisePropertyChanged("LastName")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=10)>  _
        Public Property NormalPayment() As Decimal
            Get
                Return Me.normalPaymentField
            End Get
            Set
                Me.normalPaymentField = value
                Me.RaisePropertyChanged("NormalPayment")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=11)>  _
        Public Property PaymentBilled() As Decimal
            Get
                Return Me.paymentBilledField
            End Get
            Set
                Me.paymentBilledField = value
                Me.RaisePropertyChanged("PaymentBilled")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=12)>  _
        Public Property PaymentReceived() As Decimal
            Get
                Return Me.paymentReceivedField
            End Get
            Set
                Me.paymentReceivedField = value
                Me.RaisePropertyChanged("PaymentReceived")
            End Set
        End Property

        ''' <summary>
        ''' PaymentType is free text, with no list of allowed values enforced here.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=13)>  _
        Public Property PaymentType() As String
            Get
                Return Me.paymentTypeField
            End Get
            Set
                Me.paymentTypeField = value
                Me.RaisePropertyChanged("PaymentType")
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
        Public Property SuspendFee() As Decimal
            Get
                Return Me.suspendFeeField
            End Get
            Set
                Me.suspendFeeField = value
                Me.RaisePropertyChanged("SuspendFee")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=16)>  _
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
        ''' TotalPaid is stored as assigned, not computed from PaymentReceived or the fee members.
        ''' It can disagree with them if a caller updates one without the other.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=17)>  _
        Public Property TotalPaid() As Decimal
            Get
                Return Me.totalPaidField
            End Get
            Set
                Me.totalPaidField = value
                Me.RaisePropertyChanged("TotalPaid")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=18)>  _
        Public Property TransactionID() As Integer
            Get
                Return Me.transactionIDField
            End Get
            Set
                Me.transactionIDField = value
                Me.RaisePropertyChanged("TransactionID")
            End Set
        End Property

        ''' <summary>
        ''' DOB is another shared stDate reference. Like ContractStart, it must be checked for
        ''' Nothing before use.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=19)>  _
        Public Property DOB() As stDate
            Get
                Return Me.dOBField
            End Get
            Set
                Me.dOBField = value
                Me.RaisePropertyChanged("DOB")
            End Set
        End Property

        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    ''' <summary>
    ''' A smaller settlement record with account and FFAID numbers, business and personal names, the
    ''' normal and current payment, and the transaction number. Several member names match
    ''' stSettlementPayment, but it is a separate type with no conversion between them. Values must
    ''' be copied member by member when moving data from one type to the other.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://interlink.ffarenvodex.com.au/")>  _
    Public Class stSettlementClientPayment
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' AccountID and FFAID are Integers that default to zero. XmlSerializer still writes a
        ''' zero, so an unset ID cannot be told apart from an explicit zero in the XML.
        ''' </summary>
        Private accountIDField As Integer

        Private businessNameField As String

        Private fFAIDField As Integer

        Private customerReferenceField As String

        Private firstNameField As String

        Private lastNameField As String

        Private normalPaymentField As Decimal

        Private thisPaymentField As Decimal

        Private transactionIDField As Integer

        ''' <summary>
        ''' Orders 0 to 8 fix this class's element sequence independently of the other classes. The
        ''' order starts with AccountID rather than the CustomerReference position used elsewhere.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
        Public Property AccountID() As Integer
            Get
                Return Me.accountIDField
            End Get
            Set
                Me.accountIDField = value
                Me.RaisePropertyChanged("AccountID")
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

        <System.Xml.Serialization.XmlElementAttribute(Order:=2)>  _
        Public Property FFAID() As Integer
            Get
                Return Me.fFAIDField
            End Get
            Set
                Me.fFAIDField = value
                Me.RaisePropertyChanged("FFAID")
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
        Public Property NormalPayment() As Decimal
            Get
                Return Me.normalPaymentField
            End Get
            Set
                Me.normalPaymentField = value
                Me.RaisePropertyChanged("NormalPayment")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=7)>  _
        Public Property ThisPayment() As Decimal
            Get
                Return Me.thisPaymentField
            End Get
            Set
                ' ThisPayment and NormalPayment are separate stored amounts. Setting one never
                ' adjusts the other.
                Me.thisPaymentField = value
                Me.RaisePropertyChanged("ThisPayment")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=8)>  _
        Public Property TransactionID() As Integer
            Get
                Return Me.transactionIDField
            End Get
            Set
                Me.transactionIDField = value
                Me.RaisePropertyChanged("TransactionID")
            End Set
        End Property

        ''' <summary>
        ''' Same notification pattern as the other classes: one event shared by all properties, told
        ''' apart only by the name string.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' The literal passed by each setter must equal its property name, or listeners miss the
        ''' change.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    ''' <summary>
    ''' Carries one debit and its outcome: a numeric Status, customer and debit references,
    ''' transaction number, a date, DebitAmount and DebitPaid, an Accepted flag and ErrorString.
    ''' None of these members are linked in code, so Accepted, Status and ErrorString can hold any
    ''' combination. Callers must set each one they depend on.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://interlink.ffarenvodex.com.au/")>  _
    Public Class stDebitRequest
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' The meanings of the Status numbers are not defined in this class. A new instance starts
        ''' at zero, which the XML shows the same way as an explicit zero.
        ''' </summary>
        Private statusField As Integer

        Private customerReferenceField As String

        Private transactionIDField As Integer

        Private debitReferenceField As String

        ''' <summary>
        ''' DebitDate starts as Nothing and is omitted from the XML until an stDate is assigned.
        ''' </summary>
        Private debitDateField As stDate

        Private debitAmountField As Decimal

        Private debitPaidField As Decimal

        ''' <summary>
        ''' Accepted defaults to False, so an instance never given a value reads as not accepted,
        ''' both in memory and once serialized.
        ''' </summary>
        Private acceptedField As Boolean

        ''' <summary>
        ''' ErrorString starts as Nothing and is omitted when serialized. A reader should test for
        ''' Nothing as well as for an empty string.
        ''' </summary>
        Private errorStringField As String

        <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
        Public Property Status() As Integer
            Get
                Return Me.statusField
            End Get
            Set
                Me.statusField = value
                Me.RaisePropertyChanged("Status")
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
        Public Property TransactionID() As Integer
            Get
                Return Me.transactionIDField
            End Get
            Set
                Me.transactionIDField = value
                Me.RaisePropertyChanged("TransactionID")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=3)>  _
        Public Property DebitReference() As String
            Get
                Return Me.debitReferenceField
            End Get
            Set
                Me.debitReferenceField = value
                Me.RaisePropertyChanged("DebitReference")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=4)>  _
        Public Property DebitDate() As stDate
            Get
                Return Me.debitDateField
            End Get
            Set
                Me.debitDateField = value
                Me.RaisePropertyChanged("DebitDate")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=5)>  _
        Public Property DebitAmount() As Decimal
            Get
                Return Me.debitAmountField
            End Get
            Set
                Me.debitAmountField = value
                Me.RaisePropertyChanged("DebitAmount")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=6)>  _
        Public Property DebitPaid() As Decimal
            Get
                Return Me.debitPaidField
            End Get
            Set
                ' DebitPaid is stored independently of DebitAmount. A partial payment, such as 40
                ' paid against 100, is kept exactly as assigned, with no difference computed here.
                Me.debitPaidField = value
                Me.RaisePropertyChanged("DebitPaid")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=7)>  _
        Public Property Accepted() As Boolean
            Get
                Return Me.acceptedField
            End Get
            Set
                Me.acceptedField = value
                Me.RaisePropertyChanged("Accepted")
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Order:=8)>  _
        Public Property ErrorString() As String
            Get
                Return Me.errorStringField
            End Get
            Set
                Me.errorStringField = value
                Me.RaisePropertyChanged("ErrorString")
            End Set
        End Property

        ''' <summary>
        ''' Raised once per property assignment. Setting all nine members in turn produces nine
        ''' separate notifications.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Builds a fresh PropertyChangedEventArgs on every call, carrying only the name of the
        ''' changed property.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

End Namespace
