Imports System.Configuration
Imports PubnubApi

''' <summary>
''' Opens the one connection to the practice channel. Keys, channel and the relay's origin come from
''' the appSettings PubnubPublishKey, PubnubSubscribeKey, PubnubChannel, PubnubOrigin and PubnubSecure.
''' </summary>
Friend Module Controller
    ''' <summary>
    ''' Guards only the Status check and the move to Initializing, so two concurrent Listen calls
    ''' cannot both start connecting. The slow connect below runs outside the lock.
    ''' </summary>
    Private ReadOnly _sync As New Object

    Friend Property PracticeListener As Listener
    Friend Property Pubnub As Pubnub
    Friend Property Channel As String

    Friend Sub Listen()
        SyncLock _sync
            ' Initializing, Listening and Failed all return here. A Failed attempt becomes Pending
            ' again only after something reads Config.FailureReason.
            If Config.Status <> Config.Statuses.Pending Then Return
            Config.Status = Config.Statuses.Initializing
        End SyncLock
        Try
            Dim pnc As New PNConfiguration(New UserId($"{Environment.MachineName}-{Process.GetCurrentProcess().Id}")) With {
                .PublishKey = Setting("PubnubPublishKey"),
                .SubscribeKey = Setting("PubnubSubscribeKey"),
                .Origin = Setting("PubnubOrigin"),
                .Secure = Boolean.Parse(Setting("PubnubSecure"))
            }
            ' Channel and Pubnub are assigned before the listener connects. After a failed attempt
            ' they hold the new values, while PracticeListener keeps its earlier one.
            Channel = Setting("PubnubChannel")
            Pubnub = New Pubnub(pnc)
            Dim l As New Listener
            l.Init(Pubnub, Channel)
            PracticeListener = l
            Config.Status = Config.Statuses.Listening
        Catch ex As Exception
            Config.FailureReason = ex.Message
            Config.WriteToLog("Listen", ex, Nothing)
            Config.Status = Config.Statuses.Failed
        End Try
    End Sub

    Private Function Setting(name As String) As String
        Dim value = ConfigurationManager.AppSettings(name)
        ' A missing setting and an empty one are treated alike. The exception names the setting,
        ' and Listen's Catch stores that text as the failure reason.
        If String.IsNullOrEmpty(value) Then Throw New ConfigurationErrorsException($"Setting {name} is missing")
        Return value
    End Function
End Module
