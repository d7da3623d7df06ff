' Shows a short message in one shared borderless, topmost form at the bottom-right of the screen
' holding the active form, and hides it after a timeout. ToastShow reuses that form, recreating it
' only once it is disposed. It sets the text first so the form's size is known before placing it,
' then restarts the shared timer. The timer's Tick calls ToastHide, which stops the timer, so each
' show hides once.
Imports System.Drawing
Imports System.Windows.Forms

Public Module ToastSl
    Private _frm As FrmToast

    Private WithEvents _tmrClose As New Timer()

    Public Sub ToastShow(message As String, Optional durationMs As Integer = 6000)
        Try
            If _frm Is Nothing OrElse _frm.IsDisposed OrElse _frm.Disposing Then
                _frm = New FrmToast()
            End If

            _frm.SetMessage(message)

            ' Falls back to the primary screen when the application has no active form.
            Dim activeForm As Form = Form.ActiveForm
            Dim scr As Screen = If(activeForm IsNot Nothing,
                                    Screen.FromControl(activeForm),
                                    Screen.PrimaryScreen)
            Dim wa As Rectangle = scr.WorkingArea
            ' Leaves a 16-pixel margin from the working area's corner, which relies on SetMessage
            ' having already resized the form.
            _frm.Location = New Point(
                wa.Right - _frm.Width - 16,
                wa.Bottom - _frm.Height - 16)

            If Not _frm.Visible Then _frm.Show()
            _frm.Refresh()

            ' Stopping before restarting gives a repeated toast its full duration instead of
            ' whatever remained of the previous one.
            _tmrClose.Stop()
            ' Interval must be at least 1. A smaller value throws, and the Catch logs it after the
            ' toast has already been shown.
            _tmrClose.Interval = durationMs
            _tmrClose.Start()

        Catch ex As Exception
            Logging.ReportError("ToastSl - ToastShow", ex, Nothing)
        End Try
    End Sub

    Public Sub ToastHide()
        Try
            _tmrClose.Stop()
            If _frm IsNot Nothing AndAlso Not _frm.IsDisposed Then
                _frm.Hide()
            End If
        Catch
        End Try
    End Sub

    Private Sub _tmrClose_Tick(sender As Object, e As EventArgs) Handles _tmrClose.Tick
        ToastHide()
    End Sub

End Module

Friend Class FrmToast
    Inherits Form

    Private ReadOnly _lbl As New Label()

    Public Sub New()
        FormBorderStyle = FormBorderStyle.None
        ShowInTaskbar = False
        StartPosition = FormStartPosition.Manual
        TopMost = True
        BackColor = Color.FromArgb(58, 58, 58) ' subtle dark

        With _lbl
            .AutoSize = True
            .ForeColor = Color.White
            .BackColor = Color.Transparent
            .Font = New Font("Segoe UI", 10)
            .Location = New Point(16, 12)
        End With
        Controls.Add(_lbl)
    End Sub

    ''' <summary>
    ''' Lets the toast appear without taking focus from the form the user is working in.
    ''' </summary>
    Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
        Get
            Return True
        End Get
    End Property

    Public Sub SetMessage(msg As String)
        _lbl.Text = msg
        ' The client area wraps the auto-sized label with the same margins as its location, so a
        ' 200x20 label at (16,12) gives 232x44.
        ClientSize = New Size(_lbl.Right + 16, _lbl.Bottom + 12)
    End Sub

End Class
