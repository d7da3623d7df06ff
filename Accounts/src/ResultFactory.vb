''' <summary>
''' Holds a function whose result is made only when Invoke is called, each call anew.
''' </summary>
Friend Class ResultFactory(Of T)
    Private ReadOnly _make As Func(Of T)

    Public Sub New(make As Func(Of T))
        _make = make
    End Sub

    Public Function Invoke() As T
        Return _make()
    End Function
End Class
