Imports DAL.Models
Imports eWayTokenAPI
Imports Xunit

''' <summary>
''' eWayTokenAPI's Token against the eWay handler of the local web stand-in (endpoint "eWay" of
''' App.config). Every stored-card call first checks the practice's licence, which this database
''' does not hold, so those calls must stop at the check.
''' </summary>
Public Class EwayTests
    ''' <summary>
    ''' Every stored-card call is expected to return this message.
    ''' </summary>
    Private Const Refusal As String = "You do not have the required version of Ixmenex"

    Public Sub New()
        TestConfig.Use()
    End Sub

    <Fact>
    Public Sub Test_ProvesTheCredentialsWithADummyCustomer()
        Dim token As New Token()
        ' Good credentials give "Success"; a blank username gives a reply that starts "Login
        ' failed".
        Assert.Equal("Success", token.Test("clinic", "secret", "87654321"))
        Assert.StartsWith("Login failed", token.Test("", "secret", "87654321"))
    End Sub

    <Fact>
    Public Sub StoredCardCallsStopAtTheLicenceCheck()
        ' The credentials are the ones Test accepts, so any refusal below can only come from the
        ' licence check.
        Dim ba As New BankAccount With {.Name = "eWay", .AccountType = "eWay", .eWayTokenCustomerID = "87654321",
                                        .eWayTokenUsername = "clinic", .eWayTokenPassword = "secret"}
        ba.Save()
        Dim patient As New Patient With {.FirstName = "Eve", .LastName = "Way", .Title = "Ms"}
        patient.Save()
        Dim token As New Token(DAL.DatabaseUtils.GetConnectionString(False))
        Dim card As New CardDetails With {.Number = "4242424242424242", .Name = "Eve Way", .ExpiryMonth = 5, .ExpiryYear = 30}

        Dim created = token.CreateCustomer(patient.PatientID, ba.BankAccountID, card)
        Assert.False(created.Success)
        Assert.Equal(Refusal, created.Message)
        Assert.Equal(Refusal, token.UpdateCustomer(patient.PatientID, ba.BankAccountID, card).Message)
        ' The refused CreateCustomer must leave no token stored for this patient and account.
        Assert.Null(PatientEwaySettings.GetOne(patient.PatientID, ba.BankAccountID).Token)

        ' The payment is refused before any amount is charged, so Success is False.
        Dim payment = token.ProcessPayment(patient.PatientID, ba.BankAccountID, 12.34, "ORD-1", "VelbeDex Payment")
        Assert.False(payment.Success)
        Assert.Equal(Refusal, payment.Message)

        Dim query = token.QueryCustomer(patient.PatientID, ba.BankAccountID)
        Assert.False(query.Success)
        Assert.Equal(Refusal, query.Message)

        Dim found = token.QueryPayment(patient.PatientID, ba.BankAccountID, "ORD-1", 12.34D)
        Assert.False(found.Success)
        Assert.Equal(Refusal, found.Message)
        ' QueryPayments returns a list; Assert.Single checks it holds one entry and returns that
        ' failed result.
        Assert.False(Assert.Single(token.QueryPayments(patient.PatientID, ba.BankAccountID)).Success)
    End Sub
End Class
