' Provides file, directory, process and storage helpers around a file cache addressed by string
' keys. GetKey turns a KeyRoots value and a filename into a slash-separated key. The read, delete
' and existence helpers pass that key to FileCache. AddFileToCache uploads a file with retries and
' then writes the returned modified time into the database row that GetTableFieldIdNames maps the
' key root to. InitDsp and GetDspError configure FileCache from cached system settings through
' InitFileCache, and TestFileCache then checks a write, upload and read-back round trip. Other
' members cover Restart Manager interop for finding file lockers, path building under special
' folders, hidden process execution and version comparison.
Imports System.IO
Imports System.Linq.Enumerable
Imports System.Xml.Serialization
Imports DAL.Models
Imports System.IO.Path
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices
Imports System.Security.Principal
Imports System.Net
Imports System.Diagnostics.Process
Imports System.Reflection
Imports System.Text
Imports System.Management
Imports System.Diagnostics
Imports Microsoft.Win32
Imports Newtonsoft.Json
Imports Zipper.ZipWithoutProgress
Public Module FileUtils
    ''' <summary>
    ''' Starting value for the reboot-reason output of RmGetList.
    ''' </summary>
    Private Const RmRebootReasonNone = 0
    Private Const CCH_RM_MAX_APP_NAME As Integer = 255
    Private Const CCH_RM_MAX_SVC_NAME As Integer = 63
    ''' <summary>
    ''' Unicode marshalling sends the filenames as wide strings. Only files are registered here, so
    ''' the application and service arguments are passed as zero counts with Nothing arrays.
    ''' </summary>
    Private Declare Unicode Function RmRegisterResources Lib "rstrtmgr.dll" _
        (pSessionHandle As UInteger, nFiles As UInteger, rgsFilenames() As String, nApplications As UInteger,
         rgApplications() As RM_UNIQUE_PROCESS, nServices As UInteger,
         rgsServiceNames() As String) As Integer
    ''' <summary>
    ''' Opens a Restart Manager session. The handle comes back through pSessionHandle, and the
    ''' session key string is passed by reference as the key buffer.
    ''' </summary>
    Private Declare Unicode Function RmStartSession Lib "rstrtmgr.dll" (ByRef pSessionHandle As UInteger, dwSessionFlags As Integer, ByRef strSessionKey As String) As Integer
    Private Declare Function RmEndSession Lib "rstrtmgr.dll" (pSessionHandle As UInteger) As Integer
    ''' <summary>
    ''' Called once with a Nothing array to learn how many entries are needed, then again with an
    ''' array of that size to fill it.
    ''' </summary>
    Private Declare Function RmGetList Lib "rstrtmgr.dll" _
        (dwSessionHandle As UInteger, ByRef pnProcInfoNeeded As UInteger, ByRef pnProcInfo As UInteger,
         rgAffectedApps() As RM_PROCESS_INFO, ByRef lpdwRebootReasons As UInteger) As Integer
    ''' <summary>
    ''' The numeric values must match the native Restart Manager application types, because the
    ''' field is marshalled as a plain integer.
    ''' </summary>
    Public Enum RM_APP_TYPE
        RmUnknownApp = 0
        RmMainWindow = 1
        RmOtherWindow = 2
        RmService = 3
        RmExplorer = 4
        RmConsole = 5
        RmCritical = 1000
    End Enum
    ''' <summary>
    ''' Sequential Unicode layout keeps the fields in native order and makes the ByValTStr fields
    ''' fixed-size wide-character buffers held inline in the structure.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Public Structure RM_PROCESS_INFO
        Public Process As RM_UNIQUE_PROCESS
        ''' <summary>
        ''' The buffer is one longer than the maximum name length to leave room for the terminating
        ''' null.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=CCH_RM_MAX_APP_NAME + 1)>
        Public strAppName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=CCH_RM_MAX_SVC_NAME + 1)>
        Public strServiceShortName As String
        Public ApplicationType As RM_APP_TYPE
        Public AppStatus As UInteger
        Public TSSessionId As UInteger
        ''' <summary>
        ''' Marshalled as a 4-byte Win32 BOOL rather than a 1-byte .NET Boolean, so the structure
        ''' size matches the native one.
        ''' </summary>
        <MarshalAs(UnmanagedType.Bool)>
        Public bRestartable As Boolean
    End Structure
    ''' <summary>
    ''' A process is identified by its id together with its start time, so a reused id can be told
    ''' apart from an earlier process.
    ''' </summary>
    Public Structure RM_UNIQUE_PROCESS
        Public dwProcessId As Integer
        Public ProcessStartTime As System.Runtime.InteropServices.ComTypes.FILETIME
    End Structure
    ''' <summary>
    ''' Selects the top-level folder of a cache key. Root adds no prefix, and the Sounds values map
    ''' to nested folders in GetKey. GetTableFieldIdNames uses the same values to choose which
    ''' database table records the modified time.
    ''' </summary>
    Public Enum KeyRoots
        Root = 0
        DICOM = 1
        Documents = 2
        Images = 3
        SoundsAppointmentTypes = 4
        SoundsCallingMessages = 5
        SoundsCallingTones = 6
        SoundsFingerprint = 7
        SoundsPatientNames = 8
        Templates = 9
        FixedIds = 10
    End Enum
    ''' <summary>
    ''' Find out what process(es) have a lock on the specified file.
    ''' </summary>
    ''' <param name="path">Path of the file.</param>
    ''' <returns>Processes locking the file</returns>
    ''' <remarks>See also:
    ''' http://msdn.microsoft.com/en-us/library/windows/desktop/aa373661(v=vs.85).aspx
    ''' </remarks>
    Public Function WhoIsLocking(path As String) As List(Of Diagnostics.Process)
        ' Receives the session handle from RmStartSession and is used by every later Restart
        ' Manager call.
        Dim key As UInteger
        ' A fresh GUID string serves as the session key buffer, so each call gets its own session.
        Dim key_string As String = Guid.NewGuid().ToString()
        Dim processes As New List(Of Process)()

        ' This check sits outside the Try, so RmEndSession runs only for a session that actually
        ' started.
        Dim res As Integer = RmStartSession(key, 0, key_string)
        If res <> 0 Then Throw New Exception("Could not begin restart session.  Unable to determine file locker.")

        Try
            Const ERROR_MORE_DATA As Integer = 234
            Dim pnProcInfoNeeded As UInteger = 0,
                pnProcInfo As UInteger = 0,
                lpdwRebootReasons As UInteger = RmRebootReasonNone

            Dim resources As String() = {path} ' Just checking on one resource.

            res = RmRegisterResources(key, CType(resources.Length, UInt32), resources, 0, Nothing, 0, Nothing)

            If res <> 0 Then Throw New Exception("Could not register resource.")

            'Note: there's a race condition here -- the first call to RmGetList() returns
            ' the total number of process. However, when we call RmGetList() again to get
            ' the actual processes this number may have increased.
            res = RmGetList(key, pnProcInfoNeeded, pnProcInfo, Nothing, lpdwRebootReasons)

            ' ERROR_MORE_DATA means at least one process holds the file, and pnProcInfoNeeded
            ' holds the count. A zero result means nothing holds the file, and the empty list is
            ' returned.
            If res = ERROR_MORE_DATA Then

                ' Create an array to store the process results
                Dim processInfo As RM_PROCESS_INFO() = New RM_PROCESS_INFO(pnProcInfoNeeded - 1) {}
                ' Tells the second RmGetList call how many entries the array can hold. On return,
                ' pnProcInfo holds the number actually filled.
                pnProcInfo = pnProcInfoNeeded

                ' Get the list
                res = RmGetList(key, pnProcInfoNeeded, pnProcInfo, processInfo, lpdwRebootReasons)

                If res = 0 Then
                    ' The list is replaced with one presized to the number of returned entries.
                    processes = New List(Of Process)(CType(pnProcInfo, Integer))

                    ' Enumerate all of the results and add them to the 
                    ' list to be returned
                    For i As Integer = 0 To CType(pnProcInfo, Integer) - 1
                        ' GetProcessById throws when the process has exited since the list was
                        ' taken. Such entries are skipped, so the result can be shorter than
                        ' pnProcInfo.
                        Try
                            processes.Add(Diagnostics.Process.GetProcessById(processInfo(i).Process.dwProcessId))
                        Catch
                        End Try
                    Next
                Else
                    Throw New Exception("Could not list processes locking resource.")
                End If
            ElseIf res <> 0 Then
                Throw New Exception("Could not list processes locking resource. Failed to get size of result.")
            End If
        Finally
            ' Ends the session on every path after a successful start, including the exceptions
            ' thrown above.
            RmEndSession(key)
        End Try

        Return processes
    End Function
    ''' <summary>
    ''' Builds the cache key from the root folder and filename. For example, SoundsCallingTones with
    ''' "a.wav" gives "Sounds/CallingTones/a.wav", Images with "x.png" gives "Images/x.png", and
    ''' Root with "CacheTest.txt" gives just "CacheTest.txt".
    ''' </summary>
    Public Function GetKey(keyRoot As KeyRoots, filename As String) As String
        Dim keyStrings = New List(Of String) From {
            filename
        }
        ' Roots not listed in the Select use their enum name as the folder, for example "DICOM" or
        ' "Templates".
        Dim keyRoot_ = keyRoot.ToString()
        Select Case keyRoot
            Case KeyRoots.SoundsAppointmentTypes : keyRoot_ = "Sounds\AppointmentTypes"
            Case KeyRoots.SoundsCallingMessages : keyRoot_ = "Sounds\CallingMessages"
            Case KeyRoots.SoundsCallingTones : keyRoot_ = "Sounds\CallingTones"
            Case KeyRoots.SoundsFingerprint : keyRoot_ = "Sounds\Fingerprint"
            Case KeyRoots.SoundsPatientNames : keyRoot_ = "Sounds\PatientNames"
        End Select
        If keyRoot <> KeyRoots.Root Then keyStrings.Insert(0, keyRoot_)
        Dim key = String.Join("/", keyStrings)
        ' Converts every backslash to a forward slash, including any inside the filename, so the
        ' key always uses "/" as its separator.
        Dim keyGood = key.Replace("\", "/")
        Return keyGood
    End Function
    ''' <summary>
    ''' The Guid is formatted in its default hyphenated form and the extension is appended directly,
    ''' so extn must include the leading dot, as in ".png".
    ''' </summary>
    Public Function GetCacheFilename(dbModifiedUtc As DateTime, keyRoot As KeyRoots, id As Guid, extn As String) As String
        Return GetCacheFilename(dbModifiedUtc, keyRoot, $"{id}{extn}")
    End Function
    ''' <summary>
    ''' Returns the local path that FileCache gives for the key, or Nothing when any exception
    ''' occurs. Callers such as GetTempFileFromCache test for Nothing instead of catching errors.
    ''' </summary>
    Public Function GetCacheFilename(dbModifiedUtc As DateTime, keyRoot As KeyRoots, filename As String) As String
        Try
            Dim key = GetKey(keyRoot, filename)
            Return FileCache.FileCache.GetFileSync(dbModifiedUtc, key)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Three possible results: True or False from the source check, or Nothing when the check
    ''' itself threw.
    ''' </summary>
    Public Function CacheFileExistsAtSource(keyRoot As KeyRoots, filename As String) As Boolean?
        Try
            Return FileCache.FileCache.SourceFileExists(GetKey(keyRoot, filename))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function CacheFileExistsAtSource(keyRoot As KeyRoots, id As Guid, extn As String) As Boolean?
        Return CacheFileExistsAtSource(keyRoot, $"{id}{extn}")
    End Function
    Public Function GetTempFileFromCache(dbModifiedUtc As DateTime, keyRoot As KeyRoots, id As Guid, extn As String) As String
        Return GetTempFileFromCache(dbModifiedUtc, keyRoot, $"{id}{extn}")
    End Function
    ''' <summary>
    ''' Gives the caller a separate copy at Temp\&lt;keyRoot&gt;\&lt;filename&gt;, so changes to it
    ''' do not affect the cached file.
    ''' </summary>
    Public Function GetTempFileFromCache(dbModifiedUtc As DateTime, keyRoot As KeyRoots, filename As String) As String
        Dim cacheFn = GetCacheFilename(dbModifiedUtc, keyRoot, filename)
        If cacheFn Is Nothing Then Return Nothing
        ' GetSpecialDir treats a last segment that contains a dot as a filename and creates only
        ' its parent directory.
        Dim tempFn = GetSpecialDir(SpecialDirs.Temp, keyRoot.ToString, filename)
        ' File.Copy without overwrite throws when the target exists, so any earlier copy is
        ' deleted first.
        DeleteFile(tempFn)
        File.Copy(cacheFn, tempFn)
        Return tempFn
    End Function
    Public Sub DeleteCacheFile(keyRoot As KeyRoots, filename As String)
        Dim key = GetKey(keyRoot, filename)
        FileCache.FileCache.DeleteFileSync(key)
    End Sub
    Public Sub DeleteCacheFile(keyRoot As KeyRoots, id As Guid, extn As String)
        DeleteCacheFile(keyRoot, $"{id}{extn}")
    End Sub
    ''' <summary>
    ''' note src file will be deleted if deleteSrcFile is True
    ''' </summary>
    ''' <param name="src"></param>
    ''' <param name="keyRoot"></param>
    ''' <param name="id"></param>
    ''' <param name="extn">must include the preceding "."</param>
    ''' <returns>the cache filename</returns>
    Public Function AddFileToCache(src As String, deleteSrcFile As Boolean, keyRoot As KeyRoots, id As Guid, extn As String) As String
        Return AddFileToCache(src, deleteSrcFile, keyRoot, $"{id}{extn}")
    End Function
    ''' <summary>
    ''' Upload, source deletion and database update happen in that order. If the upload still fails
    ''' after retries, the exception propagates before the source is deleted or the database is
    ''' touched.
    ''' </summary>
    Public Function AddFileToCache(src As String, deleteSrcFile As Boolean, keyRoot As KeyRoots, filename As String) As String
        Dim key = GetKey(keyRoot, filename)
        ' Error-message fragments that Retry treats as transient network failures worth retrying.
        Dim retryErrs = New List(Of String) From {
                "network path was not found",
                "The network name is no longer available",
                "The specified network name is no longer available",
                "The network location cannot be reached",
                "NameResolutionFailure",
                "The remote name could not be resolved"
            }
        Dim res = Retry(Function() FileCache.FileCache.PutFileSync(src, key), retryErrs)
        If deleteSrcFile Then DeleteFile(src)
        ' Uses the modified time returned by the cache, so the database value matches the stored
        ' copy.
        UpdateDbModifiedUtc(res.ModifiedUtc, keyRoot, filename)
        Return res.CacheFilename
    End Function
    ''' <summary>
    ''' Stamps the cache's modified time onto the owning row. For example, Images with
    ''' "&lt;guid&gt;.png" runs UPDATE Images SET ModifiedUtcImage = &lt;date&gt; WHERE ImageID =
    ''' '&lt;guid&gt;' AND (ModifiedUtcImage IS NULL OR ModifiedUtcImage &lt;&gt; &lt;date&gt;), so
    ''' rows already holding that time are left alone.
    ''' </summary>
    Private Sub UpdateDbModifiedUtc(modifiedUtc As DateTime, keyRoot As KeyRoots, filename As String)
        Dim log = Sub(msg As String) Logging.LogMessage($"{Now:s} modifiedUtc:{modifiedUtc:s} keyRoot:{keyRoot} filename:{filename} msg:{msg}")
        Dim id = GetIdFromFilename(filename)
        ' Filenames without a GUID stop here, except CacheTest.txt. That file goes on to the table
        ' lookup, where Root has no mapping, so it stops at the "No tfi" log.
        If id = Guid.Empty AndAlso filename <> "CacheTest.txt" Then log("no id") : Exit Sub
        Dim tfi = GetTableFieldIdNames(keyRoot, id)
        If tfi Is Nothing Then log("No tfi") : Exit Sub
        ' With no IdName the statement has no WHERE clause and sets the field on every row of the
        ' table. This happens for the SystemSettings logo case.
        Dim whereClause = If(tfi.IdName Is Nothing, "",
            $"WHERE {tfi.IdName} = '{id}' AND ({tfi.FieldName} IS NULL OR {tfi.FieldName} <> {ToSqlQueryDate(modifiedUtc)})")
        Dim sql = $"Update {tfi.TableName} SET {tfi.FieldName} = {ToSqlQueryDate(modifiedUtc)} {whereClause}"
        ExecuteNonQuery(sql, 30, False)
    End Sub
    ''' <summary>
    ''' TryParse writes straight into the function's implicit return variable, so a name that is not
    ''' a GUID yields Guid.Empty.
    ''' </summary>
    Private Function GetIdFromFilename(filename As String) As Guid
        Dim test = Path.GetFileNameWithoutExtension(filename)
        Guid.TryParse(test, GetIdFromFilename)
    End Function
    ''' <summary>
    ''' Maps a key root to the table, timestamp column and id column for UpdateDbModifiedUtc. Root,
    ''' FixedIds and any other unlisted root return Nothing.
    ''' </summary>
    Public Function GetTableFieldIdNames(keyRoot As KeyRoots, id As Guid) As TableFieldId
        ' One fixed id under Images is recorded on SystemSettings instead of on a row of Images.
        Dim isLogoId = Function() id = New Guid("b58ae662-1f88-4fa3-92e0-3875adee7be3")
        Dim res = New TableFieldId
        Select Case keyRoot
            Case KeyRoots.DICOM
                res.TableName = "Images"
                res.FieldName = "ModifiedUtcDicom"
                res.IdName = "ImageID"
            Case KeyRoots.Images
                If isLogoId() Then
                    res.TableName = "SystemSettings"
                    res.FieldName = "ModifiedUtcLogo"
                    res.IdName = Nothing
                Else
                    res.TableName = "Images"
                    res.FieldName = "ModifiedUtcImage"
                    res.IdName = "ImageID"
                End If
            Case KeyRoots.Documents
                res.TableName = "PatientDocuments"
                res.FieldName = "ModifiedUtc"
                res.IdName = "PatientDocumentID"
            Case KeyRoots.SoundsAppointmentTypes
                res.TableName = "AppointmentTypes"
                res.FieldName = "ModifiedUtc"
                res.IdName = "AppointmentTypeID"
            Case KeyRoots.SoundsCallingMessages
                res.TableName = "TableCallingMessages"
                res.FieldName = "ModifiedUtc"
                res.IdName = "TableCallingMessageID"
            Case KeyRoots.SoundsCallingTones
                res.TableName = "TableCallingTones"
                res.FieldName = "ModifiedUtc"
                res.IdName = "TableCallingToneID"
            Case KeyRoots.SoundsFingerprint
                res.TableName = "Sounds"
                res.FieldName = "ModifiedUtc"
                res.IdName = "SoundsID"
            Case KeyRoots.SoundsPatientNames
                res.TableName = "Patients"
                res.FieldName = "ModifiedUtcName"
                res.IdName = "PatientID"
            Case KeyRoots.Templates
                res.TableName = "DocumentTemplates"
                res.FieldName = "ModifiedUtc"
                res.IdName = "DocumentTemplateID"
            Case Else : Return Nothing
        End Select
        Return res
    End Function
    Public Class TableFieldId
        Public Property TableName As String
        Public Property FieldName As String
        Public Property IdName As String
    End Class
    ''' <summary>
    ''' Resolves the filename against the folder holding this assembly, not against the process
    ''' working directory.
    ''' </summary>
    Public Function FileInCurrentDir(ByVal filename As String) As String
        Dim currentDir = Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location)
        Return Path.Combine(currentDir, filename)
    End Function
    ''' <summary>
    ''' The parameterless constructor means success. The constructor that takes an exception means
    ''' failure and keeps the cause.
    ''' </summary>
    Public Class DeleteRes
        Public Property Success As Boolean
        Public Property Exception As Exception
        Public Sub New()
            Success = True
        End Sub
        Public Sub New(ex As Exception)
            Success = False
            Exception = ex
        End Sub
    End Class
    ''' <summary>
    ''' Blank names count as success. A plain delete is tried first. If it fails, the file's
    ''' attributes are reset so a read-only flag cannot block it, and then Retry repeats the delete
    ''' on "is denied" or "is being used" errors. An exception that gets past Retry is rethrown only
    ''' when throwOnFail is set; otherwise it is returned in a failed DeleteRes.
    ''' </summary>
    Public Function DeleteFile(filename As String, Optional throwOnFail As Boolean = False) As DeleteRes

        If String.IsNullOrWhiteSpace(filename) Then Return New DeleteRes
        Try
            Dim res = New DeleteRes()
            Dim delAct = Sub() File.Delete(filename)
            Try
                delAct()
                res.Success = True
            Catch ex As Exception
                res.Success = False
                'Don't throw until we reset the attributes.
                Try
                    ' Clears read-only and similar flags that make File.Delete fail with access
                    ' denied. A failure here is ignored so that the retry below still runs.
                    File.SetAttributes(filename, FileAttributes.Normal)
                Catch
                End Try
            End Try
            If Not res.Success Then
                Retry(delAct, "is denied", "is being used")
                ' Reached only when Retry returned without throwing, which means one of its
                ' attempts deleted the file.
                res.Success = True
            End If
            Return res
        Catch ex As Exception
            If throwOnFail Then Throw
            Return New DeleteRes(ex)
        End Try

    End Function
    ''' <summary>
    ''' Polls every 300 ms until the file is free or maxWait elapses. The default of 20000 ms allows
    ''' about 67 polls. Returns True when the file is missing or was unlocked and a delete was
    ''' attempted; the result of DeleteFile itself is not checked.
    ''' </summary>
    Public Function DeleteFileWaitForUnlock(filename As String, Optional maxWait As Integer = 20000) As Boolean
        If Not File.Exists(filename) Then Return True
        Dim waited As Integer
        Try
            While IsFileLocked(filename) And waited < maxWait
                Threading.Thread.Sleep(300)
                waited += 300
            End While
            If Not IsFileLocked(filename) Then
                DeleteFile(filename)
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Detects a lock by trying to open the file for write with the legacy VB file functions. Any
    ''' open failure, including denied access or a read-only file, is reported as locked, and a
    ''' missing file is reported as unlocked.
    ''' </summary>
    Public Function IsFileLocked(ByVal filename As String) As Boolean
        If Not File.Exists(filename) Then Return False
        ' FreeFile returns an unused file number, which the legacy FileOpen and FileClose calls
        ' need.
        Dim ff = FreeFile()
        Try
            FileOpen(ff, filename, OpenMode.Binary,
                OpenAccess.Write, OpenShare.Default, -1) 'allows read but not write and Delete()
            FileClose(ff)  'we need to close our lock
            Return False
        Catch ex As Exception
            Return True
        End Try
    End Function
    ''' <summary>
    ''' Returns True when origName does not exist as well as after a successful rename, and False
    ''' only when an exception occurred. With My.Computer.FileSystem.RenameFile, newName is a bare
    ''' name in the same folder, not a path.
    ''' </summary>
    Public Function RenameFile(origName As String, newName As String) As Boolean
        Dim res = False
        Try
            If File.Exists(origName) Then
                File.SetAttributes(origName, FileAttributes.Normal)
                My.Computer.FileSystem.RenameFile(origName, newName)
            End If
            res = True
        Catch
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Returns True when the file is missing or its attributes were reset, and False only when
    ''' resetting them threw.
    ''' </summary>
    Public Function EnsureNotReadonly(filename As String) As Boolean
        Try
            If File.Exists(filename) Then
                File.SetAttributes(filename, FileAttributes.Normal)
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Removes every character that is invalid in a file name or path, then trims. For example, "
    ''' a:b?.txt " becomes "ab.txt".
    ''' </summary>
    Public Function CleanFileName(filenameNoPath As String) As String
        Dim invalidChars = New String(GetInvalidFileNameChars()) & New String(GetInvalidPathChars())
        For Each c In invalidChars
            filenameNoPath = filenameNoPath.Replace(c.ToString(), "")
        Next
        Return filenameNoPath.Trim()
    End Function
    ''' <summary>
    ''' Hashes the whole file stream and returns 32 lowercase hex characters.
    ''' </summary>
    Public Function GetFileMd5(filename As String) As String
        Using fs = New FileStream(filename, FileMode.Open, FileAccess.Read)
            Using md5 = New MD5CryptoServiceProvider
                Return ByteArrayToString(md5.ComputeHash(fs))
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Overwrites the destination and then clears its attributes, so a read-only flag copied from
    ''' the source cannot block a later overwrite or delete. Only "is being used" errors are
    ''' retried.
    ''' </summary>
    Public Sub CopyWithRetries(source As String, destination As String)
        Dim copyAct = Sub()
                          File.Copy(source, destination, True)
                          File.SetAttributes(destination, FileAttributes.Normal)
                      End Sub
        Retry(copyAct, "is being used")
    End Sub
    Public Sub EnsureDirectoryExistsForFileOrDir(filename As String)
        Dim probablyFile = Function()
                               Dim match = Regex.Matches(filename, "\d+.\d+.\d+.\d+$")
                               If match.Count > 0 AndAlso filename.EndsWith(match(0).Value) Then Return False
                               Return filename.Contains(".")
                           End Function
        Dim dirPath = If(probablyFile(), Path.GetDirectoryName(filename), filename)
        ' Directory.CreateDirectory also creates any missing parent directories.
        If Directory.Exists(dirPath) Then Exit Sub
        Directory.CreateDirectory(dirPath)
    End Sub
    'Returns the path to the specified dir with the paths appended
    ' and ensures that the directory exists.
    ' Any subdirs are created.
    Public Enum SpecialDirs
        CallingTones
        Desktop
        ImageCapture
        Logo
        Logs
        MachineStorage
        Reports
        IxmenexInstallation
        SystemImages
        Temp
        Updates
        UserStorage
        CommonReports
        FixedFiles
        Dicom_Images
        WordMerge
    End Enum
    ''' <summary>
    ''' Picks a root for the enum value, with most values built recursively on MachineStorage plus a
    ''' subfolder named after the value. The extra path segments are appended, and the result is
    ''' created on disk. For example, Temp with "MemDumps" gives
    ''' &lt;CommonApplicationData&gt;\&lt;app folder&gt;\Temp\MemDumps.
    ''' </summary>
    Public Function GetSpecialDir(dirEnum As SpecialDirs, ParamArray paths() As String) As String
        Dim root As String = Nothing
        Dim list = Enumerable.ToList(paths)
        Select Case dirEnum
            Case SpecialDirs.CallingTones
                root = GetSpecialDir(SpecialDirs.MachineStorage)
                list.Insert(0, SpecialDirs.CallingTones.ToString)
            Case SpecialDirs.Desktop
                root = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
            Case SpecialDirs.UserStorage
                root = Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Ixmenex")
            Case SpecialDirs.MachineStorage
                root = Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Ixmenex")
            Case SpecialDirs.IxmenexInstallation
                root = Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86), "Ixmenex")
            Case SpecialDirs.Reports
                root = GetExecutingAssemblyLocation()
                list.Insert(0, SpecialDirs.Reports.ToString())
            Case SpecialDirs.Updates
                root = GetSpecialDir(SpecialDirs.MachineStorage)
                list.Insert(0, SpecialDirs.Updates.ToString())
            Case SpecialDirs.SystemImages
                root = GetSpecialDir(SpecialDirs.MachineStorage)
                list.Insert(0, SpecialDirs.SystemImages.ToString)
            Case SpecialDirs.ImageCapture
                ' In cloud mode image capture goes straight to the desktop with no subfolder.
                ' Otherwise it goes to an "Image Capture" folder under the configured data storage
                ' path.
                If Connection.IsCloud Then
                    root = GetSpecialDir(SpecialDirs.Desktop)
                Else
                    Dim ss = SystemSettings.GetCachedSystemSettings(10)
                    root = ss.DataStoragePath
                    list.Insert(0, "Image Capture")
                End If
            Case SpecialDirs.Logs
                root = GetSpecialDir(SpecialDirs.MachineStorage)
                list.Insert(0, SpecialDirs.Logs.ToString())
            Case SpecialDirs.Temp
                root = GetSpecialDir(SpecialDirs.MachineStorage)
                list.Insert(0, SpecialDirs.Temp.ToString())
            Case SpecialDirs.CommonReports, SpecialDirs.FixedFiles, SpecialDirs.Dicom_Images
                root = GetSpecialDir(SpecialDirs.MachineStorage)
                list.Insert(0, dirEnum.ToString())
            Case SpecialDirs.WordMerge
                ' Callers name the WordMerge folder themselves.
                root = GetSpecialDir(SpecialDirs.MachineStorage)
        End Select
        ' Folds each segment onto the root with Path.Combine. Combine drops everything before a
        ' segment that is itself rooted.
        root = list.Aggregate(root, Function(current, s) Combine(current, s))
        ' Makes sure the directory exists. When the last segment looks like a filename, only its
        ' parent folder is created.
        EnsureDirectoryExistsForFileOrDir(root)
        Return root
    End Function
    ''' <summary>
    ''' Empties the folder but keeps the folder itself. Attributes are reset first so read-only
    ''' files do not stop File.Delete.
    ''' </summary>
    Public Sub DeleteDirContents(directoryPath As String)
        If Not Directory.Exists(directoryPath) Then Exit Sub
        FixAttributesDeep(directoryPath)
        Directory.GetFiles(directoryPath).ToList.ForEach(Sub(f) File.Delete(f))
        Directory.GetDirectories(directoryPath).ToList.ForEach(Sub(dir) Directory.Delete(dir, True))
    End Sub
    ''' <summary>
    ''' Resets attributes across the whole tree, removes subfolders depth-first, and then removes
    ''' this folder recursively.
    ''' </summary>
    Public Sub DeleteDirDeep(directoryPath As String)
        If Not Directory.Exists(directoryPath) Then Exit Sub
        FixAttributesDeep(directoryPath)
        Directory.GetDirectories(directoryPath).ToList.ForEach(Sub(subDi) DeleteDirDeep(subDi))
        Directory.Delete(directoryPath, True)
    End Sub

    ''' <summary>
    ''' Retries while another process holds a file and, if that error remains after the retries,
    ''' swallows it. Any other error propagates.
    ''' </summary>
    Public Sub DeleteDirDeepWithRetry(directoryPath As String)
        Try
            Retry(Sub() DeleteDirDeep(directoryPath), "being used by another process")
        Catch ex As IOException When ex.Message.Contains("being used by another process")
        End Try
    End Sub
    ''' <summary>
    ''' Resets attributes on files only, deepest folders first. The folders' own attributes are left
    ''' as they are.
    ''' </summary>
    Public Sub FixAttributesDeep(directoryPath As String)
        If Not Directory.Exists(directoryPath) Then Exit Sub
        Directory.GetDirectories(directoryPath).ToList.ForEach(Sub(subDi) FixAttributesDeep(subDi))
        Directory.GetFiles(directoryPath).ToList.ForEach(Sub(f) File.SetAttributes(f, FileAttributes.Normal))
    End Sub
    Public Function GetExecutingAssemblyLocation() As String
        Dim executingAssembly = Assembly.GetExecutingAssembly
        Dim executingAssemblyDir = GetDirectoryName(executingAssembly.Location)
        Return executingAssemblyDir
    End Function
    ''' <summary>
    ''' Explorer's /select switch opens the containing folder with the file highlighted. Any failure
    ''' to start it is ignored.
    ''' </summary>
    Public Sub OpenDirectoryWithFile(fn As String)
        Try
            Start("explorer.exe", $"/select, ""{fn}""")
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Appends to the caller's list depth-first, so files in subfolders come before the files
    ''' directly in dir.
    ''' </summary>
    Public Sub GetFileListDeep(dir As String, res As List(Of String))
        Dim di = New DirectoryInfo(dir)
        Dim diSubs = di.GetDirectories.ToList
        diSubs.ForEach(Sub(diSub) GetFileListDeep(diSub.FullName, res))
        Dim fileList = Directory.GetFiles(dir).ToList
        res.AddRange(fileList)
    End Sub
    ''' <summary>
    ''' Downloads into Temp\UpdateDownloads, replacing any earlier copy. WebClient resolves fileName
    ''' relative to BaseAddress, and the trailing slash on that address keeps its last folder in the
    ''' resolved address.
    ''' </summary>
    Public Function DownloadFileFromUpdatesToTemp(fileName As String) As String
        Dim destFn = GetSpecialDir(SpecialDirs.Temp, "UpdateDownloads", fileName)
        If File.Exists(destFn) Then DeleteFile(destFn)
        Using wc = New WebClient
            wc.BaseAddress = "https://www.ixmenex.example/ixmenex_files/updates/"
            wc.DownloadFile(fileName, destFn)
        End Using
        Return destFn
    End Function
    ''' <summary>
    ''' UseShellExecute must be False for stream redirection. Input is written and then closed so
    ''' the child sees end of input. Output is read to the end before waiting, so a full output pipe
    ''' cannot stall the child. Because ReadToEnd blocks until the output closes, the timeout only
    ''' starts once the output ends. On timeout the process is killed and an exception is thrown;
    ''' otherwise the captured text, or an empty string, is returned.
    ''' </summary>
    Public Function ExecHiddenProcess(startInfo As ProcessStartInfo, Optional captureOutput As Boolean = False, Optional maxWaitMs As Long = 10000,
                                      Optional shellCommand As String = Nothing) As String

        With startInfo
            .CreateNoWindow = True
            .WindowStyle = ProcessWindowStyle.Hidden
            .UseShellExecute = False
            .RedirectStandardOutput = captureOutput
            .RedirectStandardInput = shellCommand IsNot Nothing
        End With

        Dim output = String.Empty
        Using p = Start(startInfo)
            If shellCommand IsNot Nothing Then
                With p.StandardInput
                    .WriteLine(shellCommand)
                    .Flush()
                    .Close()
                End With
            End If
            If captureOutput Then output = p.StandardOutput.ReadToEnd()
            If Not p.WaitForExit(maxWaitMs) Then
                p.Kill() : Throw New Exception("Process timed out")
            End If
        End Using
        Return output
    End Function
    ''' <summary>
    ''' Kills every process with that name, which is given without the ".exe" extension. An
    ''' exception from any Kill propagates and stops the rest.
    ''' </summary>
    Public Sub KillProcessesByName(name As String)
        Dim pList = Enumerable.ToList(GetProcessesByName(name))
        pList.ForEach(Sub(p) p.Kill())
    End Sub
    Public Function IsProcessRunning(processName As String) As Boolean
        ' UBound of an empty array is -1, so this is True only when at least one process matches.
        Return UBound(GetProcessesByName(processName)) >= 0
    End Function
    Public Class ProcessObj
        Public Property Process As Process
        Public Property Path As String
        Public Property CommandLine As String
    End Class
    Public Function GetAllProcesses() As List(Of ProcessObj)
        Dim qString As String = "SELECT ProcessId, ExecutablePath, CommandLine FROM Win32_Process"
        Using searcher As New ManagementObjectSearcher(qString)
            Using results As ManagementObjectCollection = searcher.Get()
                ' An inner join of the .NET process list with the WMI rows on process id. A
                ' process that appears in only one of the two snapshots is dropped. Path and
                ' CommandLine can be null when WMI cannot read them.
                Dim list = Enumerable.Join(GetProcesses,
                       results.Cast(Of ManagementObject),
                       Function(p) p.Id,
                       Function(mo) CInt(Math.Truncate(mo!ProcessId)),
                       Function(p,
                       mo) New ProcessObj With {
                           .Process = p,
                           .Path = mo!ExecutablePath,
                           .CommandLine = mo!CommandLine
                            }).ToList
                Return list
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Returns the command line of the first matching WMI row, or Nothing when no process has that
    ''' id.
    ''' </summary>
    Public Function GetProcessCommandLine(processId As Integer) As String
        Dim wmiQueryString As String = $"SELECT CommandLine FROM Win32_Process WHERE ProcessId = {processId}"
        Using searcher As New ManagementObjectSearcher(wmiQueryString)
            Using results As ManagementObjectCollection = searcher.Get()
                For Each mo As ManagementObject In results
                    Using mo
                        Return CStr(mo("CommandLine"))
                    End Using
                Next
            End Using
        End Using
        Return Nothing
    End Function
    ''' <summary>
    ''' Runs procdump.exe from the assembly folder with -ma for a full memory dump of this process
    ''' and waits for it with no timeout. It optionally zips the dump, keeps only the newest three
    ''' files of each dump extension, and returns the zip path or the dump path.
    ''' </summary>
    Public Function GenerateFullMemoryDump(returnAsZip As Boolean) As String
        Dim processID = Process.GetCurrentProcess.Id
        Dim dumpFn = Path.Combine(GetMemDumpDir(), $"mem_dump_{GetFileStamp()}.dmp")
        Dim execAssembly = Assembly.GetExecutingAssembly.Location
        Dim dir = Path.GetDirectoryName(execAssembly)
        Dim procDumpFn = Path.Combine(dir, "procdump.exe")

        Dim p As New Process()
        With p.StartInfo
            .FileName = procDumpFn
            .WindowStyle = ProcessWindowStyle.Hidden
            .Arguments = $"-ma -accepteula {processID} ""{dumpFn}"""
        End With
        p.Start()
        p.WaitForExit()
        Dim zipFn = ""
        If returnAsZip Then zipFn = Zipper.ZipWithoutProgress.Zip(dumpFn)
        CleanOldDumps(3)
        Return If(returnAsZip, zipFn, dumpFn)
    End Function

    ''' <summary>
    ''' Combines the practice name with a sortable timestamp. Colons are invalid in file names, so
    ''' CleanFileName removes them, and spaces are removed as well, giving something like
    ''' "MyClinic_yyyy-MM-ddTHHmmss".
    ''' </summary>
    Public Function GetFileStamp() As String
        Dim ss = SystemSettings.GetCachedSystemSettings(10)
        Dim stamp = CleanFileName($"{ss.PracticeName}_{Now:s}").Replace(" ", "")
        Return stamp
    End Function
    Private Function GetMemDumpDir() As String
        Return GetSpecialDir(SpecialDirs.Temp, "MemDumps")
    End Function
    ''' <summary>
    ''' For each extension, sorts the files oldest first by creation time and deletes from the front
    ''' until at most maxDumps remain. Any error stops the cleanup silently.
    ''' </summary>
    Private Sub CleanOldDumps(maxDumps As Integer)
        Try
            Dim extns = New List(Of String) From {".gz", ".dmp"}
            extns.ForEach(Sub(extn)
                              Dim filesUnordered = Directory.GetFiles(GetMemDumpDir, $"*{extn}")
                              Dim files =
                                  Enumerable.ToList(Enumerable.OrderBy(filesUnordered, Function(f) File.GetCreationTime(f)))
                              Do Until files.Count <= maxDumps
                                  File.Delete(files(0))
                                  files.RemoveAt(0)
                              Loop
                          End Sub)
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Divides by powers of 1024 until the value is at most 1024. For example, 1536 gives prefix 1
    ''' and 1.5, shown as "1.5 KB". Exactly 1024 stays at "1024.0 Bytes", and sizes past TB get no
    ''' suffix.
    ''' </summary>
    Public Function BytesToString(b As Long) As String
        Dim binaryPrefix = 0
        Dim c As Double = b
        Do Until c <= 1024
            binaryPrefix += 1
            c = b / Math.Pow(1024, binaryPrefix)
        Loop
        Dim suff = ""
        Select Case binaryPrefix
            Case 0 : suff = "Bytes"
            Case 1 : suff = "KB"
            Case 2 : suff = "MB"
            Case 3 : suff = "GB"
            Case 4 : suff = "TB"
        End Select
        Return $"{c:F1} {suff}"
    End Function
    ''' <summary>
    ''' Two uppercase hex digits per byte, lowercased at the end. For example, bytes 0xAB and 0x01
    ''' give "ab01".
    ''' </summary>
    Private Function ByteArrayToString(arrInput() As Byte) As String
        Dim sb As New System.Text.StringBuilder(arrInput.Length * 2)
        For i As Integer = 0 To arrInput.Length - 1
            sb.Append(arrInput(i).ToString("X2"))
        Next
        Return sb.ToString().ToLower()
    End Function
    ''' <summary>
    ''' Windows versions before major version 6 are treated as administrator without checking the
    ''' role.
    ''' </summary>
    Public Function HaveAdminRole() As Boolean
        If Environment.OSVersion.Version.Major < 6 Then Return True
        Dim identity = WindowsIdentity.GetCurrent()
        Dim principal = New WindowsPrincipal(identity)
        Return principal.IsInRole(WindowsBuiltInRole.Administrator)
    End Function
    ''' <summary>
    ''' Returns an error message, or Nothing when storage is usable. In cloud mode it initialises
    ''' the cache and runs the round-trip test. Otherwise it only checks that the data storage
    ''' directory exists.
    ''' </summary>
    Public Function GetDspError(ss As SystemSettings) As String
        If Connection.IsCloud Then
            Try
                InitFileCache(ss)
                Dim err = TestFileCache()
                If err IsNot Nothing Then Throw New Exception(err)
            Catch ex As Exception
                Return ex.Message
            End Try
        Else
            Try
                If Not Directory.Exists(ss.DataStoragePath) Then Throw New Exception("Directory does not exist.")
            Catch ex As Exception
                Return ex.Message
            End Try
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Wraps cache initialisation in RetryAll. A final failure is rethrown with context and the
    ''' original exception kept as the inner exception.
    ''' </summary>
    Public Sub InitDsp()
        Try
            Dim ss = SystemSettings.GetCachedSystemSettings(10)
            RetryAll(Sub() InitFileCache(ss))
        Catch ex As Exception
            Throw New Exception($"Unable to connect to Data Storage Path: {ex.Message}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Decodes the stored credentials before passing them to FileCache. On one named development
    ''' machine, when not in cloud mode and the path is missing, the storage path is replaced with a
    ''' local fixed path and saved before initialisation.
    ''' </summary>
    Private Sub InitFileCache(ss As SystemSettings)
        Dim awsId = Encryption.Encryption.TripleDesDecode(ss.AwsId)
        Dim awsSecret = Encryption.Encryption.TripleDesDecode(ss.AwsSecret)
        Dim fsPath = ss.DataStoragePath
        If Not Connection.IsCloud AndAlso Environment.MachineName = "DEV-WORKSTATION" AndAlso
           Not Directory.Exists(fsPath) Then
            ss.DataStoragePath = "C:\Ixmenex\Dev\Databases\Dirs\ixmenex_dev"
            ss.Save(True)
        End If
        FileCache.FileCache.InitFileCache(ss.PracticeID, Connection.IsCloud, ss.DataStoragePath,
                                      ss.AwsRegion, ss.AwsBucket, awsId, awsSecret)
    End Sub
    ''' <summary>
    ''' Each stage returns its own message on failure, and Nothing means all three passed.
    ''' AddFileToCache deletes the local test file, so the next call writes it again.
    ''' </summary>
    Public Function TestFileCache() As String
        Dim filename = "CacheTest.txt"
        Dim fn = GetSpecialDir(SpecialDirs.Temp, "CacheTest", filename)
        Try
            If Not File.Exists(fn) Then
                RetryAll(Sub() My.Computer.FileSystem.WriteAllText(fn, "Some text", False))
            End If
        Catch ex As Exception
            Return $"Cannot write to local temp directory: {ex.Message}"
        End Try
        Try
            ' The database step inside AddFileToCache makes no change for this Root file, because
            ' Root has no table mapping.
            RetryAll(Sub() AddFileToCache(fn, True, KeyRoots.Root, filename))
        Catch ex As Exception
            Return $"Cannot add file to cache: {ex.Message}"
        End Try
        Try
            ' Nothing for the DateTime gives its default value.
            If GetCacheFilename(Nothing, KeyRoots.Root, filename) Is Nothing Then Throw New Exception("No cache file was returned.")
        Catch ex As Exception
            Return $"Cannot get file from cache: {ex.Message}"
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Checks that the root exists and that each of the five required subfolders exists and allows
    ''' create, read and delete. Returns the first problem found, or Nothing.
    ''' </summary>
    Public Function GetDataStoragePathError(path As String) As String
        If Not Directory.Exists(path) Then Return $"Path '{path}' does not exist or you do not have access permissions"
        Dim subDirs = {"DICOM", "Documents", "Images", "Sounds", "Templates"}
        For Each subDir In subDirs
            Dim dirPath = IO.Path.Combine(path, subDir)
            If Not Directory.Exists(dirPath) Then Return $"Missing required directory '{dirPath}'"
            Dim authError = GetPathAuthorizationError(dirPath)
            If authError IsNot Nothing Then Return authError
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Creates an empty TestFile.txt, opens it for reading and deletes it, reporting which step
    ''' failed. An existing TestFile.txt is truncated by File.Create.
    ''' </summary>
    Private Function GetPathAuthorizationError(path As String) As String
        Dim testFn = IO.Path.Combine(path, "TestFile.txt")
        Try
            File.Create(testFn).Dispose()
        Catch ex As Exception
            Return $"Cannot write to '{path}'"
        End Try
        Try
            File.OpenRead(testFn).Dispose()
        Catch ex As Exception
            Return $"Cannot read from '{path}'"
        End Try
        Try
            File.Delete(testFn)
        Catch ex As Exception
            Return $"Cannot delete from '{path}'"
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Reads the service's ImagePath from the 32-bit registry view and returns Nothing when the
    ''' service key is missing. A quoted value is cut to the text inside the first pair of quotes,
    ''' which drops any arguments. An unquoted value is kept whole. Environment variables such as
    ''' %SystemRoot% are then expanded.
    ''' </summary>
    Public Function GetExecutablePathForService(serviceName As String) As String
        Dim regView As RegistryView = RegistryView.Registry32
        Dim val As String = Nothing
        Using key As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, regView)
            Dim subKey As String = "SYSTEM\CurrentControlSet\Services\" & serviceName
            Using subKeyEntry As RegistryKey = key.OpenSubKey(subKey)
                If subKeyEntry Is Nothing Then Return Nothing
                val = subKeyEntry.GetValue("ImagePath").ToString()
            End Using
        End Using
        If val.StartsWith("""") Then
            val = Regex.Match(val, """([^""]+)""").Groups(1).Value
        End If
        Return Environment.ExpandEnvironmentVariables(val)
    End Function

    ''' <summary>
    ''' Returns False when either file is missing. Otherwise it compares the FileVersion strings
    ''' through VersionToInt.
    ''' </summary>
    Public Function FileVersionGreater(file1 As String, file2 As String) As Boolean
        If Not File.Exists(file1) OrElse Not File.Exists(file2) Then Return False
        Dim v1 = FileVersionInfo.GetVersionInfo(file1)
        Dim v2 = FileVersionInfo.GetVersionInfo(file2)
        Return VersionGreater(v1.FileVersion, v2.FileVersion)
    End Function
    Public Function VersionGreater(v1 As String, v2 As String) As Boolean
        Dim i1 = VersionToInt(v1)
        Dim i2 = VersionToInt(v2)
        Return i1 > i2
    End Function
    ''' <summary>
    ''' Version.CompareTo returns 1 only when v1 is the later version.
    ''' </summary>
    Public Function VersionGreater(v1 As Version, v2 As Version) As Boolean
        Return v1.CompareTo(v2) = 1
    End Function
    Public Function VersionToInt(version As String) As Long
        If String.IsNullOrWhiteSpace(version) OrElse Not version.Contains(".") Then Return Nothing
        Dim versionArr = version.Split(".")
        Dim retVal As Long
        For i = 0 To 3
            If i < versionArr.Length Then retVal += CLng(CInt(versionArr(i)) * Math.Pow(65536, 3 - i))
        Next
        Return retVal
    End Function
End Module
