Imports System.IO
Imports System.Net
Imports DAL
Imports DAL.Models
Imports MimeKit

''' <summary>
''' What the messaging tests share: the practice set up to send through the local SMTP sink, patients with a family
''' and a doctor, the mail the sink received (a Maildir under .run/mail), and calls to the web stand-in.
''' </summary>
Friend Module MessagingKit
    Friend Const WebStandIn As String = "http://127.0.0.1:8765"

    ''' <summary>The practice sends as clinic@example.test through the SMTP sink on 127.0.0.1:2525.</summary>
    Friend Function UsePractice() As SystemSettings
        TestConfig.Use()
        TestDb.Connect()
        Udp.InitSlEventsSrvc()
        DatabaseUtils.ExecuteNonQuery(Cmd("UPDATE SmtpServers SET ServerName = '127.0.0.1', Port = 2525, Username = NULL WHERE IsSystem = 0"))
        If SmtpServer.GetOne("IsSystem = 0") Is Nothing Then
            Call New SmtpServer With {.Description = "SMTP sink", .ServerName = "127.0.0.1", .Port = 2525}.Save()
        End If
        Return SetPractice("PracticeName", "Harbour Clinic", "PracticeEmail", "clinic@example.test", "PhoneCountryCode", "61", "SMSSignature", "Harbour Clinic")
    End Function

    ''' <summary>
    ''' Sets only the given columns of the practice's settings (name, value, ...), so that other tests' settings stay, and
    ''' reloads the cached settings the code reads.
    ''' </summary>
    Friend Function SetPractice(ParamArray nameValues() As String) As SystemSettings
        Dim c As New SqlClient.SqlCommand
        Dim sets As New List(Of String)
        For i = 0 To nameValues.Length - 1 Step 2
            sets.Add($"[{nameValues(i)}] = @p{i}")
            c.Parameters.AddWithValue($"@p{i}", nameValues(i + 1))
        Next
        c.CommandText = $"UPDATE SystemSettings SET {String.Join(", ", sets)}"
        DatabaseUtils.ExecuteNonQuery(c)
        Return SystemSettings.GetCachedSystemSettings(0)
    End Function

    ''' <summary>A patient with a family (Parents) and a preferred doctor (Users), as merged letters need.</summary>
    Friend Function NewFamilyPatient(email As String, Optional mobile As String = "0412 345 678") As Patient
        Dim parent As New Parent With {.HomeEmail = email}
        parent.Save()
        Dim doctor As New User With {.Username = $"dr{Guid.NewGuid:N}", .Title = "Dr", .GivenName = "Grace", .FamilyName = "Hopper"}
        doctor.Save()
        Dim patient As New Patient With {.FirstName = "Anna", .KnownAs = "Annie", .LastName = $"Lee{Guid.NewGuid:N}".Substring(0, 11),
            .Email = email, .MobilePhone = mobile, .ParentID = parent.ParentID, .PreferredDoctorID = doctor.UserID, .DOB = #5/17/1985#}
        patient.Save()
        Return patient
    End Function

    Friend Function UniqueEmail(name As String) As String
        Return $"{name}.{Guid.NewGuid:N}@example.test"
    End Function

    ''' <summary>The messages the SMTP sink received for this address.</summary>
    Friend Function MailTo(address As String) As List(Of MimeMessage)
        Dim dir = Path.GetDirectoryName(GetType(MessagingKit).Assembly.Location)
        While Not File.Exists(Path.Combine(dir, "Clinic.sln"))
            dir = Path.GetDirectoryName(dir)
        End While
        Dim maildir = Path.Combine(dir, ".run", "mail", "new")
        Return Directory.GetFiles(maildir).Select(Function(f) MimeMessage.Load(f)).
            Where(Function(m) m.To.Mailboxes.Any(Function(b) b.Address.Equals(address, StringComparison.OrdinalIgnoreCase))).ToList()
    End Function

    Friend Function WebCall(method As String, url As String, Optional json As String = Nothing, Optional header As String = Nothing) As String
        Using wc As New WebClient With {.Encoding = System.Text.Encoding.UTF8}
            wc.Headers.Add(HttpRequestHeader.ContentType, "application/json")
            If header IsNot Nothing Then wc.Headers.Add(header)
            Return If(method = "GET", wc.DownloadString(url), wc.UploadString(url, method, If(json, "")))
        End Using
    End Function

    Private ReadOnly BrevoKeyOnce As New Lazy(Of String)(Function()
                                                            Dim key = $"brevo-{Guid.NewGuid:N}"
                                                            WebCall("POST", $"{WebStandIn}/brevo/standin/accounts",
                                                                    $"{{""apiKey"":""{key}"",""companyName"":""Harbour Clinic"",""email"":""crm@example.test""}}")
                                                            Return key
                                                        End Function)

    ''' <summary>
    ''' One Brevo account for the test run: the SDK's key is process-wide, as it is in the program.
    ''' </summary>
    Friend Function BrevoKey() As String
        Return BrevoKeyOnce.Value
    End Function
End Module
