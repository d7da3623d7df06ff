''' <summary>
''' The gateway the application uses. Initialize builds the live or the test gateway from the
''' credentials; Proxy is that gateway.
''' </summary>
Public NotInheritable Class Renvodex
    Public Shared Property Proxy As IRenvodex

    Public Shared Sub Initialize(creds As Creds, conSldb As String)
        If creds.ConnectionType = Creds.CredsType.Test Then
            Proxy = New RenvodexTest(creds)
        Else
            Proxy = New RenvodexLive(creds, conSldb)
        End If
    End Sub
End Class
