''' <summary>
''' Contract for a cache of T values addressed by a string id list or an object key; lookups take a
''' maximum age in seconds and return Cache(Of T).ResponseObject.
''' </summary>
Public Interface ICache(Of T)
    Sub SetObject(ids As List(Of String), value As T)
    Sub SetObject(key As Object, value As T)

    Function GetObject(ids As List(Of String), maxAgeSec As Integer) As Cache(Of T).ResponseObject
    Function GetObject(key As Object, maxAgeSec As Integer, Optional newFromKey As Boolean = True) As Cache(Of T).ResponseObject

    Sub Reset()
End Interface
