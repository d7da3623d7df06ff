' Draws guide lines for each image type over registered anatomical points, and builds and paints a
' plain-text measurements table for the viewer. DrawOptimalLine resolves each named point through
' a local lookup. That lookup returns an (Integer.MinValue, Integer.MinValue) sentinel for a
' missing or unregistered point, and the sentinel is checked before any geometry is built. Each
' finished GraphicsPath goes to a callback that draws it and then disposes the path and pen.
' BuildMeasurementsTable fills _measurementsText from DataManager's calculated values and Dtos,
' and DrawMeasuments paints that text, so the table must be rebuilt before drawing to show current
' values.
Imports System.Runtime.InteropServices

Imports DAL
Imports DAL.Models
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports QRCoder
Imports System.Drawing.Printing
Imports System.Text
Imports System.IO


Partial Public Class ClinicalImageViewer
    Inherits UserControl


    ''' <summary>
    ''' Draws the appropriate optimal line for this Image Type
    ''' </summary>
    ''' <param name="irps"></param>
    ''' <param name="g"></param>
    ''' <param name="doPresentationTransform">Only when printing, need to know whether we're transforming the points or not when found </param>
    ''' <param name="fileTransform">Only relevant when printing this image, this is the transformation matrix for the image file</param>
    ''' <param name="currentDto">Dto used to locate the focused point. i.e. the Cross shortcut to draw last points on</param>
    ''' <remarks></remarks>
    Private Shared Sub DrawOptimalLine(irps As List(Of ImageRegistrationPoint), _
                                g As Graphics, _
                                imageType As ImageType, _
                                Optional ByVal doPresentationTransform As Boolean = False, _
                                Optional ByVal fileTransform As Matrix = Nothing, _
                                Optional ByVal currentDto As ImageDto = Nothing, _
                                Optional ByVal lineWidth As Single = 0)
        ' Any exception while building or drawing is caught below and reported with the image ID,
        ' so a failure stops the rest of this call's drawing instead of reaching the caller.
        Try
            ' NOTE This check assumes that all the points are not there if at least one shortcut is removed (completely)
            If irps Is Nothing Then Return
            ' True when no point in the list is the (MinValue, MinValue) sentinel that getPoint
            ' returns for a missing or unregistered shortcut; an empty list counts as existing.
            Dim pointExists = Function(points As List(Of Point)) Not points.Any(Function(p) p.X = Integer.MinValue AndAlso p.Y = Integer.MinValue)
            Dim getPoint = Function(shortcutName As String) As Point
                               ' Names match case-insensitively; SingleOrDefault throws when two
                               ' points share a name, and the outer Catch reports it.
                               Dim irp = irps.SingleOrDefault(Function(i) String.Equals(i.Name, shortcutName, System.StringComparison.InvariantCultureIgnoreCase))

                               If irp IsNot Nothing AndAlso irp.Registered Then
                                   ' When the current Dto's focused shortcut is this point and the
                                   ' Dto carries its own IRP, that IRP's point replaces the stored
                                   ' one, so the line follows the point held by the Dto.
                                   If currentDto IsNot Nothing AndAlso irp.Name = currentDto.FocusedShortcutName AndAlso Not currentDto.IRP Is Nothing Then Return currentDto.IRP.GetPoint()
                                   Return irp.GetPoint()
                               End If
                               Return New Point(Integer.MinValue, Integer.MinValue)
                           End Function
            ' Closes the last figure and then draws it. The path is disposed at the end, so a path
            ' must not be reused after it is passed here.
            Dim addLineToShapePath = Sub(gp As System.Drawing.Drawing2D.GraphicsPath, pen As System.Drawing.Pen)
                                         gp.CloseFigure()
                                         g.DrawPath(pen, gp)
                                         If doPresentationTransform Then gp.Transform(g.Transform)
                                         If fileTransform IsNot Nothing Then gp.Transform(fileTransform)
                                         gp.Dispose()
                                     End Sub
            ' OptimalLineState makes the optimal (blue) and special (yellow) pens and the DPA plumb
            ' line paths. Each pen is disposed once its path is drawn.
            Dim lineState As New OptimalLineState With {
                .GetPointByName = AddressOf getPoint.Invoke,
                .AreBothRegistered = AddressOf pointExists.Invoke,
                .RenderContext = New OptimalLineContext With {.LineWidth = lineWidth},
                .DrawPathCallback = Sub(gp As GraphicsPath, pen As Pen)
                                        addLineToShapePath(gp, pen)
                                        pen.Dispose()
                                    End Sub}
            ' The DPA cases take their paths from lineState; these delegates only defer building
            ' the path until the matching case runs.
            Dim makeLinesShape As Func(Of GraphicsPath) = AddressOf lineState.BuildShoulderHipPath
            Dim makeLineShape As Func(Of GraphicsPath) = AddressOf lineState.BuildAnkleLinePath
            Dim addDefaultLineToShapePath = Sub(gp As System.Drawing.Drawing2D.GraphicsPath) lineState.DrawOptimalLineShape(gp)
            Dim addLineShapePath = Sub(gp As System.Drawing.Drawing2D.GraphicsPath) lineState.DrawSpecialLine(gp)
            ' A null imageType gives a null name, which matches no case, so nothing is drawn;
            ' unlisted type names also draw nothing.
            Select Case imageType?.Name
                Case "Lateral Cervical"
                    ' Both cervical sub-shapes share this one path, and it is handed to the drawer
                    ' even when neither point pair exists.
                    Dim posteriorShapePath = New GraphicsPath()

                    ' Draw the Anterior line if we have the points to do so
                    Dim c1PostT = getPoint("C1 Posterior Tubercle")
                    Dim c1AntT = getPoint("C1 Anterior Tubercle")
                    If pointExists(New List(Of Point) From {c1PostT, c1AntT}) Then
                        Dim pointDistance = Distance(c1PostT, c1AntT)
                        Dim degree As Single = 0.5009095
                        Dim newPointX As Point

                        ' The line starts at C1 Posterior Tubercle, is as long as the C1 tubercle
                        ' span, and runs left and up (both X and Y decrease) at the fixed angle;
                        ' e.g. a distance of 100 ends about 88 left and 48 up.
                        newPointX = New Point(c1PostT.X - pointDistance * Math.Cos(degree), c1PostT.Y - pointDistance * Math.Sin(degree))

                        posteriorShapePath.AddLine(c1PostT, newPointX)

                        posteriorShapePath.CloseFigure()
                    End If

                    ' Draw the Posterior line if we have the points to do so
                    Dim c7PostI = getPoint("C7 Posterior Inferior")
                    Dim c2PostS = getPoint("C2 Posterior Superior")
                    If pointExists(New List(Of Point) From {c7PostI, c2PostS}) Then
                        Dim spanAngle As Single = ToRadians(42) '//Angle between lines
                        Dim lineLength As Single = Distance(c7PostI, c2PostS)
                        ' Example: a C7–C2 distance of 200 with a 42° span gives half-length 100,
                        ' tan(10.5°)≈0.185 and 1/tan(21°)≈2.605, so the radius is about 279.
                        Dim radius As Single = (lineLength / 2) * (Math.Tan(spanAngle / 4) + (1 / Math.Tan(spanAngle / 2)))

                        Dim size As New Size((radius * 2), (radius * 2))
                        ' This point becomes the top-left corner of the arc's bounding square:
                        ' slightly left of C7, and above it by half the C7–C2 distance plus the
                        ' radius. Only C2's distance, not its direction, shapes the arc.
                        Dim midpoint As New Point((c7PostI.X - (lineLength / 2) * Math.Tan(spanAngle / 4)), c7PostI.Y - (lineLength / 2) - radius)

                        Dim firstRect As New Rectangle(midpoint, size)
                        ' GDI+ angles are degrees clockwise from the positive X axis, so the arc
                        ' starts at 159° and sweeps 42° to 201°, the left side of the circle,
                        ' symmetric about 180°.
                        posteriorShapePath.AddArc(firstRect, ToDegrees(Math.PI - (spanAngle / 2)), ToDegrees(spanAngle))

                    End If

                    addDefaultLineToShapePath(posteriorShapePath)

                Case "Lateral Lumbar"
                    Dim posteriorLinesShapePath = New GraphicsPath()

                    ' Draw the Posterior parallel line
                    Dim s1AntS = getPoint("S1 Anterior Superior")   '// base with length of line
                    Dim s1PostS = getPoint("S1 Posterior Superior") '//base with angle of line
                    If pointExists(New List(Of Point) From {s1AntS, s1PostS}) Then
                        Dim pointDistance As Single = Distance(s1AntS, s1PostS)
                        Dim degree = ToRadians(40)
                        ' Screen Y grows downward, so adding the sine puts the end point left of
                        ' and below S1 Posterior Superior, 40° under horizontal, at the length of
                        ' the S1 endplate.
                        Dim newPointX = New Point(s1PostS.X - pointDistance * Math.Cos(degree), s1PostS.Y + pointDistance * Math.Sin(degree))
                        posteriorLinesShapePath.AddLine(s1PostS, newPointX)
                        posteriorLinesShapePath.CloseFigure()

                    End If


                    '// Draw the Parallel Lines 2nd Line 
                    Dim s1PostI = getPoint("S1 Posterior Inferior")
                    Dim t12PostI = getPoint("T12 Posterior Inferior")
                    If pointExists(New List(Of Point) From {t12PostI, s1PostS, s1PostI}) Then
                        '//Get the Perpendicular between first base and point
                        Dim PerpPoint = New Point()
                        ' PerpPoint takes S1 Posterior Inferior's X and is placed above S1
                        ' Posterior Superior so that its distance from that point equals the S1
                        ' Posterior Superior–T12 Posterior Inferior distance, by Pythagoras on the
                        ' horizontal offset.
                        PerpPoint.X = s1PostI.X
                        Dim lengthSquare = CSng(Math.Pow((s1PostS.X - t12PostI.X), 2) + (Math.Pow((s1PostS.Y - t12PostI.Y), 2)))
                        PerpPoint.Y = s1PostS.Y - Math.Sqrt(lengthSquare - Math.Pow((s1PostS.X - PerpPoint.X), 2))
                        '//Calculate the angle to rotate from that line
                        Dim degree = CSng(Math.Atan((PerpPoint.X - s1PostS.X) / -(PerpPoint.Y - s1PostS.Y)))
                        '//Add the rotation. In dicom angle is in degree instead of radians
                        degree = degree + ToRadians(18.1)
                        Dim length As Single = CSng(Math.Sqrt((PerpPoint.X - s1PostS.X) ^ 2 + (PerpPoint.Y - s1PostS.Y) ^ 2))
                        ' The curve's offsets scale with that segment length; e.g. a length of 620
                        ' gives scale 2, so the end control point starts 96 below PerpPoint and
                        ' the mid control point 148 left of and 70 above S1 Posterior Superior.
                        Dim scaleFactor = length / 310
                        Dim newStartPoint = PerpPoint
                        Dim newEndPoint = New Point(newStartPoint.X, newStartPoint.Y + (48 * scaleFactor))
                        Dim newPostPoint = s1PostS
                        Dim newMidPoint = New Point(newPostPoint.X + (-74 * scaleFactor), newPostPoint.Y + (-35 * scaleFactor))
                        Dim resultX As Single
                        Dim resultY As Single
                        ' Standard 2D rotation by degree. The end control point turns about
                        ' PerpPoint and the mid control point turns about S1 Posterior Superior;
                        ' with Y pointing down, a positive angle turns clockwise on screen.
                        resultX = newStartPoint.X + ((Math.Cos(degree) * (newEndPoint.X - newStartPoint.X)) - (Math.Sin(degree) * (newEndPoint.Y - newStartPoint.Y)))
                        resultY = newStartPoint.Y + ((Math.Cos(degree) * (newEndPoint.Y - newStartPoint.Y)) + (Math.Sin(degree) * (newEndPoint.X - newStartPoint.X)))
                        newEndPoint = New Point(resultX, resultY)
                        resultX = newPostPoint.X + ((Math.Cos(degree) * (newMidPoint.X - newPostPoint.X)) - (Math.Sin(degree) * (newMidPoint.Y - newPostPoint.Y)))
                        resultY = newPostPoint.Y + ((Math.Cos(degree) * (newMidPoint.Y - newPostPoint.Y)) + (Math.Sin(degree) * (newMidPoint.X - newPostPoint.X)))
                        newMidPoint = New Point(resultX, resultY)
                        ' StartFigure keeps the curve from joining the 40° line added earlier.
                        posteriorLinesShapePath.StartFigure()
                        ' AddBezier treats the middle two points as control points, so the curve
                        ' runs from PerpPoint to S1 Posterior Superior.
                        posteriorLinesShapePath.AddBezier(newStartPoint, newEndPoint, newMidPoint, newPostPoint)
                    End If
                    addDefaultLineToShapePath(posteriorLinesShapePath)

                Case "AP Cervico-Thoracic"
                    ' HighYx is built from all registration points; only its IsValid, LowY, HighY
                    ' and Length are used here.
                    Dim ct As New HighYx(irps)
                    Dim cl = getPoint("Centre Line")
                    Dim t4 = getPoint("T4 Spinous Process")
                    ' Falls back to T4 Spinous Process when Centre Line is missing; with both
                    ' missing, nothing is drawn.
                    If Not pointExists(New List(Of Point) From {cl}) Then cl = t4
                    If pointExists(New List(Of Point) From {cl}) AndAlso ct.IsValid() Then
                        ' Vertical line at the chosen X, extended by a tenth of Length past LowY
                        ' and HighY; e.g. LowY 100, HighY 500 and Length 400 give y 60 to 540.
                        Dim newStartPoint = New Point(cl.X, (ct.LowY - (ct.Length * 0.1)))
                        Dim newEndPoint = New Point(cl.X, (ct.HighY + (ct.Length * 0.1)))
                        Dim shapePath = New GraphicsPath()
                        shapePath.AddLine(newStartPoint, newEndPoint)
                        addDefaultLineToShapePath(shapePath)
                    End If

                Case "AP Lumbo-Pelvic"
                    Dim shapePath = New GraphicsPath()

                    'Center Line extended to Sacrum Range
                    Dim cSpine As New HighYx(irps)
                    Dim cl = getPoint("Centre Line")
                    Dim s2sp = getPoint("S2 Spinous Process")
                    ' Same vertical line as the cervico-thoracic case, but with S2 Spinous Process
                    ' as the fallback.
                    If Not pointExists(New List(Of Point) From {cl}) Then cl = s2sp
                    If pointExists(New List(Of Point) From {cl}) AndAlso cSpine.IsValid() Then
                        Dim newStartPoint = New Point(cl.X, (cSpine.LowY - (cSpine.Length * 0.1)))
                        Dim newEndPoint = New Point(cl.X, (cSpine.HighY + (cSpine.Length * 0.1)))
                        shapePath.AddLine(newStartPoint, newEndPoint)
                    End If
                    Dim irLeft = getPoint("Iliac Crest Left")
                    Dim irRight = getPoint("Iliac Crest Right")
                    If pointExists(New List(Of Point) From {irLeft, irRight}) Then
                        ' The iliac line is horizontal at the smaller Y of the two crests, the
                        ' higher one on screen, and runs from the left crest's X to the right
                        ' crest's X.
                        Dim top = Math.Min(irLeft.Y, irRight.Y)
                        Dim newStartPoint = New Point(irLeft.X, top)
                        Dim newEndPoint = New Point(irRight.X, top)
                        ' Handled as a subline
                        shapePath.StartFigure()
                        shapePath.AddLine(newStartPoint, newEndPoint)
                    End If

                    addDefaultLineToShapePath(shapePath)

                Case "Full Spine"
                    'Center Line extended to Sacrum Range
                    Dim cSpine As New HighYx(irps)

                    Dim s2Point = getPoint("S2 Spinous Process")
                    ' Here the line's X comes straight from S2 Spinous Process, and Centre Line is
                    ' not consulted.
                    If pointExists(New List(Of Point) From {s2Point}) AndAlso cSpine.IsValid() Then
                        Dim shapePath = New GraphicsPath()
                        Dim newStartPoint = New Point(s2Point.X, (cSpine.LowY - (cSpine.Length * 0.1)))
                        Dim newEndPoint = New Point(s2Point.X, (cSpine.HighY + (cSpine.Length * 0.1)))
                        shapePath.AddLine(newStartPoint, newEndPoint)

                        addDefaultLineToShapePath(shapePath)
                    End If
                Case "Full Spine AP", "Full Spine Lateral"
                    Dim centreSpine As New HighYx(irps)
                    Dim cl = getPoint("Centre Line")

                    ' There is no fallback point: without Centre Line nothing is drawn.
                    If pointExists(New List(Of Point) From {cl}) AndAlso centreSpine.IsValid() Then
                        Dim shapePath = New GraphicsPath()
                        Dim newStartPoint = New Point(cl.X, (centreSpine.LowY - (centreSpine.Length * 0.1)))
                        Dim newEndPoint = New Point(cl.X, (centreSpine.HighY + (centreSpine.Length * 0.1)))
                        shapePath.AddLine(newStartPoint, newEndPoint)
                        addDefaultLineToShapePath(shapePath)
                    End If


                Case "Ferguson"
                    'Hip point and 5 shortcut
                    Dim lhc = getPoint("Femoral Head Left Top")
                    Dim rhc = getPoint("Femoral Head Right Top")
                    Dim ls = getPoint("Sacral Base Left")
                    Dim rs = getPoint("Sacral Base Right")

                    If pointExists(New List(Of Point) From {lhc, rhc, ls, rs}) Then
                        Dim shapePath1 = New GraphicsPath()
                        '//Horizontal line at Femoral Head
                        '//Extend the line to pelvis's left and right
                        Dim startPoint = New Point(lhc.X, (rs.Y + CInt(((ls.Y - rs.Y) * (rs.X - lhc.X) / (rs.X - ls.X)))))
                        ' Uses the same Y as the start point, so the femoral line is horizontal
                        ' from the left head's X to the right head's X.
                        Dim endPoint = New Point(rhc.X, (rs.Y + CInt(((ls.Y - rs.Y) * (rs.X - lhc.X) / (rs.X - ls.X)))))
                        '//Draw Line to extended hip
                        shapePath1.AddLine(startPoint, endPoint)
                        addDefaultLineToShapePath(shapePath1)
                        'points 1
                        Dim startPoint1 = New Point(CInt(startPoint.X), 0)
                        Dim endPoint1 = New Point(CInt(startPoint.X), 0)
                        '//start point
                        Dim ys1 As Double = Math.Max(startPoint.Y, ls.Y) - lhc.Y
                        startPoint1.Y = CInt(Math.Max(startPoint.Y, ls.Y) + (ys1 * 0.2))
                        '//End Point
                        endPoint1.Y = CInt(lhc.Y - (ys1 * 0.2))
                        Dim shapePath2 = New GraphicsPath()
                        shapePath2.AddLine(startPoint1, endPoint1)
                        '//Point 2 for right leg
                        shapePath2.StartFigure()
                        startPoint1.X = endPoint.X
                        endPoint1.X = endPoint.X
                        ' The right leg repeats the left leg's rule using the femoral line's right
                        ' end, Sacral Base Right and the right head.
                        Dim ys2 As Double = Math.Max(endPoint.Y, rs.Y) - rhc.Y

                        startPoint1.Y = CInt(Math.Max(endPoint.Y, rs.Y) + (ys2 * 0.2))
                        endPoint1.Y = CInt(rhc.Y - (ys2 * 0.2))
                        shapePath2.AddLine(startPoint1, endPoint1)
                        ' Leg lines use the special (yellow) pen, not the default pen.
                        addLineShapePath(shapePath2)
                    End If

                Case "AP DPA"
                    ' Both AP DPA variants draw the BuildShoulderHipPath result, and both Lateral
                    ' DPA variants below draw the BuildAnkleLinePath result, all with the default
                    ' drawer.
                    Dim shapePath = makeLinesShape()
                    addDefaultLineToShapePath(shapePath)

                Case "AP DPA with Orthotics"
                    Dim shapePath = makeLinesShape()
                    addDefaultLineToShapePath(shapePath)

                Case "Lateral DPA"
                    Dim shapePath = makeLineShape()
                    addDefaultLineToShapePath(shapePath)

                Case "Lateral DPA with Orthotics"
                    Dim shapePath = makeLineShape()
                    addDefaultLineToShapePath(shapePath)

                Case "Lateral Thoracic"
                    Dim t3I = getPoint("T3 Posterior Inferior")
                    Dim t3S = getPoint("T3 Posterior Superior")
                    Dim t10I = getPoint("T10 Posterior Inferior")
                    Dim t10S = getPoint("T10 Posterior Superior")
                    ' The two vertebral lines are drawn before the intersection is computed, so
                    ' they still show if the later math throws.
                    If pointExists(New List(Of Point) From {t3I, t3S, t10I, t10S}) Then
                        Dim interSection As New System.Drawing.Point
                        Dim newShape = New GraphicsPath()

                        With newShape
                            .AddLine(t10I, t10S)
                            .StartFigure()
                            .AddLine(t3I, t3S)
                        End With

                        addDefaultLineToShapePath(newShape)

                        Dim m1 As Double = t10I.X - t10S.X
                        Dim m2 As Double = t10I.Y - t10S.Y
                        Dim m3 As Double = t3I.X - t3S.X
                        Dim m4 As Double = t3I.Y - t3S.Y
                        Dim ny1 As Double = t10I.Y
                        Dim nx1 As Double = t10I.X
                        Dim ny2 As Double = t10S.Y
                        Dim nx2 As Double = t10S.X
                        Dim ny3 As Double = t3S.Y
                        Dim nx3 As Double = t3S.X
                        Dim ny4 As Double = t3I.Y
                        Dim nx4 As Double = t3I.X
                        Dim yIntersection As Double
                        Dim xIntersection As Double
                        ' Dividing both direction components by the same value leaves the slope
                        ' ratio m2/m1 unchanged; one of the two components becomes 1.
                        If m1 > m2 Then
                            m1 = m1 / m2
                            m2 = m2 / m2
                        Else
                            m2 = m2 / m1
                            m1 = m1 / m1
                        End If
                        If m3 > m4 Then
                            m3 = m3 / m4
                            m4 = m4 / m4
                        Else
                            m4 = m4 / m3
                            m3 = m3 / m3
                        End If
                        ' Y-intercepts: d1 and d2 for the T10 line through each T10 point, d3 and
                        ' d4 for the T3 line; the branches below use only d2 and d3.
                        Dim d1 = ny1 - (m2 / m1) * nx1
                        Dim d2 = ny2 - (m2 / m1) * nx2
                        Dim d3 = ny4 - (m4 / m3) * nx4
                        Dim d4 = ny3 - (m4 / m3) * nx3
                        ' Horizontal and vertical lines are handled before the general formula.
                        ' For example, a horizontal T10 line fixes y, and x is then solved on the
                        ' T3 line.
                        If t10I.Y = t10S.Y Then

                            yIntersection = t10I.Y
                            xIntersection = (yIntersection - d3) * m3 / m4

                        ElseIf t3I.Y = t3S.Y Then

                            yIntersection = t3I.Y
                            xIntersection = (yIntersection - d2) * m1 / m2
                        ElseIf t10I.X = t10S.X Then

                            xIntersection = t10I.X
                            yIntersection = (m4 / m3) * xIntersection + d3
                        ElseIf t3I.X = t3S.X Then

                            xIntersection = t3I.X
                            yIntersection = (m2 / m1) * xIntersection + d2
                        Else

                            ' The general case solves m2/m1·x + d2 = m4/m3·x + d3; e.g. T10 from
                            ' (0,0) to (10,10) and T3 from (0,10) to (10,0) give slopes 1 and -1,
                            ' d2 0 and d3 10, so x and y are both 5.
                            xIntersection = (d2 - d3) / ((m4 / m3) - (m2 / m1))
                            yIntersection = (m4 / m3) * xIntersection + d3
                        End If

                        interSection = New Point(CInt(xIntersection), CInt(yIntersection))
                        Dim perpendicularShapePath = New GraphicsPath()
                        ' Lines from T10 Posterior Superior and from T3 Posterior Inferior to the
                        ' intersection are drawn with the special pen.
                        perpendicularShapePath.AddLine(t10S, interSection)
                        perpendicularShapePath.StartFigure()
                        perpendicularShapePath.AddLine(t3I, interSection)

                        addLineShapePath(perpendicularShapePath)

                    End If
            End Select
        Catch ex As Exception
            ' The image ID is read with null-conditional access, so the error is still sent when
            ' there is no Dto or image.
            ErrorSender.SendError("ClinicalImageViewer - DrawOptimalLine", ex, {String.Format("ImageID: {0}", currentDto?.Image?.ImageID)})
        End Try
    End Sub


    Public Sub DrawMeasuments(ByRef g As Graphics)
        ' The identity transform places the text at a fixed device position whatever the zoom or
        ' pan; the caller's transform on g is replaced and not restored.
        g.Transform = New Drawing2D.Matrix()

        Dim printFont As Font = Nothing
        ' Monospaced fonts are tried in order because BuildMeasurementsTable aligns columns with
        ' spaces; the first one created without an ArgumentException is used.
        For Each fontName As String In {"Courier New", "Consolas", "Lucida Console"}
            Try
                printFont = New Font(fontName, 10)
            Catch argEx As ArgumentException
                Continue For
            End Try
            Exit For
        Next
        ' The default font is cloned so that the Using block always disposes a font this method
        ' owns.
        If printFont Is Nothing Then printFont = DirectCast(SystemFonts.DefaultFont.Clone(), Font)
        Using printFont
            g.DrawString(_measurementsText, printFont, Brushes.Black, 10, 10)
        End Using
    End Sub


    Private Sub BuildMeasurementsTable()
        Dim ColumnTable As System.Data.DataTable

        ' With the menu item unchecked the text is cleared, so DrawMeasuments draws an empty
        ' string.
        If Not mnuShowMeasurements.Checked Then
            _measurementsText = ""
            Return
        End If

        ' Build the "old" Measurements Table, complete with Optimal values
        ' Optimal values a) come from the image type's calculated values, and b) are ordered alphabetically.
        Dim itcvsSorted = DataManager.ImageTypeCalculatedValues.OrderBy(Function(itcv) itcv.Name)
        ' When the image type has no calculated values, a message replaces the table.
        If itcvsSorted.Count() = 0 Then
            _measurementsText = "No Measurements to show for this image type."
            Return
        End If

        Dim optimalTable = New System.Data.DataTable
        With optimalTable.Columns
            .Add("Name")
            .Add("Optimal")
        End With

        ColumnTable = New System.Data.DataTable()
        ColumnTable.TableName = "MeasurementsTable"

        Try
            For Each itcv In itcvsSorted
                Dim dr1 = optimalTable.NewRow()
                dr1("Name") = itcv.Name
                optimalTable.Rows.Add(dr1)
            Next


            ' The lift row is always added last; later code finds it as the final row by position.
            Dim liftRow = optimalTable.NewRow
            liftRow("Name") = "Lift used"
            liftRow("Optimal") = "0 mm"
            optimalTable.Rows.Add(liftRow)


            '// Columns are just differently Named. One column per Image
            DataManager.Dtos.ForEach(Sub(dto)
                                         ' One column per Dto, in Dtos order, titled by the image
                                         ' date; images of the same date get "date 2" and so on.
                                         Call New DateColumnAdder(Nothing) With {.ColumnTable = ColumnTable}.AddDateColumn(dto)
                                     End Sub)

            ' Each ColumnTable row mirrors the optimalTable row at the same index. Cell i holds
            ' the value of the same name (case-insensitive) from Dtos(i), shown with one decimal
            ' or as N/A, and stays empty when that Dto has no such value.
            For Each Row As DataRow In optimalTable.Rows
                Dim drNew = ColumnTable.NewRow()
                For i As Integer = 0 To DataManager.Dtos.Count - 1
                    Dim dto_ = DataManager.Dtos(i)
                    Dim icv = dto_.Icvs?.FirstOrDefault(Function(ic) String.Equals(ic.Name, Row("Name").ToString, StringComparison.OrdinalIgnoreCase))
                    If icv IsNot Nothing Then
                        drNew.Item(i) = If(icv.Available, $"{icv.Value:F1}", "N/A")
                    End If
                Next
                ColumnTable.Rows.Add(drNew)
            Next

            '// Lift rows
            Dim liftValuesRow = ColumnTable.Rows(ColumnTable.Rows.Count - 1)
            For i As Integer = 0 To ColumnTable.Columns.Count - 1
                Dim img = DataManager.Dtos(i).Image
                liftValuesRow(i) = $"{img.LiftUsed} {img.LiftSide.Substring(0, 1)}"
            Next


            ' Optimal rows
            For i As Integer = 0 To DataManager.ImageTypeCalculatedValues.Count - 1
                ' Optimal values are matched to rows by position, which works because optimalTable
                ' rows were added in itcvsSorted order.
                optimalTable.Rows(i)("Optimal") = $"{itcvsSorted(i).Optimal} {itcvsSorted(i).Units}"
            Next

            Dim rowIndex As Integer = 0
            Dim sb As New Text.StringBuilder
            For Each r As DataRow In ColumnTable.Rows
                ' Only the current image's column, chosen by DataManager.ImageIndex, goes into the
                ' text; the value is padded to 6 characters so it lines up in a monospaced font.
                Dim itemName = DAL.Clean.CleanString(r(DataManager.ImageIndex), "", False).PadLeft(6)
                ' The final lift row has no calculated value, so it gets no units.
                Dim units = If(rowIndex <> ColumnTable.Rows.Count - 1, itcvsSorted(rowIndex).Units, "")
                ' Names are right-aligned in 27 characters; e.g. "Lift used" (9 characters) gets
                ' 18 leading spaces.
                sb.AppendLine($"{optimalTable.Rows(rowIndex)("Name").ToString.PadLeft(27, " "c)}{itemName} {units}")
                rowIndex += 1
            Next

            _measurementsText = sb.ToString()

        Catch exp As System.Exception
            ErrorSender.SendError("ClinicalImageViewer - BuildMeasurementsTable", exp, Nothing)
            ' Any failure replaces the whole table with this message.
            _measurementsText = "Error calculating Measurements this image."
        End Try

    End Sub


    Private Shared Function GetLength(p1 As Point, p2 As Point) As Integer
        ' Euclidean distance rounded by CInt to the nearest integer, with ties going to even; e.g.
        ' (0,0) and (3,4) give 5.
        Return CInt(Math.Sqrt(((p1.Y - p2.Y) ^ 2) + (p1.X - p2.X) ^ 2))
    End Function

    Private Shared Function ToDegrees(radians As Single) As Single
        ' Example: π radians gives 180.
        Return CSng(radians / Math.PI * 180)
    End Function

    Private Shared Function ToRadians(degrees As Single) As Single
        ' Example: 42 degrees gives about 0.733 radians.
        Return CSng(degrees / 180 * Math.PI)
    End Function

    Private Shared Function Distance(p1 As Point, p2 As Point) As Integer
        ' Same rounded Euclidean distance as GetLength; the drawing code above uses this one.
        Return CInt(Math.Sqrt((p1.X - p2.X) ^ 2 + (p1.Y - p2.Y) ^ 2))
    End Function

End Class
