Imports System.Threading

Module RateLimit
    Private Class Limit
        Public Property Description As String
        Public Property Interval As TimeSpan
        Public Property Max As Integer
        Sub New(desc As String, interval As TimeSpan, max As Integer)
            Me.Description = desc
            Me.Interval = interval
            Me.Max = max
        End Sub
    End Class

    ''' <summary>
    ''' Each window is checked on its own, so a call may wait for the minute limit and then again
    ''' for the day limit.
    ''' </summary>
    Private _limits As New List(Of Limit) From {
        New Limit("Minute", New TimeSpan(0, 1, 0), 60),
        New Limit("Day", New TimeSpan(1, 0, 0, 0), 5000)}
    Private Class CallItem
        Public Property [Date] As DateTime
        Public Property Description As String
        Sub New(desc As String)
            Me.Description = desc
            Me.Date = Now()
        End Sub
    End Class

    Private _callItems As New List(Of CallItem)

    Friend Sub ApplyRateLimit()
        ' NB: This code is executed synchronously, ie the current 'call' waits for delays

        _limits.ForEach(
            Sub(limit As Limit)
                ' the Xth call before this call (which isn't in _callItems yet)
                ' Call.Date - X is what GetNthFromEnd() returns
                ' Result window is that MValue.Date - X + Limit.Interval (should be in the past)
                ' If X calls ago + the time window is in the future, pause till then
                ' Eg 60 calls per minute:
                'Window is Now - X call + 1minute
                '60th call in the past minute
                'Window end is 1 min beyond the 60th previous call, ie it's still inside the 1st Minute
                '   ...so add a delay (taking slightly more than a minute can't be a problem)
                Dim prevCaller = GetNthFromEnd(limit.Max)
                ' With fewer than Max earlier calls recorded, this window cannot be full yet.
                If prevCaller Is Nothing Then Exit Sub
                Dim elapsed = Now() - prevCaller.Date
                ' Eg Max 60: if the 60th previous call was 40 seconds ago, diff is 40s - 60s =
                ' -20s, so the call sleeps 20 seconds.
                Dim diff = elapsed - limit.Interval
                If diff < TimeSpan.Zero Then
                    ' we are within the rate limit interval
                    System.Threading.Thread.Sleep(-diff)
                End If
            End Sub)
        ' Record the new call
        _callItems.Add(New CallItem(CallerName()))
    End Sub

    Private Function CallerName() As String
        ' Frame 0 is this method, 1 ApplyRateLimit, 2 RunSync, 3 RunSync's caller. Adding or
        ' removing a level changes which name is recorded.
        Return (New Diagnostics.StackTrace).GetFrame(3).GetMethod().Name
    End Function

    Private Function GetNthFromEnd(n As Integer) As CallItem
        Return (From ci In _callItems
                Order By ci.Date Descending).Skip(n - 1).Take(1).ElementAtOrDefault(0)
    End Function

End Module
