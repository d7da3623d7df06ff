' Decides whether the current user may use a feature by checking the database groups the user
' belongs to: a permission is granted when any of those groups has its matching column set. The
' enum names double as column names, so the enum overload converts the value to text and calls the
' string overload. Every check goes through GetGroups, which caches the group rows per user for
' ten seconds in module state. A denied check can show a message naming the permission to enable.
Imports System.Runtime.CompilerServices

Public Module Permissions
    Public Enum Permission
        CanAdmin
        CanBroadcastDocAndSms
        CanClinical
        CanCloudRetrieve
        CanCloudSend
        CanExportPatientDetails
        CanPromotions
        CanRemoteShutdown
        CanReportAdministration
        CanReportEducation
        CanReportFinancial
        CanReportMailMerge
        CanReportOthers
        CanReportPerformance
        CanReportZt
        CanSettingsGeneral
        CanSettingsSecurity
        CanTransDeleteHicaps
        CanTransRefund
        CanTransTransfer
        CanTransWriteoff
        CanUnpackUpdate
        CanZtMonitor
    End Enum

    <Extension>
    Public Function HasPermission(p As Permission, Optional showFailureMessage As Boolean = False) As Boolean
        Dim sP = p.ToString
        Dim permitted = DAL.HasPermission(sP)
        If Not permitted Then
            If showFailureMessage Then
                ShowNoPermissionMessage(p)
            End If
        End If
        Return permitted
    End Function

    ''' <summary>
    ''' Grants access when any group row has a true value in the named column; a user with no groups
    ''' is denied. A name that is not a column makes DataRow.Item throw.
    ''' </summary>
    Public Function HasPermission(permissionType As String) As Boolean
        Dim groups = DAL.GetGroups()
        Dim success = False
        For Each groupRow As DataRow In groups.Rows
            If groupRow.Item(permissionType) Then
                success = True
                Exit For
            End If
        Next
        Return success
    End Function

    ''' <summary>
    ''' Module-level cache shared by every permission check in the process.
    ''' </summary>
    Dim _groups As DataTable
    Dim _lastCheck As DateTime
    Dim _groupsUserId As String
    Private ReadOnly CacheTime As New TimeSpan(0, 0, 10)
    Private Function GetGroups() As DataTable
        Dim userId = Convert.ToString(Properties.CurrentUserId)
        ' Reloads when nothing is cached, when the cache is older than ten seconds, or when the
        ' current user differs from the one last loaded.
        If _groups Is Nothing OrElse _lastCheck < (Now - CacheTime) OrElse userId <> _groupsUserId Then
            ' Single quotes in the user id are doubled before the id is placed in the SQL text.
            Dim sql = String.Format("select * from groups where groupid in (select groupid from GroupUsers where userid = '{0}')", If(userId, "").Replace("'", "''"))
            _groups = GetDataTable(sql, False, False, Nothing)
            _lastCheck = Now
            _groupsUserId = userId
        End If
        Return _groups
    End Function

    ''' <summary>
    ''' A zero in any group makes the result zero at once; otherwise the largest value across groups
    ''' is returned. A user with no groups also gets 0.
    ''' </summary>
    Public Function CanReportOthersLookbackDays() As Integer
        Dim groups = DAL.GetGroups()
        Dim lookbackDays = 0
        For Each groupRow As DataRow In groups.Rows
            If groupRow.Item("CanReportOthersLookbackDays") = 0 Then
                lookbackDays = 0
                Exit For
            Else
                If groupRow.Item("CanReportOthersLookbackDays") > lookbackDays Then
                    lookbackDays = groupRow.Item("CanReportOthersLookbackDays")
                End If
            End If
        Next
        Return lookbackDays
    End Function

    Public Sub ShowNoPermissionMessage(p As Permission)
        ' The newline is written twice to leave a blank line between the two sentences.
        Dim msg = String.Format("You do not have permission to access this feature.{0}{0}To gain access, ask your practice manager to enable '{1}' on one of your groups in Settings..Security..Groups", vbNewLine, p.ToString)

        MsgBox(msg, MsgBoxStyle.Exclamation, "Ixmenex: Insufficient Permissions")
    End Sub
End Module
