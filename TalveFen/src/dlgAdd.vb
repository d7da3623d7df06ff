''' <summary>
''' A modal text prompt that returns a name, either for a new item or, through the second newItem
''' overload, for renaming an item whose old text is prefilled and selected. Each newItem call sets
''' the captions, blocks in ShowDialog, and returns the text only if the ok flag was set and the
''' text is not empty; otherwise it returns Nothing. MaxLength and ShowLink set up the text box and
''' an optional link before the dialog is shown.
''' </summary>
Public Class dlgAdd
    ''' <summary>
    ''' Only the OK button or Enter sets this; any other way of closing leaves it False.
    ''' </summary>
    Private ok As Boolean = False
    Public Property LinkLabel1Destination As String

    Public Overloads Function newItem(ByVal name As String) As String
        lblAdd.Text = "New " + name
        Text = "New " + name
        ShowDialog()
        If ok Then
            If txtAdd.Text = "" Then
                Return Nothing
            Else
                Return txtAdd.Text
            End If
        Else
            Return Nothing
        End If

    End Function

    Public Overloads Function newItem(ByVal name As String, ByVal oldItem As String) As String
        lblAdd.Text = "Rename " + name
        Text = "Rename " + name
        txtAdd.Text = oldItem
        txtAdd.SelectAll()
        ShowDialog()
        If ok Then
            If txtAdd.Text = "" Then
                Return Nothing
            Else
                Return txtAdd.Text
            End If
        Else
            Return Nothing
        End If
    End Function

    Public Property MaxLength As Integer
        Get
            Return txtAdd.MaxLength
        End Get
        Set(value As Integer)
            txtAdd.MaxLength = value
        End Set
    End Property

    Public Sub ShowLink(ByVal text As String, ByVal destination As String)
        LinkLabel1.Text = text
        LinkLabel1Destination = destination
        LinkLabel1.Visible = True
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ok = True
        DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub txtAdd_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtAdd.KeyPress
        Select Case e.KeyChar
            Case ChrW(13)
                ok = True
                Me.Close()
                ' Marking Enter as handled keeps the text box from also processing the keystroke.
                e.Handled = True
        End Select
    End Sub

    Private Sub LinkLabel1_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        Misc.SafeProcessStart(LinkLabel1Destination)
    End Sub
End Class
