Option Strict On
Option Explicit On

Imports System.ServiceModel

' The service contract and the message classes that the client in Reference.vb calls, written from that client
' in the pattern of the classes beside it there.
Namespace TokenAPI

    ''' <summary>
    ''' Every SOAP action, wrapper element, header, body member and type below takes its namespace
    ''' from this constant, so changing it renames every element on the wire at once.
    ''' </summary>
    Friend Module ServiceNamespace
        Friend Const Ns As String = "https://www.eway.com.au/gateway/managedpayment"
    End Module

    ''' <summary>
    ''' ConfigurationName is the contract name that an endpoint in the configuration file must give,
    ''' so that a client of this interface can find its binding and address.
    ''' </summary>
    <ServiceContract([Namespace]:=Ns, ConfigurationName:="TokenAPI.managedCreditCardPaymentTestSoap")>
    Public Interface managedCreditCardPaymentTestSoap
        ''' <summary>
        ''' Each action is Ns plus a slash and the operation name, for example Ns &amp;
        ''' "/CreateCustomer". ReplyAction "*" accepts a reply with any action. XmlSerializerFormat
        ''' with SupportFaults has the XmlSerializer read the message bodies and also any SOAP
        ''' faults.
        ''' </summary>
        <OperationContract(Action:=Ns & "/CreateCustomer", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function CreateCustomer(ByVal request As CreateCustomerRequest) As CreateCustomerResponse
        <OperationContract(Action:=Ns & "/UpdateCustomer", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function UpdateCustomer(ByVal request As UpdateCustomerRequest) As UpdateCustomerResponse
        <OperationContract(Action:=Ns & "/QueryCustomer", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function QueryCustomer(ByVal request As QueryCustomerRequest) As QueryCustomerResponse
        <OperationContract(Action:=Ns & "/QueryCustomerByReference", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function QueryCustomerByReference(ByVal request As QueryCustomerByReferenceRequest) As QueryCustomerByReferenceResponse
        ''' <summary>
        ''' The three payment operations return three different response classes, but all three
        ''' carry the same CCPaymentResponse in a member named ewayResponse.
        ''' </summary>
        <OperationContract(Action:=Ns & "/ProcessPayment", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function ProcessPayment(ByVal request As ProcessPaymentRequest) As ProcessPaymentResponse
        <OperationContract(Action:=Ns & "/ProcessPaymentWithCVN", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function ProcessPaymentWithCVN(ByVal request As ProcessPaymentWithCVNRequest) As ProcessPaymentWithCVNResponse
        <OperationContract(Action:=Ns & "/ProcessPaymentWithBeagle", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function ProcessPaymentWithBeagle(ByVal request As ProcessPaymentWithBeagleRequest) As ProcessPaymentWithBeagleResponse
        <OperationContract(Action:=Ns & "/QueryPayment", ReplyAction:="*"), XmlSerializerFormat(SupportFaults:=True)>
        Function QueryPayment(ByVal request As QueryPaymentRequest) As QueryPaymentResponse
    End Interface

    ''' <summary>
    ''' With IsWrapped, the body members are written as children of one CreateCustomer element in
    ''' Ns. The header member goes into the SOAP header instead of the body.
    ''' </summary>
    <MessageContract(WrapperName:="CreateCustomer", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class CreateCustomerRequest
        ''' <summary>
        ''' Each request class in this file declares this same header member, so the credentials
        ''' travel as an eWAYHeader SOAP header element and never inside the body.
        ''' </summary>
        <MessageHeader([Namespace]:=Ns)> Public eWAYHeader As eWAYHeader
        ''' <summary>
        ''' Order fixes where each element stands inside the wrapper, here 0 to 20 in declaration
        ''' sequence. A new member needs an Order that puts it where the service expects it.
        ''' </summary>
        <MessageBodyMember([Namespace]:=Ns, Order:=0)> Public Title As String
        <MessageBodyMember([Namespace]:=Ns, Order:=1)> Public FirstName As String
        <MessageBodyMember([Namespace]:=Ns, Order:=2)> Public LastName As String
        <MessageBodyMember([Namespace]:=Ns, Order:=3)> Public Address As String
        <MessageBodyMember([Namespace]:=Ns, Order:=4)> Public Suburb As String
        <MessageBodyMember([Namespace]:=Ns, Order:=5)> Public State As String
        <MessageBodyMember([Namespace]:=Ns, Order:=6)> Public Company As String
        <MessageBodyMember([Namespace]:=Ns, Order:=7)> Public PostCode As String
        <MessageBodyMember([Namespace]:=Ns, Order:=8)> Public Country As String
        <MessageBodyMember([Namespace]:=Ns, Order:=9)> Public Email As String
        <MessageBodyMember([Namespace]:=Ns, Order:=10)> Public Fax As String
        <MessageBodyMember([Namespace]:=Ns, Order:=11)> Public Phone As String
        <MessageBodyMember([Namespace]:=Ns, Order:=12)> Public Mobile As String
        <MessageBodyMember([Namespace]:=Ns, Order:=13)> Public CustomerRef As String
        <MessageBodyMember([Namespace]:=Ns, Order:=14)> Public JobDesc As String
        <MessageBodyMember([Namespace]:=Ns, Order:=15)> Public Comments As String
        <MessageBodyMember([Namespace]:=Ns, Order:=16)> Public URL As String
        <MessageBodyMember([Namespace]:=Ns, Order:=17)> Public CCNumber As String
        <MessageBodyMember([Namespace]:=Ns, Order:=18)> Public CCNameOnCard As String
        ''' <summary>
        ''' The expiry month and year are value types, so they are always written, as 0 when the
        ''' caller set nothing.
        ''' </summary>
        <MessageBodyMember([Namespace]:=Ns, Order:=19)> Public CCExpiryMonth As Integer
        <MessageBodyMember([Namespace]:=Ns, Order:=20)> Public CCExpiryYear As Integer
        ''' <summary>
        ''' The empty constructor builds a message to be filled field by field. The full constructor
        ''' below takes the header first and then every body member in Order sequence.
        ''' </summary>
        Public Sub New()
        End Sub
        ''' <summary>
        ''' Every argument is copied to the field of the same name. With this many positional string
        ''' parameters, two swapped arguments still compile, so named arguments are the way to call
        ''' it.
        ''' </summary>
        Public Sub New(ByVal eWAYHeader As eWAYHeader, ByVal Title As String, ByVal FirstName As String, ByVal LastName As String, ByVal Address As String, ByVal Suburb As String, ByVal State As String, ByVal Company As String, ByVal PostCode As String, ByVal Country As String, ByVal Email As String, ByVal Fax As String, ByVal Phone As String, ByVal Mobile As String, ByVal CustomerRef As String, ByVal JobDesc As String, ByVal Comments As String, ByVal URL As String, ByVal CCNumber As String, ByVal CCNameOnCard As String, ByVal CCExpiryMonth As Integer, ByVal CCExpiryYear As Integer)
            Me.eWAYHeader = eWAYHeader
            Me.Title = Title
            Me.FirstName = FirstName
            Me.LastName = LastName
            Me.Address = Address
            Me.Suburb = Suburb
            Me.State = State
            Me.Company = Company
            Me.PostCode = PostCode
            Me.Country = Country
            Me.Email = Email
            Me.Fax = Fax
            Me.Phone = Phone
            Me.Mobile = Mobile
            Me.CustomerRef = CustomerRef
            Me.JobDesc = JobDesc
            Me.Comments = Comments
            Me.URL = URL
            Me.CCNumber = CCNumber
            Me.CCNameOnCard = CCNameOnCard
            Me.CCExpiryMonth = CCExpiryMonth
            Me.CCExpiryYear = CCExpiryYear
        End Sub
    End Class

    <MessageContract(WrapperName:="CreateCustomerResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class CreateCustomerResponse
        ''' <summary>
        ''' The reply body is a single element read as text, and any parsing of it is left to the
        ''' caller.
        ''' </summary>
        <MessageBodyMember([Namespace]:=Ns, Order:=0)> Public CreateCustomerResult As String
        Public Sub New()
        End Sub
        Public Sub New(ByVal CreateCustomerResult As String)
            Me.CreateCustomerResult = CreateCustomerResult
        End Sub
    End Class

    ''' <summary>
    ''' Holds the same customer fields as CreateCustomerRequest, but managedCustomerID takes Order
    ''' 0, so every other member sits one place later than in the create message.
    ''' </summary>
    <MessageContract(WrapperName:="UpdateCustomer", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class UpdateCustomerRequest
        <MessageHeader([Namespace]:=Ns)> Public eWAYHeader As eWAYHeader
        ''' <summary>
        ''' A Long id is always written, and 0 is sent when the caller sets none.
        ''' </summary>
        <MessageBodyMember([Namespace]:=Ns, Order:=0)> Public managedCustomerID As Long
        <MessageBodyMember([Namespace]:=Ns, Order:=1)> Public Title As String
        <MessageBodyMember([Namespace]:=Ns, Order:=2)> Public FirstName As String
        <MessageBodyMember([Namespace]:=Ns, Order:=3)> Public LastName As String
        <MessageBodyMember([Namespace]:=Ns, Order:=4)> Public Address As String
        <MessageBodyMember([Namespace]:=Ns, Order:=5)> Public Suburb As String
        <MessageBodyMember([Namespace]:=Ns, Order:=6)> Public State As String
        <MessageBodyMember([Namespace]:=Ns, Order:=7)> Public Company As String
        <MessageBodyMember([Namespace]:=Ns, Order:=8)> Public PostCode As String
        <MessageBodyMember([Namespace]:=Ns, Order:=9)> Public Country As String
        <MessageBodyMember([Namespace]:=Ns, Order:=10)> Public Email As String
        <MessageBodyMember([Namespace]:=Ns, Order:=11)> Public Fax As String
        <MessageBodyMember([Namespace]:=Ns, Order:=12)> Public Phone As String
        <MessageBodyMember([Namespace]:=Ns, Order:=13)> Public Mobile As String
        <MessageBodyMember([Namespace]:=Ns, Order:=14)> Public CustomerRef As String
        <MessageBodyMember([Namespace]:=Ns, Order:=15)> Public JobDesc As String
        <MessageBodyMember([Namespace]:=Ns, Order:=16)> Public Comments As String
        <MessageBodyMember([Namespace]:=Ns, Order:=17)> Public URL As String
        <MessageBodyMember([Namespace]:=Ns, Order:=18)> Public CCNumber As String
        <MessageBodyMember([Namespace]:=Ns, Order:=19)> Public CCNameOnCard As String
        <MessageBodyMember([Namespace]:=Ns, Order:=20)> Public CCExpiryMonth As Integer
        <MessageBodyMember([Namespace]:=Ns, Order:=21)> Public CCExpiryYear As Integer
        Public Sub New()
        End Sub
        ''' <summary>
        ''' managedCustomerID comes right after the header here, before Title, matching its Order 0.
        ''' </summary>
        Public Sub New(ByVal eWAYHeader As eWAYHeader, ByVal managedCustomerID As Long, ByVal Title As String, ByVal FirstName As String, ByVal LastName As String, ByVal Address As String, ByVal Suburb As String, ByVal State As String, ByVal Company As String, ByVal PostCode As String, ByVal Country As String, ByVal Email As String, ByVal Fax As String, ByVal Phone As String, ByVal Mobile As String, ByVal CustomerRef As String, ByVal JobDesc As String, ByVal Comments As String, ByVal URL As String, ByVal CCNumber As String, ByVal CCNameOnCard As String, ByVal CCExpiryMonth As Integer, ByVal CCExpiryYear As Integer)
            Me.eWAYHeader = eWAYHeader
            Me.managedCustomerID = managedCustomerID
            Me.Title = Title
            Me.FirstName = FirstName
            Me.LastName = LastName
            Me.Address = Address
            Me.Suburb = Suburb
            Me.State = State
            Me.Company = Company
            Me.PostCode = PostCode
            Me.Country = Country
            Me.Email = Email
            Me.Fax = Fax
            Me.Phone = Phone
            Me.Mobile = Mobile
            Me.CustomerRef = CustomerRef
            Me.JobDesc = JobDesc
            Me.Comments = Comments
            Me.URL = URL
            Me.CCNumber = CCNumber
            Me.CCNameOnCard = CCNameOnCard
            Me.CCExpiryMonth = CCExpiryMonth
            Me.CCExpiryYear = CCExpiryYear
        End Sub
    End Class

    <MessageContract(WrapperName:="UpdateCustomerResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class UpdateCustomerResponse
        ''' <summary>
        ''' The reply is read as a Boolean, so its text must be a valid xs:boolean such as true or
        ''' false, or reading the reply fails.
        ''' </summary>
        <MessageBodyMember([Namespace]:=Ns, Order:=0)> Public UpdateCustomerResult As Boolean
        Public Sub New()
        End Sub
        Public Sub New(ByVal UpdateCustomerResult As Boolean)
            Me.UpdateCustomerResult = UpdateCustomerResult
        End Sub
    End Class

    ''' <summary>
    ''' Carries only the header and the numeric id, and the reply comes back as a CreditCard.
    ''' </summary>
    <MessageContract(WrapperName:="QueryCustomer", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class QueryCustomerRequest
        <MessageHeader([Namespace]:=Ns)> Public eWAYHeader As eWAYHeader
        <MessageBodyMember([Namespace]:=Ns, Order:=0)> Public managedCustomerID As Long
        Public Sub New()
        End Sub
        Public Sub New(ByVal eWAYHeader As eWAYHeader, ByVal managedCustomerID As Long)
            Me.eWAYHeader = eWAYHeader
            Me.managedCustomerID = managedCustomerID
        End Sub
    End Class

    <MessageContract(WrapperName:="QueryCustomerResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class QueryCustomerResponse
        ''' <summary>
        ''' The XmlSerializer builds the CreditCard from the child elements of the result element
        ''' and skips any element it does not recognise.
        ''' </summary>
        <MessageBodyMember([Namespace]:=Ns, Order:=0)> Public QueryCustomerResult As CreditCard
        Public Sub New()
        End Sub
        Public Sub New(ByVal QueryCustomerResult As CreditCard)
            Me.QueryCustomerResult = QueryCustomerResult
        End Sub
    End Class

    <MessageContract(WrapperName:="QueryCustomerByReference", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class QueryCustomerByReferenceRequest
        <MessageHeader([Namespace]:=Ns)> Public eWAYHeader As eWAYHeader
        ''' <summary>
        ''' Looks the customer up by the caller's own reference string rather than by the numeric
        ''' id.
        ''' </summary>
        <MessageBodyMember([Namespace]:=Ns, Order:=0)> Public CustomerReference As String
        Public Sub New()
        End Sub
        Public Sub New(ByVal eWAYHeader As eWAYHeader, ByVal CustomerReference As String)
            Me.eWAYHeader = eWAYHeader
            Me.CustomerReference = CustomerReference
        End Sub
    End Class

    <MessageContract(WrapperName:="QueryCustomerByReferenceResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class QueryCustomerByReferenceResponse
        ''' <summary>
        ''' The result has the same CreditCard shape as QueryCustomerResponse, so both lookups can
        ''' be handled by one code path.
        ''' </summary>
        <MessageBodyMember([Namespace]:=Ns, Order:=0)> Public QueryCustomerByReferenceResult As CreditCard
        Public Sub New()
        End Sub
        Public Sub New(ByVal QueryCustomerByReferenceResult As CreditCard)
            Me.QueryCustomerByReferenceResult = QueryCustomerByReferenceResult
        End Sub
    End Class

    <MessageContract(WrapperName:="ProcessPayment", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class ProcessPaymentRequest
        <MessageHeader([Namespace]:=Ns)> Public eWAYHeader As eWAYHeader
        <MessageBodyMember([Namespace]:=Ns, Order:=0)> Public managedCustomerID As Long
        ''' <summary>
        ''' amount is an Integer, so only whole numbers of whatever unit the service counts in can
        ''' be sent.
        ''' </summary>
        <MessageBodyMember([Namespace]:=Ns, Order:=1)> Public amount As Integer
        ''' <summary>
        ''' The field names become the element names, and XML names are case-sensitive, so these
        ''' lower-case names must stay exactly as they are.
        ''' </summary>
        <MessageBodyMember([Namespace]:=Ns, Order:=2)> Public invoiceReference As String
        <MessageBodyMember([Namespace]:=Ns, Order:=3)> Public invoiceDescription As String
        Public Sub New()
        End Sub
        Public Sub New(ByVal eWAYHeader As eWAYHeader, ByVal managedCustomerID As Long, ByVal amount As Integer, ByVal invoiceReference As String, ByVal invoiceDescription As String)
            Me.eWAYHeader = eWAYHeader
            Me.managedCustomerID = managedCustomerID
            Me.amount = amount
            Me.invoiceReference = invoiceReference
            Me.invoiceDescription = invoiceDescription
        End Sub
    End Class

    <MessageContract(WrapperName:="ProcessPaymentResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class ProcessPaymentResponse
        ''' <summary>
        ''' The body member is named ewayResponse rather than ProcessPaymentResult. The field name
        ''' is the element name read from the reply, so renaming the field would leave it Nothing.
        ''' </summary>
        <MessageBodyMember([Namespace]:=Ns, Order:=0)> Public ewayResponse As CCPaymentResponse
        Public Sub New()
        End Sub
        Public Sub New(ByVal ewayResponse As CCPaymentResponse)
            Me.ewayResponse = ewayResponse
        End Sub
    End Class

    ''' <summary>
    ''' Same body as ProcessPaymentRequest with cvn appended at Order 4, while the four shared
    ''' members keep their Orders.
    ''' </summary>
    <MessageContract(WrapperName:="ProcessPaymentWithCVN", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class ProcessPaymentWithCVNRequest
        <MessageHeader([Namespace]:=Ns)> Public eWAYHeader As eWAYHeader
        <MessageBodyMember([Namespace]:=Ns, Order:=0)> Public managedCustomerID As Long
        <MessageBodyMember([Namespace]:=Ns, Order:=1)> Public amount As Integer
        <MessageBodyMember([Namespace]:=Ns, Order:=2)> Public invoiceReference As String
        <MessageBodyMember([Namespace]:=Ns, Order:=3)> Public invoiceDescription As String
        ''' <summary>
        ''' cvn is a String, so any leading zeros in the code are kept.
        ''' </summary>
        <MessageBodyMember([Namespace]:=Ns, Order:=4)> Public cvn As String
        Public Sub New()
        End Sub
        Public Sub New(ByVal eWAYHeader As eWAYHeader, ByVal managedCustomerID As Long, ByVal amount As Integer, ByVal invoiceReference As String, ByVal invoiceDescription As String, ByVal cvn As String)
            Me.eWAYHeader = eWAYHeader
            Me.managedCustomerID = managedCustomerID
            Me.amount = amount
            Me.invoiceReference = invoiceReference
            Me.invoiceDescription = invoiceDescription
            Me.cvn = cvn
        End Sub
    End Class

    <MessageContract(WrapperName:="ProcessPaymentWithCVNResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class ProcessPaymentWithCVNResponse
        <MessageBodyMember([Namespace]:=Ns, Order:=0)> Public ewayResponse As CCPaymentResponse
        Public Sub New()
        End Sub
        Public Sub New(ByVal ewayResponse As CCPaymentResponse)
            Me.ewayResponse = ewayResponse
        End Sub
    End Class

    ''' <summary>
    ''' Reuses CCPaymentResponse under the same ewayResponse name as the two payment responses
    ''' above.
    ''' </summary>
    <MessageContract(WrapperName:="ProcessPaymentWithBeagleResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class ProcessPaymentWithBeagleResponse
        <MessageBodyMember([Namespace]:=Ns, Order:=0)> Public ewayResponse As CCPaymentResponse
        Public Sub New()
        End Sub
        Public Sub New(ByVal ewayResponse As CCPaymentResponse)
            Me.ewayResponse = ewayResponse
        End Sub
    End Class

    <MessageContract(WrapperName:="QueryPaymentResponse", WrapperNamespace:=Ns, IsWrapped:=True)>
    Public Class QueryPaymentResponse
        ''' <summary>
        ''' The array is read from a QueryPaymentResult element holding one ManagedTransaction child
        ''' per transaction. IsNullable False treats those item elements as never nil.
        ''' </summary>
        <MessageBodyMember([Namespace]:=Ns, Order:=0), System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=False)> Public QueryPaymentResult As ManagedTransaction()
        Public Sub New()
        End Sub
        Public Sub New(ByVal QueryPaymentResult As ManagedTransaction())
            Me.QueryPaymentResult = QueryPaymentResult
        End Sub
    End Class

    ''' <summary>
    ''' The credentials header of every call. The DataContract names make WCF on Mono, which writes headers with
    ''' the DataContractSerializer, send the same elements as the XmlSerializer does.
    ''' </summary>
    <System.Xml.Serialization.XmlType([Namespace]:=Ns), System.Runtime.Serialization.DataContract([Namespace]:=Ns)>
    Public Class eWAYHeader
        ''' <summary>
        ''' DataMember Order makes the DataContractSerializer write eWAYCustomerID, Username and
        ''' Password in declaration order, which is also the order the XmlSerializer uses. Moving a
        ''' property therefore means moving its Order with it.
        ''' </summary>
        <System.Runtime.Serialization.DataMember(Order:=0)> Public Property eWAYCustomerID As String
        <System.Runtime.Serialization.DataMember(Order:=1)> Public Property Username As String
        <System.Runtime.Serialization.DataMember(Order:=2)> Public Property Password As String
    End Class

    <System.Xml.Serialization.XmlType([Namespace]:=Ns)>
    Public Class CreditCard
        ''' <summary>
        ''' With no attributes, each property becomes an element of the same name.
        ''' </summary>
        Public Property CCName As String
        Public Property CCNumber As String
        Public Property CCExpiryMonth As Integer
        Public Property CCExpiryYear As Integer
    End Class

    <System.Xml.Serialization.XmlType([Namespace]:=Ns)>
    Public Class CCPaymentResponse
        ''' <summary>
        ''' All four are strings, kept exactly as the service sends them; no status is interpreted
        ''' here.
        ''' </summary>
        Public Property ewayTrxnError As String
        Public Property ewayTrxnStatus As String
        Public Property ewayTrxnNumber As String
        Public Property ewayAuthCode As String
    End Class

    <System.Xml.Serialization.XmlType([Namespace]:=Ns)>
    Public Class ManagedTransaction
        Public Property TotalAmount As Integer
        Public Property Result As Integer
        Public Property ResponseText As String
        ''' <summary>
        ''' TransactionDate is parsed as an xs:dateTime and the numbers as integers, so a value in
        ''' any other form makes reading the whole reply fail.
        ''' </summary>
        Public Property TransactionDate As DateTime
        ''' <summary>
        ''' ewayTrxnNumber is an Integer here but a String in CCPaymentResponse, so matching a
        ''' payment to its query result needs a conversion.
        ''' </summary>
        Public Property ewayTrxnNumber As Integer
    End Class
End Namespace
