' Drives Microsoft Word through COM interop to build mail-merged patient documents, PDFs, previews
' and printouts. A merge first loads several queries into a DataSet and flattens the first row of
' four of its tables into a tab-delimited text file with one header line and one data line. It
' also renders the patient's newest image of each type into an images folder. Word then opens a
' template, binds that text file as its data source and runs the merge. To hide Word's start-up
' time, one hidden standby Word process is pre-warmed on the thread pool. A single lock guards the
' standby fields and the set of in-use PIDs, so the routine that kills stray WINWORD processes
' spares them, and Dispose quits the standby and deletes the per-instance merge file.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading
Imports DAL.DatabaseUtils
Imports DAL.FileUtils
Imports Word = Microsoft.Office.Interop.Word


Partial Public Class WordInterop
    Implements IDisposable

    ''' <summary>
    ''' Set by CreateMergedDocument's catch block instead of throwing, and reset to Nothing by
    ''' CreateMergedDocumentOnStaThread before its worker starts. Callers read it after a merge to
    ''' learn whether it failed and why.
    ''' </summary>
    Public Property MergeError As Exception
    ''' <summary>
    ''' Separates fields in the merge text file. WriteOutData replaces any tab inside a value with "
    ''' - ", so a value cannot split into two fields and shift every later column out of line with
    ''' the header.
    ''' </summary>
    Private Const Delimiter As String = vbTab

    ''' <summary>
    ''' Set at the very start of Dispose. The hide-timer callback and the standby Exited handler
    ''' both check it, so once shutdown begins they neither touch the standby nor start a
    ''' replacement.
    ''' </summary>
    Private _closing As Boolean

    ''' <summary>
    ''' Builds the name lazily from a fresh GUID, so each WordInterop instance writes its own merge
    ''' file. The same name is then returned for the instance's lifetime, and Dispose deletes that
    ''' file through DeleteMergeTxtFile.
    ''' </summary>
    Public Function GetMergeTxtFilename() As String
        If _mergeTxtFilename Is Nothing Then
            _mergeTxtFilename = GetSpecialDir(SpecialDirs.WordMerge, "WordMerge", String.Format("Merge_{0:N}.txt", Guid.NewGuid))
        End If
        Return _mergeTxtFilename
    End Function
    Private _mergeTxtFilename As String
    ''' <summary>
    ''' Fixed, shared name under the same WordMerge directory. After each write, WriteMergeData
    ''' copies the per-instance file here on a best-effort basis.
    ''' </summary>
    Public Shared Function GetDefaultMergeTxtFilename() As String
        Return GetSpecialDir(SpecialDirs.WordMerge, "WordMerge", "Merge.txt")
    End Function


    ''' <summary>
    ''' Folder that WriteMergeData fills with one .jpg per image type and EmptyMergeImages clears.
    ''' UpdateMergeImagePaths points INCLUDEPICTURE fields at this folder.
    ''' </summary>
    Public Shared Function GetMergeImagesDir() As String
        Return GetSpecialDir(SpecialDirs.WordMerge, "WordMerge", "MergeImages")
    End Function

    ''' <summary>
    ''' Process-wide instance handed out by GetWordInterop. PreloadWord creates the relaunch closer,
    ''' and CloseWordInterop disposes it before the instance itself.
    ''' </summary>
    Private Shared _wi As WordInterop
    Private Shared _relaunchCloser As WordRelaunchCloser
    ''' <summary>
    ''' VB does not escape backslashes, so this literal really holds doubled separators, the form a
    ''' path takes inside a Word field code. UpdateMergeImagePaths replaces it with the current
    ''' images folder written the same doubled way.
    ''' </summary>
    Private Const OldMergeImagesPath As String = "C:\\MergeImages\\"

    ''' <summary>
    ''' FriendlyWordError wraps this text around any exception whose chain IsWordFileBlocked flags.
    ''' </summary>
    Public Const FileBlockedMessage As String = "Microsoft Word's File Block settings on this computer are blocking this file type." & vbCrLf & vbCrLf &
        "In Word, go to File > Options > Trust Center > Trust Center Settings > File Block Settings and untick the 'Open' box for the blocked file type (e.g. Word 97-2003 documents and templates)."

    ''' <summary>
    ''' Filled by SetWordPrinter only when it actually switched Word's active printer, so
    ''' RevertWordPrinter restores a printer only in that case.
    ''' </summary>
    Private _origPrinterName As String

    ''' <summary>
    ''' Win32 ShowWindow commands: 0 hides the window and 1 shows it at its normal size and
    ''' position.
    ''' </summary>
    Private Const SW_HIDE As Integer = 0
    Private Const SW_SHOWNORMAL As Integer = 1

    ''' <summary>
    ''' BringToFront calls this after restoring the window, so Word comes in front of the calling
    ''' application.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function SetForegroundWindow(hWnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function ShowWindow(hWnd As IntPtr, nCmdShow As Integer) As Boolean
    End Function

    ''' <summary>
    ''' Checked before hiding, so ShowWindow(SW_HIDE) is only sent to a window that is currently
    ''' shown.
    ''' </summary>
    <DllImport("user32.dll")>
    Private Shared Function IsWindowVisible(hWnd As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Returns the shared instance, creating it on first use through InitWordInterop.
    ''' </summary>
    Public Shared Function GetWordInterop() As WordInterop
        If _wi Is Nothing Then
            InitWordInterop()
        End If
        Return _wi
    End Function

    Private Shared Sub InitWordInterop()
        If _wi Is Nothing Then
            _wi = New WordInterop
        End If
    End Sub

    ''' <summary>
    ''' Ensures the WordInterop instance exists, activates the <see cref="WordRelaunchCloser"/>
    ''' and begins pre-warming the standby Word instance.
    ''' </summary>
    Public Shared Sub PreloadWord()
        ' The instance must exist before PrepareNextStandby, an instance method, can run. The call
        ' returns at once because the standby is built on the thread pool.
        InitWordInterop()
        If _relaunchCloser Is Nothing Then _relaunchCloser = New WordRelaunchCloser()
        _wi.PrepareNextStandby()
    End Sub

    ''' <summary>
    ''' Disposes the closer first, then the instance. A later GetWordInterop call builds a fresh
    ''' instance with a new merge file name.
    ''' </summary>
    Public Shared Sub CloseWordInterop()
        If _relaunchCloser IsNot Nothing Then
            _relaunchCloser.Dispose()
            _relaunchCloser = Nothing
        End If
        If _wi Is Nothing Then
            Exit Sub
        End If
        _wi.Dispose()
        _wi = Nothing
    End Sub

#Region "Merge data"

    ''' <summary>
    ''' Kills untracked background Word processes, then queries the data and writes the text file
    ''' and images. The file must exist before CreateMergedDocument binds it as the data source.
    ''' </summary>
    Public Sub CreateMergeTxt(patientId As Guid, practitionerId As Guid, Optional userId As Guid = Nothing, Optional imagesRequired As Boolean = False)
        KillOtherBackgroundInstances()
        Dim ds As DataSet = GetMergeData(patientId, practitionerId, userId, imagesRequired)
        WriteMergeData(ds, imagesRequired)
    End Sub

    ''' <summary>
    ''' Picks the first active patient and the first practitioner by name, then writes a normal
    ''' merge file from them. ViewWordDocTemplate uses it when no merge file exists yet, so a
    ''' template preview still has fields to show.
    ''' </summary>
    Public Sub CreateDummyMergeTxt(Optional userId As Guid = Nothing, Optional imagesRequired As Boolean = False)
        Dim patientId As Guid = ExecuteScalarAsGuid("Select Top 1 PatientID from Patients where inactive = 0 order by LastName, FirstName")
        Dim practitionerId As Guid = ExecuteScalarAsGuid("Select Top 1 PractitionerID from Practitioners order by FamilyName, GivenName")
        CreateMergeTxt(patientId, practitionerId, userId, imagesRequired)
    End Sub

    ''' <summary>
    ''' Queues every query on FillDataSetParallel, each into a table with its own name, then loads
    ''' them all. Afterwards it enriches the first MergeData row and expands exam short codes. The
    ''' GUIDs are formatted into the SQL text through {0}.
    ''' </summary>
    Private Function GetMergeData(patientId As Guid, practitionerId As Guid, Optional userId As Guid = Nothing, Optional imagesRequired As Boolean = False) As DataSet
        Dim ds As New DataSet
        Dim fdp As New DAL.Retries.FillDataSetParallel
        With fdp
            .Add("MedicareItems", "Select * from MedicareItems", False, False, 0, True)
            .Add("Users", "Select * from Users", False, False, 0, True)
            ' Returns at most one row: the patient joined to their parent and preferred doctor
            ' through inner joins. Age subtracts the two yyyymmdd numbers and integer-divides by
            ' 10000, so the month-day part only adds a year once the birthday has passed. A
            ' difference of 339895 gives 33, and one of 340005 gives 34.
            .Add("MergeData", String.Format("SELECT TOP 1 GETDATE() as TodaysDate, Parents.FamilyName, Parents.Address1, Parents.Address2, Parents.Suburb, Parents.State, Parents.Postcode, Parents.Country, Parents.HomeFax, Parents.HomePhone, Patients.FirstName, Patients.LastName, Patients.KnownAs, Patients.DOB, " & vbCrLf &
                "(CONVERT(int,CONVERT(char(8),getdate(),112))-CONVERT(char(8),Dob,112))/10000 AS Age, " & vbCrLf &
                "Patients.Title, Parents.HomeEmail, Patients.ReadablePatientID AS PatientID, Patients.Email AS PatientsEmail, Users.Title AS DoctorTitle, Users.GivenName AS DoctorGivenName, Users.FamilyName AS DoctorFamilyName, Users.ProviderNumber, Patients.WorkPhone, Patients.MobilePhone, " & vbCrLf &
                "Occupation, " & vbCrLf &
                "MedicareNumber, MedicareOrdinal, MedicareExpiry, " & vbCrLf &
                "(SELECT KnownAs + ' ' + LastName FROM Patients p WHERE p.PatientID = Patients.ReferredByPatientID) as ReferredByPatient, " & vbCrLf &
                "(SELECT PromotionalCode FROM PromotionDetails WHERE RunID = ReferredByPromotionID) as ReferredByPromotion " & vbCrLf &
                "FROM Parents " & vbCrLf &
                "INNER JOIN Patients ON Parents.ParentID = Patients.ParentID " & vbCrLf &
                "INNER JOIN Users ON Patients.PreferredDoctorID = Users.UserID" & vbCrLf &
                "WHERE (Patients.PatientID = '{0}')", patientId), False, False, 0, True)
            ' Fetches up to two future Pending appointments that have no Arrivals row with
            ' Unloaded = 0, earliest first. Row 0 becomes the Next columns and row 1 the NextNext
            ' columns below.
            .Add("NextAppointments", String.Format("SELECT TOP 2 PatientsAppointments.Date, AppointmentTypes.AppointmentName FROM PatientsAppointments INNER JOIN AppointmentTypes ON PatientsAppointments.AppointmentTypeID = AppointmentTypes.AppointmentTypeID WHERE (PatientsAppointments.Date > GETDATE()) AND (PatientsAppointments.PatientID = '{0}') AND (PatientsAppointments.Status = 'Pending') AND (PatientsAppointments.PatientsAppointmentID NOT IN (SELECT PatientsAppointmentID FROM Arrivals WHERE (PatientID = PatientsAppointments.PatientID) AND (Unloaded = 0))) ORDER BY PatientsAppointments.Date", patientId), False, False, 0, True)
            .Add("PractitionerData", String.Format("SELECT Practitioners.Title AS PractitionerTitle, Practitioners.GivenName AS PractitionerGivenName, Practitioners.FamilyName AS PractitionerFamilyName, Practitioners.Notes AS PractitionerNotes, Practitioners.Email AS PractitionerEmail, Practices.PracticeName, Practices.Address1 AS PracticeAddress1, Practices.Address2 AS PracticeAddress2, Practices.Suburb AS PracticeSuburb, Practices.Postcode AS PracticePostcode, Practices.State AS PracticeState, Practices.Country AS PracticeCountry, Practices.Telephone AS PracticeTelephone, Practices.Fax AS PracticeFax, Practices.EMail AS PracticeEmail, Practices.Notes AS PracticeNotes FROM Practitioners INNER JOIN Practices ON Practitioners.PracticeID = Practices.PracticeID WHERE Practitioners.PractitionerID = '{0}'", practitionerId), False, False, 0, True)
            ' Fetches only the most recent exam. The xrRequestingDr and xrStudy columns come back
            ' as GUIDs, which HandleGuid resolves to names through the Users and MedicareItems
            ' tables queued above.
            .Add("LastExamRecord", String.Format("SELECT TOP 1 PatientsExams.Date as ExamDate, Users.Username as ExamPerformedBy, PatientsExams.LiftUsed, PatientsExams.LiftSide, PatientsExams.NotesExam, PatientsExams.NotesDoctor, PatientsExams.NotesPatient, PatientsExams.Diagnosis, PatientsExams.CoMorbities, PatientsExams.GoalsOfCare, PatientsExams.ManagementPlan, PatientsExams.Prognosis, PatientsExams.xrRequestDate, PatientsExams.xrRequestingDr, PatientsExams.xrIndication1, PatientsExams.xrIndication2, PatientsExams.xrIndication3, PatientsExams.xrStudy1, PatientsExams.xrStudy2, PatientsExams.xrStudy3, xrNumImages FROM PatientsExams INNER JOIN Users ON PatientsExams.UserID = Users.UserID WHERE (PatientsExams.PatientID = '{0}') ORDER BY PatientsExams.Date DESC", patientId), False, False, 0, True)
            ' The left join grouped by patient returns one row for an existing patient even when
            ' they have no care programs, with a NULL EndDate in that case.
            .Add("EndDate", String.Format("SELECT MAX(PatientsCarePrograms.EndDate) AS EndDate FROM Patients LEFT OUTER JOIN PatientsCarePrograms ON Patients.PatientID = PatientsCarePrograms.PatientID WHERE Patients.PatientID='{0}' GROUP BY Patients.PatientID", patientId), False, False, 0, True)
            ' When no row matches userId, the table is empty, and WriteOutData still writes an
            ' empty value for each of its columns.
            .Add("CurrentUser", String.Format("Select GivenName as CurrentUserGivenName, FamilyName as CurrrentUserFamilyName from Users where UserID = '{0}'", userId), False, False, 0, True)
            If imagesRequired Then
                ' ROW_NUMBER over each image type, newest first, keeps rn = 1, which is the latest
                ' image of each type. WriteMergeData saves each one as "<type name>.jpg", so
                ' templates refer to images by type name.
                .Add("Images", String.Format("SELECT ImageID, ImageTypeID, Name, Date" & vbCrLf &
                    "FROM (" & vbCrLf &
                    "    SELECT i.ImageID, i.ImageTypeID, it.Name, i.Date," & vbCrLf &
                    "           ROW_NUMBER() OVER (PARTITION BY i.ImageTypeID ORDER BY i.Date DESC) AS rn" & vbCrLf &
                    "    FROM Images i" & vbCrLf &
                    "    INNER JOIN ImageTypes it ON i.ImageTypeID = it.ImageTypeID" & vbCrLf &
                    "    WHERE i.PatientID = '{0}'" & vbCrLf &
                    ") t" & vbCrLf &
                    "WHERE rn = 1" & vbCrLf &
                    "ORDER BY Date DESC", patientId), False, False, 0, True)
                .Add("ImageTypeList", String.Format("SELECT Images.ImageTypeID, ImageTypes.Name FROM Images INNER JOIN ImageTypes ON Images.ImageTypeID = ImageTypes.ImageTypeID GROUP BY Images.ImageTypeID, Images.PatientID, ImageTypes.Name HAVING PatientID = '{0}' ORDER BY ImageTypes.Name", patientId), False, False, 0, True)
            End If
            ' Runs the queued queries and adds their tables to ds. The code below indexes tables
            ' by name and assumes each exists.
            .AddAllToDataSet(ds)
        End With

        Try
            Dim mergeData As DataTable = ds.Tables("MergeData")
            ' Only the first row is enriched and later written. If the inner joins match nothing,
            ' the table has zero rows and the extra columns are never added, so the header line
            ' then lacks EndDate and the appointment fields.
            If mergeData.Rows.Count > 0 Then
                Dim row As DataRow = mergeData.Rows(0)

                mergeData.Columns.Add("EndDate", GetType(Date))
                ' This sentinel stands for "no value". HandleDate prints "Not Available" for any
                ' date equal to it, including a missing end date or appointment.
                Dim notAvailableDate As New Date(2000, 1, 1)
                Dim endDate As Date = notAvailableDate
                ' Without an EndDate row the sentinel stays in place. Otherwise the value is
                ' passed to CleanDate with the sentinel and the maximum date as its bounds.
                If ds.Tables("EndDate").Rows.Count > 0 Then endDate = DAL.Clean.CleanDate(ds.Tables("EndDate").Rows(0)("EndDate"), notAvailableDate, #12/31/9999#)
                row("EndDate") = endDate

                mergeData.Columns.Add("NextAppointmentDate", GetType(Date))
                mergeData.Columns.Add("NextAppointmentType", GetType(String))
                mergeData.Columns.Add("NextNextAppointmentDate", GetType(Date))
                mergeData.Columns.Add("NextNextAppointmentType", GetType(String))

                ' With no upcoming appointment, the date gets the sentinel and the type gets
                ' "None", so the template field is never left blank.
                If ds.Tables("NextAppointments").Rows.Count > 0 Then
                    row("NextAppointmentDate") = ds.Tables("NextAppointments").Rows(0)("Date")
                    row("NextAppointmentType") = ds.Tables("NextAppointments").Rows(0)("AppointmentName")
                Else
                    row("NextAppointmentDate") = notAvailableDate
                    row("NextAppointmentType") = "None"
                End If

                ' Only a second row fills the NextNext pair, so a patient with one pending
                ' appointment gets a real Next and "None" for NextNext.
                If ds.Tables("NextAppointments").Rows.Count > 1 Then
                    row("NextNextAppointmentDate") = ds.Tables("NextAppointments").Rows(1)("Date")
                    row("NextNextAppointmentType") = ds.Tables("NextAppointments").Rows(1)("AppointmentName")
                Else
                    row("NextNextAppointmentDate") = notAvailableDate
                    row("NextNextAppointmentType") = "None"
                End If
            End If

            ' Each pair maps a LastExamRecord column to the dictionary whose short codes it uses.
            ' The co-morbidities column and dictionary are spelled differently, so both names are
            ' kept.
            If ds.Tables("LastExamRecord").Rows.Count > 0 Then
                ' Expand dictionary short codes in the exam summary fields
                Dim parser As New DictionaryParser
                Dim summaryFields As New List(Of SummaryField)
                summaryFields.Add(New SummaryField("Diagnosis", "Diagnosis"))
                summaryFields.Add(New SummaryField("CoMorbities", "CoMorbidities"))
                summaryFields.Add(New SummaryField("GoalsOfCare", "Goals Of Care"))
                summaryFields.Add(New SummaryField("ManagementPlan", "Management Plan"))
                summaryFields.Add(New SummaryField("Prognosis", "Prognosis"))
                For Each sf As SummaryField In summaryFields
                    ' CleanString turns a NULL column into text before parsing. The expanded text
                    ' then overwrites the column in row 0, which is what WriteOutData emits.
                    Dim rawText As String = DAL.Clean.CleanString(ds.Tables("LastExamRecord").Rows(0)(sf.FieldName), "", False)
                    Dim parsedText As String = parser.ParseShortString(rawText, parser.GetDictionaryId(sf.DictionaryName))
                    ds.Tables("LastExamRecord").Rows(0)(sf.FieldName) = parsedText
                Next
            End If

            ' Strips double quotes from the string columns of exactly the four tables that
            ' WriteMergeData writes.
            RemoveQuotes(mergeData)
            RemoveQuotes(ds.Tables("LastExamRecord"))
            RemoveQuotes(ds.Tables("PractitionerData"))
            RemoveQuotes(ds.Tables("CurrentUser"))

            Return ds
        Catch ex As Exception
            Config.ReportError("WordInterop - GetMergeData", ex)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Only row 0 is touched because the writer emits only that row. Assigning to a read-only
    ''' column throws, so the flag is cleared on every column first. Tables with no rows are left
    ''' alone.
    ''' </summary>
    Private Sub RemoveQuotes(dt As DataTable)
        If dt.Rows.Count > 0 Then
            For Each col As DataColumn In dt.Columns
                If col.ReadOnly Then col.ReadOnly = False
                If col.DataType = Type.GetType("System.String") Then
                    dt.Rows(0)(col.ColumnName) = dt.Rows(0)(col.ColumnName).ToString.Replace("""", "")
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Writes two lines: the column names of MergeData, CurrentUser, PractitionerData and
    ''' LastExamRecord joined by tabs, then their row-0 values in the same order. Header and data
    ''' calls must use the same table order, or Word pairs names with the wrong values. The first
    ''' table gets an empty leading delimiter so the line does not start with a tab.
    ''' </summary>
    Private Sub WriteMergeData(ds As DataSet, imagesRequired As Boolean)
        Try
            ' A read-only merge file would make the StreamWriter throw
            ' UnauthorizedAccessException, so its attributes are reset to Normal before
            ' overwriting.
            If File.Exists(GetMergeTxtFilename) Then File.SetAttributes(GetMergeTxtFilename, FileAttributes.Normal)

            ' Overwrites rather than appends, and the True argument makes UTF8Encoding write a
            ' byte-order mark at the start of the file.
            Using sw As New StreamWriter(GetMergeTxtFilename, False, New System.Text.UTF8Encoding(True))
                WriteOutHeader(ds.Tables("MergeData"), sw, String.Empty)
                WriteOutHeader(ds.Tables("CurrentUser"), sw, Delimiter)
                WriteOutHeader(ds.Tables("PractitionerData"), sw, Delimiter)
                WriteOutHeader(ds.Tables("LastExamRecord"), sw, Delimiter)
                sw.WriteLine()
                WriteOutData(ds, ds.Tables("MergeData"), sw, String.Empty)
                WriteOutData(ds, ds.Tables("CurrentUser"), sw, Delimiter)
                WriteOutData(ds, ds.Tables("PractitionerData"), sw, Delimiter)
                WriteOutData(ds, ds.Tables("LastExamRecord"), sw, Delimiter)
                sw.Close()
            End Using

            Try
                ' Only IOException is swallowed. Any other failure of the copy falls through to
                ' the outer handlers.
                File.Copy(GetMergeTxtFilename, GetDefaultMergeTxtFilename, True)
            Catch ex As IOException
                ' The shared copy may be locked by an open template - the per-session file is still usable
            End Try

            ' Runs even when no images are requested, so pictures from a previous merge do not
            ' stay in the folder for a template to pick up.
            EmptyMergeImages()

            If imagesRequired Then
                For Each row As DataRow In ds.Tables("Images").Rows
                    ' The file name comes from the image type name after CleanFileName. Two type
                    ' names that clean to the same text write to the same file, and the later one
                    ' wins.
                    Dim imageFilename As String = Path.Combine(GetMergeImagesDir, String.Format("{0}.jpg", CleanFileName(row("Name").ToString)))
                    Dim imageId As Guid = DAL.Clean.CleanGuid(row("ImageID"))
                    Try
                        ' An InvalidDataException while rendering one image is logged with its
                        ' ImageID and the loop moves on. Any other exception aborts the whole
                        ' write through the outer catch.
                        Global.Imaging.ClinicalImageViewer.RenderSingleImageToFile(imageId, imageFilename)
                    Catch ex As InvalidDataException
                        Dim details As New List(Of String)
                        details.Add(String.Format("ImageID: {0}", imageId))
                        Config.LogError(ex, details, 4)
                    End Try
                Next
            End If
        Catch ex As UnauthorizedAccessException
            ' Replaces the access error with a message naming Merge.txt, without the original as
            ' inner exception. Because this catch comes first, the error is not reported.
            Throw New Exception("Unable to gain access to the file 'Merge.txt'.")
        Catch ex As Exception
            Config.ReportError("WordInterop - WriteMergeData", ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Deletes only .jpg files. A file that cannot be deleted, for instance one held open, is
    ''' skipped silently.
    ''' </summary>
    Public Sub EmptyMergeImages()
        Dim dirInfo As New DirectoryInfo(GetMergeImagesDir)
        Dim files As FileInfo() = dirInfo.GetFiles("*.jpg")
        For Each fi As FileInfo In files
            Try
                fi.Delete()
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' The delim argument is used only before the first column and is then replaced by a tab, so
    ''' callers choose whether this table's names start with a separator. A Nothing table writes
    ''' nothing.
    ''' </summary>
    Public Sub WriteOutHeader(ByRef dt As DataTable, ByRef output As StreamWriter, delim As String)
        If dt Is Nothing Then Return
        For Each col As DataColumn In dt.Columns
            output.Write(delim)
            output.Write(col.ColumnName)
            delim = Delimiter
        Next
    End Sub

    ''' <summary>
    ''' Mirrors WriteOutHeader column for column. With zero rows, every column is written as empty
    ''' text, so the field count still matches the header; for example, three columns with a tab
    ''' prefix give three tabs. dt must not be Nothing.
    ''' </summary>
    Public Sub WriteOutData(ds As DataSet, dt As DataTable, output As StreamWriter, delim As String)
        Dim text As String
        Dim value As Object
        For Each col As DataColumn In dt.Columns
            output.Write(delim)
            If dt.Rows.Count = 0 Then
                value = DBNull.Value
            Else
                value = dt.Rows(0)(col)
            End If

            ' DBNull becomes empty text. Dates go through HandleDate, GUIDs through HandleGuid,
            ' and everything else through CStr.
            If value Is DBNull.Value Then
                text = String.Empty
            ElseIf TypeOf value Is Date Then
                text = HandleDate(col.ColumnName, value)
            ElseIf TypeOf value Is Guid Then
                text = HandleGuid(ds, col.ColumnName, CType(value, Guid))
            Else
                text = CStr(value)
            End If

            ' Line breaks would start a new record and tabs a new field, so both are replaced.
            ' vbCrLf is handled before vbCr and vbLf so that a CRLF pair becomes one ", " rather
            ' than two; for example, "a" CRLF "b" becomes "a, b".
            text = text.Trim
            text = text.Replace(vbTab, " - ")
            text = text.Replace(vbCrLf, ", ")
            text = text.Replace(vbNewLine, ", ")
            text = text.Replace(vbCr, ", ")
            text = text.Replace(vbLf, ", ")
            output.Write(text)
            delim = Delimiter
        Next
    End Sub

    ''' <summary>
    ''' The sentinel check comes first, so it wins over any format. DOB, ExamDate and xrRequestDate
    ''' use the short date pattern "d", TodaysDate uses the long date pattern "D", and every other
    ''' date, such as an appointment, uses "f" with both date and time. All formats follow the
    ''' current culture.
    ''' </summary>
    Private Shared Function HandleDate(key As String, value As Object) As String
        Dim shortDateFields As String() = {"DOB", "ExamDate", "xrRequestDate"}
        Dim longDateFields As String() = {"TodaysDate"}
        If value = New Date(2000, 1, 1) Then
            Return "Not Available"
        ElseIf shortDateFields.Contains(key) Then
            Return Format(value, "d")
        ElseIf longDateFields.Contains(key) Then
            Return Format(value, "D")
        Else
            Return Format(value, "f")
        End If
    End Function

    ''' <summary>
    ''' xrRequestingDr becomes a user's name and the three xrStudy columns become "ItemNo
    ''' Description". Any other GUID column is written as its plain string form.
    ''' </summary>
    Private Function HandleGuid(ds As DataSet, key As String, value As Guid) As String
        Dim userFields As String() = {"xrRequestingDr"}
        Dim medicareItemFields As String() = {"xrStudy1", "xrStudy2", "xrStudy3"}
        If userFields.Contains(key) Then
            Return UserIdToString(ds, value)
        ElseIf medicareItemFields.Contains(key) Then
            Return MedicareItemIdToString(ds, value)
        Else
            Return value.ToString
        End If
    End Function

#End Region

    ' Pre-warmed standby instance. We keep exactly one Word process running with
    ' zero open documents so that document generation can take it immediately, avoiding
    ' the user waiting for Word to launch every time.
    Private _standbyApp As Word.Application
    Private WithEvents _standbyProcess As Process

    ' Synchronisation for the standby instance
    Private ReadOnly _syncLock As New Object()

    ' Tracks Word PIDs we're currently using, to avoid killing them
    Private ReadOnly _inUsePids As New HashSet(Of Integer)

    ' Runs the standby preloader in the background
    Private _prepareTask As System.Threading.Tasks.Task

    ' Watchdog for Word dialogs on interop processes
    Private _dialogWatchdog As WordDialogWatchdog

    ''' <summary>
    ''' A COM failure counts as "no documents". A dead or disconnected instance therefore looks
    ''' empty, and callers that then try Quit wrap that call in Try.
    ''' </summary>
    Private Shared Function HasOpenDocuments(app As Word.Application) As Boolean
        Try
            Return app IsNot Nothing AndAlso app.Documents.Count > 0
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Double-checked creation: the unlocked test skips the lock once the watchdog exists. The
    ''' watchdog gets the GetTrackedPids delegate, so it reads the current PIDs on every call rather
    ''' than a snapshot taken now.
    ''' </summary>
    Private Sub EnsureWatchdog()
        If _dialogWatchdog IsNot Nothing Then
            Return
        End If
        SyncLock _syncLock
            If _dialogWatchdog Is Nothing Then
                _dialogWatchdog = New WordDialogWatchdog(AddressOf GetTrackedPids)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Copies the standby PID and the in-use PIDs under the lock and returns the copy, so the
    ''' watchdog can enumerate it without holding _syncLock. Reading Id on a disposed Process
    ''' throws, and that PID is simply left out.
    ''' </summary>
    Private Function GetTrackedPids() As IEnumerable(Of Integer)
        Dim pids As New List(Of Integer)
        SyncLock _syncLock
            If _standbyProcess IsNot Nothing Then
                Try
                    pids.Add(_standbyProcess.Id)
                Catch
                End Try
            End If
            pids.AddRange(_inUsePids)
        End SyncLock
        Return pids
    End Function

    ' Takes the pre-warmed standby (or creates a fallback instance) and starts
    ' preparing the next standby.
    Private Function TakeStandby() As Word.Application

        ' Under the lock the standby is validated and, if healthy, moved out of the standby slot.
        ' Outside the lock, a fallback Word is created when none was available, and then the
        ' replacement standby is started.
        Dim sb As Word.Application = Nothing

        SyncLock _syncLock
            ' Drops a standby that has exited or stopped answering, so a dead instance is never
            ' handed out.
            EnsureInstanceOk()

            sb = _standbyApp
            If sb IsNot Nothing Then
                If _standbyProcess IsNot Nothing Then
                    ' The PID moves into _inUsePids so KillOtherBackgroundInstances spares it and
                    ' the watchdog keeps watching it. Clearing both fields lets PrepareNextStandby
                    ' build a new standby, and _standbyHandedOut stops the hide timer from hiding
                    ' a window the caller is about to show.
                    _inUsePids.Add(_standbyProcess.Id)
                End If
                _standbyApp = Nothing
                _standbyProcess = Nothing
                _standbyHandedOut = True
            End If
        End SyncLock

        If sb Is Nothing Then
            ' Reached when the standby is still being prepared or was found dead. The caller then
            ' waits for a full Word launch on this thread.
            sb = CreateWordApp()

            ' Track the fallback PID so we don't kill what we're using (the
            ' newest running Word process is this one).
            TrackFallbackInstance(sb)
        End If

        ' Ensures the watchdog exists, then PrepareNextStandby queues the replacement on the
        ' thread pool and returns at once.
        EnsureWatchdog()

        ' Spin up the next preloader
        PrepareNextStandby()

        Return sb

    End Function

    ' Creates a new hidden instance of Word.
    Private Function CreateWordApp() As Word.Application

        ' Fails fast with a clear message when the Word ProgID is not registered, instead of a COM
        ' activation error.
        ThrowIfWordNotInstalled()

        Dim wd As New Word.Application()

        ' An instance that already has documents open is returned as is
        If HasOpenDocuments(wd) Then
            Return wd
        End If

        ' Retry-wrapped so a transient "busy" COM failure is retried rather than surfaced
        RetryComCall(Sub() wd.Visible = False)
        ' Reading Documents.Count makes a round trip that proves Word answers calls. Both steps
        ' are retried while Word reports itself busy.
        RetryComCall(Sub()
                         Dim dummy As Integer = wd.Documents.Count
                     End Sub)

        Return wd

    End Function

    ' Word started by Interop may take a moment to show its window, so we'll try to hide it
    ' several times for a while after it's been prepped
    Private Shared Sub HideWordMainWindow(app As Word.Application, proc As Process)
        ' Tries up to 10 times, 200 ms apart, for roughly 2 seconds in total. It stops early once
        ' documents are open, because the instance is then in real use. It hides both through
        ' Word's Visible property and through the Win32 window, since either may be shown late.
        For i As Integer = 1 To 10
            If HasOpenDocuments(app) Then
                Exit For
            End If
            Try
                If app IsNot Nothing Then
                    app.Visible = False
                End If
            Catch
            End Try
            Try
                proc.Refresh()
                Dim hwnd As IntPtr = proc.MainWindowHandle
                If hwnd <> IntPtr.Zero AndAlso IsWindowVisible(hwnd) Then
                    ShowWindow(hwnd, SW_HIDE)
                End If
            Catch
            End Try

            Thread.Sleep(200)
        Next
    End Sub

    ' Catches a late-revealed main window on the standby instance and hides it again
    ' until the standby is handed out, gets documents or the guard period ends.
    Private _standbyHideTimer As System.Threading.Timer
    Private _standbyHideTicking As Integer ' 0/1 re-entrancy guard for interlocked callbacks
    ''' <summary>
    ''' Set when TakeStandby or GetWordForMerge hands the standby out, and reset to False by
    ''' CreateStandby. StandbyHideTick stops hiding once it is True.
    ''' </summary>
    Private _standbyHandedOut As Boolean
    ''' <summary>
    ''' Start of the guard window. StandbyHideTick stops the timer once more than StandbyHideGuardMs
    ''' has passed since this moment.
    ''' </summary>
    Private _standbyCreatedUtc As Date

    ''' <summary>
    ''' The hide timer fires every 500 ms and stops after 30000 ms, which is about 60 ticks. Dispose
    ''' waits up to 5000 ms for a gracefully quit standby to exit. RetryComCall also uses the 500 ms
    ''' value as its delay between attempts.
    ''' </summary>
    Private Const StandbyHidePollMs As Integer = 500
    Private Const StandbyHideGuardMs As Integer = 30000
    Private Const StandbyExitWaitMs As Integer = 5000

    ''' <summary>
    ''' Creates the timer once, with its first tick after StandbyHidePollMs. After
    ''' StopStandbyHideGuard clears the field, the next CreateStandby starts a new timer.
    ''' </summary>
    Private Sub EnsureStandbyHideGuard()
        If _standbyHideTimer IsNot Nothing Then
            Return
        End If
        SyncLock _syncLock
            If _standbyHideTimer Is Nothing Then
                _standbyHideTimer = New System.Threading.Timer(AddressOf StandbyHideTick, Nothing, StandbyHidePollMs, StandbyHidePollMs)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Swaps the field out under the lock and disposes the old timer outside it, so a tick waiting
    ''' on _syncLock cannot hold up the stop.
    ''' </summary>
    Private Sub StopStandbyHideGuard()
        Dim old As System.Threading.Timer
        SyncLock _syncLock
            old = _standbyHideTimer
            _standbyHideTimer = Nothing
        End SyncLock
        Try
            If old IsNot Nothing Then
                old.Dispose()
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Interlocked.Exchange returns the previous value, so a 1 means another tick is still running,
    ''' and this one leaves without touching the flag. Every later return passes through Finally,
    ''' which resets the flag to 0.
    ''' </summary>
    Private Sub StandbyHideTick(state As Object)
        If Interlocked.Exchange(_standbyHideTicking, 1) = 1 Then
            Return
        End If
        Try
            If _closing Then
                Return
            End If

            Dim app As Word.Application
            Dim proc As Process
            Dim created As Date

            ' Copies the standby references under the lock, then does the slow Win32 and COM work
            ' outside it so TakeStandby is not blocked.
            SyncLock _syncLock
                If _standbyHandedOut Then
                    Return ' Standby has been taken and the guard should be disabled
                End If
                app = _standbyApp
                proc = _standbyProcess
                created = _standbyCreatedUtc
            End SyncLock

            If proc Is Nothing Then
                Return
            End If

            ' After 30 seconds the guard ends; for example, a standby created 31 seconds ago stops
            ' the timer here. A standby that has documents open ends it as well.
            If (Date.UtcNow - created).TotalMilliseconds > StandbyHideGuardMs Then
                StopStandbyHideGuard()
                Return
            End If

            If HasOpenDocuments(app) Then
                StopStandbyHideGuard()
                Return
            End If

            ' Process caches MainWindowHandle, so Refresh is needed to see a window that appeared
            ' after the last read.
            proc.Refresh()
            Dim hwnd As IntPtr = proc.MainWindowHandle
            If hwnd = IntPtr.Zero OrElse Not IsWindowVisible(hwnd) Then
                Return
            End If

            ShowWindow(hwnd, SW_HIDE)
            Try
                If app IsNot Nothing Then
                    app.Visible = False
                End If
            Catch
            End Try
        Catch
        Finally
            Interlocked.Exchange(_standbyHideTicking, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Every non-merge path goes through TakeStandby, so the instance it returns leaves the standby
    ''' pool and a replacement is started.
    ''' </summary>
    Private Function GetWord() As Word.Application
        Return TakeStandby()
    End Function

    ' Used by merges: reuses the standby instance in place (after closing its documents)
    ' or creates a fallback instance.
    Private Function GetWordForMerge() As Word.Application

        ' Unlike TakeStandby, this reuses the standby in place and starts no replacement.
        ' KillOtherBackgroundInstances takes _syncLock again, which is allowed because SyncLock is
        ' re-entrant on the same thread.
        SyncLock _syncLock
            EnsureInstanceOk()
            KillOtherBackgroundInstances()

            If _standbyApp IsNot Nothing Then
                ' If closing its documents succeeds, the standby stays in _standbyApp, but
                ' _standbyHandedOut switches off the hide timer so the merge is not disturbed.
                If CloseAllDocuments() Then
                    _standbyHandedOut = True
                    Return _standbyApp
                End If

                ' If its documents cannot be closed, the standby is abandoned. Its references are
                ' dropped and the Process handle disposed without quitting Word, so that process
                ' is no longer tracked.
                _standbyApp = Nothing
                Try
                    If _standbyProcess IsNot Nothing Then _standbyProcess.Dispose()
                Catch
                End Try

                _standbyProcess = Nothing
            End If
        End SyncLock

        ' No usable standby - create a fallback instance
        Dim wd As Word.Application = CreateWordApp()
        TrackFallbackInstance(wd)

        Return wd

    End Function

    ''' <summary>
    ''' Takes the newest WINWORD process to be the instance just created and records its PID as in
    ''' use. An app that already has documents open is left untracked. Any failure here is
    ''' swallowed.
    ''' </summary>
    Private Sub TrackFallbackInstance(app As Word.Application)
        Try
            If app Is Nothing OrElse HasOpenDocuments(app) Then
                Return
            End If

            Dim proc As Process = GetNewestWordProcess()

            If proc IsNot Nothing Then
                SyncLock _syncLock
                    _inUsePids.Add(proc.Id)
                End SyncLock

                ' We've started a fallback Word instance, so watch it for dialogs too
                EnsureWatchdog()
            End If
        Catch
        End Try
    End Sub

    ' Spin up the next pre-warmed standby in the background
    Friend Sub PrepareNextStandby()
        ' Does nothing if a standby exists or a prepare task is still running, so at most one
        ' standby is ever being built. Both checks run under the lock, so two concurrent callers
        ' cannot start two tasks.
        SyncLock _syncLock
            If _standbyApp IsNot Nothing Then Return
            If _prepareTask IsNot Nothing AndAlso Not _prepareTask.IsCompleted Then Return
            ' Spin up on the thread pool
            _prepareTask = System.Threading.Tasks.Task.Run(
                Sub()
                    Try
                        ' Clears untracked stale or GUID-titled Word processes before launching
                        ' the new one. Failures listed below are swallowed, and anything else is
                        ' reported; none reach the caller because this runs on the thread pool.
                        KillOtherBackgroundInstances()
                        CreateStandby()
                    Catch ex As System.ComponentModel.Win32Exception When ex.NativeErrorCode = 5
                        ' No permission to run Word - give in
                    Catch exUnAu As UnauthorizedAccessException
                        ' Ignored in the background, e.g. losing access to a file at the wrong time
                    Catch ex As Runtime.InteropServices.COMException When ex.HResult = -2146959355
                        ' COMException with HRESULT 0x80080005: Server execution failed.
                        ' Whether Word is installed is answered in the foreground, so just swallow here.
                    Catch ex As Runtime.InteropServices.COMException When IsTransientComFailure(ex)
                        ' "RPC server unavailable" / busy: a transient COM environment state. Swallow.
                    Catch oopsEx As OutOfMemoryException
                        ' Ignored in the background
                    Catch ex As Runtime.InteropServices.COMException When ex.HResult = -2147221164
                        ' Server cannot be created in this context - Word isn't installed properly; don't report it.
                    Catch ex As InvalidCastException
                        ' Might be a competing instance issue
                    Catch ex As Exception When ex.Message.StartsWith("Unable to get Word instance")
                        ' We'll try again next time
                    Catch ex As Exception
                        Config.ReportError("WordInterop - PrepareNextStandby", ex)
                    End Try
                End Sub)
        End SyncLock
    End Sub

    ' Called from preloader; spins up Word and hides it
    Private Sub CreateStandby()
        ' An instance that comes back with documents open is not usable as a standby, and it is
        ' left alone rather than quit.
        Dim app As Word.Application = CreateWordApp()
        ' An instance that already has documents isn't usable as a standby
        If HasOpenDocuments(app) Then
            Return
        End If

        ' The new process may not be listed yet, so the lookup is retried up to 9 more times, 300
        ' ms apart, about 2.7 seconds at most. If it still fails, Word is quit and the special
        ' message is thrown, which PrepareNextStandby swallows.
        Dim proc As Process = GetNewestWordProcess()
        Dim attempts As Integer = 0
        While proc Is Nothing AndAlso attempts < 9
            Thread.Sleep(300)
            proc = GetNewestWordProcess()
            attempts += 1
        End While

        If proc Is Nothing Then
            Try
                app.Quit(Word.WdSaveOptions.wdDoNotSaveChanges)
            Catch
            End Try
            Throw New Exception("Unable to get Word instance. Please try again.")
        End If

        SyncLock _syncLock
            ' Another standby won the race while this one launched, so the surplus instance is
            ' quit and the existing one kept.
            If _standbyApp IsNot Nothing Then
                Try
                    app.Quit(Word.WdSaveOptions.wdDoNotSaveChanges)
                Catch
                End Try
                Return
            End If

            _standbyApp = app
            _standbyProcess = proc
            ' Process raises Exited only when EnableRaisingEvents is True. Because _standbyProcess
            ' is WithEvents, this wires up _standbyProcess_Exited for this process.
            _standbyProcess.EnableRaisingEvents = True
            _standbyHandedOut = False
            _standbyCreatedUtc = Date.UtcNow
        End SyncLock

        ' Watch for dialogs on the standby instance
        EnsureWatchdog()
        ' Hides the window straight away, then the timer keeps catching a window that appears
        ' later, for up to 30 seconds.
        HideWordMainWindow(app, proc)
        EnsureStandbyHideGuard()
    End Sub

    ' Transient COM failures
    Public Shared Function IsTransientComFailure(ex As Exception) As Boolean
        ' Checks the HResult of a COMException first. The message test also covers exceptions of
        ' other types whose text contains the RPC wording or hex codes.
        Dim com = TryCast(ex, Runtime.InteropServices.COMException)
        If com IsNot Nothing Then
            Select Case com.HResult
                Case -2147418111, -2147023174, -2147023170
                    ' -2147418111, "The message filter indicated that the application is busy"
                    ' -2147023174, "The RPC server is unavailable"
                    ' -2147023170, "The remote procedure call failed"
                    Return True
            End Select
        End If
        Dim msg = If(ex.Message, "")
        Return (msg.Contains("RPC server is unavailable") _
                OrElse msg.Contains("remote procedure call failed") _
                OrElse msg.Contains("0x800706BA")) _
               OrElse msg.Contains("0x800706BE")
    End Function

    ' Clipboard "busy" failures
    Public Shared Function IsTransientClipboardFailure(ex As Exception) As Boolean
        ' ExternalException is the base of COMException, so this also matches COM errors. It
        ' returns True for one specific HRESULT or for the "Clipboard operation did not succeed"
        ' message.
        Dim ext = TryCast(ex, Runtime.InteropServices.ExternalException)
        If ext Is Nothing Then
            Return False
        End If

        If ext.HResult = CInt(&H800401D0) Then
            Return True
        End If

        Return (ext.Message IsNot Nothing) AndAlso ext.Message.Contains("Clipboard operation did not succeed")
    End Function

    ''' <summary>
    ''' Retries a COM interop call a handful of times.
    ''' </summary>
    Private Shared Sub RetryComCall(action As System.Action, Optional maxRetries As Integer = 20)
        ' Makes up to 20 attempts with a 500 ms pause between them, so the default waits about 9.5
        ' seconds in total before rethrowing the last failure. Only COMExceptions that are not
        ' File Block errors are retried; all other exceptions propagate at once.
        For attempt = 1 To maxRetries
            Try
                action()
                Exit For ' Success, bail
            Catch ex As System.Runtime.InteropServices.COMException When Not IsWordFileBlocked(ex)
                If attempt = maxRetries Then
                    Throw
                Else
                    'Give it a moment and try again
                    System.Threading.Thread.Sleep(StandbyHidePollMs) ' 0.5 seconds per loop
                End If
            End Try
        Next
    End Sub

    Private Sub ThrowIfWordNotInstalled()
        ' The message marks a setup or environment fault; CreateWordApp calls this before every
        ' launch.
        If Not IsWordInstalled() Then
            ' Warn that it's likely a setup or environment fault instead of
            ' some random programming error
            Throw New Exception("Word not installed :(")
        End If
    End Sub

    ''' <returns>True if Word is registered on the machine.</returns>
    Public Shared Function IsWordInstalled() As Boolean
        Try
            ' GetTypeFromProgID returns Nothing when the ProgID is not registered, which gives
            ' False here.
            Dim wordType = Type.GetTypeFromProgID("Word.Application")
            Return wordType IsNot Nothing
        Catch ex As NotImplementedException When CreateObject("Word.Application") IsNot Nothing
            Return True ' Mono has no COM registry; its CreateObject finds the class by its ProgId attribute
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs on a thread-pool thread when the standby process exits unexpectedly. Because the field
    ''' is WithEvents, only the process currently assigned raises this event. It clears the dead
    ''' standby and starts a new one, except during Dispose.
    ''' </summary>
    Private Sub _standbyProcess_Exited(sender As Object, e As EventArgs) Handles _standbyProcess.Exited
        If _closing Then Exit Sub
        SyncLock _syncLock
            Try
                If _standbyProcess IsNot Nothing Then _standbyProcess.Dispose()
            Catch
            End Try

            _standbyProcess = Nothing
            _standbyApp = Nothing
        End SyncLock

        PrepareNextStandby()
    End Sub

    ' Checks if Word standby process is OK and clears it if not
    Private Sub EnsureInstanceOk()
        ' The caller must hold _syncLock. The standby is healthy only if its process is still
        ' running and its Documents collection can be read over COM; otherwise both fields are
        ' cleared.
        If _standbyProcess IsNot Nothing Then
            Dim ok As Boolean = False
            Try
                If Not _standbyProcess.HasExited Then
                    Dim docs As Word.Documents = _standbyApp.Documents
                    ok = True
                End If
            Catch
            End Try

            If Not ok Then
                Try
                    If _standbyProcess IsNot Nothing Then _standbyProcess.Dispose()
                Catch
                End Try

                _standbyProcess = Nothing
                _standbyApp = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Kills Word processes that we aren't using and that are either titled with a GUID
    ''' or have had no main window for more than 30 seconds.
    ''' </summary>
    Private Sub KillOtherBackgroundInstances()
        ' Kills every WINWORD process not in the tracked set whose title contains a GUID, or which
        ' has no main window and started more than 30 seconds ago. For example, an untracked
        ' windowless Word started 45 seconds ago is killed, while a user's window with a normal
        ' title is kept. Errors are reported, not thrown.
        Try
            Dim titleRegex As String = "[A-Fa-f0-9]{8}-[A-Fa-f0-9]{4}-[A-Fa-f0-9]{4}-[A-Fa-f0-9]{4}-[A-Fa-f0-9]{12}"

            Dim isStale = Function(p As Process) As Boolean
                              If p.MainWindowHandle <> IntPtr.Zero Then
                                  Return False
                              End If
                              Try
                                  ' StartTime can throw, for example for a process the user cannot
                                  ' access. Such a process is treated as not stale and kept.
                                  Return (Date.Now - p.StartTime).TotalSeconds > 30
                              Catch
                                  Return False
                              End Try
                          End Function

            ' Avoid touching Word instances which we're using or preparing
            Dim wordProcesses As Process() = GetWordProcesses()
            Dim trackedPids As New System.Collections.Generic.HashSet(Of Integer)()

            SyncLock _syncLock
                ' Tracked PIDs are copied under the lock so the kill filter below does not need
                ' it.
                If _standbyProcess IsNot Nothing Then trackedPids.Add(_standbyProcess.Id)
                For Each pidInUse As Integer In _inUsePids
                    trackedPids.Add(pidInUse)
                Next
            End SyncLock

            Dim killList = wordProcesses.Where(
                Function(wp) Not trackedPids.Contains(wp.Id) AndAlso (
                    System.Text.RegularExpressions.Regex.Match(
                        wp.MainWindowTitle,
                        titleRegex).Success OrElse isStale(wp))
                ).ToList()

            killList.ForEach(
                Sub(wp)
                    Try
                        wp.Kill()
                        ' WaitForExit has no timeout here, so the call blocks until each killed
                        ' process has ended. A failure on one process does not stop the others.
                        wp.WaitForExit()
                    Catch
                    End Try
                End Sub)

            ' Housekeeping - drop tracked PIDs whose processes have exited
            SyncLock _syncLock
                ' PIDs whose processes have exited, or can no longer be found, are dropped, so
                ' _inUsePids does not keep growing with instances that have already closed.
                _inUsePids.RemoveWhere(Function(pid As Integer) As Boolean
                                           Try
                                               Dim p As Process = Process.GetProcessById(pid)
                                               Return p.HasExited
                                           Catch
                                               Return True
                                           End Try
                                       End Function)
            End SyncLock
        Catch ex As Exception
            Config.ReportError("WordInterop - KillOtherBackgroundInstances - Notification", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Gets the most recently started Word process.
    ''' </summary>
    Private Function GetNewestWordProcess() As Process
        ' Sorts by StartTime, which throws for a process that cannot be inspected. The exception
        ' propagates to the caller: TrackFallbackInstance swallows it, and PrepareNextStandby
        ' catches it when it reaches that method.
        Dim wordProcesses As Process() = GetWordProcesses()
        Dim newProc As Process = Nothing

        If wordProcesses.Length > 0 Then
            ' Order the processes by start time and pick the newest one.
            newProc = (From p In wordProcesses Order By p.StartTime Descending).First()
        End If

        Return newProc
    End Function

    ''' <summary>
    ''' Gets all running Word processes on the host machine.
    ''' </summary>
    Private Function GetWordProcesses() As Process()
        ' Lists every process named WINWORD on the machine, including Word windows the user
        ' opened.
        Return Process.GetProcessesByName("WINWORD")
    End Function

#Region "Word generation"

    ''' <summary>
    ''' Creates a customised document from a document template that already
    ''' has references to the datasource (Merge.txt), on an STA thread.
    ''' </summary>
    Public Sub CreateMergedDocumentOnStaThread(documentTemplateFilename As String, destination As String, docId As Long)
        ' Runs the merge on a dedicated STA thread for the Word COM calls and blocks the caller,
        ' checking once a second until the thread ends. The result therefore arrives up to a
        ' second late, and any failure ends up in MergeError.
        MergeError = Nothing
        Dim t As New System.Threading.Thread(Sub()
                                                 Try
                                                     CreateMergedDocument(documentTemplateFilename, destination, docId)
                                                 Catch ex As Exception
                                                     MergeError = ex
                                                 End Try
                                             End Sub)
        With t
            .SetApartmentState(System.Threading.ApartmentState.STA)
            .Start()
        End With
        While t.IsAlive
            Threading.Thread.Sleep(1000) ' Don't miss thread exception - loop here
        End While
    End Sub
    ''' <summary>
    ''' The merge file must already hold data from CreateMergeTxt. The result is saved under the
    ''' destination's file name in the local WordMerge folder, then moved to destination. File.Move
    ''' fails if destination already exists, and that lands in MergeError like any other failure.
    ''' </summary>
    Public Sub CreateMergedDocument(documentTemplateFilename As String, destination As String, Optional docId As Long = 0, _
        Optional printAfterCreate As Boolean = False, Optional printerName As String = Nothing)
        Dim localFilename As String = ""

        Try
            If Not File.Exists(documentTemplateFilename) Then Throw New Exception("Document Template missing.")
            localFilename = GetSpecialDir(SpecialDirs.WordMerge, "WordMerge", Path.GetFileName(destination))

            Dim wrdDoc As Word.Document
            ' Reuses the standby in place. This method never quits it, so it stays available for
            ' the next merge.
            Dim wrdApp = GetWordForMerge()
            Dim wrdDocs As Word.Documents = wrdApp.Documents
            Dim templateDoc As Word.Document
            templateDoc = wrdDocs.Open(documentTemplateFilename, AddToRecentFiles:=False)
            With templateDoc.MailMerge
                ' Ensures that each field line is counted as a row
                ' and we refer to each field on a row with
                ' a number eg {NEXT} {MERGEFIELD 1 \* MERGEFORMAT} {MERGEFIELD 2 \* MERGEFORMAT}
                .OpenDataSource(GetMergeTxtFilename _
                    , Format:=Word.WdOpenFormat.wdOpenFormatText _
                    , ConfirmConversions:=False)
                ' The merge goes to a new document, which becomes the active document once the
                ' template closes; the next steps rely on that.
                .Destination = Word.WdMailMergeDestination.wdSendToNewDocument
                .Execute(False)
            End With
            ' Marking the template saved and closing it without saving leaves the template file
            ' unchanged.
            templateDoc.Saved = True 'supress SaveAs dialog
            templateDoc.Close(Word.WdSaveOptions.wdDoNotSaveChanges)
            templateDoc = Nothing

            wrdDoc = wrdApp.ActiveDocument

            ' The order matters: image paths are fixed first, fields updated so INCLUDEPICTURE
            ' loads from the new folder, the barcode inserted, then linked pictures embedded.
            ' Embedding means the saved file no longer depends on the images folder, which the
            ' next merge empties.
            UpdateMergeImagePaths(wrdDoc)
            wrdDoc.Fields.Update()
            InsertBarcode(wrdDoc, docId)
            ConvertLinkedImagesToEmbedded(wrdDoc)
            wrdDoc.SaveAs(localFilename)


            ' Word's printer is switched only for this PrintOut and restored right after.
            ' PrintOut(False) prints in the foreground, so the call waits for the document to be
            ' sent before the printer is reverted.
            If printAfterCreate Then
                SetWordPrinter(wrdApp, printerName)
                wrdDoc.PrintOut(False)
                RevertWordPrinter(wrdApp)
            End If

            wrdDoc.Saved = True 'supress SaveAs dialog
            wrdDoc.Close(Word.WdSaveOptions.wdDoNotSaveChanges)

            File.Move(localFilename, destination)

        Catch ex As Exception
            ' Environmental failures are not reported: set the user-facing MergeError for callers to show,
            ' and report only what is genuinely unexpected.
            If Not IsTransientComFailure(ex) AndAlso Not IsEnvironmentalWordFailure(ex) Then
                ' Transient COM failures and environmental ones are not reported. Reported errors
                ' carry both file paths to help diagnose a failed move.
                Config.ReportError("WordInterop - CreateMergedDocument", ex, New String() { _
                    "localFilename: " & localFilename, _
                    "destination: " & destination})
            End If
            ' Set on every failure, with the original exception kept as the inner one.
            MergeError = New Exception("Word Merge Error. Is Microsoft Word installed?", ex)
        End Try
    End Sub

    Private Sub UpdateMergeImagePaths(wrdDoc As Word._Document)
        Try
            ' Builds the replacement in field-code form, for example X:\A\MergeImages becomes
            ' X:\\A\\MergeImages\\. Only INCLUDEPICTURE fields that contain the old path are
            ' rewritten. Failures are reported unless transient, and the merge carries on.
            Dim mergeImagesPath As String = GetMergeImagesDir.Replace("\", "\\") & "\\"
            ' Update image links in fields to handle different paths on different workstations
            For Each fld As Word.Field In wrdDoc.Fields
                If fld.Type = Word.WdFieldType.wdFieldIncludePicture Then
                    Dim fieldCode As String = fld.Code.Text
                    If fieldCode.Contains(OldMergeImagesPath) Then
                        fld.Code.Text = fieldCode.Replace(OldMergeImagesPath, mergeImagesPath)
                    End If
                End If
            Next
        Catch ex As Exception
            If Not IsTransientComFailure(ex) Then
                Config.ReportError("WordInterop - UpdateMergeImagePaths", ex)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Makes two passes, over floating shapes and then inline shapes. Each linked picture whose
    ''' file exists is replaced by an embedded copy at the same place, and the linked original is
    ''' deleted. The collections are copied with ToList first, so deleting shapes does not disturb
    ''' the loop. A failure stops only that pass and is reported, and the merge continues.
    ''' </summary>
    Private Sub ConvertLinkedImagesToEmbedded(wrdDoc As Word._Document)
        Dim sfn As String = Nothing
        Dim newSfn As String = Nothing
        Dim aShape As Word.Shape = Nothing

        ' Re-link pictures embedded by image merge switches thru to local file system
        Try
            For Each aShape In wrdDoc.Shapes.Cast(Of Word.Shape)().ToList()
                ' LinkFormat is Nothing for shapes that are not linked. Links whose SourcePath
                ' starts with http: are left as they are.
                If Not IsNothing(aShape.LinkFormat) AndAlso Not aShape.LinkFormat.SourcePath.StartsWith("http:") Then
                    aShape.Select()
                    sfn = aShape.LinkFormat.SourceFullName
                    ' The link name may carry "%20" for spaces, so it is turned back into a file
                    ' path before checking that the file exists.
                    newSfn = sfn.Replace("%20", " ")
                    If File.Exists(newSfn) Then
                        ' AddPicture with LinkToFile False and SaveWithDocument True embeds the
                        ' image. The old shape's position, size and anchor are reused so layout is
                        ' unchanged.
                        wrdDoc.Shapes.AddPicture(newSfn, False, True, aShape.Left.ToString, aShape.Top.ToString, aShape.Width.ToString, aShape.Height.ToString, aShape.Anchor)
                    End If
                    aShape.Delete()
                End If
            Next
        Catch ex As Exception
            If Not IsTransientComFailure(ex) Then
                Dim diag As New List(Of String)
                With diag
                    .Add("sfn: " & sfn)
                    .Add("newSfn: " & newSfn)
                    .Add("aShape: " & (aShape IsNot Nothing).ToString)
                End With
                Try
                    If aShape IsNot Nothing Then diag.Add("aShape.Name: " & aShape.Name)
                Catch
                End Try
                Config.ReportError("WordInterop - CreateMergedDocument - Shape link-breaking failed. Merge continued.", ex, diag.ToArray)
            End If
        End Try

        Dim aInlineShape As Word.InlineShape = Nothing

        ' Re-link images placed inline (e.g. from ImageTypes tags)
        Try
            For Each aInlineShape In wrdDoc.InlineShapes.Cast(Of Word.InlineShape)().ToList()
                ' InlineShapes includes OLE embedded objects as well, and if one of those is a photo
                ' then it doesn't have a link. To work around this, we check for a LinkFormat
                ' instead of checking if it's an image or not.
                If Not IsNothing(aInlineShape.LinkFormat) Then
                    aInlineShape.Select()
                    sfn = aInlineShape.LinkFormat.SourceFullName
                    newSfn = sfn.Replace("%20", " ")
                    ' Only links whose source resolves to an existing file are replaced. A link
                    ' that points nowhere stays linked.
                    If Not File.Exists(newSfn) Then
                        ' Links that don't resolve to a local picture (e.g. a
                        ' wdInlineShapeLinkedOLEObject) are left as they are.
                        Continue For
                    End If
                    If File.Exists(newSfn) Then
                        ' The new embedded picture goes into the old shape's Range before that
                        ' shape is deleted, so it takes the same place in the text.
                        wrdDoc.InlineShapes.AddPicture(newSfn, False, True, aInlineShape.Range)
                    End If
                    aInlineShape.Delete()
                End If
            Next
        Catch ex As Exception
            If Not IsTransientComFailure(ex) Then
                Dim diag As New List(Of String)
                With diag
                    .Add("sfn: " & sfn)
                    .Add("newSfn: " & newSfn)
                    .Add("aInlineShape: " & (aInlineShape IsNot Nothing).ToString)
                End With
                Try
                    If aInlineShape IsNot Nothing Then diag.Add("aInlineShape.Type: " & aInlineShape.Type.ToString)
                Catch
                End Try
                Config.ReportError("WordInterop - CreateMergedDocument - InlineShape link-breaking failed. Merge continued.", ex, diag.ToArray)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Only documents with bookmarks are considered. Both the vertical and horizontal bookmark
    ''' names are tried, each with its own orientation flag.
    ''' </summary>
    Private Sub InsertBarcode(wrdDoc As Word._Document, docId As Long)
        If wrdDoc.Bookmarks.Count > 0 Then
            PasteBarcodeAtBookmark(wrdDoc, "BarcodeBookmark", docId, True)
            PasteBarcodeAtBookmark(wrdDoc, "BarcodeBookmarkHorizontal", docId, False)
        End If
    End Sub

    ''' <summary>
    ''' Pads docId to 12 digits, so 4521 becomes "000000004521". EAN-13 encodes these 12 digits plus
    ''' its check digit, drawn at 900 by 300 and turned 90 degrees when vertical. An ID above
    ''' 999999999999 gives more than 12 digits.
    ''' </summary>
    Private Shared Function GenerateBarcode(docId As Long, vertical As Boolean) As Image
        Dim barcodeImage As Image
        Dim barcodeText As String = docId.ToString("000000000000")
        Using bc As New BarcodeLib.Barcode
            bc.RotateFlipType = If(vertical, RotateFlipType.Rotate90FlipNone, RotateFlipType.RotateNoneFlipNone)
            barcodeImage = bc.Encode(BarcodeLib.TYPE.EAN13, barcodeText, 900, 300)
        End Using
        Return barcodeImage
    End Function

    ''' <summary>
    ''' Looks the GUID up in the Users table loaded by GetMergeData and returns an empty string when
    ''' nothing matches. It is used for the requesting doctor field.
    ''' </summary>
    Private Function UserIdToString(ds As DataSet, drId As Guid) As String
        Dim rows As DataRow() = ds.Tables("Users").Select(String.Format("UserID = '{0}'", drId))
        If rows.Length = 0 Then
            Return ""
        Else
            Dim user As New DAL.Models.User(rows(0))
            Return user.GetName()
        End If
    End Function

    ''' <summary>
    ''' Looks the item up in the MedicareItems table loaded by GetMergeData and returns an empty
    ''' string when nothing matches. A match is formatted as "ItemNo Description".
    ''' </summary>
    Private Function MedicareItemIdToString(ds As DataSet, medicareItemId As Guid) As String
        Dim rows As DataRow() = ds.Tables("MedicareItems").Select(String.Format("MedicareItemID = '{0}'", medicareItemId))
        If rows.Length = 0 Then
            Return ""
        Else
            Dim row As DataRow = rows(0)
            Return String.Format("{0} {1}", row("ItemNo"), row("Description"))
        End If
    End Function

    ''' <summary>
    ''' The output goes to the temp folder with 8 random hex characters appended. The caller owns
    ''' the PDF file. The instance comes from TakeStandby and is quit here when it has no documents.
    ''' </summary>
    Public Function ConvertDocToPdf(docPath As String) As String
        If Not File.Exists(docPath) Then Throw New FileNotFoundException("Document not found.", docPath)

        ' The 8-character suffix from a new GUID keeps repeated conversions of the same document
        ' from overwriting each other in the temp folder.
        Dim pdfPath As String = Path.Combine(Path.GetTempPath, Path.GetFileNameWithoutExtension(docPath) & "_" & Guid.NewGuid.ToString("N").Substring(0, 8) & ".pdf")
        Dim wrdApp As Word.Application = Nothing
        Dim wrdDoc As Word.Document = Nothing

        Try
            wrdApp = GetWord()
            wrdDoc = wrdApp.Documents.Open(docPath, [ReadOnly]:=True, AddToRecentFiles:=False)
            ' Exports the whole document as content only, optimised for print. The PDF is not
            ' opened afterwards and no bookmarks are created. Document structure tags are on,
            ' missing fonts are drawn as bitmaps, and PDF/A is off.
            wrdDoc.ExportAsFixedFormat(pdfPath, Word.WdExportFormat.wdExportFormatPDF, False,
                                       Word.WdExportOptimizeFor.wdExportOptimizeForPrint, Word.WdExportRange.wdExportAllDocument,
                                       1, 1, Word.WdExportItem.wdExportDocumentContent, False, True,
                                       Word.WdExportCreateBookmarks.wdExportCreateNoBookmarks, True, True, False)
            wrdDoc.Close(Word.WdSaveOptions.wdDoNotSaveChanges)
            wrdDoc = Nothing
        Catch ex As Exception
            ' On failure, the document is closed without saving, the error is reported unless it
            ' is environmental or transient, and the original exception is rethrown.
            If wrdDoc IsNot Nothing Then
                Try
                    wrdDoc.Close(Word.WdSaveOptions.wdDoNotSaveChanges)
                Catch
                End Try
            End If
            If Not IsEnvironmentalWordFailure(ex) AndAlso Not IsTransientComFailure(ex) Then
                Config.ReportError("WordInterop - ConvertDocToPdf", ex, New String() {"docPath: " & docPath})
            End If
            Throw
        Finally
            ' The instance left the standby pool through TakeStandby, so nothing else reuses it,
            ' and it is quit once it holds no documents. Its PID stays in _inUsePids until the
            ' housekeeping in KillOtherBackgroundInstances sees it has exited.
            If wrdApp IsNot Nothing AndAlso Not HasOpenDocuments(wrdApp) Then
                Try
                    wrdApp.Quit(Word.WdSaveOptions.wdDoNotSaveChanges)
                Catch
                End Try
            End If
        End Try

        Return pdfPath
    End Function

    ' Failures caused by the machine's Word setup or state rather than by our code
    Public Shared Function IsEnvironmentalWordFailure(ex As Exception) As Boolean
        ' Walks the InnerException chain and returns True at the first match: access denied, out
        ' of memory, invalid cast, either COM activation HResult, an open dialog, an unopenable
        ' data source, File Block, or a Win32 access-denied error.
        Dim current As Exception = ex
        While current IsNot Nothing
            If TypeOf current Is UnauthorizedAccessException Then Return True
            If TypeOf current Is OutOfMemoryException Then Return True
            If TypeOf current Is InvalidCastException Then Return True
            Dim com = TryCast(current, COMException)
            If com IsNot Nothing AndAlso com.HResult = -2146959355 Then Return True
            If com IsNot Nothing AndAlso com.HResult = -2147221164 Then Return True
            If com IsNot Nothing AndAlso If(com.Message, "").Contains("dialog box is open") Then Return True
            If com IsNot Nothing AndAlso If(com.Message, "").Contains("unable to open the data source") Then Return True
            If IsWordFileBlocked(current) Then Return True
            Dim w32 = TryCast(current, System.ComponentModel.Win32Exception)
            If w32 IsNot Nothing AndAlso w32.NativeErrorCode = 5 Then Return True
            current = current.InnerException
        End While
        Return False
    End Function

    ''' <summary>
    ''' Matches on message text anywhere in the InnerException chain, so a File Block error wrapped
    ''' by another exception is still found.
    ''' </summary>
    Public Shared Function IsWordFileBlocked(ex As Exception) As Boolean
        Dim current As Exception = ex
        While current IsNot Nothing
            If If(current.Message, "").Contains("File Block settings") Then Return True
            current = current.InnerException
        End While
        Return False
    End Function

    ''' <summary>
    ''' The order of checks matters. The dialog test looks only at the outer message, so a dialog
    ''' error nested deeper falls through to the broader environmental message. RPC failures get a
    ''' "stopped responding" message, and anything unrecognised is returned unchanged.
    ''' </summary>
    Public Shared Function FriendlyWordError(ex As Exception, docPath As String) As Exception
        Dim msg As String = If(ex.Message, "")
        Dim fileName As String = Path.GetFileName(docPath)
        If IsWordFileBlocked(ex) Then
            Return New Exception(FileBlockedMessage, ex)
        ElseIf msg.Contains("dialog box is open") Then
            Return New Exception("Word has a dialog box open. Please switch to Word, close the dialog, then try again.", ex)
        ElseIf IsEnvironmentalWordFailure(ex) Then
            Return New Exception(String.Format("Microsoft Word could not be started on this computer, so '{0}' could not be converted to PDF. Please close any open Word windows and try again, or untick 'Convert Word documents to PDF' to attach the original document.", fileName), ex)
        ElseIf msg.Contains("remote procedure call failed") OrElse msg.Contains("RPC server is unavailable") OrElse msg.Contains("0x800706BE") OrElse msg.Contains("0x800706BA") Then
            Return New Exception(String.Format("Microsoft Word stopped responding while converting '{0}' to PDF. Please try again, or untick 'Convert Word documents to PDF' to attach the original document.", fileName), ex)
        Else
            Return ex
        End If
    End Function

    ''' <summary>
    ''' The extension is lower-cased, so "Letter.DOCX" counts. Only .doc and .docx match, and a
    ''' blank path returns False.
    ''' </summary>
    Public Shared Function IsWordDocument(filePath As String) As Boolean
        If String.IsNullOrWhiteSpace(filePath) Then
            Return False
        Else
            Dim ext As String = Path.GetExtension(filePath).ToLower
            Return ext = ".doc" OrElse ext = ".docx"
        End If
    End Function

    ''' <summary>
    ''' Ensures merge data exists, using a dummy patient if needed, then opens the template in a
    ''' taken Word instance with alerts off. It binds a private copy of the data, refreshes the
    ''' fields and shows Word to the user.
    ''' </summary>
    Public Sub ViewWordDocTemplate(fn As String, Optional [readOnly] As Boolean = True)
        Dim mergeTxtSource As String = GetMergeTxtFilename()
        If Not File.Exists(mergeTxtSource) Then CreateDummyMergeTxt()

        Dim wrdApp As Word.Application = Nothing
        Dim wrdDoc As Word.Document = Nothing
        Dim mergeCopyFilename As String = Nothing

        ' The whole block is retried on COM errors. Each attempt makes a new data copy, and a
        ' failed open quits Word and clears wrdApp so the next attempt takes a fresh instance. A
        ' non-COM error, such as a failed file copy, is not retried.
        RetryComCall(Sub()
                         ' Word holds on to the data source, so each view gets its own copy
                         mergeCopyFilename = GetSpecialDir(SpecialDirs.WordMerge, "WordMerge", String.Format("Merge_{0:N}.txt", Guid.NewGuid))
                         File.Copy(mergeTxtSource, mergeCopyFilename, True)
                         If wrdApp Is Nothing Then wrdApp = TakeStandby()
                         Try
                             wrdApp.DisplayAlerts = Word.WdAlertLevel.wdAlertsNone
                             wrdDoc = wrdApp.Documents.Open(fn, [ReadOnly]:=[readOnly], AddToRecentFiles:=False, Revert:=True)
                         Catch
                             Try
                                 wrdApp.Quit(Word.WdSaveOptions.wdDoNotSaveChanges)
                             Catch
                             End Try
                             wrdApp = Nothing
                             Throw
                         End Try
                     End Sub)

        Try
            Try
                With wrdDoc.MailMerge
                    ' The template is rebound only when its data source is not already this copy,
                    ' to avoid reopening the same source.
                    If .DataSource.Name <> mergeCopyFilename Then
                        .OpenDataSource(mergeCopyFilename _
                            , Format:=Word.WdOpenFormat.wdOpenFormatText _
                            , ConfirmConversions:=False)
                    End If
                End With
                UpdateMergeImagePaths(wrdDoc)
                wrdDoc.Fields.Update()
                ' Switches to print layout, then shows Word and brings it to the front. Saved =
                ' True means closing the preview does not ask to save the field updates.
                wrdApp.ActiveWindow.View.Type = Word.WdViewType.wdPrintView
                MakeWordVisible(wrdApp, True)
                wrdDoc.Saved = True
            Catch ex As Exception
                ' RPC failures become a "not ready" message without the original exception. A data
                ' source failure gets its own message with the original kept as the inner one.
                If ex.Message.Contains("The RPC server is unavailable") OrElse ex.Message.Contains("The remote procedure call failed") Then
                    Throw New Exception("Microsoft Word was not ready :( Please try again.")
                End If
                If TypeOf ex Is COMException AndAlso ex.Message.Contains("unable to open the data source") Then
                    Throw New Exception("Word could not open the merge data. Please close any open Word windows and try again.", ex)
                End If
                Throw
            End Try
        Finally
            Try
                ' The instance now belongs to the user as a visible Word, so its alerts are
                ' switched back on even if displaying failed.
                wrdApp.DisplayAlerts = Word.WdAlertLevel.wdAlertsAll
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Takes the standby, opens the file and shows Word. The instance is left running for the user;
    ''' RPC failures become a "not ready" message.
    ''' </summary>
    Public Sub ViewWordDoc(fn As String)
        Try
            Dim wrdApp As Word.Application = GetWord()
            wrdApp.Documents.Open(fn, AddToRecentFiles:=False)
            wrdApp.ActiveWindow.View.Type = Word.WdViewType.wdPrintView
            MakeWordVisible(wrdApp, True)
        Catch ex As Exception
            If ex.Message.Contains("The RPC server is unavailable") OrElse ex.Message.Contains("The remote procedure call failed") Then
                Throw New Exception("Microsoft Word was not ready :( Please try again.")
            End If
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' The printer is switched before opening and reverted after PrintOut. Word is quit only if
    ''' this was its last document, and errors while closing or quitting are ignored.
    ''' </summary>
    Public Sub PrintWordDocument(fn As String, Optional printerName As String = Nothing)
        Try
            Dim wrdApp As Word.Application = GetWord()
            SetWordPrinter(wrdApp, printerName)
            Dim wrdDoc As Word.Document
            wrdDoc = wrdApp.Documents.Open(fn, AddToRecentFiles:=False)
            wrdDoc.PrintOut(False)
            RevertWordPrinter(wrdApp)
            Try
                wrdDoc.Close(Word.WdSaveOptions.wdDoNotSaveChanges)
                If Not HasOpenDocuments(wrdApp) Then wrdApp.Quit(Word.WdSaveOptions.wdDoNotSaveChanges)
            Catch
            End Try
        Catch ex As Exception
            If ex.Message.Contains("The RPC server is unavailable") OrElse ex.Message.Contains("The remote procedure call failed") Then
                Throw New Exception("Microsoft Word was not ready :( Please try again.")
            End If
            Throw
        End Try
    End Sub

    Private Sub SetWordPrinter(wrdApp As Word.Application, printerName As String)
        ' Resetting the field first means a failed or skipped switch leaves nothing for
        ' RevertWordPrinter to restore. It also stays Nothing when no printer was requested or the
        ' requested one is already active.
        _origPrinterName = Nothing
        If printerName Is Nothing OrElse wrdApp Is Nothing Then Return

        Try
            _origPrinterName = wrdApp.ActivePrinter
        Catch ex As Exception
            ' A failed read of the active printer leaves _origPrinterName empty, so no switch is
            ' attempted.
            Config.ReportOrLog(ex, New String() {"remote procedure call failed", "RPC server is unavailable", "RPC server is too busy"})
        End Try

        If String.IsNullOrEmpty(_origPrinterName) OrElse _origPrinterName = printerName Then
            _origPrinterName = Nothing
        Else
            Try
                wrdApp.ActivePrinter = printerName
            Catch ex As Exception
                Config.ReportOrLog(ex, New String() {"remote procedure call failed", "RPC server is unavailable", "RPC server is too busy"})
            End Try
        End If
    End Sub

    Private Sub RevertWordPrinter(wrdApp As Word.Application)
        ' Nothing to restore when SetWordPrinter made no switch.
        If _origPrinterName Is Nothing Then Return
        Try
            wrdApp.ActivePrinter = _origPrinterName
        Catch ex As Exception
            Config.ReportOrLog(ex, New String() {"remote procedure call failed", "RPC server is unavailable", "RPC server is too busy"})
        End Try
    End Sub

    ''' <summary>
    ''' Sets Word's Visible property and, when showing, restores the active window and brings it to
    ''' the front.
    ''' </summary>
    Private Shared Sub MakeWordVisible(wrdApp As Word.Application, Optional isVisible As Boolean = True)
        wrdApp.Visible = isVisible
        If isVisible Then BringToFront(wrdApp)
    End Sub

    Private Shared Sub BringToFront(wrdApp As Word.Application)
        ' ActiveWindow.Hwnd gives the native handle used by the Win32 calls. Instances without an
        ' active window, and any failure, are skipped silently.
        If wrdApp?.ActiveWindow Is Nothing Then Return
        Try
            Dim hwnd As IntPtr = New IntPtr(wrdApp.ActiveWindow.Hwnd)
            ShowWindow(hwnd, SW_SHOWNORMAL)
            SetForegroundWindow(hwnd)
        Catch
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' _closing is set first so the timer and Exited handler stop acting. The standby is quit only
    ''' if it has no documents, with the Normal template marked saved to avoid a save prompt. After
    ''' a graceful quit the code waits up to 5 seconds for exit before releasing the Process handle.
    ''' In-use PIDs are forgotten but those processes are not killed, and all errors are swallowed.
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Try
            _closing = True

            If _dialogWatchdog IsNot Nothing Then

                Try
                    _dialogWatchdog.Dispose()
                Catch
                End Try
                _dialogWatchdog = Nothing

            End If

            If _standbyHideTimer IsNot Nothing Then
                Try
                    _standbyHideTimer.Dispose()
                Catch
                End Try
                _standbyHideTimer = Nothing
            End If

            Dim sp As Process

            Dim graceful As Boolean = False

            SyncLock _syncLock
                sp = _standbyProcess
                If _standbyApp IsNot Nothing Then
                    Try
                        If Not HasOpenDocuments(_standbyApp) Then
                            _standbyApp.NormalTemplate.Saved = True
                            _standbyApp.Quit(Word.WdSaveOptions.wdDoNotSaveChanges)
                            graceful = True
                        End If
                    Catch
                    End Try

                    _standbyApp = Nothing
                End If

                _standbyProcess = Nothing
                _inUsePids.Clear()
            End SyncLock

            If sp IsNot Nothing Then
                Try
                    If graceful Then sp.WaitForExit(StandbyExitWaitMs) ' Need to allow time to exit gracefully - avoid save template dialogs
                Catch
                End Try
                Try
                    sp.Dispose()
                Catch
                End Try

            End If

            DeleteMergeTxtFile()

        Catch
        End Try

    End Sub
    ''' <summary>
    ''' Removes only this instance's merge file, after clearing attributes that would block
    ''' deletion. The shared default copy is left in place.
    ''' </summary>
    Private Sub DeleteMergeTxtFile()
        Try
            If _mergeTxtFilename IsNot Nothing Then
                If File.Exists(_mergeTxtFilename) Then
                    File.SetAttributes(_mergeTxtFilename, FileAttributes.Normal)
                    File.Delete(_mergeTxtFilename)
                End If
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Pairs a LastExamRecord column with the name of the dictionary used to expand short codes in
    ''' that column's text.
    ''' </summary>
    Private Class SummaryField

        Public Property FieldName As String
        Public Property DictionaryName As String

        Public Sub New(fieldName As String, dictionaryName As String)
            Me.FieldName = fieldName
            Me.DictionaryName = dictionaryName
        End Sub

    End Class


End Class
