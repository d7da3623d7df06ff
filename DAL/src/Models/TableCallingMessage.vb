' Represents a per-table calling message whose .wav audio sits in the file cache under the
' calling-messages root, keyed by TableCallingMessageID. GetFilename, UpdateWavFile and
' DeleteWavFile all pass the same root, id and extension, so they address the same cached file.
Namespace Models
<TableName("TableCallingMessages")>
Public Class TableCallingMessage
    Inherits ObjectCrud(Of TableCallingMessage)

    Private Const TableName As String = "TableCallingMessages"

    Public Property Active As Boolean
    Public Property Message As String
    Public Property ModifiedUtc As DateTime
    Public Property TableCallingMessageID As Guid
    Public Property TableID As Guid

    ' Meta
    Private Const Extn As String = ".wav"

    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub

    Public Sub New()
        ' Unlike the other constructors, this one leaves TableCallingMessageID unset, so set it
        ' before using the file methods, which key on it.
        MyBase.New(TableName)
    End Sub

    Public Function GetFilename() As String
        ' ModifiedUtc is passed into the cache name, so the path follows the row's last
        ' modification time.
        Return FileUtils.GetCacheFilename(ModifiedUtc, FileUtils.KeyRoots.SoundsCallingMessages, TableCallingMessageID, Extn)
    End Function

    Public Sub UpdateWavFile(src As String)
        FileUtils.AddFileToCache(src, False, FileUtils.KeyRoots.SoundsCallingMessages, TableCallingMessageID, Extn)
    End Sub

    Public Sub DeleteWavFile()
        FileUtils.DeleteCacheFile(FileUtils.KeyRoots.SoundsCallingMessages, TableCallingMessageID, Extn)
    End Sub

    Public Shared Sub SaveDataTableChanges(dt As DataTable)
        ChangeSet.SaveDataTableChanges(Of TableCallingMessage)(dt, TableName)
    End Sub

End Class
End Namespace
