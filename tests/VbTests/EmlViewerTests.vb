Imports System.IO
Imports EmailSms
Imports MimeKit
Imports Xunit

''' <summary>
''' EmailSms's EmlViewer: a saved e-mail becomes an HTML page with its inline images embedded, its active content
''' removed and its attachments saved beside it as links.
''' </summary>
Public Class EmlViewerTests
    <Fact>
    Public Sub RendersAnEmlWithItsInlineImageAndAttachment()
        TestDb.Connect()
        ' These bytes only have to round-trip: the assertion below compares the base64 of exactly
        ' this array.
        Dim picture As Byte() = {137, 80, 78, 71, 13, 10, 26, 10, 1, 2, 3}
        Dim body As New BodyBuilder With {.HtmlBody = "<p>Your scan</p><img src=""cid:scan1""><script>alert(1)</script>"}
        ' The ContentId matches "cid:scan1" in the HTML, which makes this an inline resource that
        ' the viewer must turn into a data URI.
        body.LinkedResources.Add("scan.png", picture, ContentType.Parse("image/png")).ContentId = "scan1"
        body.Attachments.Add("report.txt", System.Text.Encoding.UTF8.GetBytes("All clear"))
        ' The angle brackets in the subject check that header text is HTML-encoded on the page.
        Dim message As New MimeMessage With {.Subject = "Results <ready>", .Body = body.ToMessageBody()}
        message.From.Add(New MailboxAddress("Clinic", "clinic@example.test"))
        message.To.Add(New MailboxAddress("Anna", "anna@example.test"))
        ' A GUID file name in the temp folder keeps runs from overwriting each other.
        Dim eml = Path.Combine(Path.GetTempPath(), $"{Guid.NewGuid:N}.eml")
        message.WriteTo(eml)

        Dim htmlFile = EmlViewer.RenderToHtmlFile(eml)

        Dim html = File.ReadAllText(htmlFile)
        Assert.Contains($"src=""data:image/png;base64,{Convert.ToBase64String(picture)}""", html)
        Assert.DoesNotContain("cid:", html)
        Assert.DoesNotContain("<script", html)
        Assert.Contains("Results &lt;ready&gt;", html)
        ' The attachment is expected next to the HTML file, under its own file name.
        Dim attachment = Path.Combine(Path.GetDirectoryName(htmlFile), "report.txt")
        Assert.Equal("All clear", File.ReadAllText(attachment))
        ' The page links to the attachment by its file URI, as Uri.AbsoluteUri writes it.
        Assert.Contains(New Uri(attachment).AbsoluteUri, html)
    End Sub
End Class
