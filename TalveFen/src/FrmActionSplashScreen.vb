' Shows a message and an optional progress bar on a form drawn as a white rounded rectangle with a
' firebrick border. The constructor makes the pink back colour transparent and clips the window's
' Region to a rounded path. Every resize rebuilds that Region and repaints. Both the Region and
' the painted outline come from GetPath. SetProgress drives ShowProgressBar, which changes the
' form's height to make room for the bar.
Imports System.Drawing.Drawing2D

Public Class FrmActionSplashScreen
    Private ReadOnly _radius As Integer = 5
    Private ReadOnly _width As Single = 2.0F
    Private ReadOnly _borderColour As Color = Color.Firebrick

    Public Sub New()
        InitializeComponent()

        BackColor = Color.Pink
        ' Any pixel left in the back colour is see-through, so only the filled white path shows.
        TransparencyKey = BackColor

        SetRoundedCorners()
    End Sub

    Const HeightNoPb = 188
    Const HeightWithPb = 230

    Public Sub SetMessage(msg As String)
        lblMessage.Text = msg
    End Sub

    Public Sub ShowProgressBar(Optional showPb As Boolean = True, Optional progress As Integer = 0)
        If showPb Then
            ' Setting Size raises Resize, which rebuilds the rounded Region for the new height.
            Size = New Size(Size.Width, HeightWithPb)

            PbSplash.Value = progress
        Else
            Size = New Size(Size.Width, HeightNoPb)
        End If

        PbSplash.Visible = showPb
    End Sub

    Public Sub SetProgress(progress As Integer)
        ' A negative value hides the bar; for example, -1 shrinks the form back to 188 pixels
        ' high.
        If progress < 0 Then
            'Hide
            ShowProgressBar(False, 0)
        Else
            ' Clamping keeps Value within Maximum: if Maximum were 100, a progress of 150 would
            ' show as 100.
            Dim adjustedProgress = Math.Min(progress, PbSplash.Maximum)
            If Not PbSplash.Visible Then
                ShowProgressBar(True, adjustedProgress)
            Else
                If PbSplash.Value <> adjustedProgress Then
                    PbSplash.Value = adjustedProgress
                End If
            End If
        End If
    End Sub

    Private Sub FrmActionSplashScreen_Resize(sender As System.Object, e As EventArgs) Handles Me.Resize
        Try
            Invalidate()
            SetRoundedCorners()

        Catch ex As Exception
            Logging.ReportError("FrmActionSplashScreen_Resize", ex, Nothing)
        End Try
    End Sub

    Private Sub FrmActionSplashScreen_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        Try
            ' With a pen width of 2, the outline starts at (1,1) and spans Width-2 by Height-2.
            ' The stroke's centre then sits one pixel in, so the whole line stays inside the
            ' clipped window.
            Dim x As Integer = CInt(_width / 2.0F)
            Dim y As Integer = CInt(_width / 2.0F)
            Dim w As Integer = CInt(Width - _width)
            Dim h As Integer = CInt(Height - _width)
            Dim d As Integer = _radius * 2

            Using path As GraphicsPath = GetPath(x, y, w, h, d)

                Using br As New SolidBrush(Color.White)
                    e.Graphics.FillPath(br, path)
                End Using

                If BackgroundImage IsNot Nothing Then

                    ' Centres the image horizontally, with CInt rounding any half pixel.
                    Dim imgx As Integer = CInt((ClientSize.Width - BackgroundImage.Width) / 2)
                    Dim imgy As Integer = 4 'Spacing off the top

                    e.Graphics.DrawImage(BackgroundImage, imgx, imgy, BackgroundImage.Width, BackgroundImage.Height)
                End If

                Using p As New Pen(_borderColour, _width)
                    e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
                    e.Graphics.DrawPath(p, path)
                End Using
            End Using

        Catch ex As Exception
            Logging.ReportError("FrmActionSplashScreen_Paint", ex, Nothing)
        End Try
    End Sub

    Private Sub SetRoundedCorners()
        Dim x As Integer = 0
        Dim y As Integer = 0
        Dim w As Integer = Width
        Dim h As Integer = Height
        ' With radius 5 and width 2, d is 11, one more than the painted corner diameter of 10.
        Dim d As Integer = CInt(_radius * 2 + _width / 2.0F)

        'Use half to get the centre of the line rather than the outer edge
        Dim path As GraphicsPath = GetPath(x, y, w, h, d)

        Region = New Region(path)
    End Sub

    Private Function GetPath(x As Integer, y As Integer, w As Integer, h As Integer, d As Integer) As GraphicsPath
        ' Returns the standard shape.
        Dim path As New GraphicsPath
        path.StartFigure()

        ' The four corner arcs run clockwise from the top-left, and CloseFigure joins them with
        ' straight edges.
        path.AddArc(New Rectangle(x, y, d, d), 180, 90)
        path.AddArc(New Rectangle(w - d, y, d, d), -90, 90)
        path.AddArc(New Rectangle(w - d, h - d, d, d), 0, 90)
        path.AddArc(New Rectangle(x, h - d, d, d), 90, 90)

        path.CloseFigure()

        Return path
    End Function

    Private Sub btnHide_Click(sender As System.Object, e As EventArgs) Handles btnHide.Click
        Try
            ' Hide leaves the form undisposed rather than closing it.
            Me.Hide()
        Catch ex As Exception
            Logging.ReportError("FrmActionSplashScreen - btnHide_Click", ex, Nothing)
        End Try
    End Sub
End Class
