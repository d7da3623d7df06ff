Imports DAL

''' <summary>
''' The daily file log: one file per product and day under SpecialDirs.Logs, the same folder and
''' naming as DAL's own log. When includeSource is set, the calling method found skipFrames up the
''' stack is written with the entry. Logging never throws to the caller.
''' </summary>
Public Module ErrorLogger
    Private ReadOnly LogLock As New Object

    Public Sub LogToFile(product As String, subject As String, ex As Exception, additionalInfo As String(), includeSource As Boolean)
        Write(product, subject, includeSource, 2, Nothing, ex, additionalInfo)
    End Sub

    Public Sub LogToFile(product As String, subject As String, message As String, additionalInfo As String(), includeSource As Boolean)
        Write(product, subject, includeSource, 2, message, Nothing, additionalInfo)
    End Sub

    Public Sub LogToFile(product As String, ex As Exception, additionalInfo As String(), includeSource As Boolean, skipFrames As Integer)
        Write(product, ex?.Message, includeSource, skipFrames, Nothing, ex, additionalInfo)
    End Sub

    Public Sub LogToFile(product As String, message As String, additionalInfo As String(), includeSource As Boolean, skipFrames As Integer)
        Write(product, message, includeSource, skipFrames, Nothing, Nothing, additionalInfo)
    End Sub

    ''' <summary>
    ''' "Type.Method" of the method skipFrames up the stack; frame 0 is this function.
    ''' </summary>
    Public Function GetSourceName(skipFrames As Integer) As String
        Dim method = New StackFrame(skipFrames, False).GetMethod()
        If method Is Nothing Then Return "Unknown"
        Return $"{method.DeclaringType?.Name}.{method.Name}"
    End Function

    ''' <summary>
    ''' An exception entry always carries the additional info block (with the process line); a
    ''' message entry only when info was given.
    ''' </summary>
    Private Sub Write(product As String, subject As String, includeSource As Boolean, skipFrames As Integer, message As String, ex As Exception, additionalInfo As String())
        Try
            Dim sb As New Text.StringBuilder
            sb.Append($"{Now:yyyy-MM-dd HH:mm:ss.fff} {subject}")
            If includeSource Then sb.Append($" [{GetSourceName(skipFrames + 1)}]")
            sb.AppendLine()
            If Not String.IsNullOrEmpty(message) Then sb.AppendLine(message)
            If ex IsNot Nothing Then sb.AppendLine(ErrorLogUtil.ExceptionToString(ex))
            If ex IsNot Nothing OrElse additionalInfo IsNot Nothing Then sb.Append(ErrorLogUtil.AdditionalInfoToString(additionalInfo))
            SyncLock LogLock
                IO.File.AppendAllText(FileUtils.GetSpecialDir(FileUtils.SpecialDirs.Logs, $"{Now:yyyyMMdd} {product}.txt"), sb.ToString())
            End SyncLock
        Catch
        End Try
    End Sub
End Module
