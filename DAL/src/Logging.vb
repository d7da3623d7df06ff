''' <summary>
''' Appends messages, one at a time under a shared lock, to a log file for each day named by the
''' date, ignoring write failures; LogException adds the exception message and stack trace.
''' </summary>
Module Logging
    Private ReadOnly LogLock As New Object

    Friend Sub LogMessage(msg As String)
        Try
            SyncLock LogLock
                Dim logFilePath = FileUtils.GetSpecialDir(FileUtils.SpecialDirs.Logs, $"{Now:yyyyMMdd} DAL.txt")
                IO.File.AppendAllText(logFilePath, $"{msg}{vbCrLf}")
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub

    Friend Sub LogException(ex As Exception, Optional msg As String = Nothing)
        LogMessage($"{msg}: exception: {ex.Message}{vbCrLf}{ex.StackTrace}")
    End Sub
End Module
