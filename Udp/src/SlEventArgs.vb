Imports System.Collections.Specialized

''' <summary>
''' One practice-wide event: its type, the record it is about and named parameters. The wire form
''' (ToString) is "type|id|name=value&amp;..." with the type as its number and each name and value
''' URI-escaped; New(stringData) reads it back.
''' </summary>
Public Class SlEventArgs
    Inherits EventArgs

    Public ReadOnly Property Command As SlEventTypes
    Public ReadOnly Property Id As Guid
    Public ReadOnly Property Parameters As NameValueCollection

    Public Sub New(type As SlEventTypes, id As Guid, parameters As NameValueCollection)
        Command = type
        Me.Id = id
        Me.Parameters = If(parameters, New NameValueCollection)
    End Sub

    Public Sub New(stringData As String)
        Dim parts = stringData.Split({"|"c}, 3)
        Command = CType(Integer.Parse(parts(0)), SlEventTypes)
        Id = If(parts.Length > 1 AndAlso parts(1) <> "", Guid.Parse(parts(1)), Guid.Empty)
        Parameters = New NameValueCollection
        If parts.Length < 3 OrElse parts(2) = "" Then Return
        For Each pair In parts(2).Split("&"c)
            Dim nv = pair.Split({"="c}, 2)
            Parameters.Add(Uri.UnescapeDataString(nv(0)), If(nv.Length > 1, Uri.UnescapeDataString(nv(1)), Nothing))
        Next
    End Sub

    Public Overrides Function ToString() As String
        Dim pairs = From name In Parameters.AllKeys
                    From value In If(Parameters.GetValues(name), {Nothing})
                    Select If(value Is Nothing, Uri.EscapeDataString(name), $"{Uri.EscapeDataString(name)}={Uri.EscapeDataString(value)}")
        Return $"{CInt(Command)}|{Id}|{String.Join("&", pairs)}"
    End Function
End Class
