' Maps rows of the Microtics table to objects holding a text value and a Random flag, using
' ObjectCrud for loading and saving. New instances get a fresh id, and GetCachedMicrotic serves
' copies from a shared cache no older than maxAgeSec seconds (default 10).
Imports System.Data.SqlClient
Imports Newtonsoft.Json.Linq

Namespace Models
<TableName("Microtics")>
Public Class Microtic
    Inherits ObjectCrud(Of Microtic)

    Private Const TableName As String = "Microtics"
    Private Shared ReadOnly _cache As New Cache(Of Microtic)

    Public Property MicroTic As String
    Public Property MicroTicID As Guid
    Public Property Random As Boolean


    Public Sub New(drOrId)
        MyBase.New(drOrId, TableName)
    End Sub

    Public Sub New
        MyBase.New(TableName)
        MicroTicID = Guid.NewGuid
    End Sub

    Public Shared Function GetCachedMicrotic(id As Guid, Optional maxAgeSec As Integer = 10) As Microtic
        Return _cache.GetObject(id, maxAgeSec, True).Value
    End Function

End Class
End Namespace
