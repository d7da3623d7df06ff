''' <summary>
''' Sends the program's errors off to the error server through the shared ErrorReporter instance.
''' </summary>
Public Module Logging
    Public Sub ReportError(source As String, ex As Exception, Optional additionalInfo As String() = Nothing)
        ErrorReporter.ErrorReporterSingleton.GetInstance().SendError(source, ex, additionalInfo)
    End Sub
End Module
