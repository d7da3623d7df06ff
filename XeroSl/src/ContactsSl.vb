' Lists active contacts matching a search term, sorted by name and summary-only, and creates a
' contact from a name. Each result is wrapped as a ContactSl that keeps only its id and name.
' Every API call goes through AsyncHelper.RunSync, so it blocks and is rate-limited, and the
' access token comes from the caller.
Imports Xero.NetStandard.OAuth2.Api

Public Class ContactsSl
    Public Class ContactSl
        Public Property Id As Guid
        Public Property Name As String
        Public Sub New(xeroContact As Xero.NetStandard.OAuth2.Model.Accounting.Contact)
            ' Value requires a ContactID; a contact returned without one would throw here.
            Me.Id = xeroContact.ContactID.Value
            Me.Name = xeroContact.Name
        End Sub
    End Class
    Public Shared Function GetList(searchTerm As String, accessToken As String) As List(Of ContactSl)
        Dim xeroApi = New AccountingApi()
        Dim xtenantId = ""
        Dim ifModifiedSince = Nothing
        Dim where = "ContactStatus==""ACTIVE"""
        Dim order = "Name ASC"
        Dim iDs = Nothing
        Dim page As Integer
        Dim includeArchived = False
        Dim summaryonly = True
        Dim pageSize As Integer? = Nothing

        Dim res As New List(Of ContactSl)
        Dim xrRes As List(Of ContactSl)

        ' Pages are numbered from 1, and the loop requests the next page until one comes back
        ' empty. With three non-empty pages, the fourth request returns nothing and ends the loop,
        ' so N pages of results cost N+1 calls, and no matches still cost one call.
        page = 1    ' ie: get multiple pages to avoid losing some customers
        Do
            ' The lambda reads the current page when RunSync executes it, so each pass requests
            ' the value just incremented below.
            Dim xrList = AsyncHelper.RunSync(Function() xeroApi.GetContactsAsync(accessToken,
                                                                                         xtenantId,
                                                                                         ifModifiedSince,
                                                                                         where,
                                                                                         order,
                                                                                         iDs,
                                                                                         page,
                                                                                         includeArchived,
                                                                                         summaryonly,
                                                                                         searchTerm,
                                                                                         pageSize))
            xrRes = (From xc In xrList._Contacts
                     Select New ContactSl(xc)).ToList()
            res.AddRange(xrRes)
            page = page + 1
        Loop Until xrRes.Count = 0

        Return res
    End Function
    ''' <summary>
    ''' Sends one new contact with the given name and returns the first contact in the response; no
    ''' lookup of existing contacts happens here.
    ''' </summary>
    Public Shared Function CreateIfNotPresent(name As String, accessToken As String) As ContactSl

        Dim xeroApi = New AccountingApi()
        Dim xtenantId = ""
        Dim contacts As New Xero.NetStandard.OAuth2.Model.Accounting.Contacts() With {
            ._Contacts = New List(Of Xero.NetStandard.OAuth2.Model.Accounting.Contact) From {New Xero.NetStandard.OAuth2.Model.Accounting.Contact With {.Name = name}}
        }
        Dim summarizeErrors = True

        Dim xrCreated = AsyncHelper.RunSync(Function() xeroApi.CreateContactsAsync(accessToken,
                                                                                   xtenantId,
                                                                                   contacts,
                                                                                   summarizeErrors))

        ' Only the first returned contact is read, matching the single contact sent.
        Return New ContactSl(xrCreated._Contacts(0))

    End Function
End Class
