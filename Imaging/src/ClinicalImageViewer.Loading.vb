' Loads clinical images into the viewer and draws them. Each ShowImage variant builds an Images
' query and passes it through ShowImageCommon to a background worker, which prepares DataManager's
' image DTOs. DataManager's ImageChanged event then starts a second worker that loads the current
' bitmap and metadata, and RenderBitmap runs once it finishes. A request that arrives while a
' worker is busy is queued in _reLoadImagesReq or _reRunLoadBitmap, so only the latest one runs
' next. Mouse handlers pan, zoom, drive the contrast and brightness trackbars, or draw a region
' box that is saved as an ImageContrasting record. Painting rotates the bitmap about its centre,
' then zooms and offsets it.
Imports System.Drawing.Drawing2D
Imports DAL.Models
Imports Imaging.Imaging

Partial Public Class ClinicalImageViewer
	Inherits System.Windows.Forms.UserControl

#Region " Initialise Screen "

	''' <summary>
	''' Shows the no-images label centred in the control when status is True and hides it otherwise.
	''' </summary>
	Private Sub ShowNoImagesOfThisTypeMessage(ByVal status As Boolean)

		With noTypeError
			If status = True Then
				' The / operator gives a Double, which is rounded when assigned to Left. For
				' example, a 400-wide control and a 150-wide label give Left 125.
				.Left = (Me.Width - noTypeError.Width) / 2
				.Top = (Me.Height - noTypeError.Height) / 2
				.TextAlign = ContentAlignment.MiddleCenter
				.Visible = True
			Else
				.Visible = False
			End If
		End With

	End Sub

	''' <summary>
	''' Puts the navigation row flush with the bottom edge and the tool-button row directly above it
	''' with 20-pixel gaps. PatientButton takes OptimalButton's X and sits 12 pixels above the
	''' bottom edge.
	''' </summary>
	Private Sub PositionAndSizeObjects()
		Dim y = Height - btnFirst.Height
		PositionControls(New List(Of Control) From {btnFirst, btnPrevious, lblImageInfo, AdjustLabel, OptimalButton, btnNext, btnLast}, y)

		PatientButton.Location = New Point(OptimalButton.Location.X, Height - 12)

		y = Height - btnFirst.Height - btnPan.Height
		PositionControls(New List(Of Control) From {btnPan, btnROIContrast, btnContrastBrightness}, y, 20)
	End Sub

	''' <summary>
	''' Centres a row of controls horizontally at height y. For example, three 30-wide controls with
	''' spacing 20 span 130 pixels, so in a 330-wide viewer they are placed at X 100, 150 and 200.
	''' </summary>
	Private Sub PositionControls(ctrls As List(Of Control), y As Integer, Optional spacing As Integer = 0)
		Dim widthOfControls = ctrls.Sum(Function(ctrl) ctrl.Width) + (ctrls.Count - 1) * spacing
		Dim CenterImageViewer = (Me.Width - widthOfControls) / 2

		Dim ctrlX = CenterImageViewer

		ctrls.ForEach(Sub(ctrl)
						  ctrl.Top = y
						  ctrl.Left = ctrlX
						  ctrlX += ctrl.Width + spacing
					  End Sub)
	End Sub

#End Region

#Region " Image Loading & Informing User "

	''' <summary>
	''' Only one load runs at a time. A request made while the worker is busy replaces any earlier
	''' queued request, and RunWorkerCompleted starts it later.
	''' </summary>
	Private Sub LoadImages(req As ShowImageReq)

		If _bwShowImage.IsBusy Then
			_reLoadImagesReq = req
			Exit Sub
		End If

		SetUiStatus(UiStatuses.Busy)
		_bwShowImage.RunWorkerAsync(req)

	End Sub

	''' <summary>
	''' Runs on the worker thread, so it must not touch controls. The request is echoed in Result
	''' before InitImageDtos does the query work.
	''' </summary>
	Private Sub _bwShowImage_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles _bwShowImage.DoWork
		Dim req = DirectCast(e.Argument, ShowImageReq)
		e.Result = req
		DataManager.InitImageDtos(req)
	End Sub

	''' <summary>
	''' Errors are reported but do not stop the status update. A queued request starts at once and
	''' leaves the status Busy; otherwise the status becomes Empty or Ready depending on whether a
	''' current DTO exists.
	''' </summary>
	Private Sub _bwShowImage_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles _bwShowImage.RunWorkerCompleted
		If e.Error IsNot Nothing Then ErrorSender.SendError("ClinicalImageViewer - bwShowImage", e.Error)

		If _reLoadImagesReq IsNot Nothing Then
			Dim req = _reLoadImagesReq
			_reLoadImagesReq = Nothing
			LoadImages(req)
			Exit Sub
		End If

		SetUiStatus(If(DataManager.CurrentDto Is Nothing, UiStatuses.Empty, UiStatuses.Ready))

	End Sub

	Public Sub ShowImage(ByVal patientId As Guid,
					ByVal imageTypeId As Guid,
					Optional ByVal forceRefresh As Boolean = False,
					 Optional blnShowToolButtons As Boolean = True)
		Try
			Dim Sql As String = String.Format("Select * From Images Where PatientID='{0}' AND ImageTypeID='{1}'", patientId, imageTypeId)
			ShowImageCommon(Sql, blnShowToolButtons, imageTypeId:=imageTypeId)

		Catch ex As Exception
			ErrorSender.SendError("ClinicalImageViewer - ShowImage", ex)
		End Try

	End Sub

	''' <summary>
	''' Saves pending DataManager changes before the image set is replaced. Omitted Guid arguments
	''' arrive as Guid.Empty in the request.
	''' </summary>
	Private Sub ShowImageCommon(ByVal sql As String, showTools As Boolean, Optional firstImageId As Guid = Nothing, Optional imageTypeId As Guid = Nothing)

		DataManager.Save()
		_showToolButtons = showTools

		Dim req As New ShowImageReq With {
			.Sql = sql,
			.FirstImageId = firstImageId,
			.ImageTypeId = imageTypeId
		}

		LoadImages(req)

	End Sub

	''' <summary>
	''' Loads every image of the patient and type, and passes imageId as FirstImageId in the
	''' request.
	''' </summary>
	Public Sub ShowImage(ByVal patientId As Guid, ByVal imageTypeId As Guid,
		ByVal imageId As Guid, ByVal dummyValue As Integer, Optional blnShowToolButtons As Boolean = True)

		Dim sql As String = String.Format("Select * From Images Where PatientID = '{0}' AND ImageTypeID = '{1}'", patientId, imageTypeId)
		ShowImageCommon(sql, blnShowToolButtons, firstImageId:=imageId, imageTypeId:=imageTypeId)

	End Sub

	''' <summary>
	''' The query selects a single image, and no image type is passed, so ImageTypeId is Guid.Empty.
	''' </summary>
	Public Sub ShowImage(ByVal ImageId As Guid, Optional blnShowToolButtons As Boolean = True)
		Dim Sql As String = String.Format("Select * From Images Where ImageID = '{0}'", ImageId)
		ShowImageCommon(Sql, blnShowToolButtons)
	End Sub

	Public Sub ShowImage(imageId As Guid, dummy As Integer, Optional blnShowToolButtons As Boolean = True)
		Dim Sql As String = String.Format("Select * From Images Where ImageID = '{0}'", imageId)
		ShowImageCommon(Sql, blnShowToolButtons)
	End Sub

	Public Sub ShowImage(imageId As Guid, patientId As Guid, imageTypeId As Guid, Optional blnShowToolButtons As Boolean = True)
		' The query selects by image id alone; imageTypeId travels with the request.
		Dim sql = $"Select * From Images Where ImageID = '{imageId}'"
		ShowImageCommon(sql, blnShowToolButtons, imageTypeId:=imageTypeId)
	End Sub

	''' <summary>
	''' Loads the newest N images by Date. A negative count is clamped to 0, so TOP(0) returns no
	''' rows and the viewer ends up Empty.
	''' </summary>
	Public Sub ShowImageRemainingImages(ByVal patientId As Guid, ByVal imageTypeId As Guid, ByVal numberOfRemainingImages As Integer,
										Optional blnShowToolButtons As Boolean = True)

		If numberOfRemainingImages < 0 Then numberOfRemainingImages = 0
		Dim sql As String = String.Format("Select TOP({0}) * From Images Where PatientID='{1}' AND ImageTypeID='{2}' order by Date Desc",
										  numberOfRemainingImages, patientId, imageTypeId)

		ShowImageCommon(sql, blnShowToolButtons)
	End Sub

	Public Sub ShowImageInitialOnly(ByVal patientId As Guid, ByVal imageTypeId As Guid, Optional blnShowToolButtons As Boolean = True)
		' Ascending Date with TOP(1) gives the oldest image of that patient and type.
		Dim sql As String = String.Format("Select TOP(1) * From Images Where PatientID='{0}' AND ImageTypeID='{1}' order by Date", patientId, imageTypeId)
		ShowImageCommon(sql, blnShowToolButtons, imageTypeId:=imageTypeId)
	End Sub

	''' <summary>
	''' Counts the rows and then takes count−1 of them newest first, which leaves out the oldest.
	''' For example, 5 rows give TOP(4). A count of 0 is raised to 1 so that the query becomes
	''' TOP(0), not TOP(-1).
	''' </summary>
	Public Sub ShowImageExceptInitial(ByVal patientId As Guid, ByVal imageTypeId As Guid,
									  Optional blnShowToolButtons As Boolean = True)
		Dim where As String = String.Format("PatientID='{0}' AND ImageTypeID='{1}'", patientId, imageTypeId)
		Dim CountOfRecords As Integer = DAL.DatabaseUtils.ExecuteScalarAsInteger(String.Format("select count(*) from Images Where {0}", where))
		If CountOfRecords = 0 Then CountOfRecords = 1

		Dim sql As String = String.Format("Select TOP({0}) * From Images Where {1} order by Date Desc", CountOfRecords - 1, where)

		ShowImageCommon(sql, blnShowToolButtons, imageTypeId:=imageTypeId)
	End Sub

	''' <summary>
	''' Can be raised from a worker thread, so the label update, bitmap load and event are sent
	''' through Parent's thread. If there is no Parent or it is disposed, nothing runs.
	''' </summary>
	Private Sub _dm_ImageChanged() Handles DataManager.ImageChanged
		InvokeSub(Parent, Sub()
							  SetImageInfoLabel()
							  LoadBitmapInBackground()
							  RaiseEventImageChanged()
						  End Sub)
	End Sub

	''' <summary>
	''' Runs the action directly when already on src's thread; otherwise it is queued with
	''' BeginInvoke and this call returns without waiting. If posting throws, the exception is
	''' caught and the action does not run.
	''' </summary>
	Public Sub InvokeSub(src As Control, a As Action)

		If src Is Nothing OrElse src.Disposing OrElse src.IsDisposed Then Exit Sub

		If src.InvokeRequired Then
			Try
				src.BeginInvoke(New MethodInvoker(Sub() a.Invoke()))
			Catch ex As Exception
				Dim msg = ex.Message
			End Try
		Else
			a.Invoke()
		End If
	End Sub

#End Region

#Region " Bitmap Loading & Rendering "

	''' <summary>
	''' Passes in the DTO that is current at start time. While the worker is busy, only a flag is
	''' set, so rapid navigation ends with one extra load of whichever DTO is current when the
	''' worker finishes.
	''' </summary>
	Private Sub LoadBitmapInBackground()
		If _bwLoadBitmap.IsBusy Then
			_reRunLoadBitmap = True
		Else
			_reRunLoadBitmap = False
			_bwLoadBitmap.RunWorkerAsync(DataManager.CurrentDto)
		End If
	End Sub

	Private Sub _bwLoadBitmap_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles _bwLoadBitmap.DoWork
		Dim dto As ImageDto = e.Argument
		' The DTO is Nothing when the image set is empty.
		If dto IsNot Nothing Then dto.LoadBitmapAndMetadata()
	End Sub

	Private Sub _bwLoadBitmap_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles _bwLoadBitmap.RunWorkerCompleted
		' The rerun check comes first, so a bitmap for an image that is no longer current is never
		' rendered.
		If _reRunLoadBitmap Then
			LoadBitmapInBackground()
			Exit Sub
		End If

		If e.Error Is Nothing Then
			RenderBitmap()
			RaiseEvent RenderComplete()
		Else
			ErrorSender.SendError("ClinicalImageViewer - _bwLoadBitmap_RunWorkerCompleted", e.Error)
		End If
	End Sub

	''' <summary>
	''' Contrasting mode, when not dragging, shows HSplit and enables tmrChangeCursor; every other
	''' case disables the timer. Other _mouseAction values leave the cursor unchanged.
	''' </summary>
	Private Sub ChangeCursor()
		Select Case _mouseAction
			Case MouseActions.Contrasting
				If _dragging Then
					Cursor = Cursors.NoMove2D
					tmrChangeCursor.Enabled = False
				Else
					Cursor = Cursors.HSplit
					tmrChangeCursor.Enabled = True
				End If
			Case MouseActions.Panning
				tmrChangeCursor.Enabled = False
				Cursor = Cursors.Hand
			Case MouseActions.RoiContrast
				tmrChangeCursor.Enabled = False
				Cursor = Cursors.Cross
		End Select
	End Sub

	''' <summary>
	''' Works only in Ready state. The tick position for contrast deltas is recorded before the
	''' button check, so a non-left click can still set _shiftClicked without starting a drag.
	''' </summary>
	Private Sub Panel1_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
		Try
			If _uiStatus <> UiStatuses.Ready Then
				Exit Sub
			End If
			_mouseMoveTickerX = e.X
			_mouseMoveTickerY = e.Y

			If (Control.ModifierKeys And Keys.Shift) = Keys.Shift OrElse _mouseAction = MouseActions.RoiContrast Then
				_shiftClicked = True
			End If

			Dim ptStart As New Point
			ptStart.X = e.X
			ptStart.Y = e.Y

			If e.Button <> MouseButtons.Left Then
				Exit Sub
			End If

			_ptDragStart = ptStart

			_boxStart = New Point(e.X, e.Y)

			' CurrentDto is read without a null check; Ready is only set when a current DTO
			' existed at load completion. Panning offsets are measured from this start point.
			_ptImageStart = New Point(DataManager.CurrentDto.LocalX0, DataManager.CurrentDto.LocalY0)
			_dragging = True
			_moved = False

		Catch ex As Exception
			ErrorSender.SendError("ClinicalImageViewer - Panel1_MouseDown", ex)
		End Try
	End Sub

	''' <summary>
	''' Shift or ROI mode tracks the box corner, Panning moves the image, and any other mode adjusts
	''' the trackbars.
	''' </summary>
	Private Sub Panel1_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
		If _dragging = True Then

			If _shiftClicked Then

				_boxEnd = New Point(e.X, e.Y)

			ElseIf _mouseAction = MouseActions.Panning Then
				Dim ptCurrent As New Point
				ptCurrent.X = e.X
				ptCurrent.Y = e.Y

				' Recomputed from the drag start on every move rather than added step by step, so
				' rounding does not build up. The result is scaled by the control's dimensions
				' before it is stored.
				DataManager.CurrentDto.Image.X0 = ((_ptImageStart.X + (e.X - _ptDragStart.X)) - DataManager.CurrentDto.XOffset) / Height
				DataManager.CurrentDto.Image.Y0 = (_ptImageStart.Y + (e.Y - _ptDragStart.Y)) / Width
				_moved = True

			Else
				' Moving left raises brightness and moving up raises contrast. For example, value
				' 10, ticker 200 and mouse X 190 give 20. A step that would leave the range is
				' skipped, not clamped.
				If (trkbarBrightness.Value + _mouseMoveTickerX - e.X) <= trkbarBrightness.Maximum And (trkbarBrightness.Value + _mouseMoveTickerX - e.X) >= trkbarBrightness.Minimum Then
					trkbarBrightness.Value += _mouseMoveTickerX - e.X
				End If

				If (trkbarContrast.Value + _mouseMoveTickerY - e.Y) <= trkbarContrast.Maximum And (trkbarContrast.Value + _mouseMoveTickerY - e.Y) >= trkbarContrast.Minimum Then
					trkbarContrast.Value += _mouseMoveTickerY - e.Y
				End If

				_mouseMoveTickerX = e.X
				_mouseMoveTickerY = e.Y
			End If
			Invalidate()

		End If
	End Sub

	Private Sub Panel1_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp

		' Needs a current DTO, because the coordinate conversion reads its bitmap and rotation.
		If DtoInvalidOrEmpty() Then Exit Sub

		Try

			_boxEnd = New Point(e.X, e.Y)

			Dim rotate As Matrix = GetFullTransform()

			Dim conv As New Coordinates.Conversion(DataManager.CurrentDto.Bm, rotate, DataManager.CurrentDto.Image.Rotation)

			If _shiftClicked Then
				' All four screen corners of the box are mapped, because after rotation the box's
				' bitmap extent is not given by two opposite corners alone.
				Dim p1 = conv.ConvertMouseCoordsToBitmapCoords(New Point(_boxStart.X, _boxStart.Y))
				Dim p2 = conv.ConvertMouseCoordsToBitmapCoords(New Point(_boxStart.X, _boxEnd.Y))
				Dim p3 = conv.ConvertMouseCoordsToBitmapCoords(New Point(_boxEnd.X, _boxStart.Y))
				Dim p4 = conv.ConvertMouseCoordsToBitmapCoords(New Point(_boxEnd.X, _boxEnd.Y))

				Dim roi As New RegionOfInterest(p1, p2, p3, p4)

				If Not roi.ApplyContrastToImageUsingRoi(DataManager.CurrentDto.Bm) Then
					ResetContrastBrightness()
				End If

				Dim contrast = DataManager.CurrentDto.Contrasting
				If contrast Is Nothing Then
					contrast = New ImageContrasting
					With contrast
						.ImageContrastID = Guid.NewGuid()
						.ImageID = DataManager.CurrentDto.Image.ImageID
						.ImageTypeID = DataManager.CurrentDto.Image.ImageTypeID
					End With
					DataManager.CurrentDto.Contrasting = contrast
				End If

				With contrast
					' The code takes the end X from p2, which is at the start X and end Y on
					' screen, and the end Y from p3, because at a quarter turn the screen axes map
					' onto the opposite bitmap axes.
					Select Case DataManager.CurrentDto.Image.Rotation
						Case 90, 270
							.StartX = p1.X
							.StartY = p1.Y
							.EndX = p2.X
							.EndY = p3.Y
						Case Else
							.StartX = p1.X
							.StartY = p1.Y
							.EndX = p3.X
							.EndY = p2.Y
					End Select
				End With

				contrast.Save(True)

			End If

			_dragging = False

			Dim ptEnd As New Point
			ptEnd.X = e.X
			ptEnd.Y = e.Y

			If _moved Then
				_moved = False
			End If

			_shiftClicked = False

			' The next paint then takes the plain DrawImage branch, which skips the colour matrix,
			' and RenderImage clears the flag afterwards.
			If _mouseAction = MouseActions.Contrasting Then
				_isFinishedContrasting = True
			End If

			Invalidate()

		Catch ex As Exception
			' Drag state is reset here too, so a failed conversion does not leave the control
			' stuck in a drag or drawing a box.
			_dragging = False
			_shiftClicked = False
			ErrorSender.SendError("ClinicalImageViewer - Panel1_MouseUp", ex)
			Invalidate()
		End Try

	End Sub

	Private Sub Panel1_MouseWheel(sender As Object, e As MouseEventArgs) Handles Me.MouseWheel
		Try
			If _uiStatus = UiStatuses.Busy Then Exit Sub

			If DataManager?.CurrentDto?.Bm Is Nothing OrElse
					DataManager?.CurrentDto?.Image Is Nothing Then Exit Sub

			' Ctrl gives fine steps of 2% per notch; otherwise each notch is 20%.
			Dim ratio = If((Control.ModifierKeys And Keys.Control) = Keys.Control, 1.02D, 1.2D)
			' e.Delta / 120 is a Double, and assigning it to an Integer rounds it to even. A delta
			' of 60 gives 0 and exits; 180 gives 2 notches.
			Dim clicks As Integer = Math.Abs(e.Delta / 120)
			If clicks = 0 Then Exit Sub

			Dim zoomIn As Boolean = e.Delta > 0

			With DataManager.CurrentDto
				Dim originalZoom = .Image.Zoom
				' For example, zoom 1 scrolled in by one notch becomes 1.2, and on a 1000-wide
				' bitmap X0 changes by 1000×(1−1.2)/2, which is −100, to offset the growth.
				.Image.Zoom = originalZoom * If(zoomIn, ratio, 1 / ratio) ^ clicks
				.Image.X0 += (.Bm.Width * (originalZoom - .Image.Zoom) / 2)
				.Image.Y0 += (.Bm.Height * (originalZoom - .Image.Zoom) / 2)
			End With

			Invalidate()
		Catch ex As Exception
			ErrorSender.SendError("ClinicalImageViewer - Panel1_MouseWheel", ex)
		End Try
	End Sub

#End Region

	''' <summary>
	''' Passes DataManager's current index to listeners.
	''' </summary>
	Private Sub RaiseEventImageChanged()
		RaiseEvent ImageChanged(DataManager.ImageIndex)
	End Sub

	''' <summary>
	''' Navigation only moves DataManager; the ImageChanged handler it triggers does the label
	''' update, bitmap load and event.
	''' </summary>
	Private Sub btnFirst_Click(sender As System.Object, e As System.EventArgs) Handles btnFirst.Click
		DataManager.MoveFirst()
	End Sub

	Private Sub btnPrevious_Click(sender As System.Object, e As System.EventArgs) Handles btnPrevious.Click
		DataManager.MovePrevious()
	End Sub

	Private Sub btnNext_Click(sender As System.Object, e As System.EventArgs) Handles btnNext.Click
		DataManager.MoveNext()
	End Sub

	Private Sub btnLast_Click(sender As System.Object, e As System.EventArgs) Handles btnLast.Click
		DataManager.MoveLast()
	End Sub

	''' <summary>
	''' Sent to this control's thread because it is called from worker completion. No DTO gives a
	''' blank repaint, and a DTO without a bitmap shows the missing-image picture. Any exception
	''' disables the context menu.
	''' </summary>
	Public Sub RenderBitmap()
		InvokeSub(Me, Sub()
						  Try
							  If DataManager.CurrentDto Is Nothing Then
								  Invalidate()
								  Exit Sub
							  ElseIf DataManager.CurrentDto.Bm Is Nothing Then
								  picMissingImage.Visible = True
								  Invalidate()
								  Exit Sub
							  Else
								  picMissingImage.Visible = False
								  DoRoiContrasting()
								  EnableContextMenu()
								  SetContextMenuAndLabelButtonsFromDto()
								  Invalidate()
							  End If
						  Catch ex As Exception
							  DisableContextMenu()
						  End Try
					  End Sub)
	End Sub

	''' <summary>
	''' Reapplies the saved region contrast to the loaded bitmap; if the region cannot be applied,
	''' contrast and brightness are reset.
	''' </summary>
	Private Sub DoRoiContrasting()

		Try

			If _uiStatus <> UiStatuses.Ready Then
				Exit Sub
			End If

			Dim contrastDtos As ImageContrasting = DataManager.CurrentDto.Contrasting
			If contrastDtos Is Nothing Then
				Exit Sub
			End If


			Dim roi As New RegionOfInterest(contrastDtos.GetP1(), contrastDtos.GetP2(), contrastDtos.GetP3(), contrastDtos.GetP4())

			If Not roi.ApplyContrastToImageUsingRoi(DataManager.CurrentDto.Bm) Then
				ResetContrastBrightness()
			End If

		Catch ex As Exception
			ErrorSender.SendError("ClinicalImageViewer - DoROIContrasting", ex)
		End Try
	End Sub

	Private Sub SetContrastBrightnessTrkFromDto()
		Try
			If _uiStatus <> UiStatuses.Ready Then
				Exit Sub
			End If

			' Clamps a stored value into the given range before it reaches the trackbar. For
			' example, a stored contrast of 130 sets 100.
			Dim getMinOrMaxIfPassesThreshholds = Function(i As Integer, min As Integer, max As Integer)
													 If i < min Then Return min
													 If i > max Then Return max
													 Return i
												 End Function

			trkbarContrast.Value = getMinOrMaxIfPassesThreshholds(DataManager.CurrentDto.Image.Contrast, -100, 100)
			trkbarBrightness.Value = getMinOrMaxIfPassesThreshholds(DataManager.CurrentDto.Image.Brightness, -150, 150)
		Catch ex As Exception
			ErrorSender.SendError("ClinicalImageViewer - InitialiseContrastBrightness", ex)
		End Try
	End Sub

	''' <summary>
	''' Brightness scales red, green and blue by e^(value/100), so 0 keeps them unchanged and 100
	''' gives about 2.718. Contrast is added as value/255 to each channel, so 51 adds 0.2.
	''' </summary>
	Private Function GetContrastBrightnessMatrix() As System.Drawing.Imaging.ColorMatrix

		Const valueDivider As Single = 255
		Dim iContrast As Single = trkbarContrast.Value / valueDivider
		Dim iBrightness As Single = Math.Exp(trkbarBrightness.Value / 100.0F) * 1

		Dim matrix As New System.Drawing.Imaging.ColorMatrix(New Single()() _
			{New Single() {iBrightness, 0, 0, 0, 0},
			 New Single() {0, iBrightness, 0, 0, 0},
			 New Single() {0, 0, iBrightness, 0, 0},
			 New Single() {0, 0, 0, 1, 0},
			 New Single() {iContrast, iContrast, iContrast, 1, 1}})

		Return matrix

	End Function

	Protected Overrides Sub OnPaint(e As System.Windows.Forms.PaintEventArgs)
		RenderImage(e.Graphics, True)
	End Sub

	Private Function DtoInvalidOrEmpty() As Boolean
		Return DataManager?.CurrentDto Is Nothing
	End Function

	''' <summary>
	''' The colour matrix is used only in Contrasting mode before a drag finishes; other paints draw
	''' the raw bitmap. Overlays are drawn afterwards with the full transform still set.
	''' </summary>
	Public Sub RenderImage(ByRef g As Graphics, doPresentationTransform As Boolean,
							Optional fileTransform As Matrix = Nothing, Optional imageTransform As Matrix = Nothing)
		Try
			g.Clear(SystemColors.Control)

			Dim bm As Bitmap = DataManager?.CurrentDto?.Bm
			If bm Is Nothing Then Exit Sub
			g.SmoothingMode = SmoothingMode.AntiAlias

			Using ia As New System.Drawing.Imaging.ImageAttributes
				ia.SetColorMatrix(GetContrastBrightnessMatrix())

				If _mouseAction = MouseActions.Contrasting AndAlso
					_isFinishedContrasting = False Then

					g.Transform = GetFullTransform()

					g.DrawImage(bm, New Rectangle(0, 0, bm.Width, bm.Height),
										 0,
										 0,
										 bm.Width,
										 bm.Height,
										 GraphicsUnit.Pixel,
										 ia)
				Else
					g.Transform = GetFullTransform()
					g.DrawImage(bm, 0, 0)
				End If

			End Using

			' Cleared after every paint, so the unadjusted draw after a contrast drag happens only
			' once.
			_isFinishedContrasting = False


			If _showActualLine Then DrawActualLine(g, doPresentationTransform, fileTransform)
			If _showOptimalLine Then DrawOptimalLine(g, doPresentationTransform, fileTransform)
			If mnuShowMeasurements.Checked Then DrawMeasuments(g)
			If _shiftClicked Then DrawBox(g)
		Catch ex As Exception
			' A paint that fails with this message is dropped without reporting, and the next
			' Invalidate redraws.
			If ex.Message.Contains("Bitmap region is already locked") Then
				Exit Sub
			End If
			ErrorSender.SendError("ClinicalImageViewer - RenderImage", ex)
		End Try
	End Sub

	''' <summary>
	''' Draws the selection in screen pixels by switching to a fresh matrix and restoring the saved
	''' transform afterwards. The corners are ordered so the width and height are never negative.
	''' </summary>
	Private Sub DrawBox(ByRef g As Graphics)

		If IsNothing(_boxEnd) OrElse IsNothing(_boxStart) Then Exit Sub

		Dim identity = g.Transform.Clone

		g.Transform = New Matrix

		If _boxStart.X < _boxEnd.X Then
			If _boxStart.Y < _boxEnd.Y Then
				g.DrawRectangle(Pens.Black, _boxStart.X, _boxStart.Y, _boxEnd.X - _boxStart.X, _boxEnd.Y - _boxStart.Y)
			Else
				g.DrawRectangle(Pens.Black, _boxStart.X, _boxEnd.Y, _boxEnd.X - _boxStart.X, _boxStart.Y - _boxEnd.Y)
			End If
		Else
			If _boxStart.Y < _boxEnd.Y Then
				g.DrawRectangle(Pens.Black, _boxEnd.X, _boxStart.Y, _boxStart.X - _boxEnd.X, _boxEnd.Y - _boxStart.Y)
			Else
				g.DrawRectangle(Pens.Black, _boxEnd.X, _boxEnd.Y, _boxStart.X - _boxEnd.X, _boxStart.Y - _boxEnd.Y)
			End If
		End If

		g.Transform = identity

	End Sub

	''' <summary>
	''' The rotation about the bitmap centre comes first, then zoom and the offset are appended.
	''' When there is no bitmap, the rotation is Nothing and the presentation step starts from a new
	''' matrix.
	''' </summary>
	Private Function GetFullTransform() As Matrix
		Dim rotateTx = GetRotateTransform(DataManager.CurrentDto)
		Return GetPresentationTransform(DataManager.CurrentDto, rotateTx)
	End Function

	Private Function GetRotateTransform(ByVal dto As ImageDto) As Matrix
		Dim bm As Bitmap = dto.Bm
		If bm Is Nothing Then Return Nothing

		Dim rotate As Double = dto.Image.Rotation
		' Converting to Point rounds to even, so a 101-pixel width gives a centre X of 50.
		Dim pt As New Point((bm.Width / 2.0F), (bm.Height / 2.0F))
		Dim mat As New Matrix
		mat.RotateAt(CType(rotate, Single), pt)

		Return mat
	End Function

	''' <summary>
	''' Appending puts scaling after any earlier rotation and the translation last. Without a DTO,
	''' the result is the identity.
	''' </summary>
	Private Shared Function GetPresentationTransform(currentDto As ImageDto, Optional m As Matrix = Nothing) As Matrix
		If m Is Nothing Then m = New Matrix
		If currentDto Is Nothing Then
			m.Scale(1, 1)
			m.Translate(0, 0, MatrixOrder.Append)
		Else
			With currentDto
				m.Scale(.LocalZoom, .LocalZoom, MatrixOrder.Append)
				m.Translate(.LocalX0, .LocalY0, MatrixOrder.Append)
			End With
		End If
		Return m
	End Function

End Class
