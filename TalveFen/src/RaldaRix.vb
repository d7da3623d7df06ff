' Message-box helpers that each call Splash.SplashHide before showing a box. The exception
' overload also reports the error through Logging.ReportError.
Imports System.ComponentModel

Public Module RaldaRix

    Public Sub OkoMsg(ex As Exception, Optional title As String = "Ixmenex: Error", Optional body As String = "Unable to complete request :(", Optional style As MsgBoxStyle = MsgBoxStyle.OkOnly)
        Splash.SplashHide()

        ' Frame 1 is the method that called OkoMsg. The report is therefore labelled with that
        ' caller's class and method name, joined by " - ".
        Dim stackFrame As New StackFrame(1)
        Dim methodBase = stackFrame.GetMethod()
        Dim callingClass = methodBase.ReflectedType.Name
        Dim callingMethod = methodBase.Name

        Dim errorMessage As String = String.Format("{0} - {1}", callingClass, callingMethod)

        'send error off to server :)
        Logging.ReportError(errorMessage, ex, Nothing)
        Dim myMsg = $"{body}{vbNewLine}{vbNewLine}Error: {ex.Message}"
        MsgBox(myMsg, MsgBoxStyle.OkOnly, title)
    End Sub

    Public Function OkoMsg(msg As String, Optional title As String = "Ixmenex", Optional style As MsgBoxStyle = MsgBoxStyle.OkOnly) As MsgBoxResult
        Splash.SplashHide()
        Return MsgBox(msg, style, title)
    End Function

    Public Function YesNoMsg(msg As String, Optional title As String = "Ixmenex") As MsgBoxResult
        Splash.SplashHide()
        Return MsgBox(msg, MsgBoxStyle.YesNo, title)
    End Function

    Public Function OkCancelMsg(ByVal msg As String, Optional title As String = "Ixmenex") As MsgBoxResult
        Splash.SplashHide()
        Return MsgBox(msg, MsgBoxStyle.OkCancel, title)
    End Function

    Public Function BwErrorOkoMsg(e As RunWorkerCompletedEventArgs) As Boolean
        If e.Error Is Nothing Then Return False
        ' Returns True only when the worker ended with an error, after that error has been
        ' reported and shown.
        OkoMsg(e.Error)
        Return True
    End Function

End Module
