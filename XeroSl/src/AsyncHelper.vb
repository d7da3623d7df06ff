' Runs asynchronous API calls to completion on the calling thread, passing each one through
' ApplyRateLimit first.
Imports System.Threading
Imports System.Threading.Tasks

Module AsyncHelper
    Private ReadOnly _taskFactory As TaskFactory _
        = New TaskFactory(CancellationToken.None,
                          TaskCreationOptions.None,
                          TaskContinuationOptions.None,
                          TaskScheduler.Default)

    Friend Function RunSync(Of TResult)(func As Func(Of Task(Of TResult))) As TResult
        ' avoid rate issues
        ApplyRateLimit()

        ' StartNew on the default scheduler runs func on a pool thread, so its awaits don't resume
        ' on the caller's context. Unwrap exposes the inner task, and GetResult blocks, rethrowing
        ' the original exception rather than an AggregateException.
        Return _taskFactory.StartNew(func).Unwrap().GetAwaiter().GetResult()
    End Function

    Friend Sub RunSync(func As Func(Of Task))
        ' avoid rate issues
        ApplyRateLimit()

        _taskFactory.StartNew(func).Unwrap().GetAwaiter().GetResult()
    End Sub

End Module
