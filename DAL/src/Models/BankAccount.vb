Namespace Models
''' <summary>
''' An account payments go into, with the credentials of the gateway that charges for it.
''' AccountType names the gateway: "Bank" (PayWay), "PayPal", "eWay" or "stripe".
''' </summary>
<TableName("BankAccounts")>
Public Class BankAccount
    Inherits ObjectCrud(Of BankAccount)

    ''' <summary>
    ''' Must match the TableName attribute above, since both constructors pass this string to the
    ''' base class.
    ''' </summary>
    Private Const TableName As String = "BankAccounts"
    ''' <summary>
    ''' Shared by every BankAccount and read only through GetCachedBankAccount.
    ''' </summary>
    Private Shared ReadOnly _cache As New Cache(Of BankAccount)

    ''' <summary>
    ''' GetAccountType maps the AccountType text onto these members.
    ''' </summary>
    Public Enum AccountTypes
        Domestic
        PayPalAccount
        EwayAccount
        StripeAccount
    End Enum

    Public Property BankAccountID As Guid
    Public Property Name As String
    Public Property AccountType As String
    Public Property ReconcileSettingID As Guid
    Public Property StripeApikey As String
    Public Property StripePK As String
    Public Property StripeCurrency As String
    Public Property ZTCertificatePath As String
    Public Property ZTLogPath As String
    Public Property ZTUserName As String
    Public Property ZTPassword As String
    Public Property ZTMerchantID As String
    Public Property eWayTokenCustomerID As String
    Public Property eWayTokenUsername As String
    Public Property eWayTokenPassword As String

    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub

    Public Sub New()
        MyBase.New(TableName)
        ' Only a brand-new account gets a fresh id; the drOrId constructor leaves the id to
        ' whatever the base class loads.
        BankAccountID = Guid.NewGuid
    End Sub

    Public Function GetAccountType() As AccountTypes
        ' Only "stripe", "PayPal" and "eWay" get their own member; "Bank", Nothing or any other
        ' text falls to Domestic.
        Select Case AccountType
            Case "stripe" : Return AccountTypes.StripeAccount
            Case "PayPal" : Return AccountTypes.PayPalAccount
            Case "eWay" : Return AccountTypes.EwayAccount
            Case Else : Return AccountTypes.Domestic
        End Select
    End Function

    Public Function GetReconcileSettings() As ReconcileSetting
        ' Goes to ReconcileSetting.GetOneById on every call, with no caching.
        Return ReconcileSetting.GetOneById(ReconcileSettingID)
    End Function

    Public Shared Function GetCachedBankAccount(id As Guid, Optional maxAgeSec As Integer = 10) As BankAccount
        ' maxAgeSec and True are passed to the shared cache, and the entry's Value is returned.
        Return _cache.GetObject(id, maxAgeSec, True).Value
    End Function
End Class
End Namespace
