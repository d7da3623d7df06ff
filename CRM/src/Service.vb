' Wraps one CRM configuration record and a provider client chosen by its CrmType, currently Brevo.
' It feeds CRM-side changes to the sync loop one at a time through a cached list. ContactProcessed
' drops each handled contact and saves its DateChanged as the CRM's LastSyncDate, which bounds the
' next fetch.
Imports DAL
Imports DAL.Models
Imports CrmInterfaces

Public Class Service
    Dim _crmSrvc As ICrm
    Dim _crm As CrmInterfaces.Crm

    Dim _changedContacts As List(Of Contact)

    Public Sub New(crmId As Guid)
        Dim crm = ObjectCrud(Of CrmInterfaces.Crm).GetOneById(crmId)
        Init(crm)
    End Sub

    Public Sub New(crm As CrmInterfaces.Crm)
        Me.Init(crm)
    End Sub

    Private Sub Init(crm As CrmInterfaces.Crm)
        _crm = crm
        Select Case _crm.CrmType
            Case "Brevo"
                _crmSrvc = New BrevoSl.BrevoService(_crm)
            Case Else
        End Select

    End Sub

    Public Function TestConnection() As TestConnectionResult
        Return _crmSrvc.TestConnection
    End Function

    Public Function GetChangedContacts() As List(Of Contact)
        Return _crmSrvc.GetChangedContacts(_crm.LastSyncDate)
    End Function

    ''' <summary>
    ''' Refetches only once the cache is empty, and returns the earliest contact without removing
    ''' it. An empty fetch gives Nothing.
    ''' </summary>
    Public Function GetNextChangedContact() As Contact
        If _changedContacts Is Nothing OrElse _changedContacts.Count = 0 Then
            _changedContacts = GetChangedContacts().OrderBy(Function(c) c.DateChanged).ToList
        End If
        Return _changedContacts.FirstOrDefault
    End Function
    ''' <summary>
    ''' Each contact is removed only after it has been handled, so a failure leaves it cached for
    ''' the next call.
    ''' </summary>
    Public Sub ContactProcessed(contact As Contact)
        _changedContacts.Remove(contact)
        _crm.LastSyncDate = contact.DateChanged
        _crm.Save(True)
    End Sub

    Public Sub ApplyChange(contact As Contact)
        ' A contact not yet linked to a CRM record (empty ContactId) and lacking a valid email is
        ' skipped silently.
        If contact.ContactId = "" AndAlso Not Clean.IsValidEmail(contact.Email) Then Exit Sub
        _crmSrvc.ApplyChange(contact)
    End Sub

    Public Function GetLists() As List(Of ListItem)
        Return _crmSrvc.GetLists.OrderBy(Function(li) li.Name).ToList
    End Function

End Class
