Imports System.IO
Imports System.Net

Partial Public Class FtpTransfer
    Private Const FtpUrl As String = "ftp.example"
    Private Const FtpSubFolder As String = "ftp-sbr"
    Private Const FtpUn As String = "report_uploader"
    Private Const FtpPw As String = "<FTP_PASSWORD>"

    Public Event ReportProgress(message As String)
    Public Property CancelProcess As Boolean = False

    Public Function UploadToIxmenex(filename As String) As String
        ' Only the file name part of the local path is used, so files with the same name from
        ' different folders get the same remote URI.
        Dim uri = $"ftp://{FtpUrl}/{FtpSubFolder}/{Path.GetFileName(filename)}"
        Return UploadToFtp(uri, filename)
    End Function

    ' Some FTP servers drop the data channel right after a 226/250 reply (common with IPv6),
    ' which causes System.Net.FtpWebResponse.Close() to throw. The file transfer is already
    ' complete at that point, so benign completion-phase errors are treated as success.
    Private Shared Function IsBenignCompletionError(ByVal ex As WebException) As Boolean
        Select Case ex.Status
            Case WebExceptionStatus.ReceiveFailure, WebExceptionStatus.ConnectionClosed, WebExceptionStatus.KeepAliveFailure, WebExceptionStatus.ServerProtocolViolation
                Return True
        End Select

        ' Errors whose status is not listed above are still judged by their message text, matched
        ' case-insensitively.
        Return ex.Message.IndexOf("protocol violation", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               ex.Message.IndexOf("unexpected error occurred on a receive", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

End Class
