Namespace Models
<TableName("TableCallingTones")>
Public Class TableCallingTone
    Inherits ObjectCrud(Of TableCallingTone)

    Private Const TableName As String = "TableCallingTones"

    Public Property Extension As String
    Public Property Filename As String
    Public Property ModifiedUtc As DateTime
    Public Property Name As String
    Public Property TableCallingToneID As Guid

    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub

    Public Sub New()
        MyBase.New(TableName)
        TableCallingToneID = Guid.NewGuid
    End Sub

    ' File code is very different to other objects' BLOBS - files are placed in cache then copied in one go when required
    ' The files can be large and numerous so don't really fit into the cache+LRU+immediate sync as for other objects

    Public Function GetFilename() As String ' Full pathname relative to cache folder
        ' Extension must match the one used in MoveFileIn, or the name will not find the cached
        ' file.
        Return FileUtils.GetCacheFilename(ModifiedUtc, FileUtils.KeyRoots.SoundsCallingTones, TableCallingToneID, Extension)
    End Function

    Public Sub RemoveFile()
        FileUtils.DeleteCacheFile(FileUtils.KeyRoots.SoundsCallingTones, TableCallingToneID, Extension)
    End Sub

    ''' <summary>
    ''' By default the source is copied and left in place; pass deleteSrcFile to remove it.
    ''' </summary>
    Public Sub MoveFileIn(src As String, Optional deleteSrcFile As Boolean = False)
        ' Extension is set from the source before caching. GetFilename and RemoveFile depend on
        ' it, so it must be saved with the row.
        Extension = IO.Path.GetExtension(src).Trim
        FileUtils.AddFileToCache(src,
                                 deleteSrcFile,
                                 FileUtils.KeyRoots.SoundsCallingTones,
                                 TableCallingToneID,
                                 Extension)
    End Sub

End Class
End Namespace
