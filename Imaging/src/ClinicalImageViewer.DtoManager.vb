' Nested helpers for the clinical image viewer. DtoManager runs a ShowImageReq query to build a
' date-ordered list of image DTOs for one patient and image type. It keeps a current index and
' DTO, and raises ImageChanged each time the current image changes or is cleared. Save writes the
' images back and keeps the PatientsDisplayImageTypes row in step with IsDisplayImage. ErrorSender
' forwards to the error reporter singleton, and HighYx measures the distance between the highest
' and lowest registration points.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Drawing.Imaging
Imports System.Math
Imports DAL
Imports DAL.Models

Partial Public Class ClinicalImageViewer
    Inherits UserControl

#Region "Fields"

    ''' <summary>
    ''' Owns the image list for the panel. InitImageDtos must run before Save gives the flag sync a
    ''' patient and type, and Reset disposes the images it created.
    ''' </summary>
    Private Class DtoManager
        Public Event ImageChanged()
        Public Property Dtos As List(Of ImageDto)
        Public Property CurrentDto As ImageDto
        ''' <summary>
        ''' -1 means no current image. MoveToNew compares against it to decide whether anything
        ''' changed, so the -1 resets are what make a later move raise ImageChanged.
        ''' </summary>
        Public Property ImageIndex As Integer

        Public ReadOnly Property Patient As DAL.Models.Patient
            Get
                Return _patient
            End Get
        End Property

        Public ReadOnly Property ImageType As ImageType
            Get
                Return _imageType
            End Get
        End Property

        Public Property IsDisplayImage As Boolean
        ''' <summary>
        ''' Guid.Empty means no PatientsDisplayImageTypes row is known for this patient and type.
        ''' Save compares it with IsDisplayImage to choose between insert and delete.
        ''' </summary>
        Private _patientsDisplayImageTypeId As Guid
        Public ImageTypeCalculatedValues As List(Of ImageTypeCalculatedValue)

        Public ReadOnly Property IsSchematic As Boolean
            Get
                ' The comparison is an exact, case-sensitive match on the type name.
                Return ImageType IsNot Nothing AndAlso ImageType.Name = "Schematic"
            End Get
        End Property

        Private _imageType As ImageType

        Private _patient As DAL.Models.Patient

        Private _panel As Control

        Public Sub New(panel As Control)
            _panel = panel
            ImageIndex = -1
        End Sub

        ''' <summary>
        ''' Loads the images, then moves to the requested image, or to the newest one when none is
        ''' requested. If the same image IDs are already loaded, it returns early and keeps the
        ''' current position, ignoring FirstImageId.
        ''' </summary>
        Public Sub InitImageDtos(req As ShowImageReq)

            ' build a list of the dtos
            Dim dt = DatabaseUtils.GetDataTable(req.Sql, False, False, Nothing)
            ' Ascending date order puts the oldest image at index 0 and the newest at Dtos.Count -
            ' 1, which is where MoveLast lands.
            Dim pis = From dr As DataRow In dt.Rows Select img = New PatientImage(dr) Order By img.Date
            Dim lstPis = pis.ToList()

            If ImagesAreSame(lstPis, Dtos) Then Return
            ' Reset before rebuilding so that any move at the end counts as a change and raises
            ' ImageChanged.
            ImageIndex = -1
            Dtos = (From pi In lstPis Select New ImageDto(pi, _panel)).ToList()

            If Dtos.Count = 0 Then
                ' With no rows there is no image to read a type from, so the request's ImageTypeId
                ' is used.
                _imageType = If(req.ImageTypeId = Guid.Empty, Nothing, ObjectCrud(Of ImageType).GetOneById(req.ImageTypeId))
                IsDisplayImage = False
                ImageIndex = -1
                CurrentDto = Nothing
                RaiseEvent ImageChanged()
            Else
                ' The patient, the image type and the display flag all come from the first
                ' (oldest) image only.
                Dim img = Dtos(0).Image
                Dim patientId = img.PatientID
                _patient = ObjectCrud(Of DAL.Models.Patient).GetOneById(patientId)
                _imageType = ObjectCrud(Of ImageType).GetOneById(img.ImageTypeID)
                Dim iptId = If(_imageType Is Nothing, Guid.Empty, _imageType.ImageTypeID)
                Dim sql = String.Format("select PatientsDisplayImageTypeID from PatientsDisplayImageTypes where PatientID = '{0}' and ImageTypeID = '{1}'", patientId, iptId)
                _patientsDisplayImageTypeId = DatabaseUtils.ExecuteScalarAsGuid(sql)
                IsDisplayImage = _patientsDisplayImageTypeId <> Guid.Empty
                ImageTypeCalculatedValues = ObjectCrud(Of ImageTypeCalculatedValue).GetList($"ImageTypeID='{iptId}'", Nothing)
            End If ' Not (Dtos.Count = 0)

            If req.FirstImageId = Guid.Empty Then
                MoveLast()
            Else
                MoveToSpecificImage(req.FirstImageId)
            End If
        End Sub

        ''' <summary>
        ''' Compares by ImageID and ignores order, so {a,b,c} matches {c,a,b}. Only membership and
        ''' count are checked, so {a,a,b} also matches {a,b,c}.
        ''' </summary>
        Private Function ImagesAreSame(pis As List(Of PatientImage), dtos1 As List(Of ImageDto)) As Boolean
            If pis Is Nothing AndAlso dtos1 Is Nothing Then Return True
            If pis Is Nothing OrElse dtos1 Is Nothing Then Return False
            If pis.Count <> dtos1.Count Then Return False
            Return pis.All(Function(pi) dtos1.Any(Function(dto) dto.Image.ImageID = pi.ImageID))
        End Function

        Private Sub MoveToSpecificImage(ByVal firstImageId As Guid)
            Dim index = Dtos.FindIndex(Function(dto) dto.Image.ImageID = firstImageId)
            ' An unknown ID clears CurrentDto and raises the event only if an image was showing.
            ' ImageIndex is left as it was.
            If (index = -1) Then
                If CurrentDto IsNot Nothing Then
                    CurrentDto = Nothing
                    RaiseEvent ImageChanged()
                End If
                Return
            End If
            MoveToNew(index)
        End Sub

        Public Sub MoveFirst()
            If (IsNoImages()) Then Return
            MoveToNew(0)
        End Sub

        ''' <summary>
        ''' Returns True for a null or empty list. If an index is still set, it clears it and raises
        ''' ImageChanged once, so repeated calls stay quiet.
        ''' </summary>
        Private Function IsNoImages() As Boolean
            If (Dtos IsNot Nothing AndAlso Dtos.Count > 0) Then Return False
            If (ImageIndex = -1) Then Return True
            ImageIndex = -1
            CurrentDto = Nothing
            RaiseEvent ImageChanged()
            Return True
        End Function

        Private Sub MoveToNew(ByVal iiNew As Integer)
            ' A move to the current index raises nothing. With 5 images at index 4, MoveNext
            ' computes Min(5, 4) = 4 and returns here.
            If (ImageIndex = iiNew) Then Return
            ImageIndex = iiNew
            CurrentDto = Dtos(ImageIndex)
            RaiseEvent ImageChanged()
        End Sub

        Public Sub MoveLast()
            If (IsNoImages()) Then Return
            MoveToNew(Dtos.Count - 1)
        End Sub

        Public Sub MoveNext()
            If (IsNoImages()) Then Return
            MoveToNew(Math.Min(ImageIndex + 1, Dtos.Count - 1))
        End Sub

        Public Sub MovePrevious()
            If (IsNoImages()) Then Return
            ' At index 0, Max(-1, 0) = 0, so MovePrevious at the start is a no-op.
            MoveToNew(Math.Max(ImageIndex - 1, 0))
        End Sub

        ''' <summary>
        ''' Saves every DTO's image, then adds or removes the display-type row to match
        ''' IsDisplayImage.
        ''' </summary>
        Public Sub Save()
            If (Dtos Is Nothing) Then Return
            If (Dtos.Count = 0) Then Return
            Dtos.ForEach(Sub(dto) dto.Image.Save(True))

            ' Insert only when the flag was switched on after loading or the last save found no
            ' row; the IF NOT EXISTS also skips the insert if a row was added since.
            If IsDisplayImage AndAlso _patientsDisplayImageTypeId = Guid.Empty Then
                Dim savePdit = String.Format(vbCrLf + "BEGIN" + vbCrLf +
"   IF NOT EXISTS (SELECT * FROM PatientsDisplayImageTypes " + vbCrLf +
"                   WHERE PatientID = '{0}'" + vbCrLf +
"                   AND ImageTypeID = '{1}')" + vbCrLf +
"   BEGIN" + vbCrLf +
"       INSERT INTO PatientsDisplayImageTypes" + vbCrLf +
"       VALUES(NewID(), '{2}', '{3}')" + vbCrLf +
"   END" + vbCrLf +
"END", Dtos(0).Image.PatientID, ImageType.ImageTypeID, Dtos(0).Image.PatientID, ImageType.ImageTypeID)
                DatabaseUtils.ExecuteNonQuery(savePdit, 30, False)
                ' Reads back the row's ID so the next Save sees it exists. Without this, a later
                ' switch-off would not delete the row.
                Using cmd As New SqlCommand("select PatientsDisplayImageTypeID from PatientsDisplayImageTypes where PatientID = @PatientID and ImageTypeID = @ImageTypeID")
                    cmd.Parameters.AddWithValue("@PatientID", Dtos(0).Image.PatientID)
                    cmd.Parameters.AddWithValue("@ImageTypeID", ImageType.ImageTypeID)
                    _patientsDisplayImageTypeId = Clean.CleanGuid(DatabaseUtils.ExecuteScalar(cmd))
                End Using
            End If

            ' Delete only when the flag was switched off after loading or the last save found a row.
            If Not IsDisplayImage AndAlso _patientsDisplayImageTypeId <> Guid.Empty Then
                Dim sql = String.Format("DELETE FROM PatientsDisplayImageTypes WHERE PatientID = '{0}' AND ImageTypeID = '{1}'", Dtos(0).Image.PatientID, ImageType.ImageTypeID)
                DatabaseUtils.ExecuteNonQuery(sql, 30, False)
                ' Cleared so that switching the flag back on makes the next Save insert again.
                _patientsDisplayImageTypeId = Guid.Empty
            End If
        End Sub

        Public Sub DisposeImages()
            If (Dtos Is Nothing) Then Return
            Dtos.ForEach(Sub(dto) dto.Dispose())
        End Sub

        ''' <summary>
        ''' Drops the list without raising ImageChanged. _patient and the display flag keep their
        ''' values. Because ToList never returns Nothing, the next InitImageDtos compares against
        ''' Nothing and always rebuilds.
        ''' </summary>
        Public Sub Reset()
            CurrentDto = Nothing
            DisposeImages()
            Dtos = Nothing
            _imageType = Nothing
            ImageIndex = -1
        End Sub
    End Class

    ''' <summary>
    ''' Input to InitImageDtos. ImageTypeId is used only when the query returns no rows, and
    ''' ToString leaves it out.
    ''' </summary>
    Private Class ShowImageReq
        Public Property Sql As String
        Public Property FirstImageId As Guid
        Public Property ImageTypeId As Guid

        Public Overrides Function ToString() As String
            Return $"Sql: {Sql}{vbCrLf}FirstImageId: {FirstImageId}"
        End Function
    End Class

    ''' <summary>
    ''' Static pass-throughs to the error reporter singleton.
    ''' </summary>
    Private Class ErrorSender

        Public Shared Sub SendError(s As String, e As Exception, Optional ai As String() = Nothing)
            ErrorReporter.ErrorReporterSingleton.GetInstance().SendError(s, e, ai)
        End Sub

        Public Shared Sub SendError(e As Exception)
            ErrorReporter.ErrorReporterSingleton.GetInstance().SendError(e)
        End Sub

        Public Shared Sub SendMessage(s As String, m As String, Optional ai As String() = Nothing)
            ErrorReporter.ErrorReporterSingleton.GetInstance().SendMessage(s, m, ai)
        End Sub

    End Class

    ''' <summary>
    ''' Tracks the point with the highest Y and the point with the lowest Y, each with its own X.
    ''' Strict comparisons mean ties keep the first point seen.
    ''' </summary>
    Private Class HighYx
        Public Property HighY As Double
        Public Property HighX As Double
        Public Property LowY As Double
        Public Property LowX As Double
        Public Property Length As Double

        Public Sub New(irps As List(Of ImageRegistrationPoint))
            ' Sentinels that an empty list leaves in place. Length is then not a usable distance,
            ' so check IsValid first.
            HighY = Double.MinValue
            LowY = Double.MaxValue
            Dim points = From irp In irps Select irp.GetPoint()
            For Each point In points
                ' A single point sets both ends, giving Length 0. For points (1,2) and (4,6), High
                ' is (4,6), Low is (1,2) and Length = Sqrt(9 + 16) = 5.
                If point.Y > HighY Then
                    HighY = point.Y
                    HighX = point.X
                End If

                If point.Y < LowY Then
                    LowY = point.Y
                    LowX = point.X
                End If
            Next

            Length = Math.Sqrt((HighY - LowY) ^ 2 + (HighX - LowX) ^ 2)
        End Sub

        Public Function IsValid() As Boolean
            ' False only when no point replaced a sentinel, which in practice means the list was
            ' empty.
            Dim isInvalid = (HighY = Double.MinValue) OrElse (LowY = Double.MaxValue)
            Return Not (isInvalid)
        End Function
    End Class
#End Region
End Class
