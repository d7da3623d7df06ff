' Wraps a value with the short name of its type, so that JSON read back can be checked against the
' type the reader expects.
Imports Newtonsoft.Json

Public Class Payload(Of T)
    <JsonProperty("dataType")>
    Public Property DataType As String
    <JsonProperty("data")>
    Public Property Data As T

    Public Sub New(obj As T)
        Data = obj
        DataType = GetType(T).Name
    End Sub

    Public Shared Function FromJson(ByVal json As String) As T
        Dim converted As Payload(Of T) = JsonConvert.DeserializeObject(Of Payload(Of T))(json)
        ' A name mismatch yields Nothing rather than an error.
        If converted.DataType = GetType(T).Name Then
            Return converted.Data
        Else
            Return Nothing
        End If
    End Function
End Class
