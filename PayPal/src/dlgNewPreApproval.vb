''' <summary>
''' A modal dialog that asks how to start a new pre-approval. GetSelection opens it and returns
''' "Now", "Email", "iPad" or "Cancel", depending on which button's handler set the field before
''' closing.
''' </summary>
Public Class dlgNewPreApproval

#Region "SETTINGS"
    ''' <summary>
    ''' If the window is closed without a button, this keeps its earlier value, which is "" on first
    ''' use.
    ''' </summary>
    Dim txtSelection As String = ""
#End Region

    Private Sub btnNow_Click(sender As Object, e As EventArgs) Handles btnNow.Click
        txtSelection = "Now"
        Me.Close()
    End Sub

    Private Sub btnEmail_Click(sender As Object, e As EventArgs) Handles btnEmail.Click
        txtSelection = "Email"
        Me.Close()
    End Sub

    Private Sub btniPad_Click(sender As Object, e As EventArgs) Handles btniPad.Click
        txtSelection = "iPad"
        Me.Close()
    End Sub

    Public Function GetSelection() As String
        ' Blocks until a button handler closes the form.
        Me.ShowDialog()
        Return txtSelection
    End Function

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        txtSelection = "Cancel"
        Me.Close()
    End Sub
End Class
