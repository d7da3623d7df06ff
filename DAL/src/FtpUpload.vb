Imports System.IO
Imports System.Net

Partial Public Class FtpTransfer
    Private Const ChunkSize As Integer = 64 * 1024

    ''' <summary>
    ''' Uploads the file with the vendor login, reporting progress per chunk. A cancel stops the
    ''' upload with an error; a benign error after the last byte counts as done.
    ''' </summary>
    Private Function UploadToFtp(uri As String, filename As String) As String
        Dim request = DirectCast(WebRequest.Create(uri), FtpWebRequest)
        request.Method = WebRequestMethods.Ftp.UploadFile
        request.Credentials = New NetworkCredential(FtpUn, FtpPw)
        request.UseBinary = True
        Dim total = New FileInfo(filename).Length
        Dim sent As Long = 0
        Try
            Using src = File.OpenRead(filename), dest = request.GetRequestStream()
                Dim buffer(ChunkSize - 1) As Byte
                Dim n = src.Read(buffer, 0, buffer.Length)
                While n > 0
                    If CancelProcess Then Throw New OperationCanceledException("Upload cancelled")
                    dest.Write(buffer, 0, n)
                    sent += n
                    RaiseEvent ReportProgress($"Uploaded {FileUtils.BytesToString(sent)} of {FileUtils.BytesToString(total)}")
                    n = src.Read(buffer, 0, buffer.Length)
                End While
            End Using
            Using response = DirectCast(request.GetResponse(), FtpWebResponse)
                RaiseEvent ReportProgress(response.StatusDescription)
            End Using
        Catch ex As WebException When sent = total AndAlso IsBenignCompletionError(ex)
        End Try
        Return uri
    End Function
End Class
