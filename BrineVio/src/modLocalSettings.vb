' Holds the service's process-wide state and start-up helpers: the database connection string,
' practice and retry settings, the error reporter and the event-listener hookup. InitialiseSldb,
' InitErrorSender, InitUnhandledExceptionHandling and InitUdp each set up one piece. Both the
' unhandled-exception handler and the event handler report through ErrorSender, so InitErrorSender
' must run before either can fire. Incoming CheckForItemsToProcess events are forwarded to the
' service given to InitUdp.
Imports System.Data.SqlClient
Imports DAL
Imports PayPal.Api.ApiContext
Imports Udp
Imports DAL.Clean
Imports ErrorReporter

Public Module modLocalSettings


    Public conSLDBConnectionString As String
    Public ForceDebugMode As Boolean = False 'Turning this on allows you to test the service in debug mode with the practice management system (this code);  DO NOT leave this on

    Public DatabaseIP As String
    Public DatabaseUN As String
    Public DatabasePW As String
    Public DatabaseName As String

    Public CurrentUserID As Guid
    Public CurrentGroupID As Guid

    Public ErrorSender As ErrorReporter.ErrorReporter

    Public PracticeName As String
    Public PracticeAddress As String
    Public PracticeEmail As String
    Public PracticeWebAddress As String
    Public PracticeTelephone As String
    Public PracticeFax As String

    Public ZTMaximumAttempts As Integer
    Public ZTRetryInverval As Integer
    Public ZTTransFrequency As Integer
    Public ZTCCExpiryNotification As Integer

    Public CurrentIxmenexSku As DAL.IxmenexSKU

    Private _service As ZTPService

    Public sqlErrorCount As Integer = 0

#Region "Debug mode (for the main service run loop)"
    Public daBankAccounts As New SqlDataAdapter

    Public checkingDate As New Date(2001, 1, 1)

    ''' <summary>
    ''' Holds 99 until GetCurrencyDecimalPlaces reads the value from SystemSettings.
    ''' </summary>
    Public CurrencyDecimalPlaces As Integer = 99


    ''' <summary>
    ''' Returns true when the machine name exactly matches a listed name (case-sensitive) or when
    ''' ForceDebugMode is set. ClsRenvodex uses it to replace provider calls with mock payments.
    ''' </summary>
    Public Function IsDebugMode() As Boolean
        Dim debugModePCs As New List(Of String) From {"r-dev-2024", "DEMO-PC"}

        If debugModePCs.Any(Function(dm) dm = Environment.MachineName) Then
            Return True
        Else
            Return ForceDebugMode
        End If

    End Function
#End Region

    Public Function FormatLocalDate(d As Date) As String
        ' Uses the operating system's installed UI culture rather than the thread's current
        ' culture. "d" gives the short date; "g" gives the short date plus short time.
        Return d.ToString("d", System.Globalization.CultureInfo.InstalledUICulture())
    End Function

    Public Function FormatLocalDateTime(d As Date) As String
        Return d.ToString("g", System.Globalization.CultureInfo.InstalledUICulture())
    End Function

#Region "Get settings"

    Sub GetCurrencyDecimalPlaces()
        Using conn As New SqlConnection(DAL.DatabaseUtils.GetConnectionString(False))
            Dim sqlCmd As New SqlCommand("Select CurrencyDecimalPlaces from SystemSettings", conn)
            conn.Open()
            ' Convert.ToInt32 rounds a fractional value to the nearest integer, with halves going
            ' to the even number.
            CurrencyDecimalPlaces = Convert.ToInt32(CleanNumber(sqlCmd.ExecuteScalar))
            conn.Close()
        End Using
    End Sub


#End Region



    Public Sub InitialiseSldb()
        Try
            Connection.InitializeUserConnection(SqlUsers.SlApps.ZtPayService, False)
            conSLDBConnectionString = Connection.UserConnectionString
        Catch ex As Exception
            ' Keeps the original exception as the inner exception while adding a
            ' connection-failure message.
            Throw New Exception($"Unable to connect to database: {ex.Message}", ex)
        End Try
    End Sub

#Region "Unhandled Exception Handling"
    Public Sub InitUnhandledExceptionHandling()
        ' Removing before adding keeps a repeated call from subscribing the handler twice.
        RemoveHandler currentDomain.UnhandledException, AddressOf MyExceptionHandler
        AddHandler currentDomain.UnhandledException, AddressOf MyExceptionHandler
    End Sub

    ''' <summary>
    ''' Module fields are initialised before any member of the module runs, so this is set before
    ''' InitUnhandledExceptionHandling uses it.
    ''' </summary>
    Public currentDomain As AppDomain = AppDomain.CurrentDomain

    Private Sub MyExceptionHandler(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        ErrorHandler(e.ExceptionObject)
    End Sub

    Private Sub ErrorHandler(ex As Exception)
        ErrorSender.SendError("Unhandled Exception", ex, Nothing)
    End Sub

#End Region

    Sub InitErrorSender()
        ' The executing assembly's version is registered with the error reporter alongside the
        ' service name.
        ErrorReporter.ErrorReporterSingleton.Initialize("VelbeDexService", GetZtVersion().ToString)
        ErrorSender = ErrorReporter.ErrorReporterSingleton.GetInstance
    End Sub

#Region " Assembly related declarations "
    Function GetZtVersion() As Version
        Return GetZtAssemblyName().Version
    End Function

    Function GetZtAssemblyName() As Reflection.AssemblyName
        Dim zt As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
        Return zt.GetName
    End Function
#End Region

#Region "Udp switches"
    Friend Sub InitUdp(service As ZTPService)
        _service = service
        If SlEventsService.SharedSlEventsService Is Nothing Then
            ErrorSender.SendMessage("modLocalSettings - InitUdp", "SharedSlEventsService missing :(", Nothing)
        Else
            ' Uses the same remove-then-add pattern, so calling InitUdp again does not double the
            ' subscription.
            RemoveHandler SlEventsService.SharedSlEventsService.SlEventReceived, AddressOf ProcessReceivedSlEvent
            AddHandler SlEventsService.SharedSlEventsService.SlEventReceived, AddressOf ProcessReceivedSlEvent
        End If
    End Sub

    Friend Sub CloseUdp()
        If SlEventsService.SharedSlEventsService Is Nothing Then Exit Sub
        RemoveHandler SlEventsService.SharedSlEventsService.SlEventReceived, AddressOf ProcessReceivedSlEvent
        SlEventsService.SharedSlEventsService.Close()
    End Sub

    Private Sub ProcessReceivedSlEvent(command As SlEventArgs)
        Try
            Select Case command.Command
                Case SlEventTypes.CheckForItemsToProcess
                    ' Blocks the event callback until the asynchronous check finishes. Other
                    ' commands are ignored, and any exception is reported rather than rethrown.
                    _service.CheckForItemsToProcessAsync().GetAwaiter().GetResult()
            End Select
        Catch ex As Exception
            ErrorSender.SendError("ProcessReceivedSlEvent", ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing when no shared event service exists; the default udpSendId is Guid.Empty.
    ''' </summary>
    Friend Sub SendUdp(udpSendCommand As SlEventTypes, Optional udpSendId As Guid = Nothing, Optional udpParameters As Specialized.NameValueCollection = Nothing)
        If SlEventsService.SharedSlEventsService Is Nothing Then Exit Sub
        SlEventsService.SharedSlEventsService.Send(udpSendCommand, udpSendId, udpParameters)
    End Sub
#End Region

End Module
