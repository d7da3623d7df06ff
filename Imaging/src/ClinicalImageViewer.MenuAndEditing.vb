' Menu, button, keyboard and cursor handlers for the clinical image viewer, plus JPEG export,
' external editing and a nested per-image holder. Every line toggle flips a private flag, calls
' SetContextMenuAndLabelButtonsFromDto so menu checks and button colours match the flags, then
' calls Invalidate to repaint. Export goes through the shared GetRenderedBitmap, which rotates the
' stored bitmap onto a new canvas and can draw the patient and optimal lines on it. ImageDto owns
' the current image's bitmap and metadata lists and converts its stored position and zoom into
' panel pixels. Most handlers read DataManager.CurrentDto, and several return early when it or its
' parts are missing.
Imports DAL
Imports DAL.Models
Partial Public Class ClinicalImageViewer
    Inherits System.Windows.Forms.UserControl

#Region ""
    ''' <summary>
    ''' Brings the context menu checks, tooltips and the two line buttons into line with the viewer
    ''' flags and the current image; each toggle handler calls it before repainting.
    ''' </summary>
    Private Sub SetContextMenuAndLabelButtonsFromDto()
        SetAdjustLabelColour()
        mnuShowOptimalLines.Checked = _showOptimalLine
        mnuShowPatientLines.Checked = _showActualLine
        mnuDisplayWhenAdjust.Checked = _displayWhenAdjust

        ' Only hides the item; this method never sets Visible back to True.
        If Not _adjustFlag Then mnuDisplayWhenAdjust.Visible = False

        ' This tooltip, chosen from _displayWhenAdjust, replaces the one SetAdjustLabelColour just
        ' set from DataManager.IsDisplayImage.
        If _displayWhenAdjust Then
            ToolTip1.SetToolTip(AdjustLabel, "This image will be displayed when the patient is on the adjusting table")
        Else
            ToolTip1.SetToolTip(AdjustLabel, "This image will not be displayed when the patient is on the adjusting table")
        End If

        ' The reviewed check and the DICOM viewer item come from the image only when
        ' DtoInvalidOrEmpty reports a usable DTO; otherwise both are off.
        If Not DtoInvalidOrEmpty() Then
            mnuImageReviewed.Checked = DataManager.CurrentDto.Image.Reviewed
            mnuDicomViewer.Enabled = DataManager.CurrentDto.Image.DICOMOriginal
        Else
            mnuImageReviewed.Checked = False
            mnuDicomViewer.Enabled = False
        End If

        ' A coloured button means that line overlay is drawn; DimGray means it is hidden.
        If _showActualLine Then
            PatientButton.ForeColor = Color.Red
        Else
            PatientButton.ForeColor = Color.DimGray
        End If

        If _showOptimalLine Then
            OptimalButton.ForeColor = Color.Blue
        Else
            OptimalButton.ForeColor = Color.DimGray
        End If
    End Sub

    ''' <summary>
    ''' Colour and tooltip both follow DataManager.IsDisplayImage, so they change together after
    ''' each toggle.
    ''' </summary>
    Private Sub SetAdjustLabelColour()
        AdjustLabel.ForeColor = If(DataManager.IsDisplayImage, Color.GreenYellow, Color.DimGray)
        Dim s = If(DataManager.IsDisplayImage, "Image will be displayed when the patient is on the adjusting table", "Image will not be displayed when the patient is on the adjusting table")
        ToolTip1.SetToolTip(AdjustLabel, s)
    End Sub
#End Region


#Region "Public Interface"
    ''' <summary>
    ''' Setting ContextMenu to Nothing stops right-clicks from opening the menu; EnableContextMenu
    ''' reattaches ContextMenu1.
    ''' </summary>
    Public Sub DisableContextMenu()
        ContextMenu = Nothing
    End Sub

    Public Sub EnableContextMenu()
        ContextMenu = ContextMenu1
    End Sub
#End Region

    ''' <summary>
    ''' Flip, refresh the menu and buttons, then repaint so the optimal line appears or disappears
    ''' at once.
    ''' </summary>
    Private Sub mnuShowOptimalLines_Click(sender As Object, e As EventArgs) Handles mnuShowOptimalLines.Click
        _showOptimalLine = Not _showOptimalLine
        SetContextMenuAndLabelButtonsFromDto()
        Invalidate()
    End Sub

    Private Sub mnuShowPatientLines_Click(sender As Object, e As EventArgs) Handles mnuShowPatientLines.Click
        _showActualLine = Not _showActualLine
        SetContextMenuAndLabelButtonsFromDto()
        Invalidate()
    End Sub

    ''' <summary>
    ''' Shares ChangeReviewedState with a double-click on the info label.
    ''' </summary>
    Private Sub mnuImageReviewed_Click(sender As Object, e As EventArgs) Handles mnuImageReviewed.Click
        ChangeReviewedState()
    End Sub

    Private Sub ClinicalImageViewer_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
    End Sub

    ''' <summary>
    ''' Also reached from AdjustLabel_Click with Nothing arguments. While IsAdjusting is set, the
    ''' flag is left alone and a warning is shown; exceptions are reported through ErrorSender and
    ''' not rethrown.
    ''' </summary>
    Private Sub mnuDisplayWhenAdjust_Click(sender As Object, e As EventArgs) Handles mnuDisplayWhenAdjust.Click
        Try
            If IsAdjusting Then
                MsgBox("You can only change the adjusting image types in the 'Full Set' view", MsgBoxStyle.Exclamation, "Adjusting Error")
            Else
                DataManager.IsDisplayImage = Not DataManager.IsDisplayImage
                SetAdjustLabelColour()
            End If
        Catch ex As Exception
            ErrorSender.SendError("ClinicalImageViewer - mnuDisplayWhenAdjust_Click", ex, Nothing)
        End Try
    End Sub


#Region " Save Image "
    ''' <summary>
    ''' SaveImageDialog builds its default name from Patient and ImageType, so all three must exist
    ''' or the save silently does nothing. Answering No writes the rotated image without lines; Yes
    ''' takes the SaveRenderedImage path, which draws them.
    ''' </summary>
    Private Sub mnu_saveImage_Click(sender As Object, e As EventArgs) Handles mnu_saveImage.Click
        If DataManager?.Patient Is Nothing OrElse DataManager?.ImageType Is Nothing OrElse DataManager?.CurrentDto Is Nothing Then Exit Sub

        If MsgBox("Save with lines?", MsgBoxStyle.YesNo, "Ixmenex: Save Image") = MsgBoxResult.No Then

            Try
                Dim fn = SaveImageDialog(".jpg")
                If String.IsNullOrWhiteSpace(fn) Then Exit Sub
                ' False leaves out the lines. The old file is deleted first so the JPEG is written
                ' fresh, and the bitmap is disposed when the block ends.
                Using bm = GetRenderedBitmap(DataManager.CurrentDto, False)
                    FileUtils.DeleteFile(fn, False)
                    bm.Save(fn, System.Drawing.Imaging.ImageFormat.Jpeg)
                End Using
            Catch ex As Exception
                ErrorSender.SendError("ClinicalImageViewer - mnu_saveImage_Click", ex, {$"currentImageID: {DataManager?.CurrentDto?.Image.ImageID}"})
                MsgBox("Unable to save image: " & ex.Message, MsgBoxStyle.OkOnly, "Ixmenex : Save Image")
            End Try
        Else
            Dim fn = SaveImageDialog(".jpg")
            If String.IsNullOrWhiteSpace(fn) Then Exit Sub

            ' This branch has no Try; SaveRenderedImage catches and reports its own errors.
            RenderBitmap()
            SaveRenderedImage(fn, False)
        End If
    End Sub

    ''' <summary>
    ''' Width / 2 is a Double that VB narrows to Integer with banker's rounding, so a width of 401
    ''' gives 200 and 403 gives 202.
    ''' </summary>
    Private Shared Function GetBmCentre(bm As Bitmap) As Point
        Return New Point(bm.Width / 2, bm.Height / 2)
    End Function

    ''' <summary>
    ''' Checks the folder, then the extension, then renders with lines and writes a JPEG.
    ''' suppressMessages silences message boxes only: a bad extension is still sent through
    ''' ErrorSender.SendMessage, while a missing folder just returns.
    ''' </summary>
    Public Sub SaveRenderedImage(destinationFileName As String, Optional suppressMessages As Boolean = False)
        If Not IO.Directory.Exists(IO.Path.GetDirectoryName(destinationFileName)) Then
            If suppressMessages Then
                Exit Sub
            Else
                MsgBox("File path does not exist", MsgBoxStyle.Exclamation, "Ixmenex : Save Image With Lines")
                Exit Sub
            End If
        End If

        ' The extension is lowered before the check, so "Scan.JPG" passes as ".jpg" and "scan.png"
        ' is rejected.
        Dim ext = System.IO.Path.GetExtension(destinationFileName).ToLower()
        Dim allowedExts = New List(Of String) From {".jpg", ".jpeg"}
        If Not allowedExts.Any(Function(s) s = ext) Then
            Dim em = $"File extension must be .jpg or .jpeg.{vbCrLf}'{ext}' is not supported."
            ErrorSender.SendMessage("ClinicalImageViewer.SaveRenderedImage", em, Nothing)
            If Not suppressMessages Then MsgBox(em, MsgBoxStyle.Exclamation, "Ixmenex: Save rendered image error")
            Exit Sub
        End If

        Try
            ' True asks for the lines. The target file is deleted before the save so an existing
            ' file is replaced.
            Using bm = GetRenderedBitmap(DataManager.CurrentDto, True)
                FileUtils.DeleteFile(destinationFileName, False)
                bm.Save(destinationFileName, System.Drawing.Imaging.ImageFormat.Jpeg)
            End Using
        Catch ex As Exception
            ' The report carries the path, the image ID and the rotation, which sets the size of
            ' the rendered canvas.
            Dim sl = New String() {
                $"DestinationFileName: {destinationFileName}",
                    $"currentImageID: {DataManager?.CurrentDto?.Image.ImageID}",
                    $"rotation: {DataManager.CurrentDto.Image.Rotation}"}
            ErrorSender.SendError("ClinicalImageViewer - SaveRenderedImage1", ex, sl)
            If suppressMessages Then Exit Sub
            Dim m = "Unable to save image:  " & ex.Message
            ' An "Out of memory" message gets extra advice to restart the program.
            If ex.Message.Contains("Out of memory") Then
                m &= vbCrLf & "Please shut down And restart Ixmenex."
            End If

            MsgBox(m, MsgBoxStyle.OkOnly, "Ixmenex : Save Image With Lines")
        End Try
    End Sub

    ''' <summary>
    ''' Pulls the bitmap, rotation and registration points from the given DTO, but takes the image
    ''' type from DataManager.
    ''' </summary>
    Private Function GetRenderedBitmap(dto As ImageDto, Optional includeLines As Boolean = False) As Bitmap
        Return GetRenderedBitmap(dto.Bm, includeLines, dto.Image.Rotation, dto.RegistrationPoints, DataManager.ImageType)
    End Function

    ''' <summary>
    ''' Rotates bm about its own centre onto a new bitmap sized by GetRotatedSize, then shifts so
    ''' the old centre lands on the new one. If GetRotatedSize gives 300x400 for a 400x300 source,
    ''' the old centre is (200,150), the new one (150,200), and the shift is (-50,+50). The caller
    ''' owns and must dispose the returned bitmap.
    ''' </summary>
    Private Shared Function GetRenderedBitmap(bm As Bitmap, includeLines As Boolean, rotation As Single, registrationPoints As List(Of ImageRegistrationPoint), it As ImageType) As Bitmap
        Dim rotationAngle = rotation
        Dim rs As Size = GetRotatedSize(bm.Width, bm.Height, rotationAngle)
        ' Rejects empty sizes here, with the dimensions in the message, before the Bitmap
        ' constructor would fail.
        If rs.Width <= 0 OrElse rs.Height <= 0 Then Throw New ArgumentException($"Invalid rendered image dimensions: {rs.Width}x{rs.Height}")
        ' This Graphics is used only so the new bitmap takes its resolution from the source.
        Using g = Graphics.FromImage(bm)
            ' System.ArgumentException: 'Width and height must be greater than zero.'
            Dim newBm As New Bitmap(rs.Width, rs.Height, g)
            ImageUtil.AddBitmapPressure(newBm)
            ' On any failure the new bitmap is disposed before rethrowing, so a bitmap leaves this
            ' method only on success.
            Try
                Dim oldCentre As Point = GetBmCentre(bm)
                Dim newCentre As Point = GetBmCentre(newBm)
                Using g1 = Graphics.FromImage(newBm)
                    ' Clears to transparent so the corners that the rotated image does not cover
                    ' keep a known colour.
                    g1.Clear(Color.FromArgb(0, Color.White))
                    g1.ResetTransform()
                    Using m As New Drawing2D.Matrix()
                        ' Rotation about the old centre comes first; the appended translate then
                        ' moves the result into the new canvas.
                        m.RotateAt(rotationAngle, oldCentre)
                        m.Translate(newCentre.X - oldCentre.X, newCentre.Y - oldCentre.Y, Drawing2D.MatrixOrder.Append)
                        g1.Transform = m
                    End Using

                    g1.DrawImage(bm, 0, 0)
                    ' Lines get a shift-only transform, without the rotation, and a scale of
                    ' bitmap width over 400; a 1600-pixel-wide image draws them at 4x.
                    If includeLines Then
                        Dim scale As Single = bm.Width / 400
                        Using m As New Drawing2D.Matrix()
                            m.Translate(newCentre.X - oldCentre.X, newCentre.Y - oldCentre.Y, Drawing2D.MatrixOrder.Append)
                            g1.Transform = m
                        End Using
                        DrawActualLine(registrationPoints, it, g1, False, Nothing, Nothing, scale)
                        DrawOptimalLine(registrationPoints, g1, it, False, Nothing, Nothing, scale)
                    End If
                End Using
                Return newBm
            Catch
                newBm.Dispose()
                Throw
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Writes one image, turned by its stored rotation and with its patient and optimal lines, to
    ''' a JPEG file without a viewer. Throws InvalidDataException when the image record or its
    ''' file is missing.
    ''' </summary>
    Public Shared Sub RenderSingleImageToFile(imageId As Guid, filename As String)
        ' The context carries the target path, the loaded records and the rendering step.
        Dim ctx As New ImageExportContext(Nothing) With {.FilePath = filename}
        ' The path must end in one of the two JPEG extensions, tested through ctx.HasExtension,
        ' before any data is loaded.
        If Not {".jpg", ".jpeg"}.Any(AddressOf ctx.HasExtension) Then Throw New ArgumentException($"File extension must be .jpg or .jpeg: {filename}")
        ctx.SourceImage = ObjectCrud(Of PatientImage).GetOneById(imageId)
        If ctx.SourceImage Is Nothing Then Throw New IO.InvalidDataException($"Image {imageId} not found")
        ' Registration points are fetched by an ImageID filter, and the type by the image's
        ' ImageTypeID, to draw the lines.
        ctx.Points = ObjectCrud(Of ImageRegistrationPoint).GetList($"ImageID='{imageId}'", Nothing)
        ctx.SourceImageType = ObjectCrud(Of ImageType).GetOneById(ctx.SourceImage.ImageTypeID)
        ' The source bitmap is disposed once SaveRendered returns or throws.
        Using bm = ImageUtil.GetBitmapFromFile(ctx.SourceImage.GetFileName())
            If bm Is Nothing Then Throw New IO.InvalidDataException($"File of image {imageId} not found")
            ctx.SaveRendered(bm)
        End Using
    End Sub

    ''' <summary>
    ''' Returns the chosen path, or String.Empty on cancel; callers test it with IsNullOrWhiteSpace.
    ''' The suggested name is "&lt;patient name&gt; - &lt;type name&gt;.jpg", passed through
    ''' CleanFileName.
    ''' </summary>
    Private Function SaveImageDialog(ext As String) As String
        With dlgSaveFile
            .InitialDirectory = FileUtils.GetSpecialDir(FileUtils.SpecialDirs.Dicom_Images)
            .DefaultExt = ext
            .FileName = FileUtils.CleanFileName($"{DataManager.Patient.FullName()} - {DataManager.ImageType.Name}{ext}")
            .Filter = $"*{ext} File|*{ext}"
            Dim dr = .ShowDialog()
            If dr = DialogResult.OK Then
                Return dlgSaveFile.FileName
            Else
                Return String.Empty
            End If
        End With

    End Function
#End Region

    Private Sub mnu_resetImage_Click(sender As Object, e As EventArgs) Handles mnu_resetImage.Click
        ResetImage()
    End Sub

    ''' <summary>
    ''' Does nothing without a current DTO. Restores the fit zoom and offsets, turns both lines on,
    ''' then resets contrast, brightness and ROI contrasting; ResetContrastBrightness itself skips
    ''' unless the viewer is Ready.
    ''' </summary>
    Public Sub ResetImage()
        If DataManager?.CurrentDto Is Nothing Then Exit Sub
        DataManager.CurrentDto.ResetZoom()
        _showOptimalLine = True
        _showActualLine = True
        SetContextMenuAndLabelButtonsFromDto()
        ResetContrastBrightness()
        ResetRoiContrasting()
    End Sub

    ''' <summary>
    ''' The handler flips the check itself, and BuildMeasurementsTable is called after the flip so
    ''' it sees the new state.
    ''' </summary>
    Private Sub mnuShowMeasurements_Click(sender As Object, e As EventArgs) Handles mnuShowMeasurements.Click
        mnuShowMeasurements.Checked = Not mnuShowMeasurements.Checked
        BuildMeasurementsTable()
        Invalidate()
    End Sub

    ''' <summary>
    ''' Bars are forced hidden on controls smaller than 500 in either size; an 800x480 viewer never
    ''' shows them.
    ''' </summary>
    Private Sub ShowContrastBars(show As Boolean)
        If Height < 500 OrElse Width < 500 Then show = False
        trkbarBrightness.Enabled = show
        trkbarBrightness.Visible = show
        trkbarContrast.Enabled = show
        trkbarContrast.Visible = show
    End Sub


    Private Sub lblImageInfo_DoubleClick(sender As Object, e As EventArgs) Handles lblImageInfo.DoubleClick
        ChangeReviewedState()
    End Sub

    ''' <summary>
    ''' Flips Reviewed, saves through SaveChanges, then refreshes the menu check and the info label
    ''' so both show the saved state.
    ''' </summary>
    Public Sub ChangeReviewedState()
        Dim img = DataManager?.CurrentDto?.Image
        If img Is Nothing Then Exit Sub
        img.Reviewed = Not img.Reviewed
        SaveChanges()
        SetContextMenuAndLabelButtonsFromDto()
        SetImageInfoLabel()
    End Sub

    ''' <summary>
    ''' Goes through the menu handler so the IsAdjusting check still applies.
    ''' </summary>
    Private Sub AdjustLabel_Click(sender As Object, e As EventArgs) Handles AdjustLabel.Click
        mnuDisplayWhenAdjust_Click(Nothing, Nothing)
    End Sub

    Private Sub OptimalButton_Click(sender As Object, e As EventArgs) Handles OptimalButton.Click
        _showOptimalLine = Not _showOptimalLine
        SetContextMenuAndLabelButtonsFromDto()
        Invalidate()
    End Sub

    Private Sub PatientButton_Click(sender As Object, e As EventArgs) Handles PatientButton.Click
        _showActualLine = Not _showActualLine
        SetContextMenuAndLabelButtonsFromDto()
        Invalidate()
    End Sub

    Private Sub mnuEdit_Click(sender As Object, e As EventArgs) Handles mnuEdit.Click
        EditImage()
    End Sub


#Region "Edit Image"
    ''' <summary>
    ''' Opens an editable copy in the configured external editor and blocks until the editor closes.
    ''' It then waits up to 10 seconds for the upload callback and reloads the bitmap from file. The
    ''' reload and re-render happen even when the upload fails or times out.
    ''' </summary>
    Public Sub EditImage()
        Dim imgEditor = LocalSettings.GetWorkstationSettings().ImageEditingProgram
        If Not IO.File.Exists(imgEditor) Then
            Dim em = $"Unable to edit document. Default Image Editing Program missing at {vbCrLf}   '{imgEditor}'{vbCrLf}Please check Settings > Clinical > Image Capture > 'Image Editing'"
            MsgBox(em, MsgBoxStyle.Exclamation, "Ixmenex: Image Editing")
            Exit Sub
        End If
        ' CurrentDto is not checked for Nothing here.
        Dim pi = DataManager.CurrentDto.Image
        Dim editFile = FileEdit.GetFileForEditing(pi.ModifiedUtcImage, FileUtils.KeyRoots.Images, pi.ImageID, pi.Ext)
        If editFile Is Nothing Then
            MsgBox($"File does not exist.", MsgBoxStyle.Exclamation, "Ixmenex")
            Exit Sub
        End If

        ' The callback sets the event from the upload side; uploadSuccess, captured by the lambda,
        ' lets the wait be skipped if the upload has already finished.
        Dim waitHandle As New Threading.ManualResetEvent(False)
        Dim uploadSuccess = False
        Dim onUploadComplete = Sub(success As Boolean)     'Complete
                                   uploadSuccess = success
                                   System.Diagnostics.Debug.Print($"Upload complete: {success}")
                                   waitHandle.Set()
                               End Sub

        AddHandler editFile.UploadComplete, onUploadComplete
        Dim p As New Process()
        With p
            .StartInfo.FileName = imgEditor
            .StartInfo.Arguments = $"""{editFile.EditingFilename}"""
            .StartInfo.Verb = "Open"
            .Start()
        End With

        ' Polls every 100 ms on the calling thread, so no window messages are processed until the
        ' editor exits.
        Do While Not p.HasExited
            Threading.Thread.Sleep(100)
        Loop
        p.Dispose()
        ' WaitOne returns after 10 seconds even without a signal, and its result is not used.
        If Not uploadSuccess Then waitHandle.WaitOne(10000)

        ' Unhooks so later uploads of this edit file do not run this closure.
        RemoveHandler editFile.UploadComplete, onUploadComplete

        DataManager.CurrentDto.ReloadBitmap()

        RenderBitmap()
    End Sub
#End Region

#Region "RoiContrast"

    ''' <summary>
    ''' Ignored while Busy; errors are reported, not shown.
    ''' </summary>
    Private Sub mnu_ResetROIContrast_Click(sender As Object, e As EventArgs) Handles mnu_ResetROIContrast.Click
        If _uiStatus = UiStatuses.Busy Then Exit Sub
        Try
            ResetRoiContrasting()
        Catch ex As Exception
            Dim em = ex.Message
            ErrorSender.SendError("ClinicalImageViewer - mnu_ResetROIContrast_Click", ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Only acts when ROI contrasting exists; the DTO deletes the record and reloads the unaltered
    ''' bitmap, and the mouse mode returns to panning.
    ''' </summary>
    Private Sub ResetRoiContrasting()
        Dim contrasting = DataManager.CurrentDto.Contrasting
        If contrasting Is Nothing Then Exit Sub
        DataManager.CurrentDto.ResetRoiContrasting()
        _mouseAction = MouseActions.Panning
        RenderBitmap()
    End Sub

#End Region

#Region "Contrast & Brightness"
    ''' <summary>
    ''' The trackbars are loaded from the DTO before they are shown, so they open at the image's
    ''' stored values.
    ''' </summary>
    Private Sub btnContrastBrightness_Click(sender As Object, e As EventArgs) Handles btnContrastBrightness.Click
        _mouseAction = MouseActions.Contrasting
        ChangeCursor()
        SetContrastBrightnessTrkFromDto()
        ShowContrastBars(True)
    End Sub

    Private Sub btnROIContrast_Click(sender As Object, e As EventArgs) Handles btnROIContrast.Click
        _mouseAction = MouseActions.RoiContrast
        ChangeCursor()
        ShowContrastBars(False)
    End Sub

    Private Sub btnPan_Click(sender As Object, e As EventArgs) Handles btnPan.Click
        _mouseAction = MouseActions.Panning
        ChangeCursor()
        ShowContrastBars(False)
    End Sub

    ''' <summary>
    ''' Also fires when the trackbar value is set in code, so loading the bars writes the value back
    ''' and switches the mode to Contrasting.
    ''' </summary>
    Private Sub trkbarBrightness_ValueChanged(sender As Object, e As EventArgs) Handles trkbarBrightness.ValueChanged
        DataManager.CurrentDto.Image.Brightness = trkbarBrightness.Value
        _mouseAction = MouseActions.Contrasting
        Invalidate()
    End Sub

    Private Sub trkbarContrast_ValueChanged(sender As Object, e As EventArgs) Handles trkbarContrast.ValueChanged
        DataManager.CurrentDto.Image.Contrast = trkbarContrast.Value
        _mouseAction = MouseActions.Contrasting
        Invalidate()
    End Sub

    Private Sub mnu_ResetContrastBrightness_Click(sender As Object, e As EventArgs) Handles mnu_ResetContrastBrightness.Click
        ResetContrastBrightness()
    End Sub

    ''' <summary>
    ''' Does nothing unless Ready with an image. It zeroes both values on the image, returns to
    ''' panning and hides the bars.
    ''' </summary>
    Private Sub ResetContrastBrightness()
        Try
            If _uiStatus <> UiStatuses.Ready OrElse DataManager?.CurrentDto?.Image Is Nothing Then Exit Sub
            With DataManager.CurrentDto.Image
                .Brightness = 0
                .Contrast = 0
            End With
            _mouseAction = MouseActions.Panning
            ShowContrastBars(False)
            Invalidate()
        Catch ex As Exception
            ErrorSender.SendError("ClinicalImageViewer - mnu_ResetContrastBrightness_Click", ex, Nothing)
        End Try
    End Sub

#End Region

#Region "Cursor mouse hover"
    ''' <summary>
    ''' Over child controls the cursor goes back to default, because the viewer sets its own cursor
    ''' for each mouse mode.
    ''' </summary>
    Private Sub btnContrastBrightness_MouseHover(sender As Object, e As EventArgs) Handles btnContrastBrightness.MouseHover
        Cursor = Cursors.Default
    End Sub

    Private Sub btnROIContrast_MouseHover(sender As Object, e As EventArgs) Handles btnROIContrast.MouseHover
        Cursor = Cursors.Default
    End Sub

    Private Sub btnPan_MouseHover(sender As Object, e As EventArgs) Handles btnPan.MouseHover
        Cursor = Cursors.Default
    End Sub

#End Region

#Region "Changing cursor"

    Private Sub ClinicalImageViewer_MouseEnter(sender As Object, e As EventArgs) Handles Me.MouseEnter
        ChangeCursor()
    End Sub

    ''' <summary>
    ''' Each tick swaps VSplit and HSplit; _blnCursorSwitch records which one comes next.
    ''' </summary>
    Private Sub tmrCursor_Tick(sender As Object, e As EventArgs) Handles tmrChangeCursor.Tick
        Try
            If _blnCursorSwitch Then
                Cursor = Cursors.VSplit
                _blnCursorSwitch = False
            Else
                Cursor = Cursors.HSplit
                _blnCursorSwitch = True
            End If
        Catch ex As Exception
            ErrorSender.SendError(ex)
        End Try
    End Sub

    Private Sub AdjustLabel_MouseHover(sender As Object, e As EventArgs) Handles AdjustLabel.MouseHover
        Cursor = Cursors.Default
    End Sub

    Private Sub OptimalButton_MouseHover(sender As Object, e As EventArgs) Handles OptimalButton.MouseHover
        Cursor = Cursors.Default
    End Sub

    Private Sub PatientButton_MouseHover(sender As Object, e As EventArgs) Handles PatientButton.MouseHover
        Cursor = Cursors.Default
    End Sub

    Private Sub btnFirst_MouseHover(sender As Object, e As EventArgs) Handles btnFirst.MouseHover
        Cursor = Cursors.Default
    End Sub

    Private Sub btnPrevious_MouseHover(sender As Object, e As EventArgs) Handles btnPrevious.MouseHover
        Cursor = Cursors.Default
    End Sub

    Private Sub lblImageInfo_MouseHover(sender As Object, e As EventArgs) Handles lblImageInfo.MouseHover
        Cursor = Cursors.Default
    End Sub

    Private Sub btnNext_MouseHover(sender As Object, e As EventArgs) Handles btnNext.MouseHover
        Cursor = Cursors.Default
    End Sub

    Private Sub btnLast_MouseHover(sender As Object, e As EventArgs) Handles btnLast.MouseHover
        Cursor = Cursors.Default
    End Sub

#End Region

    ''' <summary>
    ''' Child controls are repositioned first so the repaint uses the new layout.
    ''' </summary>
    Private Sub ClinicalImageViewer_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        PositionAndSizeObjects()
        Invalidate()
    End Sub

    ''' <summary>
    ''' Catches Left and Right before the focused child sees them and returns True so they are not
    ''' handled again. keyData includes modifiers, so Shift+Left does not match and passes on to the
    ''' base class.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, keyData As System.Windows.Forms.Keys) As Boolean
        If keyData = Keys.Right OrElse keyData = Keys.Left Then
            Select Case keyData
                Case Keys.Left
                    DataManager.MovePrevious()
                Case Keys.Right
                    DataManager.MoveNext()
            End Select
            Return True
        Else
            Return MyBase.ProcessCmdKey(msg, keyData)
        End If

    End Function

    ''' <summary>
    ''' The flags from KeyDown are read by KeyPress and cleared after each KeyPress, so one press
    ''' moves at most once.
    ''' </summary>
    Private Sub ClinicalImageViewer_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        _leftArrow = e.KeyCode = Keys.Left
        _rightArrow = e.KeyCode = Keys.Right
    End Sub

    Private Sub ClinicalImageViewer_KeyPress(sender As Object, e As KeyPressEventArgs) Handles Me.KeyPress
        If _leftArrow Then
            DataManager.MovePrevious()
        End If
        If _rightArrow Then
            DataManager.MoveNext()
        End If
        _leftArrow = False
        _rightArrow = False
    End Sub

    ''' <summary>
    ''' Holds one PatientImage with its bitmap, calculated values, contrasting record and
    ''' registration points, and disposes the bitmap in Dispose. Position and zoom are stored as
    ''' fractions of the panel and turned into pixels on demand.
    ''' </summary>
    Friend Class ImageDto
        Implements IDisposable

        Private _image As PatientImage
        Private ReadOnly _panel As Control

        Public ReadOnly Property LocalX0 As Single
            Get
                ' X0 is scaled by panel height and shifted by XOffset. On a 1000x600 panel,
                ' XOffset is (1000 - 450) / 2 = 275, so X0 = 0.1 gives 60 + 275 = 335.
                Return CSng(_image.X0 * _panel.Height + XOffset)
            End Get
        End Property

        Public ReadOnly Property LocalY0 As Single
            Get
                ' Y0 is scaled by panel width, not height: Y0 = 0.1 on a 1000-wide panel gives
                ' 100.
                Return CSng(_image.Y0 * _panel.Width)
            End Get
        End Property

        Public ReadOnly Property LocalZoom As Single
            Get
                ' With the fit zoom from ResetZoom, a 2000x1500 bitmap has Zoom 0.0005, which
                ' gives 0.3 on a 600-high panel.
                Return CSng(_image.Zoom * _panel.Height)
            End Get
        End Property

        Public ReadOnly Property XOffset As Single
            Get
                ' Centres an area 0.75 times the panel height wide; the result is negative when
                ' the panel is narrower, for example (400 - 450) / 2 = -25.
                Dim aspectRatio As Single = 0.75F
                Dim scaledWidth As Single = _panel.Height * aspectRatio
                Return (_panel.Width - scaledWidth) / 2.0F
            End Get
        End Property

        Public ReadOnly Property Image As PatientImage
            Get
                Return _image
            End Get
        End Property

        Public Property Bm As Bitmap
        Public Property Icvs As List(Of ImageCalculatedValue)
        Public Property Contrasting As ImageContrasting
        Public Property RegistrationPoints As List(Of ImageRegistrationPoint)
        ' The point being dragged in an editing view; a viewer leaves both Nothing.
        Public Property FocusedShortcutName As String
        Public Property IRP As ImageRegistrationPoint

        ''' <summary>
        ''' Only stores the references; nothing loads until LoadBitmapAndMetadata or ReloadBitmap is
        ''' called.
        ''' </summary>
        Public Sub New(image As PatientImage, panel As Control)
            _image = image
            _panel = panel
        End Sub

        ''' <summary>
        ''' Icvs is cleared because LoadMetadata skips when it is set. The PatientImage is then
        ''' fetched again by ID, replacing the held record.
        ''' </summary>
        Public Sub ReLoadMetadata()
            Icvs = Nothing
            LoadMetadata()
            _image = ObjectCrud(Of PatientImage).GetOneById(_image.ImageID)
        End Sub

        ''' <summary>
        ''' Runs the bitmap and metadata loads on the thread pool and blocks until both finish; each
        ''' loader catches and reports its own exceptions.
        ''' </summary>
        Public Sub LoadBitmapAndMetadata()
            Dim tasks(1) As Task
            tasks(0) = Task.Run(Sub() LoadBitmap())
            tasks(1) = Task.Run(Sub() LoadMetadata())
            Task.WaitAll(tasks)
        End Sub

        Private Sub LoadBitmap()
            ' Loads only when no bitmap is held yet; ReloadBitmap always reads the file.
            If Bm IsNot Nothing Then Exit Sub
            ReloadBitmap()
        End Sub

        ''' <summary>
        ''' Replaces Bm from the file and disposes the old bitmap unless the same instance came
        ''' back. If the load returns Nothing, Bm becomes Nothing. A zero zoom is set to fit:
        ''' 1000x800 gives min(0.001, 0.00125) = 0.001.
        ''' </summary>
        Public Sub ReloadBitmap()
            Dim fileName As String = Nothing
            Try
                fileName = Image.GetFileName()
                If fileName Is Nothing Then Exit Sub
                Dim oldBm = Bm
                Bm = ImageUtil.GetBitmapFromFile(fileName)
                If oldBm IsNot Nothing AndAlso oldBm IsNot Bm Then ImageUtil.DisposeBitmap(oldBm)
                If Bm Is Nothing Then Exit Sub
                If Image.Zoom = 0 Then Image.Zoom = Math.Min(1 / Bm.Width, 1 / Bm.Height)
            Catch ex As Exception
                ErrorSender.SendError("ClinicalImageViewer - ReloadBitmap", ex, {$"filename: {fileName}"})
            End Try
        End Sub

        Private Sub LoadMetadata()
            Dim imageId As Guid
            Try
                ' A non-Nothing Icvs marks the metadata as loaded. The three queries then run in
                ' parallel, each setting its own property.
                If Icvs IsNot Nothing Then Exit Sub
                imageId = _image.ImageID
                Dim tasks(2) As Task
                tasks(0) = Task.Run(Sub() Icvs = ObjectCrud(Of ImageCalculatedValue).GetList($"ImageID='{imageId}'", Nothing))
                tasks(1) = Task.Run(Sub() Contrasting = ObjectCrud(Of ImageContrasting).GetOne($"ImageID='{imageId}'"))
                tasks(2) = Task.Run(Sub() RegistrationPoints = ObjectCrud(Of ImageRegistrationPoint).GetList($"ImageID='{imageId}'", Nothing))
                Task.WaitAll(tasks)
            Catch ex As Exception
                ErrorSender.SendError("ClinicalImageViewer - LoadMetadata", ex, {$"imageId: {imageId}"})
            End Try
        End Sub

        ''' <summary>
        ''' Unlike ReloadBitmap, the current bitmap is kept when the file is missing or fails to
        ''' load; the old one is disposed only once a replacement exists.
        ''' </summary>
        Private Sub ResetBitmap()
            Dim newBm As Bitmap = Nothing
            Dim fileName As String
            Try
                fileName = Image.GetFileName()
                If fileName IsNot Nothing Then newBm = ImageUtil.GetBitmapFromFile(fileName)
            Catch ex As Exception
                ErrorSender.SendError("ClinicalImageViewer - ResetBitmap", ex)
            End Try
            If newBm Is Nothing Then Exit Sub
            ImageUtil.DisposeBitmap(Bm)
            Bm = newBm
        End Sub

        ''' <summary>
        ''' Deletes the stored contrasting record, then reloads the bitmap from the file.
        ''' </summary>
        Public Sub ResetRoiContrasting()
            If Contrasting IsNot Nothing Then Contrasting.Delete()
            Contrasting = Nothing
            ResetBitmap()
        End Sub

        ''' <summary>
        ''' The fit zoom is the smaller reciprocal of the bitmap sides, and both offsets return to
        ''' zero; nothing happens without an image or bitmap.
        ''' </summary>
        Public Sub ResetZoom()
            If _image Is Nothing OrElse Bm Is Nothing Then Exit Sub
            _image.Zoom = Math.Min(1 / Bm.Width, 1 / Bm.Height)
            _image.X0 = 0
            _image.Y0 = 0
        End Sub

        ''' <summary>
        ''' Only the bitmap is released; the metadata lists and records stay referenced.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            ImageUtil.DisposeBitmap(Bm)
        End Sub
    End Class

End Class
