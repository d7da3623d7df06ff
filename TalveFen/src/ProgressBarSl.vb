' A progress bar that paints itself: it fills the current value in ForeColor and then recolours
' the segment beyond each threshold level that has been reached. The threshold list is empty until
' ApplyDefaultThresholds fills it, so by default the bar has a single colour. All drawing goes to
' an off-screen bitmap that OnPaint copies to the control in one step.
Imports System.Windows.Forms
Imports System.Drawing

Public Class ProgressBarSl
    Inherits ProgressBar

    Public Class Threshold
        Public Property Level As Integer
        Public Property Colour As Color
    End Class

    Private _thresholds As New List(Of Threshold)

    Public Sub ApplyDefaultThresholds()
        _thresholds = New List(Of Threshold)()

        With _thresholds
            .Add(New Threshold With {.Level = 80, .Colour = Color.Yellow})
            .Add(New Threshold With {.Level = 90, .Colour = Color.Red})
        End With
    End Sub

    Public Sub New()
        ' UserPaint makes Windows Forms call OnPaint instead of letting the native control draw
        ' itself.
        SetStyle(ControlStyles.UserPaint, True)
    End Sub

    Protected Overrides Sub OnPaintBackground(pevent As PaintEventArgs)
        ' don't call MyBase! this intentionally leaves the background un-painted
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        ' Maps a value linearly onto pixels: width 200, range 0-100 and value 95 give 190.
        Dim GetWidth = Function(v As Integer) CInt(Me.Width * (v - Me.Minimum) / (Me.Maximum - Me.Minimum))

        Dim FillRect = Sub(g As Graphics, r As Rectangle, c As Color)
                           Using b As New SolidBrush(c)
                               g.FillRectangle(b, r)
                           End Using
                       End Sub

        ' Ascending order means higher thresholds are painted later and cover lower ones.
        Dim sorted = _thresholds.OrderBy(Function(t) t.Level).ToList()

        Using bmp As Image = New Bitmap(Me.Width, Me.Height)
            Using g As Graphics = Graphics.FromImage(bmp)
                Dim full = New Rectangle(0, 0, Me.Width, Me.Height)

                If ProgressBarRenderer.IsSupported Then
                    ProgressBarRenderer.DrawHorizontalBar(g, full)
                End If

                Dim barWidth = GetWidth(Me.Value)
                ' A zero-width fill is widened so that a 1-pixel sliver still shows.
                If barWidth = 0 Then barWidth = 1

                Dim base = New Rectangle(0, 0, barWidth, Me.Height)

                FillRect(g, base, Me.ForeColor)

                For Each th In sorted
                    If th.Level > Me.Value Then Continue For

                    Dim thWidth As Integer = GetWidth(th.Level)

                    ' Each reached threshold colours from its own level to the end of the bar.
                    ' With value 95, level 80 fills 160-190 yellow, and then level 90 repaints
                    ' 180-190 red.
                    Dim r = New Rectangle(thWidth, 0, barWidth - thWidth, Me.Height)

                    FillRect(g, r, th.Colour)
                Next

                e.Graphics.DrawImage(bmp, 0, 0)
            End Using
        End Using
    End Sub

End Class
