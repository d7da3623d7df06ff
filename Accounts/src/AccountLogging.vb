''' <summary>
''' Hands Accounts' errors to the program's error reporter, with any extra lines of detail.
''' </summary>
Public Module AccountLogging
    Public Sub SendError(source As String, ex As Exception, ParamArray info() As String)
        ErrorReporter.ErrorReporterSingleton.GetInstance().SendError(source, ex, info)
    End Sub
End Module
