Imports System.IO
Imports System.Text
Imports System.Net
Imports MimeKit
Imports MimeKit.Text
Imports DAL

''' <summary>
''' Extracts content from .eml email files and renders them as HTML.
''' </summary>
Public Class EmlViewer

    ''' <summary>
    ''' Renders an .eml file to an HTML string representation and returns the path
    ''' to the generated HTML file. The HTML file is saved alongside attachments
    ''' in a temp directory.
    ''' </summary>
    Public Shared Function RenderToHtmlFile(emlPath As String) As String
        ' Throws if the file is missing or cannot be parsed as MIME.
        Dim message As MimeMessage = MimeMessage.Load(emlPath)

        ' Create a temp directory for this email's attachments
        Dim emlTempDir As String = FileUtils.GetSpecialDir(FileUtils.SpecialDirs.Temp, "EmlViewer", Guid.NewGuid.ToString)
        Directory.CreateDirectory(emlTempDir)

        ' Extract the HTML body
        Dim bodyHtml As String = BuildBodyHtml(message)

        ' Extract and save attachments, returning an HTML snippet with links
        Dim attachmentHtml As String = SaveAndRenderAttachments(message, emlTempDir)

        ' Build the full HTML page
        Dim fullHtml As String = BuildPage(message, bodyHtml, attachmentHtml)

        ' Write the HTML file
        Dim htmlPath As String = Path.Combine(emlTempDir, "email.html")
        ' WriteAllText writes UTF-8 without a BOM, which matches the meta charset in the page.
        File.WriteAllText(htmlPath, fullHtml)

        Return htmlPath
    End Function

#Region "HTML generation"

    Private Shared Function BuildPage(message As MimeMessage, bodyHtml As String, attachmentHtml As String) As String
        ' Use WebUtility.HtmlEncode for headers only (not for the already-rendered body HTML)
        Dim fromEsc As String = Enc(message.From.ToString)
        Dim toEsc As String = Enc(message.To.ToString)
        Dim ccEsc As String = Enc(message.Cc.ToString)
        Dim subjectEsc As String = Enc(message.Subject)
        Dim dateEsc As String = Enc(message.Date.LocalDateTime.ToString("ddd d MMM yyyy h:mm tt"))

        ' Only include Cc row if there are CC recipients
        Dim ccRow As String = ""
        ' Cc.ToString is empty when the message has no Cc recipients.
        If Not String.IsNullOrEmpty(message.Cc.ToString) Then
            ccRow = $"<tr><td class=""lbl"">Cc:</td><td>{ccEsc}</td></tr>"
        End If

        ' Braces are doubled because this is an interpolated string, so the CSS keeps single
        ' braces.
        Return $"<!DOCTYPE html>
<html>
<head>
<meta charset=""utf-8"">
<style>
  body {{ font-family: Segoe UI, Tahoma, sans-serif; font-size: 14px; margin: 0; padding: 0; background: #fff; }}
  .header {{ background: #f5f5f5; border-bottom: 1px solid #ddd; padding: 12px 16px; }}
  .header table {{ border-collapse: collapse; width: 100%; }}
  .header td {{ padding: 2px 8px 2px 0; vertical-align: top; }}
  .header td.lbl {{ font-weight: bold; white-space: nowrap; width: 60px; color: #555; }}
  .body {{ padding: 16px; }}
  .attachments {{ background: #f9f9f9; border-top: 1px solid #ddd; padding: 12px 16px; }}
  .attachments h3 {{ margin: 0 0 8px 0; font-size: 13px; color: #555; }}
  .attachments a {{ display: inline-block; padding: 4px 10px; margin: 2px 4px 2px 0; background: #e8e8e8; border-radius: 3px; color: #333; text-decoration: none; font-size: 13px; }}
  .attachments a:hover {{ background: #d0d0d0; }}
  .att-size {{ color: #888; font-size: 12px; }}
</style>
</head>
<body>
<div class=""header"">
  <table>
    <tr><td class=""lbl"">From:</td><td>{fromEsc}</td></tr>
    <tr><td class=""lbl"">To:</td><td>{toEsc}</td></tr>
    {ccRow}
    <tr><td class=""lbl"">Subject:</td><td><strong>{subjectEsc}</strong></td></tr>
    <tr><td class=""lbl"">Date:</td><td>{dateEsc}</td></tr>
  </table>
</div>
<div class=""body"">
{bodyHtml}
</div>
{attachmentHtml}
</body>
</html>"
    End Function

    ''' <summary>
    ''' Returns the HTML body from the email.
    ''' If the email has no HTML body, wraps the plain text body in a &lt;pre&gt; tag.
    ''' Also resolves inline images (cid: references) to data URIs.
    ''' </summary>
    Private Shared Function BuildBodyHtml(message As MimeMessage) As String
        Dim bodyHtml As String = message.HtmlBody
        ' The HTML body is preferred, and plain text is used only when there is no HTML.
        If bodyHtml IsNot Nothing Then
            ' Resolve any inline images (cid: references) to data URIs
            For Each part As MimePart In message.BodyParts.OfType(Of MimePart)()
                ' Only image parts with a Content-ID are inlined. Each "cid:" reference is swapped
                ' by plain string replacement.
                If part.ContentId IsNot Nothing AndAlso part.ContentType.MediaType.Equals("image", StringComparison.OrdinalIgnoreCase) Then
                    Dim dataUri As String = MimePartToDataUri(part)
                    ' If decoding fails, the cid: reference is left as it was.
                    If dataUri IsNot Nothing Then
                        bodyHtml = bodyHtml.Replace($"cid:{part.ContentId}", dataUri)
                    End If
                End If
            Next
            ' Remove scripts and other active content from the message HTML
            Dim converter As New HtmlToHtml With {.FilterHtml = True, .FilterComments = True}
            Return converter.Convert(bodyHtml)
        End If

        ' Fall back to plain text body
        Dim bodyText As String = message.TextBody
        If bodyText IsNot Nothing Then
            ' The text is encoded so markup shows literally. Pre-wrap keeps line breaks but wraps
            ' long lines.
            Return $"<pre style=""white-space: pre-wrap; word-wrap: break-word;"">{Enc(bodyText)}</pre>"
        End If

        ' No body at all (e.g. attachment-only email)
        Return "<p style=""color: gray;"">This email has no displayable content.</p>"
    End Function

    ''' <summary>
    ''' Saves all non-inline attachments to the temp directory and returns an HTML
    ''' snippet with download links for each one.
    ''' </summary>
    Private Shared Function SaveAndRenderAttachments(message As MimeMessage, tempDir As String) As String
        ' Collect actual attachment parts (non-inline content)
        Dim attachments As New List(Of MimePart)
        For Each part As MimePart In message.BodyParts.OfType(Of MimePart)()
            ' Parts marked as attachments are listed here, while inline images are embedded in the
            ' body instead.
            If part.IsAttachment Then
                attachments.Add(part)
            End If
        Next

        If attachments.Count = 0 Then
            Return ""
        End If

        Dim sb As New StringBuilder
        sb.AppendLine("<div class=""attachments"">")
        sb.AppendLine($"<h3>Attachments ({attachments.Count})</h3>")

        For Each part As MimePart In attachments
            ' A part without a file name is saved under a random .bin name.
            Dim fileName As String = If(part.FileName, $"{Guid.NewGuid}.bin")

            ' Clean filename — remove characters that are invalid in file paths
            Dim safeName As String = CleanFileName(fileName)
            ' The cleaned name is used only for the path, and the link shows the original name
            ' encoded. Two attachments with the same cleaned name overwrite each other.
            Dim filePath As String = Path.Combine(tempDir, safeName)

            ' Save the attachment
            Try
                Using stream As New FileStream(filePath, FileMode.Create, FileAccess.Write)
                    part.Content.DecodeTo(stream)
                End Using

                ' Build file:// link for local file access
                Dim fileInfo As New FileInfo(filePath)
                Dim fileSize As String = GetFriendlySize(fileInfo.Length)
                Dim fileLink As String = New Uri(filePath).AbsoluteUri
                sb.AppendLine($"<a href=""{fileLink}"">{Enc(fileName)} <span class=""att-size"">({fileSize})</span></a>")
            Catch
                sb.AppendLine($"<a href=""#"">{Enc(fileName)} <span class=""att-size"">(error)</span></a>")
            End Try
        Next

        sb.AppendLine("</div>")
        Return sb.ToString
    End Function

#End Region

    ''' <summary>
    ''' Converts a MimePart (e.g. an inline image) to a data: URI string.
    ''' </summary>
    Private Shared Function MimePartToDataUri(part As MimePart) As String
        Try
            Using ms As New MemoryStream
                part.Content.DecodeTo(ms)
                Dim bytes As Byte() = ms.ToArray
                Dim base64 As String = Convert.ToBase64String(bytes)
                Dim mimeType As String = part.ContentType.MimeType
                Return $"data:{mimeType};base64,{base64}"
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Thresholds are 1024 and 1024². For example, 1536 bytes gives "1.5 KB" and 1048576 gives "1.0
    ''' MB", using the current culture's decimal separator.
    ''' </summary>
    Private Shared Function GetFriendlySize(bytes As Long) As String
        If bytes < 1024 Then Return $"{bytes} B"
        If bytes < 1048576 Then Return $"{bytes / 1024:F1} KB"
        Return $"{bytes / 1048576:F1} MB"
    End Function

    ''' <summary>
    ''' Only characters invalid in file names are replaced. An empty name stays empty, so the path
    ''' points at the folder and saving falls into the error branch.
    ''' </summary>
    Private Shared Function CleanFileName(name As String) As String
        ' Replace invalid filename chars
        Dim invalid As Char() = Path.GetInvalidFileNameChars()
        For Each c As Char In invalid
            name = name.Replace(c, "_"c)
        Next
        Return name
    End Function

    ''' <summary>
    ''' Simple HTML encode using WebUtility.
    ''' </summary>
    Private Shared Function Enc(text As String) As String
        ' Nothing is encoded as an empty string.
        Return WebUtility.HtmlEncode(If(text, ""))
    End Function

End Class
