Imports System.IO

''' <summary>
''' A cached file copied out for an outside program to edit. Each time the copy is saved it goes
''' back into the cache, and UploadComplete tells whether that worked.
''' </summary>
Public Class FileEdit
    Implements IDisposable

    Public Event UploadComplete(success As Boolean)
    Public ReadOnly Property EditingFilename As String

    Private ReadOnly _keyRoot As FileUtils.KeyRoots
    Private ReadOnly _id As Guid
    Private ReadOnly _extn As String
    Private ReadOnly _watcher As FileSystemWatcher

    Private Sub New(editingFilename As String, keyRoot As FileUtils.KeyRoots, id As Guid, extn As String)
        Me.EditingFilename = editingFilename
        _keyRoot = keyRoot
        _id = id
        _extn = extn
        _watcher = New FileSystemWatcher(Path.GetDirectoryName(editingFilename), Path.GetFileName(editingFilename)) With {
            .NotifyFilter = NotifyFilters.LastWrite Or NotifyFilters.Size}
        AddHandler _watcher.Changed, AddressOf Upload
        _watcher.EnableRaisingEvents = True
    End Sub

    ''' <summary>
    ''' Nothing when the cache has no such file.
    ''' </summary>
    Public Shared Function GetFileForEditing(dbModifiedUtc As DateTime, keyRoot As FileUtils.KeyRoots, id As Guid, extn As String) As FileEdit
        Dim fn = FileUtils.GetTempFileFromCache(dbModifiedUtc, keyRoot, id, extn)
        If fn Is Nothing Then Return Nothing
        Return New FileEdit(fn, keyRoot, id, extn)
    End Function

    Private Sub Upload(sender As Object, e As FileSystemEventArgs)
        Dim success As Boolean
        Try
            FileUtils.AddFileToCache(EditingFilename, False, _keyRoot, _id, _extn)
            success = True
        Catch ex As Exception
            Logging.LogException(ex, $"FileEdit - upload of {EditingFilename}")
        End Try
        RaiseEvent UploadComplete(success)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _watcher.Dispose()
    End Sub
End Class
