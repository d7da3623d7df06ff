' The program's FileCache library, which the repository does not hold, written here from its
' callers in FileUtils. Files are kept in the practice's data storage folder under their keys
' ("Images/{id}.jpg"); cloud storage is not part of this build.
Imports System.IO

Namespace Global.FileCache
    Public Class FileCache
        Private Shared _root As String

        Public Class PutResult
            Public Property ModifiedUtc As Date
            Public Property CacheFilename As String
        End Class

        Public Shared Sub InitFileCache(practiceId As Guid, isCloud As Boolean, dataStoragePath As String,
                                        awsRegion As String, awsBucket As String, awsId As String, awsSecret As String)
            If isCloud Then Throw New NotSupportedException("Cloud file storage is not available in this build.")
            If Not Directory.Exists(dataStoragePath) Then Throw New DirectoryNotFoundException($"Data storage path '{dataStoragePath}' does not exist.")
            _root = dataStoragePath
        End Sub

        Private Shared Function PathOf(key As String) As String
            If _root Is Nothing Then Throw New InvalidOperationException("The file cache is not initialised.")
            Return Path.Combine(_root, key.Replace("/"c, Path.DirectorySeparatorChar))
        End Function

        ''' <summary>
        ''' Copies src into the store under key, replacing any earlier file, and returns its path and
        ''' modification time.
        ''' </summary>
        Public Shared Function PutFileSync(src As String, key As String) As PutResult
            Dim fn = PathOf(key)
            Directory.CreateDirectory(Path.GetDirectoryName(fn))
            File.Copy(src, fn, True)
            File.SetLastWriteTimeUtc(fn, Date.UtcNow)
            Return New PutResult With {.CacheFilename = fn, .ModifiedUtc = File.GetLastWriteTimeUtc(fn)}
        End Function

        ''' <summary>
        ''' The local path of the file for key. The store is local, so its copy is always the newest
        ''' one. Throws when there is no such file.
        ''' </summary>
        Public Shared Function GetFileSync(dbModifiedUtc As Date, key As String) As String
            Dim fn = PathOf(key)
            If Not File.Exists(fn) Then Throw New FileNotFoundException($"No file in the cache for '{key}'.", fn)
            Return fn
        End Function

        Public Shared Function SourceFileExists(key As String) As Boolean
            Return File.Exists(PathOf(key))
        End Function

        Public Shared Sub DeleteFileSync(key As String)
            Dim fn = PathOf(key)
            If File.Exists(fn) Then File.Delete(fn)
        End Sub
    End Class
End Namespace
