' Represents a Sounds table row whose audio is kept as a .wav file in the file cache, keyed by
' SoundsID under the sounds root. GetFilename builds the cache path from ModifiedUtc and the id,
' and UpdateWavFile copies a source file into the cache under that same root, id and extension.
Imports DAL.MyDateAndTime
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace Models
<TableName("Sounds")>
Public Class Sound
    Inherits ObjectCrud(Of Sound)

    Private Const TableName As String = "Sounds"

    Public Property Active As Boolean
    Public Property Location As String
    Public Property ModifiedUtc As DateTime
    Public Property [Module] As String
    Public Property Name As String
    Public Property SoundsID As System.Guid

    ' Meta
    Private Const Extn As String = ".wav"

    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub

    Public Sub New()
        MyBase.New(TableName)
        SoundsID = Guid.NewGuid()
    End Sub

    Public Function GetFilename() As String
        Return FileUtils.GetCacheFilename(ModifiedUtc, FileUtils.KeyRoots.SoundsFingerprint, SoundsID, Extn)
    End Function

    Public Sub UpdateWavFile(src As String)
        ' The False argument keeps the source file in place, just as MoveFileIn passes its
        ' deleteSrcFile flag in this position.
        FileUtils.AddFileToCache(src, False, FileUtils.KeyRoots.SoundsFingerprint, SoundsID, Extn)
    End Sub

    Public Shared Function GetOneByName(name As String) As Sound
        ' Single quotes are doubled so a name such as O'Brien stays inside the SQL string literal.
        Return GetOne($"Name = '{name?.Replace("'", "''")}'", Nothing)
    End Function

    Public Shared Sub SaveDataTableChanges(dt As DataTable)
        ChangeSet.SaveDataTableChanges(Of Sound)(dt, TableName)
    End Sub

End Class

End Namespace
