Imports DAL.Models
Imports Xunit

''' <summary>
''' CreditCard: a card from its details, from a magnetic-stripe swipe and from a care program, and
''' the rules it checks (Luhn, type and length, expiry, CVN).
''' </summary>
Public Class CreditCardTests
    ''' <summary>
    ''' Using next year keeps each expiry in the future whenever the tests run.
    ''' </summary>
    Private Shared ReadOnly NextYear As Integer = Date.Today.Year + 1

    <Fact>
    Public Sub ValidCardFromItsDetails()
        ' A two-digit year is passed, yet the expiry reads with the full four-digit year.
        Dim card As New CreditCard.CreditCard("John Smith", "4111111111111111", 5, NextYear Mod 100)

        Assert.Empty(card.Errors)
        Assert.Equal("4111111111111111", card.CardNumber)
        Assert.Equal(CreditCard.CreditCard.CardTypes.Visa, card.CardType)
        Assert.Equal("1111", card.Last4)
        Assert.Equal($"05/{NextYear}", card.ExpiryDateString)
    End Sub

    <Fact>
    Public Sub NumberRules_LuhnDigitsAndType()
        ' Changing the last digit breaks the Luhn check, and dropping one leaves 15 digits, which
        ' is wrong for a Visa.
        Assert.Contains("Card number invalid (fails Luhn test)", New CreditCard.CreditCard("John Smith", "4111111111111112", 5, NextYear).Errors)
        Assert.Contains("Card number has incorrect number of digits", New CreditCard.CreditCard("John Smith", "411111111111111", 5, NextYear).Errors)
        Assert.Contains("Card number is empty", New CreditCard.CreditCard("John Smith", "", 5, NextYear).Errors)

        ' Amex has 15 digits and Diners Club 14, and each is valid for its type.
        Dim amex As New CreditCard.CreditCard("John Smith", "378282246310005", 5, NextYear)
        Assert.Empty(amex.Errors)
        Assert.Equal(CreditCard.CreditCard.CardTypes.Amex, amex.CardType)
        Assert.Equal(CreditCard.CreditCard.CardTypes.MasterCard, New CreditCard.CreditCard("John Smith", "5555555555554444", 5, NextYear).CardType)
        Assert.Equal(CreditCard.CreditCard.CardTypes.Discover, New CreditCard.CreditCard("John Smith", "6011111111111117", 5, NextYear).CardType)
        Dim diners As New CreditCard.CreditCard("John Smith", "30569309025904", 5, NextYear)
        Assert.Empty(diners.Errors)
        Assert.Equal(CreditCard.CreditCard.CardTypes.DinersClub, diners.CardType)
        ' A number typed in groups is read as plain digits, not as an encrypted number.
        Assert.Equal("4111111111111111", New CreditCard.CreditCard("John Smith", "4111 1111 1111 1111", 5, NextYear).CardNumber)
    End Sub

    <Fact>
    Public Sub CvnLengthFollowsTheCardType()
        ' Amex needs a four-digit CVN, so 123 fails.
        Dim amex As New CreditCard.CreditCard("John Smith", "378282246310005", 5, NextYear) With {.Cvn = "123"}
        amex.ValidateAllCardDetails(True)
        Assert.Contains("CVN invalid", amex.Errors)

        ' Visa takes three digits: 123 passes and 1234 fails.
        Dim visa As New CreditCard.CreditCard("John Smith", "4111111111111111", 5, NextYear) With {.Cvn = "123"}
        visa.ValidateAllCardDetails(True)
        Assert.Empty(visa.Errors)
        visa.Cvn = "1234"
        visa.ValidateAllCardDetails(True)
        Assert.Contains("CVN invalid", visa.Errors)
    End Sub

    <Fact>
    Public Sub ExpiryRules()
        Dim lastMonth = Date.Today.AddMonths(-1)
        ' A card is expired only after its month: last month fails and this month passes.
        Assert.Contains("Card is expired", New CreditCard.CreditCard("John Smith", "4111111111111111", lastMonth.Month, lastMonth.Year).Errors)
        Assert.Empty(New CreditCard.CreditCard("John Smith", "4111111111111111", Date.Today.Month, Date.Today.Year).Errors)
        Assert.Contains("Expiry month invalid", New CreditCard.CreditCard("John Smith", "4111111111111111", 13, NextYear).Errors)
        ' A name as short as Jo is refused.
        Assert.Contains("Card name is invalid", New CreditCard.CreditCard("Jo", "4111111111111111", 5, NextYear).Errors)

        ' Month names and two-digit years, as a care program stores them.
        Dim card As New CreditCard.CreditCard("John Smith", "4111111111111111", 1, 1)
        ' A month name gives its number, and a two-digit year string is widened to the full year.
        card.SetExpiryMonth("Feb")
        card.SetExpiryYear((NextYear Mod 100).ToString("00"))
        Assert.Equal(2, card.ExpiryMonth)
        Assert.Equal(NextYear, card.ExpiryYear)
    End Sub

    <Fact>
    Public Sub CardFromSwipeData()
        ' A two-digit year and then month 08, as both stripe tracks store it.
        Dim yymm = $"{NextYear Mod 100:00}08"
        ' Track 1 carries the number, SURNAME/GIVEN A.TITLE and the expiry. The name is rebuilt as
        ' title, given names, then surname.
        Dim card As New CreditCard.CreditCard($"%B4111111111111111^SMITH/JOHN A.MR^{yymm}1010000000000?;4111111111111111={yymm}101000000000?")

        Assert.Empty(card.Errors)
        Assert.Equal("4111111111111111", card.CardNumber)
        Assert.Equal("MR JOHN A SMITH", card.CardName)
        Assert.Equal(8, card.ExpiryMonth)
        Assert.Equal(NextYear, card.ExpiryYear)

        ' Track 1 without track 2 is incomplete, and a track 1 holding only the number lacks the
        ' name and expiry fields.
        Assert.Contains("Stripe data incomplete", New CreditCard.CreditCard("%B4111111111111111^SMITH/JOHN^2808?").Errors)
        Assert.Contains("Track 1 missing required data", New CreditCard.CreditCard("%B4111111111111111?;4111111111111111=2808?").Errors)
    End Sub

    <Fact>
    Public Sub CardFromACareProgramWithAnEncryptedNumber()
        Dim patient As New Patient With {.FirstName = "Card", .LastName = "Holder"}
        patient.Save()
        ' The care program stores the number triple-DES encrypted and the expiry as strings. The
        ' constructor that takes the care program id decrypts and parses them.
        Dim pcp As New DAL.PatientCareProgram With {
            .PatientID = patient.PatientID,
            .CreditCardName = "Card Holder",
            .CreditCardNumber = Encryption.Encryption.TripleDesEncode("5555555555554444"),
            .CreditCardExpiryMonth = "11",
            .CreditCardExpiryYear = NextYear
        }
        pcp.Save()

        Dim card As New CreditCard.CreditCard(pcp.PatientsCareProgramID, patient.PatientID)

        Assert.Empty(card.Errors)
        Assert.Equal("5555555555554444", card.CardNumber)
        Assert.Equal(CreditCard.CreditCard.CardTypes.MasterCard, card.CardType)
        Assert.Equal(11, card.ExpiryMonth)
        Assert.Equal(pcp.PatientsCareProgramID, card.Pcp.PatientsCareProgramID)
        ' An unknown care program id throws a plain Exception, since Assert.Throws matches the
        ' exact type.
        Assert.Throws(Of Exception)(Function() New CreditCard.CreditCard(Guid.NewGuid(), patient.PatientID))
    End Sub
End Class
