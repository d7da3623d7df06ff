''' <summary>
''' Contract for a CRM connector: check the connection, fetch contacts modified after a date, apply
''' one contact's change, and list subscriber lists.
''' </summary>
Public Interface ICrm
    Function TestConnection() As TestConnectionResult

    Function GetChangedContacts(modifiedSince As Date) As List(Of Contact)

    Sub ApplyChange(contact As Contact)

    ''' <summary>
    ''' Gets lists that can be used for subscribers.
    ''' </summary>
    Function GetLists() As List(Of ListItem)
End Interface

''' <summary>
''' Returned by TestConnection.
''' </summary>
Public Class TestConnectionResult
    Public Property Success As Boolean
    Public Property ErrorMessage As String
    Public Property AccountDescription As String
End Class

Public Class ListItem
    Public Property Id As String
    Public Property Name As String

End Class
