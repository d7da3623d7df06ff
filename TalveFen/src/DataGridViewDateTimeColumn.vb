''' <summary>
''' Defines a grid column whose cells edit dates through CalendarEditingControl. The column is built
''' with a CalendarCell template. That cell names the control as its editor and declares Date as its
''' value type. On entering edit mode, it copies the cell's format and value into the control.
''' </summary>
Public Class DataGridViewDateTimeColumn
    Inherits DataGridViewColumn
    Public Sub New()
        MyBase.New(New CalendarCell)
    End Sub

    Public Overrides Property CellTemplate() As DataGridViewCell
        Get
            Return MyBase.CellTemplate
        End Get
        Set(ByVal value As DataGridViewCell)
            If value IsNot Nothing AndAlso Not value.GetType().IsAssignableFrom(GetType(CalendarCell)) Then
                Throw New System.InvalidCastException("Must be a CalendarCell")
            End If
            MyBase.CellTemplate = value
        End Set
    End Property
End Class

Public Class CalendarCell
    Inherits DataGridViewTextBoxCell

    Public Overrides Sub InitializeEditingControl(rowIndex As Integer, initialFormattedValue As Object, dataGridViewCellStyle As DataGridViewCellStyle)
        ' Mono's text box cell puts its own text box in as the grid's editing control, so there the
        ' base setup is left out; Mono adds the date picker to the grid by itself.
        If Type.GetType("Mono.Runtime") Is Nothing Then MyBase.InitializeEditingControl(rowIndex, initialFormattedValue, dataGridViewCellStyle)
        ' The cast relies on the grid having created the editing control of the type EditType
        ' returns.
        Dim ctl As CalendarEditingControl = DirectCast(DataGridView.EditingControl, CalendarEditingControl)
        ctl.CustomFormat = dataGridViewCellStyle.Format
        ' Nothing and DBNull both count as empty, so a new or cleared cell opens on the current
        ' date and time from DefaultNewRowValue.
        If Me.Value Is Nothing OrElse IsDBNull(Me.Value) Then
            ctl.Value = CDate(Me.DefaultNewRowValue)
        Else
            ctl.Value = CDate(Me.Value)
        End If
    End Sub

    Public Overrides ReadOnly Property EditType() As Type
        Get
            Return GetType(CalendarEditingControl)
        End Get
    End Property

    Public Overrides ReadOnly Property ValueType() As Type
        Get
            Return GetType(Date)
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultNewRowValue() As Object
        Get
            Return Date.Now
        End Get
    End Property

End Class
