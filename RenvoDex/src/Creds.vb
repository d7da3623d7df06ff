''' <summary>
''' The account's InterLink credentials and which endpoint they belong to.
''' </summary>
Public Class Creds
    Public Enum CredsType
        Live
        Test
    End Enum

    Public Property AccountId As Integer
    Public Property ClientId As Integer
    Public Property Password As String
    Public Property ConnectionType As CredsType
End Class
