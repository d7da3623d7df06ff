' Shows a patient's photo in a picture box, loading it off the UI thread with a BackgroundWorker,
' and lets an editor replace it by picking a file. SetPatient and Reload start the worker. If the
' worker is already running they only mark a reload, and the completion handler then restarts it
' for the latest patient instead of showing the stale result. The shared GetPatientImage overloads
' fetch the stored photo and can be called without a control.
Imports System.ComponentModel
Imports DAL
Imports DAL.Models
Imports Imaging

Partial Public Class PatientPic : Inherits PictureBox
    Private _allowEdit As Boolean

    Public Sub SetPatient(patientId As Guid, Optional allowEdit As Boolean = False)
        _allowEdit = allowEdit
        ' The edit flag is updated even when the patient is unchanged, but no reload happens then;
        ' after ClearPatient the id is empty, so the same patient loads again.
        If patientId = _patientId Then Exit Sub
        _patientId = patientId
        If _bwLoad.IsBusy Then
            ' Only a non-empty value matters: the completion handler treats it as a flag and
            ' reloads whatever _patientId is current at that time.
            _reloadPatientId = patientId
        Else
            ' The old bitmap is released before the load starts, so the control stays blank until
            ' the result arrives.
            ImageUtil.DisposePictureBoxImage(Me)
            _bwLoad.RunWorkerAsync(patientId)
        End If
    End Sub
    Public Sub ClearPatient()
        _patientId = Guid.Empty
        ImageUtil.DisposePictureBoxImage(Me)
    End Sub
    Private Sub Reload()
        If _bwLoad.IsBusy Then
            ' A running load finishes first, then the completion handler restarts with the current
            ' id.
            _reloadPatientId = _patientId
        Else
            ImageUtil.DisposePictureBoxImage(Me)
            _bwLoad.RunWorkerAsync(_patientId)
        End If
    End Sub

    Private WithEvents _bwLoad As New BackgroundWorker
    Private _reloadPatientId As Guid
    Private _patientId As Guid
    Private Sub _bwLoad_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles _bwLoad.DoWork
        Dim patientId As Guid = e.Argument
        ' Runs on the worker thread, with the control's current size as the target and the
        ' placeholder requested when the patient has no photo.
        e.Result = GetPatientImage(patientId, Size, True)
    End Sub
    Private Sub _bwLoad_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles _bwLoad.RunWorkerCompleted
        ' A pending reload wins: the finished result is not shown, and the flag is reset before
        ' Reload so the restart happens once.
        If _reloadPatientId <> Guid.Empty Then
            _reloadPatientId = Guid.Empty
            Reload()
        ElseIf _patientId <> Guid.Empty Then
            ' A patient cleared while loading keeps the control empty.
            If e.Error Is Nothing Then
                SizeMode = PictureBoxSizeMode.Zoom
                Image = e.Result
            Else
                ReportError("PatientPic - _bwLoad_RunWorkerCompleted", e.Error, Nothing)
            End If
        End If
    End Sub

    Private Shared Function Placeholder(showPlaceholderIfNone As Boolean) As Bitmap
        Return If(showPlaceholderIfNone, My.Resources.PatientPhoto, Nothing)
    End Function
    Public Shared Function GetPatientImage(patientId As Guid, size As Integer, Optional showPlaceholderIfNone As Boolean = True) As Bitmap
        ' Builds a square target, so a size of 64 becomes 64 by 64.
        Return GetPatientImage(patientId, New Size(size, size), showPlaceholderIfNone)
    End Function
    Public Shared Function GetPatientImage(patientId As Guid, Optional ByVal destSize As Size = Nothing, Optional showPlaceholderIfNone As Boolean = True) As Bitmap
        Try
            Dim patientImg As PatientImage = PatientImage.GetPatientPhoto(patientId)
            ' Hands the fetched record to the overload taking a PatientImage; any exception is
            ' reported and yields Nothing, not the placeholder.
            Return GetPatientImage(patientImg, destSize, showPlaceholderIfNone)
        Catch ex As Exception
            ReportError("PatientPic - GetPatientImageOrPlaceholder", ex, Nothing)
            Return Nothing
        End Try
    End Function
    ' when given a rotation value, find the closest 90 degree angle
    Private Shared Function GetRotateFlip(rotation As Single) As RotateFlipType
        Dim r As Integer
        If rotation >= -45 And rotation <= 45 Then
            r = 0
        ElseIf rotation > 45 And rotation <= 135 Then
            r = 90
        ElseIf rotation > 135 And rotation <= 225 Then
            r = 180
        ElseIf rotation > 225 And rotation <= 315 Then
            r = 270
        ElseIf rotation > 315 And rotation <= 405 Then
            r = 0
        ElseIf rotation < -45 And rotation >= -135 Then
            r = -90
        ElseIf rotation < -135 And rotation >= -225 Then
            r = -180
        ElseIf rotation < -225 And rotation >= -315 Then
            r = -270
        ElseIf rotation < -315 And rotation >= -405 Then
            r = 0
        End If
        Select Case r
            Case 90, -270
                Return RotateFlipType.Rotate90FlipNone
            Case 180, -180
                Return RotateFlipType.Rotate180FlipNone
            Case 270, -90
                Return RotateFlipType.Rotate270FlipNone
        End Select
        Return RotateFlipType.RotateNoneFlipNone
    End Function

    Protected Overrides Sub Dispose(isDisposing As Boolean)
        ' Releases the shown bitmap so it is freed along with the control.
        ImageUtil.DisposePictureBoxImage(Me)
        MyBase.Dispose(isDisposing)
    End Sub

    Public Event ShowAllPatientPics(patientId As Guid)
    Private Sub PatientPic_Click(sender As Object, e As MouseEventArgs) Handles Me.Click
        Try
            ' Both uploading and the ShowAllPatientPics event need edit mode; a left click
            ' uploads, any other button raises the event.
            If Not _allowEdit Then Exit Sub
            If e.Button = Windows.Forms.MouseButtons.Left Then
                Dim newPhotoPath As String = UploadNewPatientPhoto(_patientId)
                ' Nothing means the dialog was cancelled or no path came back, so the current
                ' photo is kept.
                If newPhotoPath Is Nothing Then Exit Sub
                Reload()
            Else
                RaiseEvent ShowAllPatientPics(_patientId)
            End If
        Catch ex As Exception
            ' Upload errors arrive here already reported and wrapped, and are shown to the user as
            ' a message.
            OkoMsg(ex, "Ixmenex: Error", "Unable to complete request :(", MsgBoxStyle.OkOnly)
        End Try
    End Sub
    ' handles importing and saving photo to disk
    Public Function UploadNewPatientPhoto(patientId As Guid) As String
        Dim ofd As New OpenFileDialog
        With ofd
            .Multiselect = False
            .AddExtension = True
            .Title = "Select new patient photo"
            .Filter = "Image Files(*.jpg;*.gif;*.png)|*.jpg;*.gif;*.png"
        End With

        If ofd.ShowDialog <> DialogResult.OK Then Return Nothing

        Dim patientPhoto As String = Nothing
        Try
            ' make it main photo
            Dim photoTypeID As Guid = ExecuteScalarAsGuid("SELECT ImageTypeID FROM ImageTypes WHERE Name = 'Patient Photo'")
            Dim pi = New PatientImage
            With pi
                ' The path is captured first, so a failure in the later steps can be reported with
                ' its destination.
                patientPhoto = .MoveFileIn(ofd.FileName, False)
                .ImageTypeID = photoTypeID
                .PatientID = patientId
                .Save(True)
            End With
            Return patientPhoto
        Catch ex As Exception
            ReportError("clsPatientPhotoManager - UploadNewPatientPhoto", ex, New String() {$"Source: {ofd.FileName}", $"Dest: {patientPhoto}"})
            ' The original is reported first, then rethrown as a new exception whose message
            ' carries the original text.
            Throw (New Exception($"Unable to save image: {ex.Message}"))
        End Try
    End Function
End Class
