' Connects an ICrm caller to the Brevo contacts API: it reads changed contacts out and writes
' single contacts back. Construction and TestConnection both call InitIxmenexAttributes. That call
' ensures the account has the fixed custom attributes and one boolean SL_ attribute per tag from
' the Tags table, and it refreshes _tags and _allAttrNames, which the read and write paths depend
' on. GetChangedContacts pages through contacts by IXMENEX state and maps their attributes onto
' Contact objects. ApplyChange finds the matching Brevo contact by stored id or by email, then
' creates, updates or relinks it. Errors from the constructor, GetChangedContacts and ApplyChange
' pass through WrapAndThrowIfNonReportable.
Imports DAL
Imports CrmInterfaces
Imports EmailSms
Imports sib_api_v3_sdk.Api
Imports sib_api_v3_sdk.Client
Imports System.Dynamic
Imports System.Globalization
Imports System.Net

Public Class BrevoService
    Implements ICrm

    ''' <summary>
    ''' The Brevo API key, used in two ways: as the SDK's process-wide key and as the api-key header
    ''' on direct HTTP calls.
    ''' </summary>
    Private ReadOnly _credentials As String
    Private ReadOnly _crmId As Guid
    ''' <summary>
    ''' Kept as text and parsed only when a contact is written; a value that is not a whole number
    ''' leaves list membership unchanged.
    ''' </summary>
    Private ReadOnly _defaultListId As String

    ''' <summary>
    ''' Reloaded from the Tags table on each InitIxmenexAttributes call; only these tags can appear
    ''' in Contact.Tags returned by GetChangedContacts.
    ''' </summary>
    Private _tags As List(Of String)
    ''' <summary>
    ''' SL_ attribute names derived from _tags; ApplyChange adds any of these that a contact lacks,
    ''' set to False.
    ''' </summary>
    Private _allAttrNames As List(Of String)
    ''' <summary>
    ''' Kept per instance, as each may serve another account, so the fixed attributes are checked and
    ''' created once per instance, while tag attributes are rechecked on every call.
    ''' </summary>
    Private _isIxmenexAttributesSet = False

    ''' <summary>
    ''' Read once per process; when the setting is absent, every URL below is built on the built-in
    ''' v3 root.
    ''' </summary>
    Private Shared ReadOnly ApiRoot As String = If(System.Configuration.ConfigurationManager.AppSettings("BrevoApiRoot"), "https://api.brevo.com/v3")

    ''' <summary>
    ''' Construction already calls the API and the database, so a bad key or an unreachable service
    ''' fails here rather than on first use.
    ''' </summary>
    Public Sub New(crm As Crm)
        Try
            _crmId = crm.CrmID
            _credentials = crm.Credentials
            _defaultListId = crm.DefaultListId
            InitIxmenexAttributes()
        Catch ex As Exception
            ' Transient failures leave here wrapped as "Don't report"; anything else returns, and
            ' the Throw below rethrows the original with its stack intact.
            WrapAndThrowIfNonReportable(ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Failures are returned in ErrorMessage rather than thrown. After a successful account read,
    ''' the attributes are initialised again for the account just tested.
    ''' </summary>
    Public Function TestConnection() As TestConnectionResult Implements ICrm.TestConnection
        Dim res As New TestConnectionResult

        InitSdk()

        Dim api As New AccountApi
        Try
            Dim act = api.GetAccount
            res.Success = True
            res.AccountDescription = $"{act.CompanyName}, {act.Email}"
            InitIxmenexAttributes()
        Catch ex As Exception
            res.ErrorMessage = ex.Message
        End Try

        Return res
    End Function

    Private Sub InitSdk()
        ' The SDK configuration is process-wide, so each call sets this instance's key.
        Configuration.Default.ApiKey("api-key") = _credentials
    End Sub

    ''' <summary>
    ''' Http takes headers as "name: value" strings, so the key travels as a single entry.
    ''' </summary>
    Private Function GetApiHeader() As List(Of String)
        Dim header = New List(Of String)
        header.Add($"api-key: {_credentials}")

        Return header
    End Function

    Private Function GetObject(Of T)(url As String) As T
        Return Http.Get(Of T)(url, GetApiHeader)
    End Function

    ''' <summary>
    ''' Matches on message text only. A WebException whose message contains "(504) Gateway Timeout"
    ''' is wrapped, while a 404 passes through, so the caller rethrows it unchanged.
    ''' </summary>
    Private Sub WrapAndThrowIfNonReportable(ex As Exception)
        Dim nonReportable As New List(Of String) From {
            "(500) Internal Server Error",
            "(504) Gateway Timeout",
            "The operation has timed out",
            "Unable to read data from the transport connection"
        }
        Dim dontReport = nonReportable.Any(Function(nr) ex.Message.Contains(nr))
        If dontReport Then
            Throw New Exception("Don't report", ex)
        End If
    End Sub

    Public Function GetChangedContacts(modifiedSince As DateTime) As List(Of Contact) Implements ICrm.GetChangedContacts
        Try
            Return DoGetChangedContacts(modifiedSince)
        Catch ex As Exception
            WrapAndThrowIfNonReportable(ex)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Shape of one list-contacts response; the paging loop treats count as the total across all
    ''' pages.
    ''' </summary>
    Private Class BrevoListContactsRes
        Public Property count As Long
        Public Property contacts As List(Of BrevoContact)
    End Class

    Private Class BrevoContact
        Private _id As Long
        Private _createdAt As DateTime
        Private _modifiedAt As DateTime

        ''' <summary>
        ''' These getters are Friend, so only this assembly can read id, createdAt and modifiedAt,
        ''' while any caller, such as a deserialiser, can set them.
        ''' </summary>
        Public Property id As Long
            Friend Get
                Return _id
            End Get
            Set(value As Long)
                _id = value
            End Set
        End Property
        Public Property email As String
        Public Property emailBlacklisted As Boolean
        Public Property smsBlacklisted As Boolean
        Public Property createdAt As DateTime
            Friend Get
                Return _createdAt
            End Get
            Set(value As DateTime)
                _createdAt = value
            End Set
        End Property
        Public Property modifiedAt As DateTime
            Friend Get
                Return _modifiedAt
            End Get
            Set(value As DateTime)
                _modifiedAt = value
            End Set
        End Property
        Public Property listIds As List(Of Long)
        Public Property listUnsubscribed As List(Of Long)
        ''' <summary>
        ''' Custom attributes keyed by their API names; read through IDictionary and written through
        ''' late binding.
        ''' </summary>
        Public Property attributes As ExpandoObject

    End Class

    ''' <summary>
    ''' Reads each IXMENEX state separately and then maps every returned contact, so contacts
    ''' lacking an IXMENEX value of 1 or 2 never appear.
    ''' </summary>
    Private Function DoGetChangedContacts(modifiedSince As DateTime) As List(Of Contact)
        Dim batchSize = 500

        Dim offset = 0
        ' Example: a modifiedSince of 10:15:30.123 local becomes .127, converted to UTC and
        ' written with millisecond precision and a trailing Z.
        Dim dt = $"{modifiedSince.AddMilliseconds(4).ToUniversalTime():yyyy-MM-ddTHH:mm:ss.fffZ}"

        Dim states As New List(Of IxmenexStates) From {IxmenexStates.ACTIVE, IxmenexStates.INACTIVE}
        Dim allContacts As New List(Of BrevoContact)
        ' Each state is read in pages of batchSize contacts until its count is reached.
        states.ForEach(
            Sub(ss)
                ' Only contacts whose IXMENEX value is 1 or 2 come back; contacts without that
                ' attribute are never read here.
                Dim filter = Uri.EscapeDataString($"equals(IXMENEX,{CInt(ss)})")
                Dim res As BrevoListContactsRes
                ' Reset per state so the INACTIVE pass starts again at the first page.
                offset = 0
                ' Example: a count of 1200 makes requests at offsets 0, 500 and 1000, and then
                ' 1500 is not below 1200, so the loop stops.
                Do
                    Dim url = $"{ApiRoot}/contacts?limit={batchSize}&offset={offset}&modifiedSince={dt}&filter={filter}"
                    res = GetObject(Of BrevoListContactsRes)(url)
                    allContacts.AddRange(res.contacts)
                    offset += batchSize
                Loop While offset < res.count
            End Sub)

        Dim contacts = allContacts.Select(
            Function(bc)
                ' Viewing the ExpandoObject as a dictionary allows safe lookups of keys that a
                ' contact may not have.
                Dim attributes As IDictionary(Of String, Object) = bc.attributes
                Dim getAttr As Func(Of String, Object)
                getAttr = Function(key) If(bc.attributes Is Nothing, Nothing, If(attributes.ContainsKey(key), attributes(key), Nothing))

                Dim hasTag As Func(Of String, Boolean)
                hasTag =
                    Function(tag)
                        Dim attrName = GetAttrName(tag)
                        ' A missing tag attribute counts as untagged; a present value is converted
                        ' to Boolean at run time.
                        Dim val As Boolean = attributes.ContainsKey(attrName) AndAlso attributes(attrName)
                        Return val
                    End Function

                Dim parseDate As Func(Of String, DateTime)
                parseDate =
                    Function(dStr)
                        ' Nothing, or text not in yyyy-MM-dd form, yields the default Date instead
                        ' of failing the whole batch.
                        Dim defaultVal = New Date
                        If dStr Is Nothing Then Return defaultVal
                        Dim d = defaultVal
                        Date.TryParseExact(dStr, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, d)
                        Return d
                    End Function

                ' Given the filter, IXMENEX 1 gives InActive False and 2 gives True, and
                ' DateChanged takes the API's modification time.
                Return New Contact(_crmId, bc.id.ToString) With {
                    .Email = bc.email,
                    .FirstName = getAttr("FIRSTNAME"),
                    .LastName = getAttr("LASTNAME"),
                    .PhoneNumber = getAttr("SMS"),
                    .InActive = getAttr("IXMENEX") <> 1,
                    .Deceased = Clean.CleanBoolean(getAttr("DECEASED")),
                    .Dob = parseDate(getAttr("DOB")),
                    .Tags = _tags.Where(Function(t) hasTag(t)).ToList,
                    .DateChanged = bc.modifiedAt
                }
            End Function)

        Return contacts.ToList
    End Function

    ''' <summary>
    ''' The fixed attributes are checked once per instance; the tag list and its SL_ attributes are
    ''' refreshed on every call.
    ''' </summary>
    Private Sub InitIxmenexAttributes()
        Dim att = GetAttributes()

        Dim exists As Func(Of String, Boolean)
        ' Despite its name, exists yields True when no attribute has that name, so each If below
        ' posts only what is missing; att is fetched once, before any posts.
        exists = Function(name) Not att.Any(Function(a) a.name = name)

        If Not _isIxmenexAttributesSet Then
            If exists("IXMENEX") Then AddIxmenexAttribute()
            If exists("DOB") Then AddDateAttribute("DOB")
            If exists("DECEASED") Then AddBooleanAttribute("DECEASED")
            If exists("FULFILLEDAPPTCOUNT") Then AddFloatAttribute("FULFILLEDAPPTCOUNT")
            If exists("LASTACTIVITY") Then AddDateAttribute("LASTACTIVITY")

            _isIxmenexAttributesSet = True
        End If

        _tags = DatabaseUtils.GetListOfString("SELECT TagName FROM Tags", "TagName")
        ' Two tags that give the same SL_ name share one attribute, so tagging with either reads
        ' back as both.
        _allAttrNames = _tags.Select(Function(t) GetAttrName(t)).ToList
        _allAttrNames.ForEach(
            Sub(attrName)
                If exists(attrName) Then AddBooleanAttribute(attrName)
            End Sub)

    End Sub

    ''' <summary>
    ''' Used for both reading and writing tag attributes, so any change to it orphans existing SL_
    ''' attributes.
    ''' </summary>
    Private Function GetAttrName(tag As String) As String
        Return $"SL_{StringProcessing.ToLettersAndNumbers(tag).ToUpper()}"
    End Function

    Private Sub AddBooleanAttribute(attrName As String)
        PostAttribute("normal", attrName, "{""type"":""boolean""}")
    End Sub

    Private Sub AddDateAttribute(attrName As String)
        PostAttribute("normal", attrName, "{""type"":""date""}")
    End Sub

    Private Sub AddFloatAttribute(attrName As String)
        PostAttribute("normal", attrName, "{""type"":""float""}")
    End Sub

    ''' <summary>
    ''' Values 1 and 2 must match IxmenexStates and the "1"/"2" written in populateBrevoContact.
    ''' </summary>
    Private Sub AddIxmenexAttribute()
        ' The category type with a fixed enumeration restricts IXMENEX to these two values.
        Dim json = "{
  ""enumeration"": [
    {
      ""label"": ""ACTIVE"",
      ""value"": 1
    },
    {
      ""label"": ""INACTIVE"",
      ""value"": 2
    }
  ],
  ""type"": ""category""
}"
        PostAttribute("category", "IXMENEX", json)
    End Sub

    Private Sub PostAttribute(category As String, name As String, json As String)
        ' The category segment is "normal" for the plain typed attributes and "category" for
        ' IXMENEX.
        Dim url = $"{ApiRoot}/contacts/attributes/{category}/{name}"
        Http.PostToJson(json,
                        url,
                        GetApiHeader,
                        Http.PostTypes.Post)
    End Sub

    Private Function GetAttributes() As List(Of GetAttributesRes.Attribute)
        Dim url = $"{ApiRoot}/contacts/attributes"
        Dim res = GetObject(Of GetAttributesRes)(url)
        Return res.attributes
    End Function

    Private Class GetAttributesRes
        Public Property attributes As List(Of Attribute)

        Class Attribute
            Public Property name As String
            Public Property category As String
            Public Property type As String
            Public Property enumeration As List(Of EnumItems)

            Class EnumItems
                Public Property value As Integer
                Public Property label As String
            End Class
        End Class
    End Class

    ''' <summary>
    ''' Only the id is read from a create response.
    ''' </summary>
    Private Class BrevoContactRes
        Public Property id As String
    End Class

    Private Enum IxmenexStates
        ACTIVE = 1
        INACTIVE = 2
    End Enum

    Public Sub ApplyChange(contact As Contact) Implements ICrm.ApplyChange
        Try
            DoApplyChanges(contact)
        Catch ex As Exception
            WrapAndThrowIfNonReportable(ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Chooses between linking by email, updating by stored id and creating. Either path can fall
    ''' back to another when the API answers 404.
    ''' </summary>
    Private Sub DoApplyChanges(contact As Contact)
        Dim applyEmail As Action(Of BrevoContact, Contact, Object)
        applyEmail =
            Sub(bc, c, attributes)
                ' A zero id means the contact is not yet in Brevo, so the address goes in the
                ' top-level email of the create body; an update sends it as the EMAIL attribute
                ' instead.
                If bc.id = 0 Then
                    bc.email = c.Email
                Else
                    attributes.EMAIL = c.Email
                End If
            End Sub

        Dim applyList As Action(Of BrevoContact)
        applyList =
            Sub(bc)
                If bc.listIds Is Nothing Then
                    bc.listIds = New List(Of Long)
                End If

                Dim listId As Long
                If Long.TryParse(_defaultListId, listId) Then
                    If Not bc.listIds.Contains(listId) Then
                        bc.listIds.Add(listId)
                    End If
                End If
            End Sub

        Dim applyTags As Action(Of Object, Contact)
        applyTags =
            Sub(attributes, c)
                ' With no tag list at all, existing SL_ values stay as they are; an empty list
                ' sets them all to False.
                If c.Tags Is Nothing Then Exit Sub

                Dim brevoAttributes = CType(attributes, IDictionary(Of String, Object))

                Dim missingAttributes = _allAttrNames.Where(Function(a) Not brevoAttributes.ContainsKey(a)).ToList
                missingAttributes.ForEach(Sub(ma) brevoAttributes.Add(ma, False))

                ' Example: with attributes SL_A and SL_OLD both True, known tags A and B, and
                ' contact tags [B], the result is SL_A False, SL_B True and SL_OLD False.
                Dim ixmenexAttrKeys = brevoAttributes.Keys.Where(Function(key) key.StartsWith("SL_")).ToList
                ixmenexAttrKeys.ForEach(Sub(asl) brevoAttributes(asl) = False)

                Dim slTags = c.Tags.Select(Function(tag) GetAttrName(tag)).ToList
                slTags.ForEach(Sub(slTag) brevoAttributes(slTag) = True)
            End Sub

        Dim populateBrevoContact As Action(Of Contact, BrevoContact)
        populateBrevoContact =
            Sub(c, bc)
                ' Reusing fetched attributes keeps values this code does not set.
                Dim a As Object = If(bc.attributes Is Nothing, New ExpandoObject, bc.attributes)

                a.FIRSTNAME = c.FirstName
                a.LASTNAME = c.LastName
                a.SMS = Sms.CleanMobileNumber(c.PhoneNumber)
                ' A default Dob is written as "0001-01-01".
                a.DOB = $"{c.Dob:yyyy-MM-dd}"
                a.DECEASED = c.Deceased
                a.FULFILLEDAPPTCOUNT = c.FulfilledAppointmentCount
                a.LASTACTIVITY = c.LastActivity
                ' 2 marks inactive and 1 active, matching IxmenexStates.
                a.IXMENEX = If(c.InActive, 2, 1).ToString

                applyList(bc)
                applyEmail(bc, c, a)
                applyTags(a, c)

                ' Needed when a new ExpandoObject was created above.
                bc.attributes = a
            End Sub

        Dim runWithRetry As Action(Of Action)
        runWithRetry =
            Sub(run)
                Try
                    run()
                Catch ex As Exception
                    Dim phoneErrors As New List(Of String) From {
                        "SMS is already associated with another Contact",
                        "Invalid phone number",
                        "SMS or EXT_ID are already associated with another Contact",
                        "ext_id or SMS are already associated with another Contact"
                    }
                    ' Only the listed phone-related messages are retried; anything else
                    ' propagates.
                    If Not phoneErrors.Any(Function(pe) ex.Message.Contains(pe)) Then Throw
                    contact.PhoneNumber = Nothing
                    ' The retry repopulates from the contact, so SMS is now built from Nothing; a
                    ' second failure propagates.
                    run()
                End Try
            End Sub

        Dim createUpsertContact As Action
        createUpsertContact =
            Sub()
                ' Created outside the retry, so a retry reuses this object and
                ' populateBrevoContact overwrites its values.
                Dim bc = New BrevoContact
                runWithRetry(
                    Sub()
                        ' After a create, the returned id is passed to contact.UpsertCrmPatient.
                        populateBrevoContact(contact, bc)
                        Dim id = BrevoPostContact(bc)
                        contact.UpsertCrmPatient(id)
                    End Sub)
            End Sub

        Dim updateUpsertContact As Action
        updateUpsertContact =
            Sub()
                runWithRetry(
                    Sub()
                        ' Fetched inside the retry so that each attempt starts from the current
                        ' server copy.
                        Dim bc = BrevoGetContact(contact.ContactId)

                        If Not String.IsNullOrEmpty(contact.Email) AndAlso contact.Email <> bc.email Then
                            ' ixmenex changed email or deleted the contact and added a new one with the same email
                            Try
                                Dim existingBc = BrevoGetContact(contact.Email)
                                If existingBc.id <> bc.id Then
                                    ' two contacts with the same email address but different ids. Ixmenex definitely deleted a contact and added a new one with the same email address
                                    ' delete older contact
                                    If contact.Dob <= ParseDob(existingBc.attributes) Then
                                        BrevoDeleteContact(existingBc.id.ToString)
                                    Else
                                        contact.UpsertCrmPatient(existingBc.id.ToString)
                                        ' Leaves only this lambda, so the contact fetched by id is
                                        ' not updated.
                                        Exit Sub
                                    End If
                                End If
                            Catch ex As Net.WebException
                                ' A 404 means no other contact holds the new email, so the update
                                ' proceeds.
                                If Not ex.Message.Contains("404") Then Throw
                            End Try
                        End If

                        populateBrevoContact(contact, bc)
                        BrevoUpdateContact(bc)
                    End Sub)
            End Sub

        ' Links the contact to the Brevo id found by its email and returns True, or returns False
        ' on 404.
        Dim postUpdateContact As Func(Of Boolean)
        postUpdateContact =
            Function()
                Dim bc As BrevoContact
                Try
                    bc = BrevoGetContact(contact.Email)
                Catch ex As Net.WebException
                    If ex.Message.Contains("404") Then
                        Return False
                    Else
                        Throw
                    End If
                End Try
                contact.UpsertCrmPatient(bc.id)
                Return True
            End Function

        ' Without a stored id, the email decides between linking and updating, or creating.
        If String.IsNullOrEmpty(contact.ContactId) Then
            If postUpdateContact() Then
                updateUpsertContact()
            Else
                createUpsertContact()
            End If
        Else
            Try
                updateUpsertContact()
            Catch ex As Net.WebException
                ' Detected by message text, such as "(404) Not Found"; a contact deleted in Brevo
                ' is then created again.
                If ex.Message.Contains("404") Then
                    createUpsertContact()
                Else
                    Throw
                End If
            End Try
        End If
    End Sub

    Private Function BrevoPostContact(bc As BrevoContact) As String
        Dim url = $"{ApiRoot}/contacts"
        ' Returns the new contact's id as text.
        Dim res = Http.PostToObject(Of BrevoContactRes)(url,
                                                        bc,
                                                        GetApiHeader,
                                                        Http.PostTypes.Post)
        Return res.id
    End Function

    Private Sub BrevoUpdateContact(bc As BrevoContact)
        Dim url = $"{ApiRoot}/contacts/{bc.id}"
        ' The id goes in the path; the body carries the updated fields.
        Http.PostToJson(bc, url, GetApiHeader, Http.PostTypes.Put)
    End Sub

    Private Sub BrevoDeleteContact(id As String)
        Dim url = $"{ApiRoot}/contacts/{id}"
        Http.Delete(url, GetApiHeader)
    End Sub

    Private Function BrevoGetContact(emailOrId As String) As BrevoContact
        ' Escaping lets an email address or a numeric id serve as the path segment, so this one
        ' call finds a contact either way.
        Dim url = $"{ApiRoot}/contacts/{Uri.EscapeDataString(emailOrId)}"
        Return GetObject(Of BrevoContact)(url)
    End Function

    ''' <summary>
    ''' Returns the default Date when attributes or DOB are absent or unparseable, the value the Dob
    ''' comparison in updateUpsertContact relies on.
    ''' </summary>
    Private Function ParseDob(attributes As ExpandoObject) As DateTime
        If attributes Is Nothing Then Return Nothing

        Dim dict = CType(attributes, IDictionary(Of String, Object))
        If Not dict.ContainsKey("DOB") Then Return Nothing
        Dim dob = dict("DOB").ToString
        Dim d = New Date
        Date.TryParseExact(dob, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, d)
        Return d
    End Function

    Public Function GetLists() As List(Of ListItem) Implements ICrm.GetLists
        ' A single request with limit=50, so at most 50 lists are returned.
        Dim url = $"{ApiRoot}/contacts/lists?limit=50"
        Dim res = GetObject(Of GetListsRes)(url)

        Return res.lists.Select(
            Function(bli)
                Return New ListItem With {
                    .Id = bli.id,
                    .Name = bli.name
                  }
            End Function).ToList
    End Function

    ''' <summary>
    ''' Only id and name are copied into ListItem.
    ''' </summary>
    Private Class GetListsRes
        Public Property count As Long
        Public Property lists As List(Of BrevoListItem)

        Class BrevoListItem
            Public Property id As Long
            Public Property name As String
            Public Property uniqueSubscribers As Long
            Public Property folderId As Long
        End Class
    End Class
End Class
