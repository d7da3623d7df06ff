' Maps a row of the IpAddresses table to properties that record an instance, its address, port,
' pid and last connection time. The constructors pass a row, or nothing, to the base class.
Namespace Models
<TableName("IpAddresses")>
Public Class IpAddress : Inherits ObjectCrud(Of IpAddress)

    Private Const TableName As String = "IpAddresses"

    Public Property ID As Integer
    Public Property InstanceID As Guid
    Public Property InstanceName As String
    Public Property IPAddress As String
    Public Property LastConnected As Date
    Public Property pid As Integer
    Public Property Port As Integer

    Public Sub New(dr As Object)
        MyBase.New(dr, TableName)
    End Sub
    Public Sub New()
        MyBase.New(TableName)
    End Sub

End Class
End Namespace
