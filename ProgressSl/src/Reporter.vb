Imports System.ComponentModel

''' <summary>
''' Counts work done out of a known total and raises ProgressChanged with the percentage
''' whenever the count moves.
''' </summary>
Public Class Reporter
    Public Event ProgressChanged(status As ProgressChangedEventArgs)

    Private ReadOnly _total As Integer
    Private _current As Integer

    Public Sub New(total As Integer)
        _total = total
    End Sub

    Public Sub IncrementProgress()
        SetProgress(_current + 1)
    End Sub

    Public Sub SetProgress(current As Integer)
        _current = current
        Dim percent = If(_total <= 0, 100, CInt(_current * 100L \ _total))
        RaiseEvent ProgressChanged(New ProgressChangedEventArgs(percent, $"{_current} of {_total}"))
    End Sub
End Class
