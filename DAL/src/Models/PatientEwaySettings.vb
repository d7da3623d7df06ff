Namespace Models
''' <summary>
''' A patient's eWay token and masked card for one bank account, kept as JSON in their
''' PatientPayerSettings row of type eWay.
''' </summary>
Public Class PatientEwaySettings
    Private _row As PatientPayerSetting

    Public Property Token As String
    Public Property Number As String
    Public Property Name As String
    Public Property ExpiryMonth As Integer
    Public Property ExpiryYear As Integer

    ''' <summary>
    ''' The settings, created empty and saved when the patient has none for the account.
    ''' </summary>
    Public Shared Function GetOne(patientId As Guid, bankAccountId As Guid) As PatientEwaySettings
        Dim row = PatientPayerSetting.GetOrCreateOne(patientId, bankAccountId, PatientPayerSetting.PatientPayerTypes.eWay)
        Dim settings = row.GetJson(Of PatientEwaySettings)()
        settings._row = row
        Return settings
    End Function

    Public Sub Save()
        _row.SaveJson(Me)
    End Sub
End Class
End Namespace
