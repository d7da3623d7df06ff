' Holds one transaction record of the HicapsTrans table, loaded from a row or id or created new
' through the ObjectCrud base. A new record gets its own TransID and a server-time Date. A stored
' record is fetched back by that TransID.
Namespace Models
<TableName("HicapsTrans")>
Public Class HicapsTran
    Inherits ObjectCrud(Of HicapsTran)

    Private Const TableName As String = "HicapsTrans"
    Public Property ApprovalCode As String
    Public Property AuthResponseCode As String
    Public Property BenefitAmount As Decimal
    Public Property CashoutAmount As Decimal
    Public Property [Date] As Date
    Public Property ExpiryDate As Date
    Public Property InvoiceNumber As String
    Public Property MemberID As String
    Public Property MerchantId As String
    Public Property PaymentID As Guid
    Public Property PrimaryAccountNumber As String
    Public Property ProviderId As String
    Public Property ProviderName As String
    Public Property ResponseText As String
    Public Property ResponseTime As Date
    Public Property RrnNumber As String
    Public Property SurchargeAmount As Decimal
    Public Property TerminalId As String
    Public Property TransactionAmount As Decimal
    Public Property TransactionDate As Date
    Public Property TransID As Guid
    Public Property TransResponseCode As String
    Public Property TransType As String

    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub
    Public Sub New()
        MyBase.New(TableName)
        Me.TransID = Guid.NewGuid
        ' Date is stamped from MyDateAndTime.GetServerTime rather than the local clock.
        Me.Date = MyDateAndTime.GetServerTime()
    End Sub
    Public Shared Function GetOneById(TransId As Guid) As HicapsTran
        ' The Guid is formatted into a quoted filter, so a TransID produces the text TransID =
        ' '<guid>', which goes to the base GetOne with Nothing as its second argument.
        Return GetOne(String.Format("TransID = '{0}'", TransId), Nothing)
    End Function
End Class
End Namespace
