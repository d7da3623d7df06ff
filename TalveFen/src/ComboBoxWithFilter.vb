''' <summary>
''' A ComboBox that filters the visible items while the drop-down
''' is open, without triggering the change of selection.
''' </summary>
Public Class ComboBoxWithFilter
    Inherits ComboBox

    Private _dropDownFilter As String = ""
    Private _originalDataSource As Object = Nothing
    Private _suppressEvents As Boolean = False
    Private _valueBeforeDropDown As Object = Nothing

    ''' <summary>
    ''' When set, this filter is applied to the data source when the
    ''' drop-down opens, showing only matching items. When the drop-down
    ''' closes, the filter is removed. The SelectedValue is preserved.
    ''' </summary>
    Public Property DropDownFilter As String
        Get
            Return _dropDownFilter
        End Get
        Set(value As String)
            _dropDownFilter = If(value, "")
        End Set
    End Property

    Protected Overrides Sub OnDropDown(e As EventArgs)
        If String.IsNullOrEmpty(_dropDownFilter) Then
            MyBase.OnDropDown(e)
            Return
        End If

        ' Replacing DataSource and reapplying SelectedValue would fire selection events. The flag
        ' keeps subscribers from seeing them.
        _suppressEvents = True
        Try
            _valueBeforeDropDown = SelectedValue
            _originalDataSource = DataSource

            Dim bs As New BindingSource
            Dim existingFilter As String = Nothing
            ' The filter goes on a new BindingSource over the same data, so the caller's source
            ' keeps its own filter. Any filter already on the caller's BindingSource is combined
            ' with the drop-down filter.
            If TypeOf _originalDataSource Is BindingSource Then
                Dim srcBs As BindingSource = DirectCast(_originalDataSource, BindingSource)
                bs.DataSource = srcBs.DataSource
                bs.DataMember = srcBs.DataMember
                existingFilter = srcBs.Filter
            ElseIf TypeOf _originalDataSource Is DataView Then
                ' Only the table is used, so the view's own RowFilter is not carried over.
                bs.DataSource = DirectCast(_originalDataSource, DataView).Table
            ElseIf TypeOf _originalDataSource Is DataTable Then
                bs.DataSource = _originalDataSource
            Else
                ' Other source types open unfiltered. Clearing the field tells OnDropDownClosed
                ' there is nothing to restore.
                _originalDataSource = Nothing
                _suppressEvents = False
                MyBase.OnDropDown(e)
                Return
            End If

            ' A view of its own, with the same sort, keeps the filter off the table's DefaultView,
            ' which the caller's list and every other control bound to the table share.
            Dim view = TryCast(bs.List, DataView)
            If view IsNot Nothing Then bs.DataSource = New DataView(view.Table, "", view.Sort, DataViewRowState.CurrentRows)

            If Not String.IsNullOrEmpty(existingFilter) Then
                ' For example, "Active = 1" and "Region = 'N'" become "(Active = 1) AND (Region =
                ' 'N')".
                bs.Filter = "(" & existingFilter & ") AND (" & _dropDownFilter & ")"
            Else
                bs.Filter = _dropDownFilter
            End If
            DataSource = bs

            Try
                ' The previous value may be excluded by the filter. Any failure to select it is
                ' ignored.
                SelectedValue = _valueBeforeDropDown
            Catch
            End Try
        Finally
            _suppressEvents = False
        End Try

        MyBase.OnDropDown(e)
    End Sub

    Protected Overrides Sub OnDropDownClosed(e As EventArgs)
        MyBase.OnDropDownClosed(e)

        If _originalDataSource Is Nothing Then Return

        Dim selValue As Object = SelectedValue
        ' The comparison is against the value captured on open, so opening and closing with no
        ' change raises no events.
        Dim userMadeSelection As Boolean = Not Object.Equals(selValue, _valueBeforeDropDown)

        _suppressEvents = True
        Try
            DataSource = _originalDataSource
            _originalDataSource = Nothing

            Try
                SelectedValue = selValue
            Catch
            End Try
        Finally
            _suppressEvents = False
            _valueBeforeDropDown = Nothing
        End Try

        If userMadeSelection Then
            ' Raised once, after the full source is back, so handlers read SelectedValue against
            ' the unfiltered list.
            MyBase.OnSelectedIndexChanged(EventArgs.Empty)
            MyBase.OnSelectedValueChanged(EventArgs.Empty)
        End If
    End Sub

    Protected Overrides Sub OnSelectedIndexChanged(e As EventArgs)
        If Not _suppressEvents Then
            MyBase.OnSelectedIndexChanged(e)
        End If
    End Sub

    Protected Overrides Sub OnSelectedValueChanged(e As EventArgs)
        If Not _suppressEvents Then
            MyBase.OnSelectedValueChanged(e)
        End If
    End Sub
End Class
