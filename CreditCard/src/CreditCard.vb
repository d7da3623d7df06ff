Imports DAL
Imports DAL.Models
Imports System.Text.RegularExpressions

Public Class CreditCard

    Public Sub New(cardName As String, cardNumber As String, expiryMonth As Integer, expiryYear As Integer)
        Me.Errors = New List(Of String)

        '' Set values (and validate
        Me.SetCardName(cardName)
        Me.SetCardNumber(cardNumber)
        Me.SetExpiryMonth(expiryMonth)
        Me.SetExpiryYear(expiryYear)

        Me.ValidateAllCardDetails()
    End Sub

    Public Sub New(pcp As Pcp)
        '' Store the PCP and initialise from it
        Me.Pcp = pcp

        Me.InitFromPcp(pcp)
    End Sub

    Public Sub New(pcpId As Guid, patientId As Guid)
        '' First get the patient record
        Me.Patient = ObjectCrud(Of Models.Patient).GetOneById(patientId)

        '' Sort out the PCP
        If pcpId = Guid.Empty Then
            If Me.Patient Is Nothing Then Throw New Exception("Invalid PatientID")
            Me.Pcp = Me.Patient.OffProgramPcp
        Else
            Dim foundPcp = ObjectCrud(Of Pcp).GetOneById(pcpId)
            If foundPcp Is Nothing Then Throw New Exception("Invalid PatientsCareProgramID")

            Me.Pcp = foundPcp
        End If

        '' Initialise from the PCP
        Me.InitFromPcp(Me.Pcp)
    End Sub

    Private Sub InitFromPcp(pcp As Pcp)
        '' Create a list to store errors
        Me.Errors = New List(Of String)

        '' Read card info from pcp and validate
        Me.SetCardName(pcp.CreditCardName)
        Me.SetCardNumber(pcp.CreditCardNumber)
        Me.SetExpiryMonth(pcp.CreditCardExpiryMonth)
        Me.SetExpiryYear(pcp.CreditCardExpiryYear)

        Me.ValidateAllCardDetails()
    End Sub

    Public Sub New(stripeData As String)
        '' Create a list to store errors
        Me.Errors = New List(Of String)

        '' Read and process the data from the swiper
        ProcessCardData(stripeData)

        '' Run validate
        If Errors Is Nothing OrElse Errors.Count = 0 Then
            Me.ValidateAllCardDetails()
        End If
    End Sub

    Public Property CardName As String
    Public Sub SetCardName(cn As String)
        Me.CardName = StringProcessing.ToLettersAndNumbers(cn, True)
    End Sub
    Public Property RawCardNumber As String
    Public Property CardNumber As String
    Public Sub SetCardNumber(cn As String)
        Try
            '' Set the full card number
            Me.CardNumber = Nothing
            Me.RawCardNumber = cn

            If cn Is Nothing Then Exit Sub

            '' Decrypt the card number if necessary. Validate length and format so we don't throw an exception on decode
            Dim n As String
            n = If(RawCardNumber.Length > 16 AndAlso Not Regex.IsMatch(RawCardNumber, "^[\d -]+$"), Encryption.Encryption.TripleDesDecode(RawCardNumber), RawCardNumber)
            Me.CardNumber = StringProcessing.ToDigitsOnly(n)
        Catch ex As Exception
            Me.CardNumber = Nothing
        End Try
    End Sub
    Public Property ExpiryMonth As Integer
    Public Sub SetExpiryMonth(month As Object)
        Try
            '' Set to zero and exit if value if null
            Me.ExpiryMonth = 0
            If month Is Nothing Then Exit Sub

            If TypeOf (month) Is Integer Then
                Me.ExpiryMonth = CInt(month)
            Else
                Dim monthString = month.ToString
                If String.IsNullOrWhiteSpace(monthString) Then Exit Sub

                Dim formats = {"M", "MM", "MMM", "MMMM"}
                Dim dt As Date
                Dim formatted = Date.TryParseExact(monthString, formats, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dt)
                If formatted Then
                    Me.ExpiryMonth = dt.Month
                End If
            End If
        Catch ex As Exception
            '' No month data
            Me.ExpiryMonth = 0
        End Try
    End Sub
    Public Property ExpiryYear As Integer
    Public Sub SetExpiryYear(year As Object)
        Try
            Me.ExpiryYear = 0
            If year Is Nothing Then Exit Sub

            If TypeOf (year) Is Integer Then
                Me.ExpiryYear = CInt(year)
            Else
                Dim yearString = year.ToString
                Dim formats = {"yy", "yyyy"}
                Dim dt As Date
                Dim formatted = Date.TryParseExact(yearString, formats, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dt)
                If formatted Then Me.ExpiryYear = dt.Year
            End If

            If Me.ExpiryYear < 100 AndAlso Me.ExpiryYear > 0 _
                Then Me.ExpiryYear += 2000
        Catch ex As Exception
            '' No year data
            Me.ExpiryYear = 0
        End Try
    End Sub
    Public Property Cvn As String
    Public Property Errors As List(Of String)
    Public Enum CardTypes
        Unknown
        Visa
        MasterCard
        Discover
        Amex
        [Switch]
        Solo
        DinersClub
    End Enum
    Private _cardType As CardTypes

    Public Property CardType As CardTypes
    Get
        If _cardType = CardTypes.Unknown Then GetCardType()

        Return _cardType
    End Get
    Set(value As CardTypes)
        _cardType = value
    End Set
    End Property

    Public Property Last4 As String
    Public Property ExpiryDateString As String

    Public Property Pcp As Pcp
    Public Property Patient As Models.Patient

    Private Sub ProcessCardData(stripeData As String)
        Try
            '' Split stripe data into track 1 & 2
            Dim tracks = stripeData.Split(";")
            If tracks.Length < 2 Then
                AddError("Stripe data incomplete")
                Exit Sub
            End If

            '' Get the track data - should be split by "^" character
            Dim track1Data = GetTrackPartsFromTrack(tracks(0), "^")

            '' Check we have enough data (cardname required)
            If track1Data.Length < 3 Then
                AddError("Track 1 missing required data")
                Exit Sub
            End If

            Dim track2Data = GetTrackPartsFromTrack(tracks(1), "=")
            If track2Data.Length < 2 Then
                AddError("Track 2 missing required data")
                Exit Sub
            End If

            Me.CardNumber = track2Data(0)
            Me.CardName = NameFieldToName(track1Data(1))
            Me.ExpiryYear = CInt(track2Data(1).Substring(0, 2)) + 2000
            Me.ExpiryMonth = CInt(track2Data(1).Substring(2, 2))
        Catch ex As Exception
            AddError("Invalid card read")
        End Try

    End Sub

    Private Function GetTrackPartsFromTrack(track As String, separator As String) As String()
        '' Split the data from the specified track
        Dim parts = track.Split(separator)

        '' Trim the strings before we return them
        For i = 0 To parts.Length - 1
            parts(i) = parts(i).Trim
            If parts(i).Contains("?") Then
                parts(i) = parts(i).Remove(parts(i).IndexOf("?", StringComparison.Ordinal), 1)
            End If
        Next

        Return parts
    End Function

    Private Function NameFieldToName(nameField As String) As String
        '' Split into name components
        Dim parts = nameField.Split(".")
        Dim name As New Text.StringBuilder(" ")

        '' run through each part and sort the name & surname order
        For Each part In parts
            Dim surnameFirst = part.Split("/")
            Dim combinedPart As New Text.StringBuilder(" ")

            '' Rebuild the initial name part, with the second part first
            For Each item In surnameFirst
                combinedPart.Insert(0, $"{item.Trim()} ")
            Next

            '' Now add this part as first or second element of the overall name
            name.Insert(0, $"{combinedPart.ToString.Trim} ")
        Next

        '' Return the concatenated name
        Return name.ToString.Trim
    End Function

    Public Sub ValidateAllCardDetails(Optional validateCvn As Boolean = False)
        Try
            '' Validates all card details
            Me.ValidateCardNumber()
            Me.ValidateCardExpiry()
            Me.ValidateCardName()

            '' Do an optional check on the CVN code
            If validateCvn Then Me.ValidateCardCvn()
        Catch ex As Exception
            '' Internal error
            AddError("Unable to validate card details")
        End Try
    End Sub

    Public Sub ValidateCardExpiry()
        '' Validates the card expiry
        '' If date is valid the ExpiryDateString property will hold the expiry date
        ExpiryDateString = Nothing

        Dim invalid As Boolean = False

        '' Check month in range 1-12
        If ExpiryMonth <= 0 OrElse ExpiryMonth > 12 Then
            AddError("Expiry month invalid")
            invalid = True
        End If

        '' Make sure year is in valid range
        If ExpiryYear < 1980 Then
            AddError("Expiry year is invalid")
            invalid = True
        End If

        '' Exit on validation issue
        If invalid Then Exit Sub

        '' Try to see if card is expired
        Try
            ExpiryDateString = $"{ExpiryMonth:D2}/{ExpiryYear}"

            '' The card expires on the final day of the month set, so get the first day of the month and add 1 month
            Dim start As New Date(ExpiryYear, ExpiryMonth, 1)
            Dim expiryDate = start.AddMonths(1)

            '' Check the current date compared to last valid card date
            If expiryDate < Now Then
                AddError("Card is expired")
            End If
        Catch ex As Exception
            AddError("Invalid expiry date")
        End Try
    End Sub

    Public Sub ValidateCardName()
        If String.IsNullOrWhiteSpace(CardName) OrElse Me.CardName.Length < 3 Then
            AddError("Card name is invalid")
        End If
    End Sub

    Public Sub ValidateCardCvn()
        '' Check the CVN code is correct for the type of card
        Dim regex As Regex

        Select Case Me.CardType
            Case CardTypes.Amex
                regex = New Regex("^[0-9]{4}$")

            Case Else
                regex = New Regex("^[0-9]{3}$")
        End Select

        '' Now check it
        If Not regex.IsMatch(Me.Cvn) Then
            AddError("CVN invalid")
        End If
    End Sub

    Public Sub ValidateCardNumber()
        '' Check the card number settings
        If String.IsNullOrWhiteSpace(Me.CardNumber) Then
            AddError("Card number is empty")
            Exit Sub
        End If

        '' Remove any non-digits
        Dim regex As New Regex("[^\d]")
        CardNumber = regex.Replace(CardNumber, "")
        GetCardType()

        '' Run the Luhn test if the card matches the card type identifier
        If Me.GetCardRegex.Match(Me.CardNumber).Groups(Me.CardType.ToString).Success Then
            Me.DoLuhnTest()
        Else
            AddError("Card number has incorrect number of digits")
        End If

        '' Set last 4 digits if relevant
        If CardNumber.Length > 4 Then Last4 = CardNumber.Substring(CardNumber.Length - 4, 4)
    End Sub

    Private Sub DoLuhnTest()
        '' Validates the card number using the Luhn algorithm
        Dim sum As Integer = 0
        Dim doubleIt As Boolean = False

        '' Create an array of digits
        Dim digits(Me.CardNumber.Length - 1) As Integer
        For i As Integer = 0 To Me.CardNumber.Length - 1
            digits(i) = Integer.Parse(Me.CardNumber.Substring(i, 1))
        Next

        '' Run the Luhn test
        For i As Integer = digits.Length - 1 To 0 Step -1
            Dim digit As Integer = digits(i)
            If doubleIt Then
                digit *= 2
                If digit > 9 Then digit -= 9
            End If

            '' Update total
            sum += digit
            doubleIt = Not doubleIt
        Next

        '' This must be divisible by ten
        '' Indicate failed Luhn if not
        If sum Mod 10 <> 0 Then
            AddError("Card number invalid (fails Luhn test)")
        End If
    End Sub

    Private Sub GetCardType()
        '' Check the type of card on file
        Try
            With Me.GetCardRegex.Match(Me.CardNumber).Groups
                If .Item(CardTypes.Amex.ToString).Success Then
                    Me.CardType = CardTypes.Amex
                ElseIf .Item(CardTypes.MasterCard.ToString).Success Then
                    Me.CardType = CardTypes.MasterCard
                ElseIf .Item(CardTypes.Visa.ToString).Success Then
                    Me.CardType = CardTypes.Visa
                ElseIf .Item(CardTypes.Discover.ToString).Success Then
                    Me.CardType = CardTypes.Discover
                ElseIf .Item(CardTypes.DinersClub.ToString).Success Then
                    Me.CardType = CardTypes.DinersClub
                Else
                    Me.CardType = CardTypes.Unknown
                End If
            End With
        Catch ex As Exception
            Me.CardType = CardTypes.Unknown
        End Try
    End Sub

    Private Function GetCardRegex() As Regex
        '' See references for this regex at
        '' https://regex101.com/r/ob1uN2/1#pcre
        '' https://www.regular-expressions.info/creditcard.html
        '' https://stackoverflow.com/questions/72768/how-do-you-detect-credit-card-type-based-on-number
        Return New Regex("^(?:(?<Visa>4\d{3})|(?<MasterCard>5[1-5]\d{2})|(?<Discover>6011)|(?<DinersClub>(?:3[68]\d{2})|(?:30[0-5]\d))|(?<Amex>3[47]\d{2}))([ -]?)(?(DinersClub)(?:\d{6}\1\d{4})|(?(Amex)(?:\d{6}\1\d{5})|(?:\d{4}\1\d{4}\1\d{4})))$")
    End Function

    '******************************************************************
    '     Error handling
    '******************************************************************
    Private Sub AddError(description As String)
        If Me.Errors Is Nothing Then Me.Errors = New List(Of String)
        Me.Errors.Add(description)
    End Sub

End Class
