' Holds the state and small helpers used to draw landmark and reference lines over a clinical
' image, and to fill a date table, save a rendered export and signal completion. LineDrawingState
' copies named registration points into one field per landmark, then DrawLandmarkPath chains them
' into a GraphicsPath through a PathSegmentBuilder that reads and advances the state's
' CurrentPathPoint. OptimalLineState builds reference-line paths through its delegate fields,
' whose signatures match OptimalLineContext.FindPointByName and DrawAndDisposePath; that context
' draws on a shared Graphics and then disposes each path and pen. Several holders have copy
' constructors that take Nothing and copy only some of their fields.
Imports DAL
Imports DAL.Models
Imports System.Drawing.Drawing2D

Partial Public Class ClinicalImageViewer
    Inherits UserControl

    Partial Friend NotInheritable Class LineDrawingState
        ''' <summary>
        ''' Must be assigned before CollectLandmarkPoints runs. Each landmark field stays
        ''' Point.Empty (0,0) until a registration point with its exact name is found.
        ''' </summary>
        Public RegisteredPoints As List(Of ImageRegistrationPoint)
        Public S2SpinousPoint As Point
        Public S1SpinousPoint As Point
        Public L5SpinousPoint As Point
        Public L4SpinousPoint As Point
        Public L3SpinousPoint As Point
        Public L2SpinousPoint As Point
        Public L1SpinousPoint As Point
        Public T12SpinousPoint As Point
        Public T11SpinousPoint As Point
        Public T10SpinousPoint As Point
        Public T9SpinousPoint As Point
        Public T8SpinousPoint As Point
        Public T7SpinousPoint As Point
        Public T6SpinousPoint As Point
        Public T5SpinousPoint As Point
        Public T4SpinousPoint As Point
        Public T3SpinousPoint As Point
        Public T2SpinousPoint As Point
        Public T1SpinousPoint As Point
        Public C7SpinousPoint As Point
        Public C6SpinousPoint As Point
        Public C5SpinousPoint As Point
        Public C4SpinousPoint As Point
        Public C3SpinousPoint As Point
        Public C2SpinousPoint As Point
        Public AxisOdontoidPoint As Point
        Public IliacCrestLeftPoint As Point
        Public IliacCrestRightPoint As Point
        ''' <summary>
        ''' End point of the last segment added. PathSegmentBuilder.AddSegment reads and advances
        ''' it, so this state and its builder share it while a path is built.
        ''' </summary>
        Public CurrentPathPoint As Point

        ''' <summary>
        ''' Copies every field of other, when given.
        ''' </summary>
        Public Sub New(other As LineDrawingState)
            ' With Nothing, every field keeps its default: a Nothing list and (0,0) points.
            If other Is Nothing Then Return
            ' GetFields() without binding flags returns the public fields, and every field here is
            ' public, so all are copied. RegisteredPoints ends up referring to the same list
            ' object as other's.
            For Each fld In GetType(LineDrawingState).GetFields()
                fld.SetValue(Me, fld.GetValue(other))
            Next
        End Sub

        ''' <summary>
        ''' Each registration point is routed by its Name to one landmark field. Unknown names are
        ''' ignored. If a name appears twice, the later point wins. Fields whose names are absent
        ''' keep whatever value they already had.
        ''' </summary>
        Friend Sub CollectLandmarkPoints()
            For Each regPoint As ImageRegistrationPoint In RegisteredPoints
                Select Case regPoint.Name
                    Case "S2 Spinous Process"
                        S2SpinousPoint = regPoint.GetPoint()
                    Case "S1 Spinous Process"
                        S1SpinousPoint = regPoint.GetPoint()
                    Case "L5 Spinous Process"
                        L5SpinousPoint = regPoint.GetPoint()
                    Case "L4 Spinous Process"
                        L4SpinousPoint = regPoint.GetPoint()
                    Case "L3 Spinous Process"
                        L3SpinousPoint = regPoint.GetPoint()
                    Case "L2 Spinous Process"
                        L2SpinousPoint = regPoint.GetPoint()
                    Case "L1 Spinous Process"
                        L1SpinousPoint = regPoint.GetPoint()
                    Case "T12 Spinous Process"
                        T12SpinousPoint = regPoint.GetPoint()
                    Case "T11 Spinous Process"
                        T11SpinousPoint = regPoint.GetPoint()
                    Case "T10 Spinous Process"
                        T10SpinousPoint = regPoint.GetPoint()
                    Case "T9 Spinous Process"
                        T9SpinousPoint = regPoint.GetPoint()
                    Case "T8 Spinous Process"
                        T8SpinousPoint = regPoint.GetPoint()
                    Case "T7 Spinous Process"
                        T7SpinousPoint = regPoint.GetPoint()
                    Case "T6 Spinous Process"
                        T6SpinousPoint = regPoint.GetPoint()
                    Case "T5 Spinous Process"
                        T5SpinousPoint = regPoint.GetPoint()
                    Case "T4 Spinous Process"
                        T4SpinousPoint = regPoint.GetPoint()
                    Case "T3 Spinous Process"
                        T3SpinousPoint = regPoint.GetPoint()
                    Case "T2 Spinous Process"
                        T2SpinousPoint = regPoint.GetPoint()
                    Case "T1 Spinous Process"
                        T1SpinousPoint = regPoint.GetPoint()
                    Case "C7 Spinous Process"
                        C7SpinousPoint = regPoint.GetPoint()
                    Case "C6 Spinous Process"
                        C6SpinousPoint = regPoint.GetPoint()
                    Case "C5 Spinous Process"
                        C5SpinousPoint = regPoint.GetPoint()
                    Case "C4 Spinous Process"
                        C4SpinousPoint = regPoint.GetPoint()
                    Case "C3 Spinous Process"
                        C3SpinousPoint = regPoint.GetPoint()
                    Case "C2 Spinous Process"
                        C2SpinousPoint = regPoint.GetPoint()
                    Case "Axis Odontoid"
                        AxisOdontoidPoint = regPoint.GetPoint()
                    Case "Iliac Crest Left"
                        IliacCrestLeftPoint = regPoint.GetPoint()
                    Case "Iliac Crest Right"
                        IliacCrestRightPoint = regPoint.GetPoint()
                End Select
            Next
        End Sub

        ''' <summary>
        ''' Draws a polyline through the given points in list order and skips empty points. A
        ''' landmark that was never collected is still (0,0), so it drops out here, and so would a
        ''' real landmark at (0,0). Example: [A, (0,0), B, C] adds lines A→B and B→C. If fewer than
        ''' two points remain, path is left unchanged.
        ''' </summary>
        Friend Sub DrawLandmarkPath(path As GraphicsPath, points As List(Of Point))
            Dim builder As PathSegmentBuilder = New PathSegmentBuilder(Nothing)
            ' Owner has to be set because AddSegment reads and writes Owner.CurrentPathPoint; the
            ' constructor called with Nothing sets neither field.
            builder.Owner = Me
            builder.Path = path
            Dim remaining As List(Of Point) = points.Where(Function(pt) Not pt.IsEmpty).ToList()
            If remaining.Count > 1 Then
                CurrentPathPoint = remaining.First()
                ' Removes only the first element equal to the start point. A later duplicate of it
                ' stays in the list and adds a zero-length segment back to itself.
                remaining.Remove(CurrentPathPoint)
                remaining.ForEach(AddressOf builder.AddSegment)
            End If
        End Sub
    End Class

    Friend NotInheritable Class PathSegmentBuilder
        Public Path As GraphicsPath
        Public Owner As LineDrawingState

        ''' <summary>
        ''' Copies only Path. Owner must still be assigned before AddSegment is called.
        ''' </summary>
        Public Sub New(other As PathSegmentBuilder)
            If other IsNot Nothing Then Path = other.Path
        End Sub

        Friend Sub AddSegment(pt As Point)
            ' No StartFigure is called, so each segment joins the current figure of the path.
            Path.AddLine(Owner.CurrentPathPoint, pt)
            Owner.CurrentPathPoint = pt
        End Sub
    End Class

    Friend NotInheritable Class OptimalLineContext
        Public ImagePoints As List(Of ImageRegistrationPoint)
        Public OverlayTransform As Matrix
        Public UseOverlayTransform As Boolean
        Public Canvas As Graphics
        Public TransformSource As Object
        Public LineWidth As Single

        ''' <summary>
        ''' Returns the first point whose Name matches exactly and which is Registered. An
        ''' unregistered point with that name counts as missing, and a missing point comes back as
        ''' (Integer.MinValue, Integer.MinValue) rather than Nothing.
        ''' </summary>
        Friend Function FindPointByName(pointName As String) As Point
            Dim matcher As New PointNameMatcher()
            matcher.TargetName = pointName
            Dim found As ImageRegistrationPoint = ImagePoints.FirstOrDefault(AddressOf matcher.MatchesTargetName)
            If found Is Nothing Then
                Return New Point(Integer.MinValue, Integer.MinValue)
            Else
                Return found.GetPoint()
            End If
        End Function

        Friend Function GetRegisteredPoints() As List(Of ImageRegistrationPoint)
            Return ImagePoints.Where(Function(irp) irp.Registered).ToList()
        End Function

        ''' <summary>
        ''' An explicit OverlayTransform takes precedence. Without one, the presentation transform
        ''' is computed only when UseOverlayTransform is set; otherwise Canvas keeps its current
        ''' transform. Any exception from DrawPath is swallowed, and both path and pen are disposed
        ''' afterwards, so callers must not reuse them.
        ''' </summary>
        Friend Sub DrawAndDisposePath(path As GraphicsPath, pen As Pen)
            If OverlayTransform Is Nothing Then
                If UseOverlayTransform Then Canvas.Transform = ClinicalImageViewer.GetPresentationTransform(TransformSource, Nothing)
            Else
                Canvas.Transform = OverlayTransform
            End If
            Try
                Canvas.DrawPath(pen, path)
            Catch ex As Exception
            End Try
            path.Dispose()
            pen.Dispose()
        End Sub
    End Class

    Friend NotInheritable Class PointNameMatcher
        Public TargetName As String

        ''' <summary>
        ''' Both conditions must hold, so registration is checked before the name comparison.
        ''' </summary>
        Friend Function MatchesTargetName(irp As ImageRegistrationPoint) As Boolean
            Return irp.Registered AndAlso irp.Name = TargetName
        End Function
    End Class

    ''' <summary>
    ''' All three delegates and RenderContext must be assigned before any member runs, since each
    ''' member calls them directly.
    ''' </summary>
    Friend NotInheritable Class OptimalLineState
        Public DrawPathCallback As Action(Of GraphicsPath, Pen)
        Public GetPointByName As Func(Of String, Point)
        Public AreBothRegistered As Func(Of List(Of Point), Boolean)
        Public RenderContext As OptimalLineContext

        Friend Sub DrawOptimalLineShape(path As GraphicsPath)
            ' A LineWidth of 0 means no width was set, so the class default width is used; any
            ' other value overrides it.
            Dim linePen As New Pen(ClinicalImageViewer.OptimalLineColour, If(RenderContext.LineWidth = 0.0F, ClinicalImageViewer.OptimalLineWidth, RenderContext.LineWidth))
            DrawPathCallback.Invoke(path, linePen)
        End Sub

        Friend Sub DrawSpecialLine(path As GraphicsPath)
            Dim linePen As New Pen(ClinicalImageViewer.SpecialColour, If(RenderContext.LineWidth = 0.0F, ClinicalImageViewer.SpecialColourWidth, RenderContext.LineWidth))
            DrawPathCallback.Invoke(path, linePen)
        End Sub

        ''' <summary>
        ''' Adds a vertical line that rises from the ankle, its length 1.2 times GetLength(ankle,
        ''' ear); the ear's X is ignored. Example: ankle (100,500) with a length of 400 gives 480,
        ''' ending at (100,20). If the registration check fails, an empty path is returned.
        ''' </summary>
        Friend Function BuildAnkleLinePath() As GraphicsPath
            Dim result As New GraphicsPath()
            Dim ankle As Point = GetPointByName.Invoke("Ankle")
            Dim ear As Point = GetPointByName.Invoke("Ear")
            If AreBothRegistered.Invoke(New List(Of Point) From {ankle, ear}) Then
                Dim lineLength As Double = ClinicalImageViewer.GetLength(ankle, ear) * 1.2
                result.AddLine(ankle, New Point(ankle.X, CInt(ankle.Y - lineLength)))
            End If
            Return result
        End Function

        ''' <summary>
        ''' Builds up to three separate figures: a vertical line from the ankle midpoint, then
        ''' horizontal ASIS and acromion lines. Each figure is added only when its point pair passes
        ''' the AreBothRegistered check.
        ''' </summary>
        Friend Function BuildShoulderHipPath() As GraphicsPath
            Dim result As New GraphicsPath()
            Dim acromionRight As Point = GetPointByName.Invoke("Acromion Right")
            Dim acromionLeft As Point = GetPointByName.Invoke("Acromion Left")
            Dim ankleRight As Point = GetPointByName.Invoke("Ankle Right")
            Dim ankleLeft As Point = GetPointByName.Invoke("Ankle Left")
            Dim asisRight, asisLeft As Point
            If AreBothRegistered.Invoke(New List(Of Point) From {ankleRight, ankleLeft}) Then
                ' Midpoint rounded by CInt, which rounds halves to even. Example: ankles (90,600)
                ' and (110,604) give (100,602).
                Dim ankleMid As New Point(CInt((ankleRight.X + ankleLeft.X) / 2), CInt((ankleRight.Y + ankleLeft.Y) / 2))
                ' Without both acromions, the vertical line runs to the fixed Y of -1000. With
                ' them, it is 1.3 times the ankle-to-shoulder distance.
                Dim lineTop As New Point(ankleMid.X, -1000)
                If AreBothRegistered.Invoke(New List(Of Point) From {acromionRight, acromionLeft}) Then
                    Dim shoulderMid As New Point(CInt((acromionRight.X + acromionLeft.X) / 2), CInt((acromionRight.Y + acromionLeft.Y) / 2))
                    Dim lineLength As Double = ClinicalImageViewer.GetLength(ankleMid, shoulderMid) * 1.3
                    lineTop = New Point(ankleMid.X, CInt(ankleMid.Y - lineLength))
                End If
                ' StartFigure keeps each line separate so the path never joins one line's end to
                ' the next line's start.
                result.StartFigure()
                result.AddLine(ankleMid, lineTop)
            End If
            asisRight = GetPointByName.Invoke("ASIS Right")
            asisLeft = GetPointByName.Invoke("ASIS Left")
            If AreBothRegistered.Invoke(New List(Of Point) From {asisLeft, asisRight}) Then
                result.StartFigure()
                ' Levels the line at the average Y of both points while keeping each point's own
                ' X. Example: left (80,300) and right (120,305) give Y = CInt(302.5) = 302, so the
                ' line runs from (80,302) to (120,302).
                result.AddLine(New Point(asisLeft.X, CInt((asisLeft.Y + asisRight.Y) / 2)), New Point(asisRight.X, CInt((asisLeft.Y + asisRight.Y) / 2)))
            End If
            If AreBothRegistered.Invoke(New List(Of Point) From {acromionLeft, acromionRight}) Then
                result.StartFigure()
                result.AddLine(New Point(acromionLeft.X, CInt((acromionLeft.Y + acromionRight.Y) / 2)), New Point(acromionRight.X, CInt((acromionLeft.Y + acromionRight.Y) / 2)))
            End If
            Return result
        End Function
    End Class

    Friend NotInheritable Class DateColumnAdder
        Public ColumnTable As DataTable

        Public Sub New(other As DateColumnAdder)
            If other IsNot Nothing Then ColumnTable = other.ColumnTable
        End Sub

        ''' <summary>
        ''' Adds a column named after the image's short date, which depends on the current culture.
        ''' On DuplicateNameException it retries with " 2", " 3" and so on. Only the plain name and
        ''' suffixes 2 to 9 are tried: the name ending in " 10" is built on the last pass but the
        ''' loop ends before trying it. If every attempt is taken, no column is added and no error
        ''' is raised.
        ''' </summary>
        Friend Sub AddDateColumn(dto As ImageDto)
            Dim dateText As String = dto.Image.Date.ToShortDateString()
            Dim columnName As String = dateText
            For suffix As Integer = 2 To 10
                Try
                    ColumnTable.Columns.Add(columnName)
                    Exit For
                Catch ex As DuplicateNameException
                    columnName = dateText & " " & CStr(suffix)
                End Try
            Next
        End Sub
    End Class

    Friend NotInheritable Class CalculatedValueFilter
        Public ImageContext As ImageDto
        Public RowContext As ImageRowHolder

        ''' <summary>
        ''' Copies only ImageContext. RowContext must still be set before MatchesCalculatedName is
        ''' used.
        ''' </summary>
        Public Sub New(other As CalculatedValueFilter)
            If other IsNot Nothing Then ImageContext = other.ImageContext
        End Sub

        Friend Function MatchesCalculatedName(icv As ImageCalculatedValue) As Boolean
            ' A value matches only when it belongs to this image and its Name equals the row's
            ' "Name" cell.
            Return icv.ImageID = ImageContext.Image.ImageID AndAlso icv.Name = RowContext.Row("Name")
        End Function
    End Class

    Friend NotInheritable Class ImageRowHolder
        Public Row As DataRow

        Public Sub New(other As ImageRowHolder)
            If other IsNot Nothing Then Row = other.Row
        End Sub
    End Class

    Friend NotInheritable Class ExtensionMatcher
        Public Extension As String

        Friend Function MatchesExtension(extn As String) As Boolean
            Return extn = Extension
        End Function
    End Class

    Friend NotInheritable Class ImageExportContext
        Public FilePath As String
        Public SourceImage As PatientImage
        Public Points As List(Of ImageRegistrationPoint)
        Public SourceImageType As ImageType

        Public Sub New(other As ImageExportContext)
            If other IsNot Nothing Then
                FilePath = other.FilePath
                SourceImage = other.SourceImage
                Points = other.Points
                SourceImageType = other.SourceImageType
            End If
        End Sub

        ''' <summary>
        ''' Path.GetExtension keeps the leading dot and the result is lowercased, so extn has to be
        ''' given as, for example, ".jpg".
        ''' </summary>
        Friend Function HasExtension(extn As String) As Boolean
            Return extn = IO.Path.GetExtension(FilePath).ToLower()
        End Function

        ''' <summary>
        ''' Renders the bitmap with the image's rotation and the points, deletes any existing file
        ''' at FilePath, and writes a JPEG whatever extension FilePath has. Only the rendered copy
        ''' is disposed; bm remains the caller's.
        ''' </summary>
        Friend Sub SaveRendered(bm As Bitmap)
            Using rendered As Bitmap = ClinicalImageViewer.GetRenderedBitmap(bm, True, CSng(SourceImage.Rotation), Points, SourceImageType)
                FileUtils.DeleteFile(FilePath, False)
                rendered.Save(FilePath, System.Drawing.Imaging.ImageFormat.Jpeg)
            End Using
        End Sub
    End Class

    Friend NotInheritable Class CompletionSignal
        Public Signal As Threading.ManualResetEvent
        Public IsSet As Boolean

        ''' <summary>
        ''' The copy shares the same ManualResetEvent, so setting either instance releases waiters
        ''' on both.
        ''' </summary>
        Public Sub New(other As CompletionSignal)
            If other IsNot Nothing Then
                Signal = other.Signal
                IsSet = other.IsSet
            End If
        End Sub

        ''' <summary>
        ''' The event is set first, and IsSet becomes True only afterwards.
        ''' </summary>
        Friend Sub SignalCompletion()
            Signal.Set()
            IsSet = True
        End Sub
    End Class

    Public Delegate Sub AnalysisDoneEventHandler()

    Public Delegate Sub ImageChangedEventHandler(index As Integer)

    Public Delegate Sub ImageReviewStateChangedEventHandler(state As ClinicalImageViewer.ImageReviewStatuses)

    ''' <summary>
    ''' Values are explicit, so they stay fixed if members are reordered.
    ''' </summary>
    Public Enum ImageReviewStatuses
        None = 0
        NeedsReview = 1
        IsNew = 2
    End Enum

    Public Enum MouseActions
        Contrasting
        Panning
        RoiContrast
    End Enum

    Public Delegate Sub RenderCompleteEventHandler()

    Private Enum UiStatuses
        Busy
        Ready
        NoImages
        ''' <summary>
        ''' Empty is an alias with the same value as NoImages, so the two cannot be told apart at
        ''' run time.
        ''' </summary>
        Empty = NoImages
    End Enum

End Class
