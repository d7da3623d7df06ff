''' <summary>
''' A DataGridView combo column that filters visible items while the
''' drop-down is open.
''' </summary>
Public Class DataGridViewComboBoxWithFilterColumn
    Inherits DataGridViewComboBoxColumn

    Private _dropDownFilter As String = ""

    Public Sub New()
        CellTemplate = New ComboBoxWithFilterCell
    End Sub

    Public Property DropDownFilter As String
        Get
            Return _dropDownFilter
        End Get
        Set(value As String)
            _dropDownFilter = If(value, "")
        End Set
    End Property

    Public Overrides Property CellTemplate As DataGridViewCell
        Get
            Return MyBase.CellTemplate
        End Get
        Set(value As DataGridViewCell)
            ' Only this cell type's editing control applies DropDownFilter. The plain cell that
            ' the base constructor sets on Mono is let through; New replaces it at once.
            If value IsNot Nothing AndAlso Not TypeOf value Is ComboBoxWithFilterCell AndAlso value.GetType() IsNot GetType(DataGridViewComboBoxCell) Then
                Throw New System.InvalidCastException("Must be a ComboBoxWithFilterCell")
            End If
            MyBase.CellTemplate = value
        End Set
    End Property
End Class

Public Class ComboBoxWithFilterCell
    Inherits DataGridViewComboBoxCell

    Public Overrides ReadOnly Property EditType As Type
        Get
            Return GetType(ComboBoxWithFilterEditingControl)
        End Get
    End Property

    Public Overrides Sub InitializeEditingControl(rowIndex As Integer, initialFormattedValue As Object, dataGridViewCellStyle As DataGridViewCellStyle)
        MyBase.InitializeEditingControl(rowIndex, initialFormattedValue, dataGridViewCellStyle)
        ' The filter is set on the column and copied to the grid's editing control each time a
        ' cell starts editing.
        Dim col As DataGridViewComboBoxWithFilterColumn = TryCast(Me.OwningColumn, DataGridViewComboBoxWithFilterColumn)
        If col IsNot Nothing Then
            Dim edc As ComboBoxWithFilterEditingControl = TryCast(Me.DataGridView.EditingControl, ComboBoxWithFilterEditingControl)
            If edc IsNot Nothing Then
                edc.DropDownFilter = col.DropDownFilter
            End If
        End If
    End Sub
End Class

Public Class ComboBoxWithFilterEditingControl
    Inherits DataGridViewComboBoxEditingControl

    Private _dropDownFilter As String = ""
    Private _savedFilter As String = Nothing

    Public Property DropDownFilter As String
        Get
            Return _dropDownFilter
        End Get
        Set(value As String)
            _dropDownFilter = If(value, "")
        End Set
    End Property

    Protected Overrides Sub OnDropDown(e As EventArgs)
        ' Unlike the standalone combo, this filters the bound BindingSource in place. Other source
        ' types are never filtered.
        If Not String.IsNullOrEmpty(_dropDownFilter) AndAlso TypeOf Me.DataSource Is BindingSource Then
            Dim bs As BindingSource = DirectCast(Me.DataSource, BindingSource)
            ' Nothing means no filter was applied. An empty string means one was applied over an
            ' empty original, and close must still restore it.
            _savedFilter = If(bs.Filter, "")
            If Not String.IsNullOrEmpty(_savedFilter) Then
                bs.Filter = "(" & _savedFilter & ") AND (" & _dropDownFilter & ")"
            Else
                bs.Filter = _dropDownFilter
            End If
        End If
        MyBase.OnDropDown(e)
    End Sub

    Protected Overrides Sub OnDropDownClosed(e As EventArgs)
        MyBase.OnDropDownClosed(e)
        If _savedFilter IsNot Nothing AndAlso TypeOf Me.DataSource Is BindingSource Then
            ' CurrentCellChanged will trigger CommitEdit after this returns
            ' and DataGridViewComboBoxCell.ParseFormattedValue will call
            ' Items.IndexOf(text). Restore the unfiltered items so
            ' the selected text is always found in the list.
            Dim savedValue As Object = Me.SelectedValue
            Dim bs As BindingSource = DirectCast(Me.DataSource, BindingSource)
            ' The filter seen on open is restored, so any change made to it while open is
            ' discarded.
            bs.Filter = _savedFilter
            _savedFilter = Nothing
            ' Resetting the filter can move the selection, so the value read before the reset is
            ' put back. No value means no selection (Mono refuses a Nothing SelectedValue).
            If savedValue Is Nothing Then Me.SelectedIndex = -1 Else Me.SelectedValue = savedValue
        End If
    End Sub
End Class
