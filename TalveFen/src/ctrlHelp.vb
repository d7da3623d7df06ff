''' <summary>
''' A help icon, sized to fill the control on load, that passes HelpWebLink to SafeProcessStart when
''' clicked.
''' </summary>
Public Class ctrlHelp
    Public Property HelpWebLink As String

    Private Sub PictureBox1_Click(sender As Object, e As EventArgs) Handles PictureBox1.Click
        SafeProcessStart(HelpWebLink)
    End Sub

    Private Sub ctrlHelp_Load(sender As Object, e As EventArgs) Handles Me.Load
        PictureBox1.Size = Me.Size
    End Sub
End Class
