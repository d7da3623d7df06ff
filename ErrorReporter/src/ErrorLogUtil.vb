' Collects diagnostics for error reporting: deciding whether an exception can be ignored,
' attaching machine, practice and user details to a Sentry scope, and turning exceptions into
' readable text. InitSystemInfo must run once before SetSentryTags, which refreshes the shared
' SystemInfo and turns each of its properties into a tag. SetSentryUser keeps the last user ID and
' user name in module fields and queries the database again only when the current user changes.
' ExceptionToString builds its report from SingleExceptionToString for the outer exception, its
' chain of inner exceptions and any aggregated exceptions, then adds the current call stack.
Imports DAL
Imports DAL.Models
Imports System.Linq
Imports Sentry

Imports System.Runtime.InteropServices
Imports System.ComponentModel

Public Module ErrorLogUtil

    ''' <summary>
    ''' Returns True for Nothing, so a missing exception counts as ignorable. Matching is a
    ''' case-insensitive substring test. For example, the item "timeout" matches the message
    ''' "Connection Timeout expired".
    ''' </summary>
    Public Function IgnoreExceptions(ex As Exception, ParamArray items As String()) As Boolean
        If ex Is Nothing Then Return True
        If items Is Nothing OrElse items.Length = 0 Then Return False

        ' Gather all messages into one place for easy comparison
        Dim textItems As List(Of String) = items.ToList()
        Dim messages As New List(Of String)
        messages.Add(ex.Message)
        If ex.InnerException IsNot Nothing Then messages.Add(ex.InnerException.Message)
        ' Only the exact AggregateException type is unpacked, and only its direct inner
        ' exceptions. Subclasses and deeper levels are checked only through the outer and first
        ' inner messages.
        If ex.GetType() Is GetType(AggregateException) Then
            Dim agg As AggregateException = ex
            For i As Integer = 0 To agg.InnerExceptions.Count - 1
                Dim aggEx As Exception = agg.InnerExceptions(i)
                messages.Add(aggEx.Message)
            Next
        End If

        ' Make sure at least one ignoreable item appears in at least one of the messages
        Return messages.Any(Function(msg As String) textItems.Any(Function(item As String) msg.ToLower.Contains(item.ToLower)))
    End Function

    ''' <summary>
    ''' This starting value differs from any real user ID, so the first SetSentryUser call triggers
    ''' a name lookup.
    ''' </summary>
    Private _cachedUserId As Guid = Guid.Parse("FFFFFFFF-FFFF-FFFF-FFFF-FFFFFFFFFFFF")
    Private _systemInfo As SystemInfo
    Private _currentUserName As String

    Private _ss As SystemSettings

    Public Class SystemInfo
        Public Sub New(productName As String, productVersion As String)
            Me.ProductName = productName
            Me.ProductVersion = productVersion
            ' The practice details are read once, here, and are not updated by Refresh.
            Dim ss = DAL.Models.SystemSettings.GetCachedSystemSettings(10)
            PracticeId = ss.PracticeID
            PracticeName = ss.PracticeName
            PracticeTelephone = ss.PracticeTelephone
            MemorySystem = FileUtils.BytesToString(My.Computer.Info.TotalPhysicalMemory)
        End Sub
        Public Property ProductName As String
        Public Property ProductVersion As String
        Public Property PracticeId As Guid
        Public Property PracticeName As String
        Public Property PracticeTelephone As String
        Public Property MemoryIxmenex As String
        Public Property MemorySystem As String
        Public Property GdiObjects As Integer
        Public Property GdiObjectsPeak As Integer  ' Peak = very important to be below 10,000
        Public Property UserObjects As Integer

        ''' <summary>
        ''' Called before every tag upload, so memory and handle counts reflect the moment of the
        ''' error. If reading the counts throws, all three are set to -1, which marks them as
        ''' unknown rather than zero.
        ''' </summary>
        Public Sub Refresh()
            MemoryIxmenex = FileUtils.BytesToString(Environment.WorkingSet)
            Try
                Dim processHandle As IntPtr = Diagnostics.Process.GetCurrentProcess.Handle
                GdiObjects = GetGuiResources(processHandle, GR_GDIOBJECTS)
                GdiObjectsPeak = GetGuiResources(processHandle, GR_GDIOBJECTS_PEAK)
                UserObjects = GetGuiResources(processHandle, GR_USEROBJECTS)

            Catch
                GdiObjects = -1
                GdiObjectsPeak = -1
                UserObjects = -1
            End Try
        End Sub

        ' GDI is the low-level Windows API responsible for rendering text and graphics
    End Class

    Private Const GR_GDIOBJECTS As Integer = 0
    Private Const GR_USEROBJECTS As Integer = 1
    Private Const GR_GDIOBJECTS_PEAK As Integer = 2

    <DllImport("user32.dll")>
    Private Function GetGuiResources(hProcess As IntPtr, uiFlags As Integer) As Integer
        ' Returns 0 on failure to get a handle
    End Function

    ''' <summary>
    ''' Only the first call takes effect. Later calls with a different product name or version are
    ''' ignored.
    ''' </summary>
    Public Sub InitSystemInfo(productName As String, productVersion As String)
        If _systemInfo IsNot Nothing Then Return

        _systemInfo = New SystemInfo(productName, productVersion)
    End Sub

    ''' <summary>
    ''' Requires InitSystemInfo to have run first, or _systemInfo is Nothing. Every public property
    ''' becomes a tag, named in the spaced form of its property name. Guid and Integer values are
    ''' never Nothing, so those properties are always sent. A String left unset is skipped.
    ''' </summary>
    Public Sub SetSentryTags(scope As Scope)
        _systemInfo.Refresh()   ' Update system info 
        For Each prop As System.Reflection.PropertyInfo In _systemInfo.GetType.GetProperties
            Dim tagName As String = DAL.StringProcessing.AddSpacesToPascalCase(prop.Name, False)
            Dim tagValue As Object = prop.GetValue(_systemInfo)
            If tagValue IsNot Nothing Then
                scope.SetTag(tagName, tagValue.ToString)
            End If
        Next
    End Sub

    Public Sub SetSentryUser(scope As Scope)

        Try
            ' If reading the ID or looking up the name throws, the error is swallowed and the
            ' previous name is kept.
            If DAL.Properties.CurrentUserId <> _cachedUserId Then RefreshCurrentUserName()
        Catch
        End Try

        Dim userName As String = If(_currentUserName, "Not Available")
        ' Produces a value such as "<practice> - <user>". "Not Available" stands in for the user
        ' when no name has been cached.
        Dim userString = $"{GetPracticeName()} - {userName}"

        scope.User = New SentryUser With {.Id = DAL.Properties.CurrentUserId.ToString(), .Username = userString}
    End Sub

    Private Sub RefreshCurrentUserName()
        ' The cache is updated before the lookup, so a failed lookup is not retried until the user
        ' ID changes. "Lookup failed" is kept until then.
        _cachedUserId = DAL.Properties.CurrentUserId

        If DAL.Properties.CurrentUserId = Guid.Empty Then
            _currentUserName = "Not Available"
        Else
            Try
                _currentUserName = DatabaseUtils.ExecuteScalarAsString($"SELECT Username FROM Users WHERE UserID = '{DAL.Properties.CurrentUserId}'", 0)
            Catch
                _currentUserName = "Lookup failed"
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Loads the settings the first time it is called and reuses them for the rest of the module's
    ''' life.
    ''' </summary>
    Private Function GetPracticeName() As String
        If _ss Is Nothing Then
            _ss = SystemSettings.GetCachedSystemSettings(10)
        End If
        Return _ss.PracticeName
    End Function

    Public Function ExceptionToString(ex As Exception) As String

        ' Variables
        Dim sb As New Text.StringBuilder
        ' Walks the InnerException chain below the given exception and numbers each level from 1.
        ' An exception with two nested inner exceptions yields level 1 and level 2 sections. It
        ' returns an empty string when there is no inner exception.
        Dim innerExceptionStringFunc = Function(ex1 As Exception) As String

                                           Dim isb As New Text.StringBuilder
                                           Dim level As Integer = 1
                                           Dim iex As Exception = ex1?.InnerException

                                           While iex IsNot Nothing
                                               With isb
                                                   .AppendLine()
                                                   .AppendLine($"------------ Inner Exception level {level} ------------")
                                                   .Append(SingleExceptionToString(iex))
                                               End With

                                               iex = iex.InnerException
                                               level += 1
                                           End While

                                           Return isb.ToString
                                       End Function

        ' Add normal exception string and inner exceptions
        With sb
            .AppendLine("------------ Exception ------------")
            .Append(SingleExceptionToString(ex))
            .Append(innerExceptionStringFunc(ex))
        End With

        ' Add any AggregateException inner exceptions
        If ex.GetType() Is GetType(AggregateException) Then
            Dim agg As AggregateException = ex
            For i As Integer = 0 To agg.InnerExceptions.Count - 1
                Dim aggEx As Exception = agg.InnerExceptions(i)

                With sb
                    .AppendLine()
                    .AppendLine($"------------ Aggregate Inner Exception {i + 1} ------------")
                    .AppendLine(SingleExceptionToString(aggEx))
                    .Append(innerExceptionStringFunc(aggEx))
                End With
            Next
        End If

        ' Back stack for data helps pinpoint the actual error location
        Dim backstackString As String
        Dim backStackList As List(Of String) = Environment.StackTrace.Split(New String() {vbCrLf, vbCr, vbLf}, StringSplitOptions.None).ToList()
        ' Skips the first four lines of the current thread's stack, so the listing starts at
        ' frames further from this method.
        Dim trimmedBSL As IEnumerable(Of String) = backStackList.Skip(4)
        backstackString = String.Join(Environment.NewLine, trimmedBSL)

        ' Closing exception marker
        With sb
            .AppendLine()
            .AppendLine("------------ Back Stack ------------")
            .AppendLine(backstackString)
            .Append("------------ End Exception ------------")
        End With

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Gives a one-line form, "Full.Type.Name | message", for places where the full report is too
    ''' long.
    ''' </summary>
    Public Function ExceptionSummary(ex As Exception) As String
        Return $"{ex.GetType.FullName} | {ex.Message}"
    End Function

    Private Function SingleExceptionToString(ex As Exception) As String
        ' Returns Nothing for a null exception, which StringBuilder.Append treats as appending
        ' nothing.
        If ex Is Nothing Then Return Nothing

        Dim t As Type = ex.GetType
        Dim sb As New Text.StringBuilder

        sb.AppendLine($"Type: {t.FullName}")
        sb.AppendLine($"Message: {ex.Message}")
        sb.AppendLine($"HResult: {ex.HResult:X}")
        If Not String.IsNullOrEmpty(ex.Source) Then sb.AppendLine($"Source: {ex.Source:X}")
        If ex.TargetSite IsNot Nothing Then sb.AppendLine($"TargetSite: {ex.TargetSite:X}")

        ' Matched by simple type name, so any exception type named Win32Exception reaches the
        ' cast.
        If t.Name = "Win32Exception" Then
            Dim win32Ex As Win32Exception = ex
            sb.AppendLine($"Native error code: {win32Ex.NativeErrorCode}")
        End If

        ' If reading Data throws, the report shows a placeholder line instead of losing the rest
        ' of the exception.
        Try
            If ex.Data.Count > 0 Then
                sb.AppendLine($"Data:")

                Dim e As IDictionaryEnumerator = ex.Data.GetEnumerator
                While e.MoveNext
                    Dim kvp As DictionaryEntry = e.Current
                    sb.AppendLine($"    Key: '{kvp.Key}'      Value: {kvp.Value}")

                End While
            End If
        Catch accessViolationEx As Exception
            sb.AppendLine($"Data: <unavailable — {accessViolationEx.GetType().Name}: {accessViolationEx.Message}>")
        End Try

        ' An exception that was created but never thrown has no stack trace, so "None" is written.
        If String.IsNullOrEmpty(ex.StackTrace) Then
            sb.AppendLine("Stack trace: None")
        Else
            sb.AppendLine($"Stack trace:")
            sb.AppendLine(ex.StackTrace)
        End If

        Return sb.ToString
    End Function

    Public Function AdditionalInfoToString(Optional additionalInfo As String() = Nothing) As String
        Try
            ' ToList copies the caller's array into a new list, so adding the process line leaves
            ' the argument unchanged.
            Dim lst As List(Of String) = If(additionalInfo Is Nothing, New List(Of String), additionalInfo.ToList)

            Try
                Dim currentPid As Process = Process.GetCurrentProcess
                lst.Add($"PID: {If(currentPid?.Id, -1)}, Process name: {If(currentPid?.ProcessName, "Unknown")}")
            Catch ex As InvalidOperationException When ex.Message.Contains("performance counter")
                lst.Add("Process information unavailable due to performance counter error")
            Catch ex As Exception
                lst.Add($"Error retrieving process info: {ex.Message}")
            End Try

            Dim sb As New Text.StringBuilder
            sb.AppendLine("Additional info:")
            lst.ForEach(Sub(item) sb.AppendLine(item))

            Return sb.ToString
        Catch ex As Exception
            Return $"Unable to retrieve additional info: {ex.Message}"
        End Try
    End Function

End Module
