' Holds an address and its display name and copies them into MimeKit address lists as UTF-8
' mailboxes, skipping a Nothing address or list.
Imports MimeKit

Public Class EmailAddress

    Public Property Email As String
    Public Property Name As String
    Public Sub New(email As String, Optional name As String = Nothing)
        Me.Email = If(email, "").Trim()
        Me.Name = If(name, Me.Email)
    End Sub

    Public Shared Sub AddToIal(ial As InternetAddressList, aa As List(Of EmailAddress))
        If aa Is Nothing Then Return
        aa.ForEach(Sub(a) ial.Add(New MailboxAddress(System.Text.Encoding.UTF8, a.Name, a.Email)))
    End Sub

    Public Shared Sub AddToIal(ial As InternetAddressList, a As EmailAddress)
        If a Is Nothing Then Return
        ial.Add(New MailboxAddress(System.Text.Encoding.UTF8, a.Name, a.Email))
    End Sub
End Class
