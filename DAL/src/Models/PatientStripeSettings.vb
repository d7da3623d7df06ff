Namespace Models
''' <summary>
''' A patient's Stripe customer and saved card for one bank account, kept as JSON in their
''' PatientPayerSettings row of type stripe.
''' </summary>
Public Class PatientStripeSettings
    Private _row As PatientPayerSetting

    Public Property Id As String
    Public Property Name As String
    Public Property Email As String
    Public Property Card As CardDetails

    ''' <summary>
    ''' A saved card, shown masked. Cards with the same number and expiry are equal, so copies of
    ''' one card count once; they sort by expiry, then number.
    ''' </summary>
    Public Class CardDetails
        Implements IComparable(Of CardDetails)

        Public Property Id As String
        Public Property Number As String
        Public Property ExpMonth As Integer
        Public Property ExpYear As Integer
        Public Property IsStripeDefault As Boolean

        Public Function Last4() As String
            Return StringProcessing.MyTrim(Number, 4, True)
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other = TryCast(obj, CardDetails)
            Return other IsNot Nothing AndAlso Number = other.Number AndAlso ExpMonth = other.ExpMonth AndAlso ExpYear = other.ExpYear
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return $"{Number}|{ExpMonth}|{ExpYear}".GetHashCode()
        End Function

        Public Function CompareTo(other As CardDetails) As Integer Implements IComparable(Of CardDetails).CompareTo
            If other Is Nothing Then Return 1
            Dim c = (ExpYear * 100 + ExpMonth).CompareTo(other.ExpYear * 100 + other.ExpMonth)
            Return If(c <> 0, c, String.Compare(Number, other.Number, StringComparison.Ordinal))
        End Function
    End Class

    ''' <summary>
    ''' The settings, created empty and saved when the patient has none for the account.
    ''' </summary>
    Public Shared Function GetOne(patientId As Guid, bankAccountId As Guid) As PatientStripeSettings
        Dim row = PatientPayerSetting.GetOrCreateOne(patientId, bankAccountId, PatientPayerSetting.PatientPayerTypes.stripe)
        Dim settings = row.GetJson(Of PatientStripeSettings)()
        settings._row = row
        Return settings
    End Function

    Public Sub Save()
        _row.SaveJson(Me)
    End Sub
End Class
End Namespace
