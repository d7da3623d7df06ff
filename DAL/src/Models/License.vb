' Holds the practice's license state, which SystemSettings keeps encrypted and which is decoded
' into dates, a status string and a SKU. GetLicense builds the instance: the constructor reads the
' practice id, and then either first-time setup writes fresh values or the stored ones are
' decrypted. GetStatus derives the effective status from the stored status and the days since
' LastCheckDate, and Save encrypts everything back.
Imports SlClient

Namespace Models
Public Class License
    Public Enum Statuses
        Temporary
        Active
        [ReadOnly]
        PendingReadOnly
    End Enum


    Public Property StatusDate As Date
    Public Property LastCheckDate As Date
    Public Property Sku As IxmenexSku
    Public Property PracticeId As Guid

    Private _ssStatus As String
    Private ReadOnly _ss As SystemSettings
    Const MaxDaysToReadOnly As Integer = 14


    Public Function GetStatus() As Statuses

        ' Only the stored text "Active" can yield a status that is not read-only; "Read Only", an
        ' empty value or any other text gives ReadOnly.
        Select Case _ssStatus
            Case "Active"
                Dim d = GetDaysSinceChecked()
                ' Example: a check 15 days ago gives ReadOnly, 5 days gives PendingReadOnly, and 2
                ' days gives Active or Temporary.
                If d > MaxDaysToReadOnly Then
                    Return Statuses.ReadOnly
                End If
                If d > 3 Then
                    Return Statuses.PendingReadOnly
                End If
                ' A status date that is unset or can't be decoded leaves StatusDate at its
                ' default, which reads as Temporary.
                Return If(StatusDate = Nothing, Statuses.Temporary, Statuses.Active)
            Case Else
                Return Statuses.ReadOnly
        End Select
    End Function

    Public Shared Function GetLicense() As License
        Dim license1 As New License

        With license1
            If .PracticeId = Guid.Empty Then
                .InitForFirstTime()
                Return license1
            End If
            .InitFromSystemSettings()
        End With
        Return license1
    End Function

    Private Sub New()
        _ss = New SystemSettings(True)
        PracticeId = _ss.PracticeID

    End Sub


    Private Sub InitForFirstTime()
        PracticeId = Guid.NewGuid
        Sku = IxmenexSku.Unlimited
        _ssStatus = "Active"
        LastCheckDate = Now
        Save()
        ' Stamps all three maintenance dates with the database time, so no maintenance is due
        ' right after setup.
        DatabaseUtils.ExecuteNonQuery("UPDATE Maintenance SET Daily = GetDate(), Weekly = GetDate(), Monthly = GetDate()", 30, False)

    End Sub

    Private Sub InitFromSystemSettings()
        LastCheckDate = DateFromEncryptedDate(_ss.EncryptedCheckDate)
        _ssStatus = Encryption.Encryption.TripleDesDecode(_ss.EncryptedStatus)
        StatusDate = DateFromEncryptedDate(_ss.EncryptedDateOfStatus)
        If String.IsNullOrWhiteSpace(_ss.SLModule) Then
            Sku = IxmenexSku.Express
        Else
            Dim module1 = _ss.SLModule
            Dim skuString = Encryption.Encryption.TripleDesDecode(module1)
            Dim newSku = Sku
            [Enum].TryParse(skuString, newSku)
            Sku = newSku
        End If
        PracticeId = _ss.PracticeID
    End Sub

    Private Function DateFromEncryptedDate(encryptedDate As String) As Date
        Try
            Dim datestring = Encryption.Encryption.TripleDesDecode(encryptedDate)
            ' "u" matches the format that Save writes, so dates round-trip; any decrypt or parse
            ' failure gives the default Date.
            Return Date.ParseExact(datestring, "u", System.Globalization.CultureInfo.InvariantCulture)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Sub SetStatus(stringStatus As String)
        _ssStatus = stringStatus
    End Sub

    Private Function StatusAsString(myStatus As Statuses)
        ' PendingReadOnly and Temporary are saved as "Active", so on the next load they are worked
        ' out again from the dates.
        Select Case myStatus
            Case Statuses.ReadOnly
                Return "Read Only"
            Case Else
                Return "Active"
        End Select
    End Function


    Private Function GetDaysSinceChecked() As Integer
        ' Only whole days count: 3 days 23 hours gives 3, which is not yet past the limit of 3 for
        ' PendingReadOnly.
        Return Now.Subtract(LastCheckDate).Days
    End Function

    Public Function DaysToReadOnly()
        ' Example: a check 10 days ago gives 4, and the result goes negative once the 14-day limit
        ' has passed.
        Return MaxDaysToReadOnly - GetDaysSinceChecked()
    End Function

    Public Function IsReadOnly() As Boolean
        Return (GetStatus() = Statuses.ReadOnly)
    End Function


    Public Sub Save()
        ' The saved status comes from GetStatus, so a ReadOnly result is written as "Read Only"
        ' and stays read-only on later loads until SetStatus changes it.
        _ss.EncryptedStatus = Encryption.Encryption.TripleDesEncode(StatusAsString(GetStatus()))
        _ss.EncryptedDateOfStatus = Encryption.Encryption.TripleDesEncode(StatusDate.ToString("u"))
        _ss.EncryptedCheckDate = Encryption.Encryption.TripleDesEncode(LastCheckDate.ToString("u"))
        _ss.SLModule = Encryption.Encryption.TripleDesEncode(Sku.ToString)
        _ss.PracticeID = PracticeId
        _ss.Save(True)

    End Sub

End Class
End Namespace
