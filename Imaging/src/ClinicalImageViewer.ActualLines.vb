' Draws the measured "actual line" overlay for the current image and keeps the image-info label's
' text, colour and tooltip in step with the review status of the loaded images. The instance
' wrappers read the current dto and image type from DataManager and pass them to shared overloads.
' The shared DrawActualLine builds one GraphicsPath from the registered points, with a different
' shape for each image type name, then strokes it after applying any transforms. SetImageInfoLabel
' derives one status from all loaded dtos, stores it in ImageReviewState and raises
' ImageReviewStateChanged only when that status differs from the stored one.
Imports DAL
Imports DAL.Models

Partial Public Class ClinicalImageViewer
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    '''     Sets the label content alongside the colour depending on the current review status of the image
    ''' </summary>
    Private Sub SetImageInfoLabel()
        ' Any of these cases shows the placeholder: no DataManager, no dto list, an empty list, or
        ' a current dto without an image. This branch leaves ImageReviewState untouched and raises
        ' no event.
        If DataManager?.Dtos Is Nothing OrElse DataManager.Dtos.Count = 0 OrElse DataManager?.CurrentDto?.Image Is Nothing Then
            lblImageInfo.Text = $"--No Images--{vbCrLf}{DataManager?.ImageType?.Name}"
            lblImageInfo.BackColor = SystemColors.Control
            ToolTip1.SetToolTip(lblImageInfo, "No images to review")
            Return
        End If
        ' The position is 1-based, so ImageIndex 0 with five dtos reads "1 of 5". The date uses
        ' the culture's short date pattern, and the type name goes on the second line.
        lblImageInfo.Text =
            $"{DataManager.ImageIndex + 1} of {DataManager.Dtos.Count} - {DataManager.CurrentDto.Image.Date:d}{vbCrLf}{DataManager.ImageType?.Name}"
        Dim state = ImageReviewStatuses.None
        ' The status covers every loaded image, not just the one being shown, so a single
        ' unreviewed image anywhere marks the label.
        Dim needsReview = DataManager.Dtos.Any(Function(dto) dto.Image.Reviewed = False)
        ' Subtracting Now gives negative spans for past dates, so Max picks the most recent image.
        ' For images taken 3 and 10 days ago the spans are -3 and -10 days; Max is -3 days and the
        ' age below is 3 days.
        Dim mostRecentBirth = DataManager.Dtos.Max(Function(dto) dto.Image.Date - Now)
        Dim mostRecentAge = -mostRecentBirth
        ' With _newImageLimit at Nothing the age is compared with a zero span, so only an image
        ' dated after Now counts as new. With a 7-day limit, an age of 3 days counts as new.
        Dim isNew = (mostRecentAge < If(_newImageLimit, New TimeSpan))
        ' NeedsReview takes priority over IsNew, so recent images only show the new colour once
        ' everything has been reviewed.
        If needsReview Then
            state = ImageReviewStatuses.NeedsReview
        ElseIf isNew Then
            state = ImageReviewStatuses.IsNew
        End If
        ' The still-negative span of the most recent image is what gets humanized, so the "Taken"
        ' text describes the newest image overall, not necessarily the current one.
        Dim statusString = $"Taken {MyDateAndTime.HumanizeTimespan(mostRecentBirth, MyDateAndTime.HumanizeTsOptions.None)}"
        Select Case state
            Case ImageReviewStatuses.NeedsReview
                lblImageInfo.BackColor = NeedsReviewColor
                ToolTip1.SetToolTip(lblImageInfo, $"Image needs reviewing ({statusString})")
            Case ImageReviewStatuses.IsNew
                lblImageInfo.BackColor = NewImageColor
                ToolTip1.SetToolTip(lblImageInfo, $"Image is new ({statusString})")
            Case ImageReviewStatuses.None
                lblImageInfo.BackColor = SystemColors.Control
                ToolTip1.SetToolTip(lblImageInfo, $"Image reviewed ({statusString})")
        End Select
        ' The state is stored before the event is raised, so handlers that read ImageReviewState
        ' see the new value.
        If state = ImageReviewState Then Return
        ImageReviewState = state
        RaiseEvent ImageReviewStateChanged(state)
    End Sub

    ''' <summary>
    ''' Needs both registration points and an image type. It passes a line width of 0, which makes
    ''' the shared overload fall back to ActualLineWidth.
    ''' </summary>
    Private Sub DrawActualLine(ByRef g As Graphics, doPresentationTransform As Boolean,
                      Optional ByVal fileTransform As Drawing2D.Matrix = Nothing)
        If DataManager?.CurrentDto?.RegistrationPoints Is Nothing OrElse DataManager.ImageType Is Nothing Then Return

        DrawActualLine(DataManager.CurrentDto.RegistrationPoints,
            DataManager.ImageType, g, doPresentationTransform, fileTransform, DataManager.CurrentDto, 0)
    End Sub

    ''' <summary>
    ''' The shape is chosen by an exact match on imageType.Name. A name with no case leaves the path
    ''' empty, so nothing visible is drawn. The landmark Point locals start at (0,0), so a landmark
    ''' that is not registered is drawn at the origin in the cases that read it.
    ''' </summary>
    Private Shared Sub DrawActualLine(ByVal irps As List(Of ImageRegistrationPoint),
                                        ByVal imageType As ImageType, ByVal g As Graphics,
                                        ByVal doPresentationTransform As Boolean,
                                        ByVal fileTransform As Drawing2D.Matrix,
                                        Optional ByVal currentDto As ImageDto = Nothing,
                                        Optional ByVal lineWidth As Single = 0)
        Dim state As LineDrawingState = Nothing
        Dim cAnkle, cGreaterTrochanter, cAcromion, cEar As Point
        Dim cGlabella, cSubmentalNotch, cAcromionLeft, cAcromionRight As Point
        Dim cAnkleLeft, cAnkleRight, cASISLeft, cASISRight As Point
        Dim cSacralBaseLeft, cSacralBaseRight, cFemoralHeadRightTop, cFemoralHeadLeftTop As Point
        Try
            state = New LineDrawingState(state)
            If irps Is Nothing Then Return

            Dim gp As New Drawing2D.GraphicsPath
            ' (-1,-1) marks "no start point yet" for the chained cases below. The two full-spine
            ' cases use Point.Empty for this instead.
            state.CurrentPathPoint = New Point(-1, -1)
            ' Only registered points are used, in Ordinal order. That order sets the chaining
            ' sequence, and the index positions used later refer to this filtered list.
            state.RegisteredPoints = irps.Where(Function(irp) irp.Registered).OrderBy(Function(irp) irp.Ordinal).ToList()

            Select Case imageType.Name
                Case "Lateral Cervical"
                    For Each irp As ImageRegistrationPoint In state.RegisteredPoints
                        ' For the first point of a figure this adds a zero-length line from the
                        ' point to itself, which anchors the figure there.
                        If state.CurrentPathPoint.X = -1 Then state.CurrentPathPoint = irp.GetPoint
                        Dim cstep = irp.GetPoint
                        gp.AddLine(state.CurrentPathPoint, cstep)
                        ' Closing the figure joins C1 Posterior Tubercle back to the figure's
                        ' first point. Resetting the marker makes the next registered point begin
                        ' a new figure.
                        If irp.Name = "C1 Posterior Tubercle" Then
                            state.CurrentPathPoint = New Point(-1, -1)
                            gp.CloseFigure()
                        Else
                            state.CurrentPathPoint = cstep
                        End If
                    Next
                Case "Lateral Lumbar"
                    For Each irp As ImageRegistrationPoint In state.RegisteredPoints
                        ' Ordinals 1 and 2 never join the chain. The extra segment after the loop
                        ' is drawn from list positions instead.
                        If irp.Ordinal = 1 Then Continue For
                        If irp.Ordinal = 2 Then Continue For
                        If state.CurrentPathPoint.X = -1 Then state.CurrentPathPoint = irp.GetPoint
                        Dim cstep = irp.GetPoint
                        gp.AddLine(state.CurrentPathPoint, cstep)
                        If irp.Name = "S1 Posterior Inferior" Then
                            state.CurrentPathPoint = New Point(-1, -1)
                            gp.CloseFigure()
                        Else
                            state.CurrentPathPoint = cstep
                        End If
                    Next
                    ' Indexes 2 and 4 are the third and fifth registered points, not ordinals 2
                    ' and 4, so an unregistered earlier point shifts which pair is joined. Count >
                    ' 4 guarantees index 4 exists.
                    If state.RegisteredPoints.Count > 4 Then
                        gp.StartFigure()
                        gp.AddLine(state.RegisteredPoints(2).GetPoint, state.RegisteredPoints(4).GetPoint)
                    End If
                Case "Lateral Thoracic"
                    Dim cT10PosteriorInferior, cT3PosteriorSuperior As Point
                    For Each irp As ImageRegistrationPoint In state.RegisteredPoints
                        Select Case irp.Name
                            Case "T10 Posterior Inferior"
                                cT10PosteriorInferior = irp.GetPoint
                            Case "T3 Posterior Superior"
                                cT3PosteriorSuperior = irp.GetPoint
                        End Select
                    Next
                Case "AP Cervico-Thoracic"
                    ' CollectLandmarkPoints must run first so the spinous properties are filled.
                    ' The list runs from L2 up through the thoracic and cervical levels to the
                    ' axis odontoid, and DrawLandmarkPath receives it in that order.
                    state.CollectLandmarkPoints()
                    Dim apCervicoThoracicSpecificLine As New List(Of Point) _
                        (New Point() {state.L2SpinousPoint, state.L1SpinousPoint, state.T12SpinousPoint,
                                      state.T11SpinousPoint, state.T10SpinousPoint, state.T9SpinousPoint, state.T8SpinousPoint,
                                      state.T7SpinousPoint, state.T6SpinousPoint, state.T5SpinousPoint, state.T4SpinousPoint,
                                      state.T3SpinousPoint, state.T2SpinousPoint, state.T1SpinousPoint,
                                      state.C7SpinousPoint, state.C6SpinousPoint, state.C5SpinousPoint,
                                      state.C4SpinousPoint, state.C3SpinousPoint, state.C2SpinousPoint,
                                      state.AxisOdontoidPoint})
                    state.DrawLandmarkPath(gp, apCervicoThoracicSpecificLine)
                Case "AP Lumbo-Pelvic"
                    ' The same pattern, from S2 up to T1 with no cervical levels.
                    state.CollectLandmarkPoints()
                    Dim apLumboPelvicSpecificLine As New List(Of Point) _
                        (New Point() {state.S2SpinousPoint, state.S1SpinousPoint,
                                      state.L5SpinousPoint, state.L4SpinousPoint, state.L3SpinousPoint,
                                      state.L2SpinousPoint, state.L1SpinousPoint, state.T12SpinousPoint,
                                      state.T11SpinousPoint, state.T10SpinousPoint, state.T9SpinousPoint, state.T8SpinousPoint,
                                      state.T7SpinousPoint, state.T6SpinousPoint, state.T5SpinousPoint, state.T4SpinousPoint,
                                      state.T3SpinousPoint, state.T2SpinousPoint, state.T1SpinousPoint})
                    state.DrawLandmarkPath(gp, apLumboPelvicSpecificLine)
                    ' The iliac crest line is added only when neither point equals Point.Empty
                    ' (0,0). StartFigure keeps it from joining the spinous path.
                    If Not (state.IliacCrestLeftPoint.IsEmpty OrElse state.IliacCrestRightPoint.IsEmpty) Then
                        gp.StartFigure()
                        gp.AddLine(state.IliacCrestLeftPoint, state.IliacCrestRightPoint)
                    End If
                Case "Full Spine"
                    ' Covers the whole range, from S2 up to the axis odontoid.
                    state.CollectLandmarkPoints()
                    Dim fullSpine As New List(Of Point) _
                        (New Point() {state.S2SpinousPoint, state.S1SpinousPoint,
                                      state.L5SpinousPoint, state.L4SpinousPoint, state.L3SpinousPoint,
                                      state.L2SpinousPoint, state.L1SpinousPoint, state.T12SpinousPoint,
                                      state.T11SpinousPoint, state.T10SpinousPoint, state.T9SpinousPoint, state.T8SpinousPoint,
                                      state.T7SpinousPoint, state.T6SpinousPoint, state.T5SpinousPoint, state.T4SpinousPoint,
                                      state.T3SpinousPoint, state.T2SpinousPoint, state.T1SpinousPoint,
                                      state.C7SpinousPoint, state.C6SpinousPoint, state.C5SpinousPoint,
                                      state.C4SpinousPoint, state.C3SpinousPoint, state.C2SpinousPoint,
                                      state.AxisOdontoidPoint})
                    state.DrawLandmarkPath(gp, fullSpine)
                Case "Full Spine AP", "Full Spine Lateral"
                    ' A registered point at exactly (0,0) looks like "no start yet", so the point
                    ' after it starts over instead of being joined to it.
                    state.CurrentPathPoint = Point.Empty
                    For Each irp As ImageRegistrationPoint In state.RegisteredPoints
                        ' "Centre Line" is left out. Every other point is joined to the previous
                        ' one in a single open figure, and the first point only sets the start.
                        If irp.Name = "Centre Line" Then Continue For
                        If state.CurrentPathPoint = Point.Empty Then
                            state.CurrentPathPoint = irp.GetPoint
                        Else
                            Dim cstep = irp.GetPoint
                            gp.AddLine(state.CurrentPathPoint, cstep)
                            state.CurrentPathPoint = cstep
                        End If
                    Next
                Case "Ferguson"
                    ' Separate flags are needed because an unregistered landmark's default (0,0)
                    ' cannot be told apart from a real point.
                    Dim hasFemoralHeadLeft = False, hasFemoralHeadRight = False, hasSacralBaseLeft = False, hasSacralBaseRight = False
                    For Each irp As ImageRegistrationPoint In state.RegisteredPoints
                        Select Case irp.Name
                            Case "Femoral Head Left Top"
                                cFemoralHeadLeftTop = irp.GetPoint
                                hasFemoralHeadLeft = True
                            Case "Femoral Head Right Top"
                                cFemoralHeadRightTop = irp.GetPoint
                                hasFemoralHeadRight = True
                            Case "Sacral Base Left"
                                cSacralBaseLeft = irp.GetPoint
                                hasSacralBaseLeft = True
                            Case "Sacral Base Right"
                                cSacralBaseRight = irp.GetPoint
                                hasSacralBaseRight = True
                        End Select
                    Next

                    ' The base line and its extensions are drawn only when all four landmarks are
                    ' registered.
                    If hasFemoralHeadRight = True And hasFemoralHeadLeft = True And hasSacralBaseRight = True And hasSacralBaseLeft = True Then
                        Try
                            gp.AddLine(cSacralBaseLeft, cSacralBaseRight)
                            Dim dif_x, dif_y As Integer
                            ' dif_y is left minus right while dif_x is right minus left, so the
                            ' base line's slope is -dif_y/dif_x. The two extension formulas
                            ' evaluate that line at each femoral head's X. Example: left
                            ' (100,200), right (300,180) gives dif_x 200 and dif_y 20. A left head
                            ' at X 50 gets Y 180+round(20*250/200) = 205, and a right head at X
                            ' 350 gets Y 180-round(20*50/200) = 175.
                            dif_x = cSacralBaseRight.X - cSacralBaseLeft.X
                            dif_y = cSacralBaseLeft.Y - cSacralBaseRight.Y
                            ' A vertical base line would divide by zero, so in that case only the
                            ' base segment itself is drawn.
                            If Not dif_x = 0 Then
                                'Extend the sacral base line to the left femoral head
                                Dim left_femoral_head_line_x As New Point(cFemoralHeadLeftTop.X,
                                    CInt(cSacralBaseRight.Y + Math.Round(dif_y * (cSacralBaseRight.X - cFemoralHeadLeftTop.X) / dif_x)))
                                'Extend the sacral base line to the right femoral head
                                Dim right_femoral_head_line_x As New Point(cFemoralHeadRightTop.X,
                                    CInt(cSacralBaseRight.Y - Math.Round(dif_y * (cFemoralHeadRightTop.X - cSacralBaseRight.X) / dif_x)))

                                'Add the two lines
                                gp.AddLine(left_femoral_head_line_x, cSacralBaseLeft)
                                ' All four points lie on the base line, so the connecting segments
                                ' that GraphicsPath adds between consecutive lines in one figure
                                ' stay on it, and the result reads as one extended line.
                                gp.AddLine(cSacralBaseRight, right_femoral_head_line_x)
                            End If

                        Catch ex As Exception
                            ' Errors here are reported, but the path built so far is still stroked
                            ' below.
                            ErrorSender.SendError("ClinicalImageViewer - DrawActualLine", ex, Nothing)
                        End Try
                    End If
                ' Landmarks missing from the registered set keep their default (0,0).
                Case "AP DPA"
                    For Each irp As ImageRegistrationPoint In state.RegisteredPoints
                        Select Case irp.Name
                            Case "Glabella"
                                cGlabella = irp.GetPoint
                            Case "Submental Notch"
                                cSubmentalNotch = irp.GetPoint
                            Case "ASIS Left"
                                cASISLeft = irp.GetPoint
                            Case "ASIS Right"
                                cASISRight = irp.GetPoint
                            Case "Acromion Left"
                                cAcromionLeft = irp.GetPoint
                            Case "Acromion Right"
                                cAcromionRight = irp.GetPoint
                            Case "Ankle Left"
                                cAnkleLeft = irp.GetPoint
                            Case "Ankle Right"
                                cAnkleRight = irp.GetPoint
                        End Select
                    Next

                    'Calculate coordinates for a bunch of midpoints
                    Dim midpoint_Ankle As New Point
                    ' "/" divides as floating point and the result is narrowed to Integer with
                    ' banker's rounding. X values 101 and 104 give 102.5, which becomes 102; 103
                    ' and 104 give 103.5, which becomes 104.
                    midpoint_Ankle = New Point((cAnkleLeft.X + cAnkleRight.X) / 2, (cAnkleLeft.Y + cAnkleRight.Y) / 2)
                    Dim midpoint_ASIS As New Point
                    midpoint_ASIS = New Point((cASISLeft.X + cASISRight.X) / 2, (cASISLeft.Y + cASISRight.Y) / 2)
                    Dim midpoint_Acromion As New Point
                    midpoint_Acromion = New Point((cAcromionLeft.X + cAcromionRight.X) / 2, (cAcromionLeft.Y + cAcromionRight.Y) / 2)

                    'Draw the lines
                    gp.AddLine(midpoint_Ankle, midpoint_ASIS)
                    ' Starts a new figure, so the ankle-to-ASIS segment and the ASIS-to-glabella
                    ' chain stay separate figures, even though both touch the ASIS midpoint.
                    gp.StartFigure()
                    gp.AddLine(midpoint_ASIS, midpoint_Acromion)
                    gp.AddLine(midpoint_Acromion, cSubmentalNotch)
                    gp.AddLine(cSubmentalNotch, cGlabella)

                    ' The pelvic line is its own figure, so it is not joined to the glabella end
                    ' of the chain.
                    gp.StartFigure()
                    gp.AddLine(cASISLeft, cASISRight)

                    'Draw the shoulder line
                    gp.StartFigure()
                    gp.AddLine(cAcromionLeft, cAcromionRight)
                ' A single open polyline from ankle to trochanter to acromion to ear. Any landmark
                ' not registered stays at (0,0).
                Case "Lateral DPA"
                    For Each irp As ImageRegistrationPoint In state.RegisteredPoints
                        Select Case irp.Name
                            Case "Ankle"
                                cAnkle = irp.GetPoint
                            Case "Greater Trochanter"
                                cGreaterTrochanter = irp.GetPoint
                            Case "Acromion"
                                cAcromion = irp.GetPoint
                            Case "Ear"
                                cEar = irp.GetPoint
                        End Select
                    Next
                    gp.AddLine(cAnkle, cGreaterTrochanter)
                    gp.AddLine(cGreaterTrochanter, cAcromion)
                    gp.AddLine(cAcromion, cEar)
                ' Same landmarks and drawing as "Lateral DPA".
                Case "Lateral DPA with Orthotics"
                    For Each irp As ImageRegistrationPoint In state.RegisteredPoints
                        Select Case irp.Name
                            Case "Ankle"
                                cAnkle = irp.GetPoint
                            Case "Greater Trochanter"
                                cGreaterTrochanter = irp.GetPoint
                            Case "Acromion"
                                cAcromion = irp.GetPoint
                            Case "Ear"
                                cEar = irp.GetPoint
                        End Select
                    Next
                    gp.AddLine(cAnkle, cGreaterTrochanter)
                    gp.AddLine(cGreaterTrochanter, cAcromion)
                    gp.AddLine(cAcromion, cEar)
                ' Same landmarks, midpoints and figures as "AP DPA".
                Case "AP DPA with Orthotics"
                    For Each ip As ImageRegistrationPoint In state.RegisteredPoints
                        Select Case ip.Name
                            Case "Glabella"
                                cGlabella = ip.GetPoint
                            Case "Submental Notch"
                                cSubmentalNotch = ip.GetPoint
                            Case "ASIS Left"
                                cASISLeft = ip.GetPoint
                            Case "ASIS Right"
                                cASISRight = ip.GetPoint
                            Case "Acromion Left"
                                cAcromionLeft = ip.GetPoint
                            Case "Acromion Right"
                                cAcromionRight = ip.GetPoint
                            Case "Ankle Left"
                                cAnkleLeft = ip.GetPoint
                            Case "Ankle Right"
                                cAnkleRight = ip.GetPoint
                        End Select
                    Next

                    'Calculate coordinates for a bunch of midpoints
                    Dim midpoint_Ankle As New Point
                    midpoint_Ankle = New Point((cAnkleLeft.X + cAnkleRight.X) / 2, (cAnkleLeft.Y + cAnkleRight.Y) / 2)
                    Dim midpoint_ASIS As New Point
                    midpoint_ASIS = New Point((cASISLeft.X + cASISRight.X) / 2, (cASISLeft.Y + cASISRight.Y) / 2)
                    Dim midpoint_Acromion As New Point
                    midpoint_Acromion = New Point((cAcromionLeft.X + cAcromionRight.X) / 2, (cAcromionLeft.Y + cAcromionRight.Y) / 2)

                    'Draw the lines
                    gp.AddLine(midpoint_Ankle, midpoint_ASIS)
                    gp.StartFigure()
                    gp.AddLine(midpoint_ASIS, midpoint_Acromion)
                    gp.AddLine(midpoint_Acromion, cSubmentalNotch)
                    gp.AddLine(cSubmentalNotch, cGlabella)

                    gp.StartFigure()
                    gp.AddLine(cASISLeft, cASISRight)

                    'Draw the shoulder line
                    gp.StartFigure()
                    gp.AddLine(cAcromionLeft, cAcromionRight)
            End Select
            ' A lineWidth of 0 selects the shared ActualLineWidth. The pen is disposed when the
            ' Using block ends.
            Using actualPen As New Pen(ActualLineColour, If(lineWidth = 0, ActualLineWidth, lineWidth))
                If doPresentationTransform Then
                    ' If assigning the presentation transform throws, the exception is swallowed
                    ' and drawing goes on with whatever transform g already had.
                    Dim presentationTransform = GetPresentationTransform(currentDto, Nothing)
                    Try
                        g.Transform = presentationTransform
                    Catch
                    End Try
                End If
                ' A supplied file transform replaces the presentation transform rather than
                ' combining with it. Whichever transform is assigned is left on g after this
                ' method returns.
                If Not IsNothing(fileTransform) Then g.Transform = fileTransform
                g.DrawPath(actualPen, gp)
            End Using

            gp.Dispose()
        Catch ex As Exception
            ' A failure anywhere in building or drawing is reported under the same tag as the
            ' Ferguson errors.
            ErrorSender.SendError("ClinicalImageViewer - DrawActualLine", ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors DrawActualLine: it reads the current dto and image type from DataManager and passes
    ''' them to the shared DrawOptimalLine overload.
    ''' </summary>
    Private Sub DrawOptimalLine(ByVal g As Graphics,
                                         doPresentationTransform As Boolean,
                                         Optional ByVal fileTransform As Drawing2D.Matrix = Nothing)
        Dim imageType As ImageType = DataManager.ImageType

        ' The registration points can be Nothing here. As with DrawActualLine, 0 is passed as the
        ' line width.
        DrawOptimalLine(DataManager?.CurrentDto?.RegistrationPoints,
                        g, imageType, doPresentationTransform, fileTransform, DataManager?.CurrentDto, 0)
    End Sub

End Class
