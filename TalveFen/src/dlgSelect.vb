''' <summary>
''' A modal combo-box picker that returns the chosen item cast to T. Each SelectItem overload fills
''' cboItems from an array, a list or a bound DataView, then calls CommonSelect. CommonSelect sets
''' the captions and members, hides Cancel when asked, and blocks in ShowDialog. The result is
''' SelectedItem after OK and Nothing otherwise.
''' </summary>
Public Class dlgSelect

    Private _ok As Boolean = False

    Public Function SelectItem(Of T)(ByVal description As String, ByVal items As Object(), ByVal displayMember As String, ByVal valueMember As String, Optional ByVal noCancel As Boolean = False) As T
        cboItems.Items.AddRange(items)
        Return CommonSelect(Of T)(description, displayMember, valueMember, noCancel)
    End Function
    Public Function SelectItem(Of T)(ByVal description As String, ByVal items As List(Of T), ByVal displayMember As String, ByVal valueMember As String, Optional ByVal noCancel As Boolean = False) As T
        items.ForEach(Sub(item) cboItems.Items.Add(item))
        Return CommonSelect(Of T)(description, displayMember, valueMember, noCancel)
    End Function
    Public Function SelectItem(Of T)(ByVal description As String, ByVal vue As DataView, ByVal displayMember As String, ByVal valueMember As String, Optional ByVal noCancel As Boolean = False) As T
        ' With a DataView, the selected item is a DataRowView, so T must accept that type.
        cboItems.DataSource = vue
        Return CommonSelect(Of T)(description, displayMember, valueMember, noCancel)
    End Function
    Private Function CommonSelect(Of T)(ByVal description As String, ByVal displayMember As String, ByVal valueMember As String, ByVal noCancel As Boolean) As T
        btnCancel.Visible = Not noCancel
        Text = String.Format("Select {0}", description)
        lblAdd.Text = Text
        cboItems.DisplayMember = displayMember
        cboItems.ValueMember = valueMember
        Me.ShowDialog()
        ' The whole item is returned rather than SelectedValue, so ValueMember does not change the
        ' result. For a value-type T, Nothing becomes that type's default.
        Return CType(If(_ok, Me.cboItems.SelectedItem, Nothing), T)
    End Function

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        _ok = True
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

End Class
