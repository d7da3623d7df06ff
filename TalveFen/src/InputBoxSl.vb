Imports System
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Reflection
Imports System.ComponentModel

Public Module InputBoxSl

    ''' <summary>
    ''' Returns the text on OK, which may be empty, or Nothing on cancel or close. Callers can tell
    ''' cancel apart from empty input.
    ''' </summary>
    Public Function ShowInputBox(owner As Form, prompt As String, title As String, Optional defaultValue As String = "") As String
        Using frm As Form = New Form
            Dim lblPrompt As Label
            Dim txtInput As TextBox
            Dim btnOK As Button
            Dim btnCancel As Button

            ' Initialize form properties
            frm.Text = title
            ' Centring on the parent only works when an owner is passed to ShowDialog.
            frm.StartPosition = FormStartPosition.CenterParent
            frm.FormBorderStyle = FormBorderStyle.FixedDialog
            frm.MinimizeBox = False
            frm.MaximizeBox = False
            frm.ShowIcon = False
            frm.ShowInTaskbar = False
            frm.ClientSize = New System.Drawing.Size(350, 120)

            ' Initialize and configure the prompt label
            lblPrompt = New Label()
            lblPrompt.Text = prompt
            lblPrompt.Location = New Point(10, 10)
            lblPrompt.AutoSize = True
            frm.Controls.Add(lblPrompt)

            ' Initialize and configure the input textbox
            txtInput = New TextBox()
            txtInput.Text = defaultValue
            txtInput.Location = New Point(10, 40)
            txtInput.Size = New System.Drawing.Size(325, 20)
            frm.Controls.Add(txtInput)

            ' Initialize and configure the OK button
            btnOK = New Button()
            btnOK.Text = "OK"
            btnOK.DialogResult = DialogResult.OK
            btnOK.Location = New Point(175, 80)
            btnOK.Size = New System.Drawing.Size(75, 25)
            frm.Controls.Add(btnOK)

            ' Initialize and configure the Cancel button
            btnCancel = New Button()
            btnCancel.Text = "Cancel"
            btnCancel.DialogResult = DialogResult.Cancel
            btnCancel.Location = New Point(260, 80)
            btnCancel.Size = New System.Drawing.Size(75, 25)
            frm.Controls.Add(btnCancel)

            ' Set the accept and cancel buttons
            frm.AcceptButton = btnOK
            ' Enter triggers OK and Esc triggers Cancel. Both close the dialog with the button's
            ' result.
            frm.CancelButton = btnCancel

            ' Preselect the text in the textbox when the form is shown
            AddHandler frm.Shown, Sub(sender, e) txtInput.SelectAll()

            ' Show the dialog and return the result
            If frm.ShowDialog(owner) = DialogResult.OK Then
                ' Read before the Using block disposes the form and its controls.
                Return txtInput.Text
            Else
                Return Nothing
            End If
        End Using
    End Function

End Module
