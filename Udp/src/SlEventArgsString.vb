' Wraps an SlEventArgs as its string form for serialization and rebuilds it through the
' SlEventArgs string constructor.
Imports Newtonsoft.Json

Public Class SlEventArgsString
    Public Property StringData As String

    Public Sub New()
        'for serialization
    End Sub

    Public Sub New(args As SlEventArgs)
        StringData = args.ToString
    End Sub

    Public Function GetArgs() As SlEventArgs
        Return New SlEventArgs(StringData)
    End Function
End Class
