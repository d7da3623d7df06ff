' Turns a link label into a searchable picker: a click opens a small resizable popup form just
' under the link, with a search box above a list bound to the BindingSource. Each word typed
' becomes a LIKE clause on DisplayMember, joined with AND into BindingSource.Filter, so the list
' narrows as the user types. Choosing an item by left click or Enter sets SelectedItem, which
' updates the link text and raises ItemSelected. The last search text survives between openings.
Imports System.Reflection
Imports DAL

Public Class SearchLink
    Inherits LinkLabel

    Private _bindingSource As BindingSource
    Private _displayMember As String
    Private _selectedItem As Object
    Private _formWidth As Integer = 400
    Private _formHeight As Integer = 250
    ''' <summary>
    ''' Captured lazily by GetDisplayText from the first non-empty Text, and shown again when the
    ''' selected item is Nothing or Clear is called.
    ''' </summary>
    Private _defaultText As String
    Private _searchTextBox As TextBox
    ''' <summary>
    ''' Put back into the search box on the next opening, which reapplies the filter.
    ''' </summary>
    Private _lastFilterText As String = ""
    Public Property BindingSource As BindingSource
        Set(value As BindingSource)
            _bindingSource = value
        End Set
        Get
            Return _bindingSource
        End Get
    End Property
    Public Property DisplayMember As String
        Set(value As String)
            _displayMember = value
        End Set
        Get
            Return _displayMember
        End Get
    End Property
    Public Property SelectedItem As Object
        Set(value As Object)
            ' The event fires on every assignment, including Nothing or an unchanged item; with
            ' Nothing the text falls back to _defaultText.
            _selectedItem = value
            Me.Text = GetDisplayText(SelectedItem)
            OnItemSelected(New ItemSelectedEventArgs(value))
        End Set
        Get
            Return _selectedItem
        End Get
    End Property
    Public Property FormWidth As Integer
        Set(value As Integer)
            _formWidth = value
        End Set
        Get
            Return _formWidth
        End Get
    End Property
    Public Property FormHeight As Integer
        Set(value As Integer)
            _formHeight = value
        End Set
        Get
            Return _formHeight
        End Get
    End Property
    Public Class ItemSelectedEventArgs
        Inherits EventArgs
        Public Sub New(selectedItem As Object)
            Me.SelectedItem = selectedItem
        End Sub
        Public Property SelectedItem As Object
    End Class
    Protected Overrides Sub OnClick(e As EventArgs)
        MyBase.OnClick(e)
        ' Without a BindingSource there is nothing to list, so only the base Click is raised.
        If Me.BindingSource Is Nothing Then Exit Sub
        Try
            Dim popup As New Form With {
                .Size = New Size(_formWidth, _formHeight),
                .StartPosition = FormStartPosition.Manual,
                .FormBorderStyle = FormBorderStyle.Sizable,
                .ShowIcon = False,
                .MinimizeBox = False,
                .MaximizeBox = False,
                .KeyPreview = True
            }
            ' Placed in screen coordinates under the link, shifted 10 pixels left; a link at
            ' screen (200, 100) with height 20 opens its popup at (190, 120).
            popup.Location = Me.PointToScreen(New Point(-10, Me.Height))

            Dim lstItems As New ListBox With {.Dock = DockStyle.Fill}
            ' This local shadows the OnItemSelected method; the property assignment inside it
            ' already raises ItemSelected, then the popup closes and the filter is cleared.
            Dim OnItemSelected = Sub()
                                     If lstItems.SelectedItem Is Nothing Then Exit Sub
                                     Me.SelectedItem = lstItems.SelectedItem
                                     MyBase.Text = GetDisplayText(SelectedItem)
                                     popup.Close()
                                     If Me.BindingSource IsNot Nothing Then Me.BindingSource.Filter = ""
                                 End Sub
            ' KeyPreview lets the form see these keys while the search box has focus; Up and Down
            ' move the BindingSource position, which the bound list follows, stopping at the first
            ' and last rows.
            AddHandler popup.KeyDown, Sub(sender2, e2)
                                          Select Case e2.KeyCode
                                              Case Keys.Escape
                                                  popup.Close()
                                              Case Keys.Enter
                                                  OnItemSelected.Invoke()
                                              Case Keys.Up
                                                  If Me.BindingSource Is Nothing Then Exit Sub
                                                  If Me.BindingSource.Position - 1 < 0 Then Exit Sub
                                                  Me.BindingSource.Position -= 1
                                              Case Keys.Down
                                                  If Me.BindingSource Is Nothing Then Exit Sub
                                                  If Me.BindingSource.Position + 1 > Me.BindingSource.Count - 1 Then Exit Sub
                                                  Me.BindingSource.Position += 1
                                          End Select
                                      End Sub
            Dim lblSearch As New Label With {.Text = "Search",
                                             .AutoSize = True,
                                             .Dock = DockStyle.Left,
                                             .TextAlign = ContentAlignment.MiddleLeft
            }
            _searchTextBox = New TextBox With {.Dock = DockStyle.Fill}
            Dim pnlSearch As New Panel With {.Dock = DockStyle.Top, .Height = _searchTextBox.Height}
            pnlSearch.Controls.Add(_searchTextBox)
            pnlSearch.Controls.Add(lblSearch)

            With lstItems
                .DataSource = _bindingSource
                .DisplayMember = _displayMember

                AddHandler _searchTextBox.TextChanged, Sub()
                                                           Try
                                                               ' Stored before the filter is built, so it is kept
                                                               ' even if building or applying the filter fails.
                                                               _lastFilterText = _searchTextBox.Text
                                                               Dim filter = _searchTextBox.Text.ToLower
                                                               Dim filterItems = filter.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                                                               Dim searchTerms As List(Of String) =
                                                                   (From s In filterItems
                                                                      Select $"{_displayMember} LIKE '%{DatabaseUtils.CleanApostrophes(s.Trim)}%'").ToList
                                                               ' With DisplayMember Name, typing "Ann  Lee" gives
                                                               ' "Name LIKE '%ann%' AND Name LIKE '%lee%'"; an
                                                               ' empty or all-space box gives an empty filter,
                                                               ' which shows all rows. Words pass through
                                                               ' CleanApostrophes before being embedded, and any
                                                               ' error is swallowed.
                                                               _bindingSource.Filter = String.Join(" AND ", searchTerms)
                                                           Catch
                                                           End Try
                                                       End Sub
                AddHandler .MouseClick, Sub(s2, e2)
                                            Try
                                                If Not e2.Button = MouseButtons.Left Then Exit Sub
                                                ' IndexFromPoint is negative when the click lands
                                                ' below the last item, so blank space does not
                                                ' select anything.
                                                If lstItems.IndexFromPoint(e2.Location) < 0 Then Exit Sub
                                                OnItemSelected.Invoke()
                                            Catch
                                            End Try
                                        End Sub
            End With
            With popup
                .Controls.Add(lstItems)
                .Controls.Add(pnlSearch)
            End With
            ' Clicking elsewhere closes the popup and clears the filter, while the search text
            ' stays in _lastFilterText.
            AddHandler popup.Deactivate, Sub(sender, e1)
                                             popup.Close()
                                             If Me.BindingSource IsNot Nothing Then Me.BindingSource.Filter = ""
                                         End Sub

            If Not String.IsNullOrEmpty(_lastFilterText) Then
                ' Runs after the TextChanged handler is attached, so setting the text reapplies
                ' the saved filter; the caret goes to the end for further typing.
                _searchTextBox.Text = _lastFilterText
                _searchTextBox.SelectionStart = _searchTextBox.Text.Length
            End If
            AddHandler popup.Shown, Sub(sender1, e1)
                                        _searchTextBox.Focus()
                                    End Sub
            Dim parentForm = Me.FindForm
            ' The popup is owned by the parent form and copies its TopMost, so it is not hidden
            ' behind a topmost parent.
            If parentForm IsNot Nothing Then popup.TopMost = parentForm.TopMost
            popup.Show(parentForm)
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Returns the column value for DataRowView items, otherwise the public property named by
    ''' DisplayMember via reflection, or ToString when there is no such property; a property holding
    ''' Nothing yields Nothing.
    ''' </summary>
    Private Function GetDisplayText(item As Object) As String
        If _defaultText Is Nothing Then
            If Not String.IsNullOrEmpty(Me.Text) Then
                _defaultText = Me.Text
            End If
        End If
        If item Is Nothing Then Return _defaultText
        If TypeOf item Is DataRowView Then
            Dim drv As DataRowView = item
            Return drv(_displayMember).ToString
        Else
            Dim prop As PropertyInfo = item.GetType.GetProperty(_displayMember)
            If prop IsNot Nothing Then
                Return prop.GetValue(item)?.ToString
            Else
                Return item.ToString
            End If
        End If
    End Function
    Public Event ItemSelected As EventHandler(Of ItemSelectedEventArgs)
    Public Sub OpenPopup()
        ' Reuses the click path, so the Click event is raised as well.
        OnClick(EventArgs.Empty)
    End Sub
    Public Sub Clear()
        _lastFilterText = ""
        If _searchTextBox IsNot Nothing Then _searchTextBox.Text = ""
        Me.Text = _defaultText
    End Sub
    Protected Overridable Sub OnItemSelected(e As ItemSelectedEventArgs)
        RaiseEvent ItemSelected(Me, e)
    End Sub
End Class
