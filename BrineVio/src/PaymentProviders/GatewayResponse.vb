' Holds the outcome of one gateway call and turns it into text for callers and logs. BuildResponse
' splits a raw ampersand-delimited reply into name=value pairs, and SetParameterValue copies the
' recognised ones onto the properties; the PayPal adapter sets the properties directly instead.
' ConvertPayWayCodeToMessage maps a numeric ResponseCode to a readable message, and both
' IsRetryableFailure and GetFailureReasonText build on that message. Both dates are set when the
' object is constructed, so they hold a value even when a reply omits them.
Imports System.Globalization
Imports System.String

Imports DAL

Namespace PaymentProviders
    Public Class GatewayResponse
        ''' <summary>
        ''' Response codes that have a readable message. ConvertPayWayCodeToMessage compares the
        ''' parsed integer ResponseCode against these values, and a code not listed here yields an
        ''' empty message.
        ''' </summary>
        Private Enum ResponseCodeStatus As Integer
            ErrorWithCardIssuerUnknownReason = 1
            ErrorWithYourMerchantAccountSetup = 3
            CardHasBeenReportedLostOrStolen = 4
            ErrorWithCardIssuer = 5
            InvalidAmount = 13
            InvalidCardNumber = 14
            ErrorWithStoredCreditCardDetails = 30
            CreditCardIsRestricted = 36
            CreditCardIsMarkedLost = 41
            NoSuchNumberExistsWithIssuingBank = 42
            CardIsMarkedStolen = 43
            InsufficientFunds = 51
            CreditCardHasExpired = 54
            AmountExceedsCreditCardWithdrawalLimit = 61
            RestrictedCreditCard = 62
            ExceedsCreditCardWithdrawalFrequencyLimit = 65
            TheFirst6DigitsOfTheCardAreIncorrect = 92
        End Enum

        ''' <summary>
        ''' SetParameterValue converts the reply's SUMMARYCODE text to this type by its number, so
        ''' "1" becomes PaymentDeclined. GenerateDetailedStatus and GetFailureReasonText display the
        ''' member name.
        ''' </summary>
        Public Enum SummaryCodeStatus
            NoPayment = -1
            PaymentApproved = 0
            PaymentDeclined = 1
            PaymentError = 2
            PaymentRejected = 3
            PendingOrProcessing = 4
        End Enum

        Public Property SummaryCode() As SummaryCodeStatus

        ''' <summary>
        ''' Kept as text because the PayPal adapter stores values such as "PP - DECLINED". Those
        ''' values do not parse as integers, so they get no mapped message.
        ''' </summary>
        Public Property ResponseCode() As String

        Public Property Text() As String

        Public Property ReceiptNo() As String

        Public Property SettlementDate() As Date

        Public Property TransactionDate() As Date

        Public Property CardSchemeName() As String

        Public Property CreditGroup() As String

        Public Property CvnResponse() As String

        ''' <summary>
        ''' Both dates start at the moment of construction, so a reply that omits either one leaves
        ''' this value rather than DateTime's minimum.
        ''' </summary>
        Public Sub New()
            TransactionDate = Now
            SettlementDate = TransactionDate
        End Sub

        ''' <summary>
        ''' Each ampersand-separated element gives a name, taken between the first dot and the first
        ''' equals sign, and a value, taken after that equals sign. For "response.summaryCode=0" the
        ''' dot is at 8 and the equals sign at 20, so Substring(9, 11) gives "summaryCode" and the
        ''' value is "0". An element with no dot gets -1 from IndexOf, so its name starts at index
        ''' 0.
        ''' </summary>
        Public Sub BuildResponse(ByVal responseString As String)
            Dim responseElements() As String = responseString.Split(Convert.ToChar("&"))

            For i As Integer = 0 To responseElements.GetUpperBound(0)
                Dim startPos As Integer = responseElements(i).IndexOf(".", StringComparison.Ordinal)
                Dim equalsPos As Integer = responseElements(i).IndexOf("=", StringComparison.Ordinal)

                ' Only the first dot counts, so "a.b.c=1" gives the name "b.c".
                Dim name As String = responseElements(i).Substring(startPos + 1, equalsPos - (startPos + 1))
                Dim value As String = responseElements(i).Substring(equalsPos + 1)

                'Set the value.
                SetParameterValue(name, value)
            Next
        End Sub

        ''' <summary>
        ''' Names match regardless of case because they are upper-cased first. Unrecognised names
        ''' are ignored, and properties not named in the reply keep their earlier values.
        ''' </summary>
        Private Sub SetParameterValue(ByVal name As String, ByVal value As String)
            Select Case name.ToUpper
                Case "SUMMARYCODE"
                    ' The text is converted by its number, so "0" becomes PaymentApproved. A
                    ' non-numeric value throws here and stops BuildResponse at that element.
                    Me.SummaryCode = CType(value, SummaryCodeStatus)
                Case "RESPONSECODE"
                    Me.ResponseCode = value
                Case "TEXT"
                    Me.Text = value
                Case "RECEIPTNO"
                    Me.ReceiptNo = value
                Case "SETTLEMENTDATE"
                    Me.SettlementDate = ParsePaywayDate(value)
                Case "TRANSACTIONDATE"
                    Me.TransactionDate = ParsePaywayDate(value)
                Case "CARDSCHEMENAME"
                    Me.CardSchemeName = value
                Case "CREDITGROUP"
                    Me.CreditGroup = value
                Case "CVNRESPONSE"
                    Me.CvnResponse = value
            End Select
        End Sub

        ''' <summary>
        ''' Accepts only the sortable "s" pattern, yyyy-MM-ddTHH:mm:ss. Anything else, including an
        ''' empty value, gets the fixed DateTime built below instead of an exception.
        ''' </summary>
        Private Function ParsePaywayDate(ByVal dateString As String) As DateTime
            Dim retDate As DateTime
            Dim paywayDate As DateTime
            'Payway always returns & uses aust date format
            If DateTime.TryParseExact(dateString, "s", New CultureInfo("en-AU"), DateTimeStyles.None, paywayDate) Then
                retDate = paywayDate
            Else
                retDate = New DateTime(1900, 1, 1)
            End If
            Return retDate
        End Function

        ''' <summary>
        ''' Parses ResponseCode as an integer and returns its message; "54" gives "Credit card has
        ''' expired". Codes 1 and 5 share one text, and so do 36 and 62. A code that is unlisted or
        ''' non-numeric, or any exception, returns an empty string, which callers read as no mapped
        ''' message.
        ''' </summary>
        Private Function ConvertPayWayCodeToMessage() As String
            Try
                Dim intResult As Integer
                If (Int32.TryParse(ResponseCode, intResult)) Then
                    Select Case intResult
                        Case ResponseCodeStatus.ErrorWithCardIssuerUnknownReason
                            Return "Error with card issuer - unknown reason"
                        Case ResponseCodeStatus.ErrorWithYourMerchantAccountSetup
                            Return "Error with your Merchant Account setup or customer possibly using a foreign issued credit card"
                        Case ResponseCodeStatus.CardHasBeenReportedLostOrStolen
                            Return "Card has been reported lost or stolen, customer needs to follow up with issuing bank"
                        Case ResponseCodeStatus.ErrorWithCardIssuer
                            Return "Error with card issuer - unknown reason"
                        Case ResponseCodeStatus.InvalidAmount
                            Return "Invalid amount"
                        Case ResponseCodeStatus.InvalidCardNumber
                            Return "Invalid card number"
                        Case ResponseCodeStatus.ErrorWithStoredCreditCardDetails
                            Return "Error with stored credit card details"
                        Case ResponseCodeStatus.CreditCardIsRestricted
                            Return "Credit card Is restricted"
                        Case ResponseCodeStatus.CreditCardIsMarkedLost
                            Return "Credit card is marked lost"
                        Case ResponseCodeStatus.NoSuchNumberExistsWithIssuingBank
                            Return "Invalid card number - no such number exists with issuing bank"
                        Case ResponseCodeStatus.CardIsMarkedStolen
                            Return "Card is marked stolen"
                        Case ResponseCodeStatus.InsufficientFunds
                            Return "Insufficient funds"
                        Case ResponseCodeStatus.CreditCardHasExpired
                            Return "Credit card has expired"
                        Case ResponseCodeStatus.AmountExceedsCreditCardWithdrawalLimit
                            Return "Amount exceeds credit card withdrawal limit"
                        Case ResponseCodeStatus.RestrictedCreditCard
                            Return "Credit card Is restricted"
                        Case ResponseCodeStatus.ExceedsCreditCardWithdrawalFrequencyLimit
                            Return "Exceeds credit card withdrawal frequency limit"
                        Case ResponseCodeStatus.TheFirst6DigitsOfTheCardAreIncorrect
                            Return "Invalid card number - The first 6 digits of the card are incorrect"
                        Case Else
                            Return ""
                    End Select
                End If

                Return ""
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Public Sub SetDate(ByVal d As Date)
            TransactionDate = d
            SettlementDate = d
        End Sub

        Public Function GenerateLogEntry() As String
            Return GenerateDetailedStatus()
        End Function

        ''' <summary>
        ''' Joins the summary name (run through StringProcessing.AddSpacesToPascalCase), Text,
        ''' ResponseCode and ReceiptNo in that order with " | ". For Text "Approved", code "08" and
        ''' no receipt number, the converted name is followed by " | Approved | 08". ConcatItems
        ''' drops blank parts, so no empty separators appear.
        ''' </summary>
        Public Function GenerateDetailedStatus() As String
            Dim messages As New List(Of String) From {StringProcessing.AddSpacesToPascalCase(SummaryCode.ToString, False), Text, ResponseCode, ReceiptNo}
            Return ConcatItems(messages)
        End Function

        Private Function ConcatItems(ByVal items As List(Of String)) As String
            Return String.Join(" | ", items.Where(Function(item) Not IsNullOrWhiteSpace(item)).ToList)
        End Function

        ''' <summary>
        ''' Searches the lower-cased Text, plus the mapped message for a numeric code, for keywords;
        ''' any match marks the failure as not retryable. Code "54" adds "credit card has expired",
        ''' which contains "expired", so the result is False. Code "51" adds "insufficient funds",
        ''' which matches nothing, so the result is True unless Text holds a keyword. With Text
        ''' Nothing and a non-numeric code, the search string is empty and the result is True.
        ''' </summary>
        Public Function IsRetryableFailure() As Boolean
            Dim lowerText As String = If(Text, "").ToLower

            Dim result As Integer
            If Int32.TryParse(ResponseCode, result) Then
                lowerText &= " " & ConvertPayWayCodeToMessage().ToLower
            End If

            Dim nonRetryableErrors As String() = New String() {"lost", "stolen", "expired", "invalid", "restricted", "no such number", "incorrect", "merchant account", "stored credit card"}
            Return Not nonRetryableErrors.Any(Function(p) lowerText.Contains(p))
        End Function

        ''' <summary>
        ''' Returns the most specific reason available: the mapped message for a numeric code, then
        ''' Text, then the spaced summary name. A numeric code with no mapping, such as "8", falls
        ''' through to Text.
        ''' </summary>
        Public Function GetFailureReasonText() As String
            Dim intResult As Integer
            If (Int32.TryParse(ResponseCode, intResult)) Then
                Dim failText As String = ConvertPayWayCodeToMessage()
                If Not IsNullOrWhiteSpace(failText) Then Return failText
            End If

            If Not IsNullOrWhiteSpace(Text) Then Return Text
            Return StringProcessing.AddSpacesToPascalCase(SummaryCode.ToString, False)
        End Function

    End Class
End Namespace
