''' <summary>
''' One direct-debit gateway: RenvodexLive against the live endpoint, RenvodexTest against the test
''' endpoint. Renvodex.Initialize picks one by Creds.ConnectionType.
''' </summary>
Public Interface IRenvodex
    Sub Initialize(creds As Creds)
    Function TestConnection() As Boolean
    Sub SubmitDdr(ddr As Ddr)
    Function GetDdr(customerReference As String) As List(Of Ddr)
    Function GetAllDdrs() As List(Of Ddr)
    Function GetCustomer(customerReference As String) As Customer
    Function GetPayments(d As Date) As List(Of Payment)
End Interface
