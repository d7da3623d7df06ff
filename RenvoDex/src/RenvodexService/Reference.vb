' Defines the XML data shapes exchanged with a remote service: login credentials, tax invoice
' entries, net revenue and settlement records, a structured date, and debit request results. Each
' class is a plain holder made of private backing fields, public properties that XmlSerializer
' maps to child elements in the sequence given by Order, and a PropertyChanged event raised by
' every setter. stDate is the shared building block, and stNetRevenue, stSettlementPayment and
' stDebitRequest hold references to it for their date members. No class validates, converts or
' computes anything, so every rule about which values make sense lives with whoever fills or reads
' these objects. Renaming a property, changing its Order or changing the XmlType namespace changes
' the XML these objects read and write.
Imports System.ComponentModel
Imports System.Xml.Serialization

Namespace RenvodexService

    ''' <summary>
    ''' Holds a client number, an account number and a password as three ordered elements, plus any
    ''' extra attributes found on the element. The XmlType namespace places the type's elements in
    ''' the service namespace. DebuggerStepThrough makes the debugger step over these accessors, and
    ''' DesignerCategory keeps the class opening as code rather than in a designer.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://interlink-test.ffarenvodex.com.au/")>  _
    Public Class InterLinkCredentials
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' Value-type backing fields start at 0 and have no matching Specified member, so they are
        ''' always written; an ID that was never set goes out as 0 rather than being left out.
        ''' </summary>
        Private client_IDField As Integer

        Private account_IDField As Integer

        ''' <summary>
        ''' Kept as plain text in memory and written exactly as assigned; when it is Nothing the
        ''' serializer leaves the element out.
        ''' </summary>
        Private passwordField As String

        ''' <summary>
        ''' Receives attributes on the incoming element that match no other member, and writes them
        ''' back when serializing; Nothing means none are written.
        ''' </summary>
        Private anyAttrField() As System.Xml.XmlAttribute

        ''' <summary>
        ''' Order fixes this element's position: Client_ID first, then Account_ID, then Password.
        ''' Once any XmlElement member in a class has Order set, XmlSerializer requires all of them
        ''' to have it, which is why all three carry one.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
        Public Property Client_ID() As Integer
            Get
                Return Me.client_IDField
            End Get
            Set
                ' The field is set before the event is raised, so a handler that reads the
                ' property sees the new value. There is no equality check, so assigning the same
                ' value again still raises PropertyChanged.
                Me.client_IDField = value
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
                ' The literal must match the property name exactly so that handlers and bindings
                ' keyed on it keep working; renaming the property means changing this string too.
                Me.RaisePropertyChanged("Password")
            End Set
        End Property

        ''' <summary>
        ''' XmlAnyAttribute takes no Order because attributes are unordered. The array is replaced
        ''' as a whole, so changing an element inside it raises no event.
        ''' </summary>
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
        ''' Raised by every setter with the property's name. Nothing here checks for a subscriber
        ''' because RaiseEvent does nothing when none is attached.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Protected so a derived class can report changes to properties it adds. Each call builds
        ''' a fresh PropertyChangedEventArgs with this object as sender.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    ''' <summary>
    ''' Holds one entry as four strings. Debit, Credit and SubTotal are text, not numbers, so the
    ''' XML carries them exactly as set and nothing here parses, rounds or totals them; a caller
    ''' doing arithmetic must convert them and handle text that isn't numeric.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://interlink-test.ffarenvodex.com.au/")>  _
    Public Class stTaxInvoice
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' All four fields start as Nothing, and any left Nothing is omitted from the XML instead
        ''' of being written as an empty element.
        ''' </summary>
        Private detailField As String

        Private debitField As String

        Private creditField As String

        Private subTotalField As String

        ''' <summary>
        ''' Element order is Detail, Debit, Credit, SubTotal (0 to 3); changing these numbers
        ''' reorders the XML.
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

        ''' <summary>
        ''' SubTotal is not derived from Debit and Credit. With Debit "10.00" and Credit "4.00",
        ''' SubTotal stays at whatever was last assigned, which is Nothing by default.
        ''' </summary>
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

        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    ''' <summary>
    ''' Pairs a settlement number and a settlement date with a Decimal net payment. Decimal keeps
    ''' amounts exact, so 0.1 plus 0.2 is exactly 0.3, unlike Double.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://interlink-test.ffarenvodex.com.au/")>  _
    Public Class stNetRevenue
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged

        Private settlementIDField As Integer

        ''' <summary>
        ''' Holds a reference to an stDate. Changing that stDate's own members raises its
        ''' PropertyChanged, not this object's, so a listener here only sees the whole date being
        ''' replaced.
        ''' </summary>
        Private settlementDateField As stDate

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

        <System.Xml.Serialization.XmlElementAttribute(Order:=2)>  _
        Public Property NetPayment() As Decimal
            Get
                Return Me.netPaymentField
            End Get
            Set
                ' Any sign is accepted; a zero or negative net payment is stored and written as
                ' given.
                Me.netPaymentField = value
                Me.RaisePropertyChanged("NetPayment")
            End Set
        End Property

        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    ''' <summary>
    ''' Describes a date in two ways at once: separate Day, Month and Year integers, and a DateValue
    ''' with a DateValid flag, plus an untyped Value. Each setter stores its own member
    ''' independently, so nothing keeps them consistent. Setting Day to 31 doesn't change DateValue,
    ''' and DateValid is just what was last assigned, not a check of the parts.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://interlink-test.ffarenvodex.com.au/")>  _
    Public Class stDate
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' Day, Month and Year accept any Integer, including 0, or 13 for a month; this class does
        ''' no range check.
        ''' </summary>
        Private dayField As Integer

        Private monthField As Integer

        Private yearField As Integer

        ''' <summary>
        ''' Defaults to False and is written even if never set, so a freshly created stDate reports
        ''' an invalid date.
        ''' </summary>
        Private dateValidField As Boolean

        ''' <summary>
        ''' An unset Date holds Date.MinValue. Because value types are always written, the XML then
        ''' carries that minimum date rather than omitting the element.
        ''' </summary>
        Private dateValueField As Date

        ''' <summary>
        ''' Typed Object, so the serializer records the runtime type of whatever is stored and can
        ''' only write types it knows, such as primitives and strings. Nothing is left out of the
        ''' XML.
        ''' </summary>
        Private valueField As Object

        ''' <summary>
        ''' Order runs Day, Month, Year, DateValid, DateValue, Value (0 to 5).
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Order:=0)>  _
        Public Property Day() As Integer
            Get
                Return Me.dayField
            End Get
            Set
                Me.dayField = value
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
                ' Year is stored as given; a value such as 25 is not expanded to a four-digit year
                ' here.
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
                Me.valueField = value
                ' Assigning any object succeeds and raises the event. A type the serializer cannot
                ' handle only fails later, when the object is serialized.
                Me.RaisePropertyChanged("Value")
            End Set
        End Property

        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    ''' <summary>
    ''' Collects one settlement record: fee amounts, contract figures, customer name and reference,
    ''' payment amounts, term, transaction number, and three stDate references for contract start,
    ''' settlement date and date of birth. The class does no arithmetic between its amounts, so
    ''' TotalPaid is not summed from PaymentReceived, and ContractBalance equals ContractValue minus
    ''' TotalPaid only if the caller sets them that way.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://interlink-test.ffarenvodex.com.au/")>  _
    Public Class stSettlementPayment
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' Every Decimal field defaults to 0 and is always written, so a zero in the XML can be
        ''' either a real zero or a value that was never set.
        ''' </summary>
        Private adminFeeField As Decimal

        Private amountOverdueField As Decimal

        Private cardFeeField As Decimal

        Private contractBalanceField As Decimal

        ''' <summary>
        ''' The three stDate fields start as Nothing and are left out of the XML until assigned.
        ''' They hold references, so if ContractStart and DateSettled are given the same stDate, an
        ''' edit to it shows in both.
        ''' </summary>
        Private contractStartField As stDate

        Private contractValueField As Decimal

        ''' <summary>
        ''' String members start as Nothing. CustomerReference here is separate from the same-named
        ''' members on the other record classes; nothing links them.
        ''' </summary>
        Private customerReferenceField As String

        Private dateSettledField As stDate

        Private firstNameField As String

        Private lastNameField As String

        Private normalPaymentField As Decimal

        Private paymentBilledField As Decimal

        Private paymentReceivedField As Decimal

        ''' <summary>
        ''' PaymentType is free text; no list of allowed values is checked here.
        ''' </summary>
        Private paymentTypeField As String

        Private setupFeeField As Decimal

        Private suspendFeeField As Decimal

        ''' <summary>
        ''' Term is a bare Integer with no unit or range enforced in this class.
        ''' </summary>
        Private termField As Integer

        Private totalPaidField As Decimal

        Private transactionIDField As Integer

        ''' <summary>
        ''' The backing field has a lowercase first letter, but the element name comes from the
        ''' property, so the XML element is DOB.
        ''' </summary>
        Private dOBField As stDate

        ''' <summary>
        ''' Element order follows the property list from 0 to 19, which is alphabetical except that
        ''' DOB comes last. Inserting a member in the middle means shifting every later Order value.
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
    ''' A smaller per-client settlement record with account and business identifiers, customer
    ''' reference and names, the usual payment amount, this payment's amount and a transaction
    ''' number. ThisPayment is not compared with NormalPayment here, so a payment of 50 against a
    ''' normal 100 is stored as given, with no flag.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://interlink-test.ffarenvodex.com.au/")>  _
    Public Class stSettlementClientPayment
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged

        Private accountIDField As Integer

        Private businessNameField As String

        ''' <summary>
        ''' The backing field's casing differs from the property's, but only the property name
        ''' reaches the XML, so the element is FFAID.
        ''' </summary>
        Private fFAIDField As Integer

        Private customerReferenceField As String

        Private firstNameField As String

        Private lastNameField As String

        Private normalPaymentField As Decimal

        Private thisPaymentField As Decimal

        Private transactionIDField As Integer

        ''' <summary>
        ''' Order runs from 0 to 8, from AccountID to TransactionID.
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

        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' The sender is always this object, so a handler shared across several records can
            ' tell them apart by the sender argument.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    ''' <summary>
    ''' Describes a debit and its outcome: a numeric Status, the customer and transaction
    ''' references, the debit reference, date and amount, the amount paid, an Accepted flag and an
    ''' ErrorString. None of these are tied together. Accepted being False does not require an
    ''' ErrorString, and DebitPaid can differ from DebitAmount, for example 40 paid of 100, without
    ''' any field recording the shortfall.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="https://interlink-test.ffarenvodex.com.au/")>  _
    Public Class stDebitRequest
        Inherits Object
        Implements System.ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' Status is a bare Integer; this class gives its values no meaning and checks no range.
        ''' </summary>
        Private statusField As Integer

        Private customerReferenceField As String

        Private transactionIDField As Integer

        Private debitReferenceField As String

        ''' <summary>
        ''' Nothing until assigned, and omitted from the XML while it stays Nothing.
        ''' </summary>
        Private debitDateField As stDate

        Private debitAmountField As Decimal

        Private debitPaidField As Decimal

        ''' <summary>
        ''' Defaults to False and is always serialized, so an object that was never filled in reads
        ''' as not accepted.
        ''' </summary>
        Private acceptedField As Boolean

        ''' <summary>
        ''' Nothing means the element is left out, which a reader cannot tell apart from an error
        ''' string that was simply never set.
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

        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

End Namespace
