Imports System.Configuration
Imports System.Reflection
Imports BrineVio
Imports DAL
Imports DAL.Models
Imports Xunit

''' <summary>
''' The service tests run on their own, after the others: the service's passes charge every due
''' record of the test database.
''' </summary>
<CollectionDefinition("Service", DisableParallelization:=True)>
Public Class ServiceCollection
    Implements ICollectionFixture(Of ServiceFixture)
End Class

''' <summary>
''' The service started as the service control manager starts it (OnStart), on the test database and
''' the local stand-ins, for a practice at a version with the Stripe checkout monitor.
''' </summary>
Public Class ServiceFixture
    Public ReadOnly Property Service As New RunningService

    Public Sub New()
        MessagingKit.UsePractice()
        Sql("UPDATE SystemSettings SET UnpackedVersion = '3.2.0.200', SmsServerType = 'Email', SMSProvider = 'sms-gateway.example.test'")
        SystemSettings.GetCachedSystemSettings(0)
        ' The update site holds the installed version, so the service's start finds nothing to install.
        WebCall("PUT", $"{WebStandIn}/updates/ZTSetup.msi?version={ZtVersion()}", "installed")
        Service.Start()
        ' The practice's transactional mail goes through its own server (the sink), not the system servers
        ' the first start adds with placeholder credentials.
        Sql("UPDATE SystemSettings SET SmtpServerTransID = @s", "@s", SmtpServer.GetOne("IsSystem = 0").SmtpServerID)
        SystemSettings.GetCachedSystemSettings(0)
    End Sub

    Public Class RunningService
        Inherits ZTPService

        Public Sub Start()
            OnStart({})
        End Sub
    End Class
End Class

Friend Module ServiceKit
    Friend Function ZtVersion() As Version
        Return GetType(ZTPService).Assembly.GetName().Version
    End Function

    Friend Function Scalar(sql As String, ParamArray nameValues() As Object) As Object
        Return DatabaseUtils.ExecuteScalar(Cmd(sql, nameValues))
    End Function

    Friend Sub Sql(sql As String, ParamArray nameValues() As Object)
        DatabaseUtils.ExecuteNonQuery(Cmd(sql, nameValues))
    End Sub

    ''' <summary>A private member of the service, as its timers and subscriptions reach it.</summary>
    Friend Function CallPrivate(target As Object, name As String) As Object
        Dim t = GetType(ZTPService)
        Return t.GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static).Invoke(target, Nothing)
    End Function

    ''' <summary>A card number that passes the Luhn check; the PayWay stand-in declines it when it ends in an odd digit.</summary>
    Friend Function CardNumber(approved As Boolean) As String
        Dim rnd As New Random(Guid.NewGuid().GetHashCode())
        Do
            Dim digits = "4" & String.Concat(Enumerable.Range(0, 14).Select(Function(i) rnd.Next(10).ToString()))
            Dim sum = 0
            For i = 0 To digits.Length - 1
                Dim d = CInt(CStr(digits(digits.Length - 1 - i)))
                If i Mod 2 = 0 Then d = If(d > 4, d * 2 - 9, d * 2)
                sum += d
            Next
            Dim check = (10 - sum Mod 10) Mod 10
            If (check Mod 2 = 0) = approved Then Return digits & check
        Loop
    End Function

    Friend Function NewPayWayAccount() As Guid
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), "payway-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(folder)
        IO.File.WriteAllText(IO.Path.Combine(folder, "ccapi.q0"), "client certificate")
        Dim ba As New BankAccount With {.Name = "PayWay", .AccountType = "Bank", .ZTCertificatePath = IO.Path.Combine(folder, "ccapi.q0"), .ZTLogPath = folder,
                                        .ZTUserName = "clinic", .ZTPassword = "secret", .ZTMerchantID = "TEST"}
        ba.Save()
        Return ba.BankAccountID
    End Function

    ''' <summary>A due record with its ledger, saved in the order the program saves them (the ledger first).</summary>
    Friend Function DueNeedsToPay(patient As Patient, bankAccountId As Guid, amount As Decimal, Optional card As String = "",
                                  Optional retryCount As Integer = 0, Optional orderNumber As String = Nothing) As NeedsToPay
        Dim ntp As New NeedsToPay With {.PatientID = patient.PatientID, .ParentID = patient.ParentID, .Amount = amount,
            .ZTPaymentAccount = bankAccountId, .CCNumber = card, .CCExpiryMonth = "12", .CCExpiryYear = "2030",
            .PatientEmail = patient.Email, .PatientMobilePhone = patient.MobilePhone, .ZtRetryCount = retryCount, .OrderNumber = orderNumber}
        Dim ledger As New Ledger With {.PatientID = patient.PatientID, .ParentID = patient.ParentID, .Total = amount, .Billed = amount,
            .ProductID = Product.GetSystemProduct(Product.SystemProducts.Unassigned).ProductID, .NeedsToPayID = ntp.NeedstoPayID}
        ledger.Save()
        ntp.Save()
        Return ntp
    End Function

    Friend Function Reload(ntp As NeedsToPay) As NeedsToPay
        Return NeedsToPay.GetOneById(ntp.NeedstoPayID)
    End Function

    Friend Function LedgerOf(ntp As NeedsToPay) As Ledger
        Return Ledger.GetOne($"NeedsToPayID = '{ntp.NeedstoPayID}'")
    End Function

    Friend Function Trials(ntp As NeedsToPay) As List(Of String)
        Dim dt = DatabaseUtils.GetDataTable($"SELECT Message FROM VelbeDexTrials WHERE NeedsToPayID = '{ntp.NeedstoPayID}' ORDER BY Date", False, False, Nothing)
        Return dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToList()
    End Function

    Friend Function DepartureStops(patientId As Guid) As List(Of String)
        Dim dt = DatabaseUtils.GetDataTable($"SELECT ReasonForDepartureStop FROM Arrivals WHERE PatientID = '{patientId}' AND StopOnDeparture = 1", False, False, Nothing)
        Return dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToList()
    End Function

    ''' <summary>The practice events (UDP) published on the relay, as "type|id|parameters".</summary>
    Friend Function PublishedEvents() As String
        Dim key = ConfigurationManager.AppSettings("PubnubSubscribeKey")
        Return WebCall("GET", $"{WebStandIn}/pubnub/subscribe/{key}/practice?timetoken=1&wait=1")
    End Function

    ''' <summary>Publishes a message on the practice channel as another program of the practice would.</summary>
    Friend Sub PublishToPractice(dataType As String, data As Object)
        Dim s = AppSettings()
        Dim payload = Newtonsoft.Json.JsonConvert.SerializeObject(New With {.dataType = dataType, .data = data})
        WebCall("POST", $"{WebStandIn}/pubnub/publish/{s("PubnubPublishKey")}/{s("PubnubSubscribeKey")}/practice",
                Newtonsoft.Json.JsonConvert.SerializeObject(payload))
    End Sub

    Private Function AppSettings() As Specialized.NameValueCollection
        Return ConfigurationManager.AppSettings
    End Function

    Friend Sub WaitUntil(condition As Func(Of Boolean), Optional seconds As Integer = 15)
        Dim limit = Now.AddSeconds(seconds)
        Do Until condition()
            If Now > limit Then Throw New TimeoutException("the condition did not come true in time")
            Threading.Thread.Sleep(200)
        Loop
    End Sub
End Module
