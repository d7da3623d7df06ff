Namespace Models
''' <summary>
''' A mail server the program sends through. IsSystem rows are the vendor's transactional servers;
''' the others are the practice's own.
''' </summary>
<TableName("SmtpServers")>
Public Class SmtpServer
    Inherits ObjectCrud(Of SmtpServer)

    Private Const TableName As String = "SmtpServers"
    Private Shared ReadOnly _cache As New Cache(Of SmtpServer)

    ''' <summary>
    ''' The kind of mail, which picks the server. Stored by name as an item's MessageCategory.
    ''' </summary>
    Public Enum EmailTypes
        Transactional
        Marketing
        Normal
        PT_Bill
        General
    End Enum

    Public Property SmtpServerID As Guid
    Public Property Description As String
    Public Property ServerName As String
    Public Property Port As Integer
    Public Property Username As String
    Public Property Password As String
    Public Property EnableSSL As Boolean
    Public Property IsSystem As Boolean

    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub

    Public Sub New()
        MyBase.New(TableName)
        SmtpServerID = Guid.NewGuid
    End Sub

    ''' <summary>
    ''' Transactional mail goes through the server that SystemSettings.SmtpServerTransID names,
    ''' every other type through the practice's own server. Nothing when there is none.
    ''' </summary>
    Public Shared Function GetCurrent(emailType As EmailTypes, Optional maxAgeSec As Integer = 10) As SmtpServer
        Dim key = If(emailType = EmailTypes.Transactional, emailType, EmailTypes.Marketing).ToString
        Dim ro = _cache.GetObject(key, maxAgeSec, False)
        If ro.InCache Then Return ro.Value
        Dim server = If(emailType = EmailTypes.Transactional,
                        GetOneById(SystemSettings.GetCachedSystemSettings(maxAgeSec).SmtpServerTransID),
                        GetOne("IsSystem = 0", Nothing))
        _cache.SetObject(key, server)
        Return server
    End Function

    ''' <summary>
    ''' The type SMS-by-email goes out as, from SystemSettings.SmsSmtpServer; Marketing when that
    ''' names no type.
    ''' </summary>
    Public Shared Function GetDefaultSmsSmtp() As EmailTypes
        Dim t As EmailTypes
        If Not [Enum].TryParse(SystemSettings.GetCachedSystemSettings(10).SmsSmtpServer, t) Then t = EmailTypes.Marketing
        Return t
    End Function
End Class
End Namespace
