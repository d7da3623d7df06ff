''' <summary>
''' A direct-debit authority as the application sees it. The gateways copy it to and from the
''' service's stDDR.
''' </summary>
Public Class Ddr
    ''' <summary>
    ''' The gateways cast to and from the service's integer ids, so the numbers are those ids.
    ''' </summary>
    Public Enum AccountTypes
        BankAccount = 1
        CreditCard = 2
    End Enum

    Public Enum BillingFrequency
        Weekly = 1
        Fortnightly = 2
        Monthly = 3
    End Enum

    Public Property AccountType As AccountTypes
    Public Property BillingPeriod As BillingFrequency
    Public Property AccountNumber As String
    Public Property AccountName As String
    Public Property Address As String
    Public Property Bsb As String
    Public Property CustomerReference As String
    Public Property FirstName As String
    Public Property LastName As String
    Public Property Phone As String
    Public Property PostCode As String
    Public Property State As String
    Public Property Suburb As String
    Public Property Email As String
    Public Property Notes As String
    Public Property Status As String
    Public Property CardExpiryDate As Date
    Public Property ContractStart As Date
    Public Property Dob As Date
    Public Property Payment As Decimal
    Public Property Term As Integer
End Class
