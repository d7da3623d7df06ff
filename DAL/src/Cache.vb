''' <summary>
''' Holds Cache(Of T), so that it is reached both as Cache(Of T) and as Crud.Cache(Of T).
''' </summary>
Public Module Crud
    ''' <summary>
    ''' Time-stamped values by key. An entry younger than maxAgeSec is served from memory; on a miss
    ''' with newFromKey the value is built with New T(key), such as a model loaded by id, and
    ''' stored. A key that T cannot be built from gives Nothing, not an error.
    ''' </summary>
    Public Class Cache(Of T)
        Implements ICache(Of T)

        Public Class ResponseObject
            Public Property InCache As Boolean
            Public Property Value As T
        End Class

        Private Class Entry
            Public Value As T
            Public StoredUtc As Date
        End Class

        Private ReadOnly _entries As New Dictionary(Of Object, Entry)
        Private ReadOnly _lock As New Object

        Private Shared Function KeyOf(ids As List(Of String)) As String
            Return String.Join(vbTab, ids)
        End Function

        Public Sub SetObject(ids As List(Of String), value As T) Implements ICache(Of T).SetObject
            SetObject(KeyOf(ids), value)
        End Sub

        Public Sub SetObject(key As Object, value As T) Implements ICache(Of T).SetObject
            SyncLock _lock
                _entries(key) = New Entry With {.Value = value, .StoredUtc = Date.UtcNow}
            End SyncLock
        End Sub

        Public Function GetObject(ids As List(Of String), maxAgeSec As Integer) As ResponseObject Implements ICache(Of T).GetObject
            Return GetObject(KeyOf(ids), maxAgeSec, False)
        End Function

        Public Function GetObject(key As Object, maxAgeSec As Integer, Optional newFromKey As Boolean = True) As ResponseObject Implements ICache(Of T).GetObject
            Dim e As Entry = Nothing
            SyncLock _lock
                ' maxAgeSec of 0 or less never serves from memory.
                If maxAgeSec > 0 AndAlso key IsNot Nothing AndAlso _entries.TryGetValue(key, e) AndAlso
                   (Date.UtcNow - e.StoredUtc).TotalSeconds < maxAgeSec Then
                    Return New ResponseObject With {.InCache = True, .Value = e.Value}
                End If
            End SyncLock

            Dim res As New ResponseObject
            If Not newFromKey OrElse key Is Nothing Then Return res
            Dim ctor = GetType(T).GetConstructor({key.GetType()})
            If ctor Is Nothing Then Return res
            Try
                res.Value = DirectCast(ctor.Invoke({key}), T)
            Catch
                ' Not found or not loadable: the caller gets Nothing.
                Return res
            End Try
            SetObject(key, res.Value)
            Return res
        End Function

        Public Sub Reset() Implements ICache(Of T).Reset
            SyncLock _lock
                _entries.Clear()
            End SyncLock
        End Sub
    End Class
End Module
