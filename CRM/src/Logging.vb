Module Logging
    Private Const ProductName As String = "CRM"

    ''' <summary>
    ''' Errors whose messages hold one of the items are only written to the file log; every other error is also
    ''' reported.
    ''' </summary>
    Public Sub ReportOrLog(ex As Exception, ParamArray items As String())
        If Not ErrorReporter.ErrorLogUtil.IgnoreExceptions(ex, items) Then
            ErrorReporter.ErrorReporterSingleton.GetInstance().SendError(ex, Nothing, 4)
        End If
        ErrorReporter.ErrorLogger.LogToFile(ProductName, ex, Nothing, True, 3)
    End Sub
End Module
