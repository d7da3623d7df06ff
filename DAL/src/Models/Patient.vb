Option Explicit On

Namespace Models

<TableName("Patients")> Public Class Patient
    Inherits ObjectCrud(Of Patient)

    Private Const TableName As String = "Patients"

    ''' <summary>
    ''' Identify the person or app causing the update to the patient record.
    ''' </summary>
    Public Enum UpdatedBys
        ''' <summary>
        ''' SetUpdatedBy stores the member name as text, so renaming a member changes the values
        ''' written to UpdatedBy.
        ''' </summary>
        CRM ' CRM wins
        Local
    End Enum

    ''' <summary>
    ''' Cache a Patient record.
    ''' </summary>
    Private Shared ReadOnly Cache As New Cache(Of Patient)()

    Public Property Adjustment As String
    Public Property Adjustment2 As String
    Public Property AdjustOnParent As Boolean
    Public Property AllowNoFurtherAppointments As Boolean
    Public Property BabyDue As Boolean
    Public Property BabyDueDate As DateTime
    Public Property Barcode As String
    Public Property BypassHicaps As Boolean
    Public Property CancellationDate As DateTime
    Public Property CancellationReason As String
    Public Property Cancelled As Boolean
    Public Property CardPatientID As String
    Public Property CaseNotes As String
    Public Property CrmChanged As Boolean
    Public Property CrmChangedDate As DateTime
    Public Property DateCreated As DateTime
    Public Property DaysToRecall As Long
    Public Property Deceased As Boolean
    Public Property DOB As DateTime
    Public Property Email As String
    Public Property Employer As String
    Public Property EndDate As DateTime
    Public Property EndOfProgramProcessComplete As Boolean
    Public Property EwaySettings As String
    Public Property eWayToken As String
    Public Property Fax As String
    Public Property Fingerprint As Byte()
    Public Property FirstName As String
    Public Property HarvestedEmail As String
    Public Property Hobbies As String
    Public Property Inactive As Boolean
    Public Property IncludeInMarketing As Boolean
    Public Property KeepWithPreferredDC As Boolean
    Public Property KnownAs As String
    Public Property Language As String
    Public Property LastName As String
    Public Property LastRecall As DateTime
    Public Property MedicareExpiry As DateTime
    Public Property MedicareNumber As String
    Public Property MedicareOrdinal As String
    Public Property Medipass As String
    Public Property MembershipFee As Decimal
    Public Property MembershipFrequency As String
    Public Property MembershipNextPayDate As DateTime
    Public Property MinToMA As Long
    Public Property MobilePhone As String
    Public Property ModifiedUtcFingerprint As DateTime
    Public Property ModifiedUtcName As DateTime
    Public Property NeedReview As Boolean
    Public Property NeedReviewDate As DateTime
    Public Property Notes As String
    Public Property Occupation As String
    Public Property OffProgCreditLowWarning As Boolean
    Public Property OffProgramCreditCardCVN As String
    Public Property OffProgramCreditCardExpiryMonth As String
    Public Property OffProgramCreditCardExpiryYear As Integer
    Public Property OffProgramCreditCardName As String
    Public Property OffProgramCreditCardNumber As String
    Public Property OffProgramCreditCardType As Guid
    Public Property OffProgramOneTimePay As Boolean
    Public Property OffProgramPaymentClassID As Guid
    Public Property OffProgramPaymentType As String
    Public Property OffProgramPrecentDiscount As Double
    Public Property OffProgramRetail As Boolean
    Public Property OffProgramSchedulePay As Boolean
    Public Property OffProgramSchedulePayDeposit As Decimal
    Public Property OffProgramSchedulePayFrequency As String
    Public Property OffProgramSchedulePayInstallments As Decimal
    Public Property OffProgramSchedulePayNoOfInstallments As Byte
    Public Property OffProgramSchedulePayStartDate As DateTime
    Public Property OffProgramScholarship As Boolean
    Public Property OffProgWarnNumberAdjustment As Integer
    Public Property OHWStatus As Integer
    Public Property OHWStatusDate As DateTime
    Public Property OHWStatusLog As String
    Public Property OldSystemID As String
    Public Property OverrideLastnamefirstFirstnamelast As Boolean
    Public Property ParentID As Guid
    Public Property PatientHook As String
    Public Property PatientID As Guid
    Public Property PercentDiscount As Double
    Public Property PIN As String
    Public Property PreferredDoctorID As Guid
    Public Property PreferredTableID As Guid
    Public Property ProgramID As Guid
    Public Property ProviderAccount As String
    Public Property ProviderBalance As Decimal
    Public Property ProviderCaseNotes As String
    Public Property ProviderDiscount As Decimal
    Public Property ProviderEndDate As DateTime
    Public Property ProviderID As Integer
    Public Property ProviderMaxBalance As Decimal
    Public Property ProviderMaxVisits As Integer
    Public Property ProviderStartDate As DateTime
    Public Property ProviderVisits As Integer
    Public Property ReadablePatientID As String
    Public Property RecommendedProgramID As Guid
    Public Property ReferredByPatientID As Guid
    Public Property ReferredByPromotionID As Guid
    Public Property ReminderCall As Boolean
    Public Property ReminderCallForAppointment As Boolean
    Public Property ReminderCallForAppointmentDate As DateTime
    Public Property ReminderCallForAppointmentNote As String
    Public Property StartDate As DateTime
    Public Property StopOnArrivalIfMoneyOwed As Boolean
    Public Property StripeSettings As String
    Public Property SuppressEducationalDocuments As Boolean
    Public Property Title As String
    Public Property UpdatedBy As String
    Public Property Warning As String
    Public Property WorkPhone As String
    Public Property ZTPaymentAccount As Guid
    Public Property RendavioAddress As String
    Public Property RendavioChanged As Boolean
    Public Property RendavioClientId As String
    Public Property RendavioHash As Long

    Public Sub New(drOrId As Object)
        MyBase.New(drOrId, TableName)
    End Sub

    ''' <summary>
    ''' These defaults apply only to brand-new records; the drOrId constructor does not set them.
    ''' </summary>
    Public Sub New()
        MyBase.New(TableName)
        PatientID = Guid.NewGuid
        DateCreated = DateTime.Now
        MinToMA = 10
        DaysToRecall = 14
        ReminderCallForAppointmentDate = #1/1/2001#
        SetUpdatedBy(UpdatedBys.Local)
    End Sub

    Public Sub SetUpdatedBy(ub As UpdatedBys)
        UpdatedBy = ub.ToString
    End Sub

    ''' <summary>
    ''' Returns Full Name for patient
    ''' </summary>
    ''' <returns>Full name of patient</returns>
    Public Function FullName() As String
        ' KnownAs replaces FirstName unless it is blank or whitespace.
        Dim firstName2 = If(String.IsNullOrWhiteSpace(KnownAs), FirstName, KnownAs)
        ' When OverrideLastnamefirstFirstnamelast is set, the last name comes first.
        Return If(OverrideLastnamefirstFirstnamelast, MyAppend(LastName, firstName2), MyAppend(firstName2, LastName))
    End Function

    ''' <summary>
    ''' The patient's Parent. Possibly a cached value.
    ''' </summary>
    Public Function Parent() As Parent
        ' May return a cached, older copy; use GetParent for a fresh read.
        Return Global.DAL.Models.Parent.GetCachedParent(ParentID)
    End Function

    ''' <summary>
    ''' Payment class for patient or parent.
    ''' </summary>
    ''' <returns>Payment class name or null if patient or parent not on Off Program Payments</returns>
    Public Function PaymentClass() As String
        Return _
            ExecuteScalarAsString(
                $"SELECT Name FROM PaymentClass WHERE PaymentClassID = '{OffProgramPaymentClassID}'")
    End Function

    ''' <summary>
    ''' Generate the Patients Care Program that is to be used if the patient is on the
    ''' Off Program program.
    ''' </summary>
    Public Function OffProgramPcp() As PatientCareProgram
        ' Built fresh on each call and not saved here. The Empty PatientsCareProgramID keeps it
        ' apart from any stored care-program row.
        Dim retVal As New PatientCareProgram
        With retVal
            .PatientID = PatientID
            .PatientsCareProgramID = Guid.Empty
            .OneTimePay = OffProgramOneTimePay
            .ScheduledPay = OffProgramSchedulePay
            .Retail = OffProgramRetail
            .PaymentType = OffProgramPaymentType
            .PercentDiscount = OffProgramPrecentDiscount
            .ProviderID = ProviderID
            .ProviderMaxVisits = ProviderMaxVisits
            .ProviderMaxBalance = ProviderMaxBalance
            .ProviderDiscount = ProviderDiscount
            .ProviderStartDate = ProviderStartDate
            .ProviderEndDate = ProviderEndDate
            .ZTPaymentAccount = ZTPaymentAccount
            .CreditCardNumber = OffProgramCreditCardNumber
            .CreditCardCVN = OffProgramCreditCardCVN
            .CreditCardExpiryMonth = OffProgramCreditCardExpiryMonth
            .CreditCardExpiryYear = OffProgramCreditCardExpiryYear
            .CreditCardName = OffProgramCreditCardName
            .PaymentClassID = OffProgramPaymentClassID
            ' The wide date range means any appointment date falls inside this program.
            .StartDate = #1/1/2000#
            .EndDate = #1/1/2999#
        End With
        Return retVal
    End Function

    ''' <summary>
    ''' Get the parent of this patient.
    ''' </summary>
    Public Function GetParent() As Parent
        ' Reads the database on every call, unlike Parent.
        Return ObjectCrud(Of Parent).GetOneById(ParentID)
    End Function

    ''' <summary>
    ''' Add a note to the Notes field, making note of the current user and time.
    ''' </summary>
    ''' <param name="note"></param>
    ''' <param name="insertSeparator"></param>
    ''' <param name="username"></param>
    Public Sub AppendNote(note As String, Optional insertSeparator As Boolean = True, Optional username As String = Nothing)
        Notes = DoAppendNote(Notes, insertSeparator, username, note)
    End Sub

    Public Sub AppendCaseNote(note As String, Optional insertSeparator As Boolean = True, Optional username As String = Nothing)
        CaseNotes = DoAppendNote(CaseNotes, insertSeparator, username, note)
    End Sub

    Private Function DoAppendNote(OrigNotes As String, insertSeparator As Boolean, username As String, newNote As String) As String
        ' A newline is added only when there is existing text. The dashed separator goes only
        ' between entries, never before the first one.
        Dim sb As New Text.StringBuilder(CleanString(OrigNotes))
        Dim insertedSBefore = False
        If sb.Length > 0 Then
            insertedSBefore = True
            sb.AppendLine()
        End If
        If insertSeparator Then
            If insertedSBefore Then
                sb.AppendLine("--------------------------------")
            End If
            If username Is Nothing Then

                ' The user is looked up only when a separator header is written and no username
                ' was passed. If no user is found, "System" is used.
                Dim u As User = User.GetOneById(Properties.CurrentUserId)
                If u Is Nothing Then
                    username = "System"
                Else
                    username = u.Username
                End If
            End If
            ' Now is local time, formatted with the current culture. Example result: "old text",
            ' newline, dashes, newline, then "<Now> - bob: new text".
            sb.AppendFormat("{0} - {1}: ", Now, username)
        End If
        ' note must not be Nothing, or Trim throws.
        sb.Append(newNote.Trim)
        ' The combined text is passed to TrimString with a limit of 5000, so very long histories
        ' lose text.
        Return TrimString(sb.ToString, 5000)
    End Function

    ''' <summary>
    ''' Recording of the voice saying the patient's name.
    ''' </summary>
    Public Function GetPatientNameRecording() As String
        Return FileUtils.GetCacheFilename(ModifiedUtcName, FileUtils.KeyRoots.SoundsPatientNames,
                                          $"{PatientID}.wav")
    End Function

    Public Sub SetPatientNameRecording(src As String)
        ' The recording is keyed only by PatientID, so a new recording replaces the old one.
        ' ModifiedUtcName is updated after the file is stored and is passed to the cache lookup in
        ' GetPatientNameRecording.
        FileUtils.AddFileToCache(src, True, FileUtils.KeyRoots.SoundsPatientNames, $"{PatientID}.wav")
        ModifiedUtcName = GetServerTime.ToUniversalTime
    End Sub

    Public Sub SetFingerprint(template As Byte())
        Fingerprint = template
        ' Unlike the name recording, the server time goes through ToSqlDate before conversion to
        ' UTC.
        ModifiedUtcFingerprint = ToSqlDate(GetServerTime).ToUniversalTime
    End Sub

    Public Sub ResetAdjustment()
        Adjustment = String.Empty
        ' Visual Basic strings have no escape sequences, so each \n here is a literal backslash
        ' and n, not a line break.
        Adjustment2 = "{\rtf1\ansi\deff0{\fonttbl{\f0\fnil\fcharset0 Microsoft Sans Serif;}}\n\viewkind4\uc1\pard\lang1033\f0\fs16 \par\n}"
    End Sub

    ''' <summary>
    ''' Get a Patient record to use for a preview in a form before it gets populated with a bona fided Patient to actually edit. 
    ''' </summary>
    ''' <returns>Patient record to be used as a model record for a form preview.</returns>
    Public Shared Function GetPreviewPatient() As Patient
        ' First, can we get a patient having an appointment? 
        Dim previewPatient As Patient = GetOne(whereHasAppointment)
        ' Falls back to any active patient. Returns Nothing when there are no active patients.
        If previewPatient Is Nothing Then
            ' Go get any patient. 
            previewPatient = GetOne(whereActive)
        End If
        Return previewPatient
    End Function

    ''' <summary>
    ''' Asynchronously get a Patient record to use for a preview in a form.
    ''' </summary>
    ''' <returns>Patient record to be used as a model record for a form preview.</returns>
    Public Shared Async Function GetPreviewPatientAsync() As Task(Of Patient)
        ' First, can we get a patient having an appointment? 
        Dim previewPatient As Patient = Await GetOneAsync(whereHasAppointment, "")
        If previewPatient Is Nothing Then
            ' Go get any patient. 
            previewPatient = Await GetOneAsync(whereActive, "")
        End If
        Return previewPatient
    End Function

    ''' <summary>
    ''' These conditions refer to patients.PatientID, so they only work in queries against the
    ''' Patients table.
    ''' </summary>
    Const whereHasAppointment =
          "(select count(*) from PatientsAppointments where status = 'pending' and PatientID = patients.PatientID) > 0 and inactive = 0"

    Const whereActive =
          "InActive = 0"

    ''' <summary>
    ''' Cache Patients as Patients not usually change.
    ''' </summary>
    ''' <param name="id">The id to look for.</param>
    ''' <param name="maxAgeSec">Max age of cache entry to use in seconds.</param>
    ''' <returns>Patient record.</returns>
    Public Shared Function GetCachedPatient(id As Guid, Optional maxAgeSec As Integer = 10) As Patient
        ' An entry older than maxAgeSec (default 10) is not used.
        Return Cache.GetObject(id, maxAgeSec).Value
    End Function

    ''' <summary>
    ''' Ensure patient has an arrival-card code (Patients.Barcode) and return it.
    ''' If the patient already has a code, return it unchanged. Otherwise mint a new
    ''' code - computed exactly as Labs.PrintPrescriptionCardBarcode() derives it today
    ''' from the patient id - verify it is not already taken by another patient (which could
    ''' only happen if the patient's id ever changed), persist it, and return it.
    ''' </summary>
    ''' <param name="patientId">The patient to ensure a card code for.</param>
    ''' <returns>The card code, e.g. "%B7A25$".</returns>
    Public Shared Function EnsureArrivalCardCode(patientId As Guid) As String

        Dim record = GetOneById(patientId)
        ' An unknown id throws rather than returning Nothing, so callers always get a code back.
        If record Is Nothing Then
            Throw New Exception($"Patient {patientId} was not found.")
        End If

        ' Already has one - leave it alone.
        If Not String.IsNullOrWhiteSpace(record.Barcode) Then
            Return record.Barcode
        End If

        ' Mint one. Re-check after a conflict (possible only if the patient id ever changed).
        Dim code = MakeCardCode(patientId)
        Dim tries = 0
        Do While CardCodeBelongsToAnotherPatient(code, patientId)
            tries += 1
            ' Throws on the 101st conflict: the code derived from the id plus 100 random ones all
            ' taken.
            If tries > 100 Then
                Throw New Exception(
                    $"Could not mint a unique arrival card code for patient {patientId} after {tries} attempts.")
            End If
            ' After a conflict the code comes from a fresh random Guid, so the stored Barcode no
            ' longer derives from patientId.
            code = MakeCardCode(Guid.NewGuid())
        Loop

        record.Barcode = code
        record.Save()
        Return code

    End Function

    ''' <summary>
    ''' Derive a patient's arrival-card code from their id. Mirrors the derivation used by
    ''' DAL Labs.PrintPrescriptionCardBarcode() and the order-to-bill arrival card. DAL cannot
    ''' call those (reference order), so the rule is replicated here; keep the two in sync if
    ''' the card-code scheme ever changes.
    ''' </summary>
    Private Shared Function MakeCardCode(g As Guid) As String
        ' Guid.ToString gives the 36-character hyphenated form, so Substring(31, 5) takes the last
        ' five hex digits of the final group. For example, an id ending "...0000000b7a25" gives
        ' "%B7A25$". Every code is 7 characters, and there are only 16^5 = 1,048,576 distinct
        ' codes, so two ids ending in the same five digits produce the same code.
        Return $"%{g.ToString.Substring(31, 5).ToUpper}$"
    End Function

    Private Shared Function CardCodeBelongsToAnotherPatient(code As String, patientId As Guid) As Boolean

        Const sql As String = "SELECT TOP 1 PatientID FROM Patients WHERE Barcode = '{0}'"
        ' Single quotes are doubled because the code is spliced into a SQL string literal. A
        ' Nothing code is searched as an empty string.
        Dim owner = ExecuteScalarAsGuid(String.Format(sql, If(code, String.Empty).Replace("'", "''")))
        ' An empty owner counts as free, and the patient's own row is not a conflict, so
        ' re-running for the same patient keeps its code.
        Return owner <> Guid.Empty AndAlso owner <> patientId

    End Function

    Public Shared Sub SaveDataTableChanges(dt As DataTable)

        ChangeSet.SaveDataTableChanges(Of Patient)(dt, TableName)

    End Sub

End Class

End Namespace
