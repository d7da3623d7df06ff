' Holds an API key and status that round-trip through JSON: the constructor reads them from a JSON
' string and ToString writes them back.
Imports Newtonsoft.Json

Public Class MedipassSettings
    Sub New(settings As String)
        If String.IsNullOrWhiteSpace(settings) Then
            SetDefaults()
        Else
            Try
                Dim m = JsonConvert.DeserializeObject(Of MedipassSettings)(settings)
                Me.ApiKey = m.ApiKey
                Me.Status = m.Status
            Catch
                SetDefaults()
            End Try
        End If
    End Sub
    Private Sub SetDefaults()
        Status = "pending"
        ApiKey = ""
    End Sub

    Property ApiKey As String
    Property Status As String

    Public Overrides Function ToString() As String
        Return JsonConvert.SerializeObject(Me)
    End Function
End Class
