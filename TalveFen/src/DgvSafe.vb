' Extends the WinForms DataGridView with defaults and guards for bound grids whose columns are
' added by hand. AddTbCol, AddCbCol and AddLinkCol hand off to the shared GetTbCol, GetCbCol and
' GetLinkCol factories, which bind each column to dpn or, when dpn is Nothing, to the header text.
' Exceptions from disposal, handle creation, message processing and grid data errors are caught
' and passed to MyReportError. MyReportError drops a few known benign cases and logs the rest. The
' DataTable property should be set before columns are added, since AddTbCol reads input limits
' from it.
Imports DAL

Public Class DgvSafe
    Inherits DataGridView

    ''' <summary>
    ''' This class never binds the grid to this table; only AddTbCol reads it, to look up a column's
    ''' MaxLength.
    ''' </summary>
    Public Property DataTable As DataTable

    Public Sub New()
        ' Giving the header the same selection colour as its normal colour keeps a header from
        ' looking highlighted when its column holds the current cell.
        Me.ColumnHeadersDefaultCellStyle.SelectionBackColor = Me.ColumnHeadersDefaultCellStyle.BackColor
        ' Columns come only from the Add*Col helpers; binding a source creates none.
        AutoGenerateColumns = False
        MultiSelect = False
        ' With no placeholder new row, Rows.Count counts only data rows, which is the range
        ' SelectRow checks.
        AllowUserToAddRows = False
    End Sub

    ''' <summary>
    ''' Some notifications are dropped without logging: corrupted-index messages, anything thrown
    ''' inside DataView.MaintainDataView, and null-argument or missing-key errors raised while the
    ''' grid reads cell values or errors. Everything else is logged with the grid name and the
    ''' caller's source tag.
    ''' </summary>
    Private Sub MyReportError(source As String, ex As Exception)
        ' The empty Catch keeps a failure in logging itself from escaping into the overrides and
        ' handlers that call this.
        Try
            If ex.Message.Contains("internal index is corrupted") Then
                Exit Sub
            End If

            If ex.StackTrace IsNot Nothing AndAlso ex.StackTrace.Contains("DataView.MaintainDataView") Then
                Exit Sub
            End If

            If ex.StackTrace IsNot Nothing AndAlso (ex.StackTrace.Contains("DataGridViewDataConnection.GetValue") OrElse ex.StackTrace.Contains("DataGridViewDataConnection.GetError")) Then
                If TypeOf ex Is ArgumentNullException OrElse TypeOf ex Is Collections.Generic.KeyNotFoundException Then
                    Exit Sub
                End If
            End If

            Logging.ReportError($"DgvSafe - {source} - Notification", ex, New String() {$"DataGridView: {Name}", $"Source: {source}"})
        Catch
        End Try
    End Sub

    Protected Overrides Sub Dispose(isDisposing As Boolean)
        Try
            If isDisposing Then
                ' The Handles clause attached this handler, so removing it first means no cell
                ' change during base disposal reaches MoveToNextVisibleCell.
                RemoveHandler CurrentCellChanged, AddressOf DgvSafe_CurrentCellChanged
            End If

            MyBase.Dispose(isDisposing)
        Catch ex As Exception
            MyReportError(NameOf(Dispose), ex)
        End Try
    End Sub

    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        Try
            ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing

            Dim checker = TopLeftHeaderCell ' Initializes header so customizations don't get lost on move ???

            MyBase.OnHandleCreated(e)
        Catch ex As Exception
            MyReportError(NameOf(OnHandleCreated), ex)
        End Try
    End Sub

    Private Sub DgvSafe_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles Me.DataError
        ' Mono passes the converter's ArgumentException, with the FormatException inside it.
        Dim isFormatError = TypeOf e.Exception Is FormatException OrElse TypeOf e.Exception?.InnerException Is FormatException
        ' Only non-format errors are logged, because format errors are expected from user input
        ' and are handled below.
        If Not isFormatError Then
            MyReportError("DataError1", e.Exception)
        End If

        Try
            If isFormatError Then
                ' Shows the rejected editor text beside the stored value. For example, typing abc
                ' into a numeric cell holding 5 reports abc and reverts to 5.
                RaldaRix.OkoMsg($"Invalid value: {EditingControl.Text}{vbCrLf}{vbCrLf}Reverting to: {CurrentCell.Value}", "Ixmenex", MsgBoxStyle.Exclamation)
                ' If there is no editing control or the stored value is Nothing, this throws, and
                ' the failure is reported as DataError2.
                EditingControl.Text = CurrentCell.Value.ToString
            End If
        Catch ex As Exception
            MyReportError("DataError2", ex)
        End Try

        ' This is set on every path, so the grid never rethrows a data error.
        e.ThrowException = False
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        Try
            ' An exception thrown while the base handles a window message is reported and
            ' swallowed, not propagated.
            MyBase.WndProc(m)
        Catch ex As Exception
            MyReportError(NameOf(WndProc), ex)
        End Try
    End Sub

    ''' <summary>
    ''' Makes the row current by putting the current cell in its first visible column, or in column
    ''' 0 when none is visible. An out-of-range index such as -1 or Rows.Count does nothing.
    ''' </summary>
    Public Sub SelectRow(rowIndex As Integer)
        If rowIndex >= 0 AndAlso rowIndex < Rows.Count Then
            Dim row As DataGridViewRow = Rows(rowIndex)
            Try
                CurrentCell = row.Cells(If(Columns.GetFirstColumn(DataGridViewElementStates.Visible)?.Index, 0))
            Catch e As InvalidOperationException
                ' Failed - cell is frozen?
            End Try
        End If
    End Sub

    Public Sub SelectFullRow()
        Dim rowSel As Integer = GetSelectedRowIndex()
        ' With no current cell, GetSelectedRowIndex gives -1 and nothing is selected.
        If rowSel = -1 Then
            Return
        End If

        Rows(rowSel).Selected = True
    End Sub

    ''' <summary>
    ''' When True, binding completion and clicks on empty grid space clear the selection.
    ''' </summary>
    Public Property NoRowSelectOnInitialLoad As Boolean = False

    Public Sub EnableRowSelect()
        SelectionMode = DataGridViewSelectionMode.FullRowSelect
    End Sub

    Public Sub EnableRowMultiSelect()
        ' The constructor turns multi-select off, so this must be called to get it back.
        MultiSelect = True
        EnableRowSelect()
    End Sub

    Public Function GetSelectedRowIndex() As Integer
        ' This is the current cell's row, which is not necessarily a selected row.
        Return If(CurrentCell Is Nothing, -1, CurrentCell.RowIndex)
    End Function

    ''' <summary>
    ''' This only affects columns that exist at the time of the call, so call it after all columns
    ''' are added.
    ''' </summary>
    Public Sub DisableSorting()
        For Each column As DataGridViewColumn In Columns
            column.SortMode = DataGridViewColumnSortMode.NotSortable
        Next column
    End Sub

    Public Function AddTbCol(headerText As String, Optional dpn As String = Nothing, Optional asm As DataGridViewAutoSizeColumnMode = DataGridViewAutoSizeColumnMode.DisplayedCells,
                             Optional cellFormat As String = Nothing, Optional maxLength As Integer = Short.MaxValue, Optional isReadOnly As Boolean = False) As DataGridViewTextBoxColumn
        Try
            ' Leaving maxLength at its Short.MaxValue default means no explicit limit, so with a
            ' DataTable set the bound column's MaxLength is used. A string column limited to 50
            ' gives 50, while an unlimited column gives -1, which GetTbCol ignores. If no column
            ' has that name, the lookup yields Nothing, so this throws and returns Nothing without
            ' adding a column.
            maxLength = If(DataTable IsNot Nothing AndAlso maxLength = Short.MaxValue, DataTable.Columns(If(dpn, headerText)).MaxLength, maxLength)
            Dim result = GetTbCol(headerText, dpn, asm, cellFormat, maxLength, isReadOnly)
            Columns.Add(result)
            Return result
        Catch ex As Exception
            MyReportError(NameOf(AddTbCol), ex)
            Return Nothing
        End Try
    End Function

    Public Sub AddCbCol(headerText As String, Optional dpn As String = Nothing, Optional asm As DataGridViewAutoSizeColumnMode = DataGridViewAutoSizeColumnMode.DisplayedCells, Optional isReadOnly As Boolean = False)
        Dim cbCol As DataGridViewCheckBoxColumn = GetCbCol(headerText, dpn, asm, isReadOnly)
        Columns.Add(cbCol)
    End Sub

#Region "PreventingInvisibleCellSelection"
    ''' <summary>
    ''' Setting CurrentCell in MoveToNextVisibleCell raises this again, but the new cell is visible,
    ''' so the recursion stops.
    ''' </summary>
    Private Sub DgvSafe_CurrentCellChanged(sender As Object, e As EventArgs) Handles Me.CurrentCellChanged
        ' Ensure the current cell is not on an invisible column
        If CurrentCell IsNot Nothing AndAlso Not CurrentCell.Visible Then
            MoveToNextVisibleCell()
        End If
    End Sub

    ''' <summary>
    ''' Scans forward from the current cell: first the rest of its row, then each later row from
    ''' column 0. The first visible cell it finds becomes current. For example, starting at row 2
    ''' column 3 of a five-column grid with columns 3 and 4 hidden, it lands on row 3 column 0. If
    ''' no visible cell follows, the current cell stays where it is.
    ''' </summary>
    Private Sub MoveToNextVisibleCell()
        ' Find the next visible cell in the grid
        Dim startRowIndex As Integer = CurrentCell.RowIndex
        Dim startColumnIndex As Integer = CurrentCell.ColumnIndex

        For rowIndex = startRowIndex To RowCount - 1
            For columnIndex = startColumnIndex To ColumnCount - 1
                If Rows(rowIndex).Cells(columnIndex).Visible Then
                    CurrentCell = Rows(rowIndex).Cells(columnIndex)
                    Return
                End If
            Next
            startColumnIndex = 0 ' Reset the column index for subsequent rows
        Next
    End Sub
#End Region

    Public Overloads Shared Function GetTbCol(headerText As String, Optional dpn As String = Nothing, Optional asm As DataGridViewAutoSizeColumnMode = DataGridViewAutoSizeColumnMode.DisplayedCells,
                                              Optional cellFormat As String = Nothing, Optional maxLength As Integer = Short.MaxValue, Optional isReadOnly As Boolean = False) As DataGridViewTextBoxColumn
        dpn = If(dpn, headerText)
        Dim tbCol As DataGridViewTextBoxColumn = New DataGridViewTextBoxColumn With {.HeaderText = headerText, .DataPropertyName = dpn, .AutoSizeMode = asm, .ReadOnly = isReadOnly}
        ' A zero or negative length, such as -1 from an unlimited DataColumn, leaves the column's
        ' default input length in place.
        If maxLength > 0 Then
            tbCol.MaxInputLength = maxLength
        End If

        If cellFormat IsNot Nothing Then
            tbCol.DefaultCellStyle.Format = cellFormat
        End If

        Return tbCol
    End Function

    Public Function AddLinkCol(headerText As String, Optional dpn As String = Nothing, Optional asm As DataGridViewAutoSizeColumnMode = DataGridViewAutoSizeColumnMode.DisplayedCells) As DataGridViewLinkColumn
        Dim result = GetLinkCol(headerText, dpn, asm)
        Columns.Add(result)
        Return result
    End Function

    Public Overloads Shared Function GetLinkCol(headerText As String,
                                                Optional dpn As String = Nothing,
                                                Optional asm As DataGridViewAutoSizeColumnMode = DataGridViewAutoSizeColumnMode.DisplayedCells) As DataGridViewLinkColumn
        dpn = If(dpn, headerText)
        ' Links use the hot-track colour in every state and never take a visited colour, so
        ' clicked links look the same as unclicked ones.
        Return New DataGridViewLinkColumn With {
                .HeaderText = headerText,
                .DataPropertyName = dpn,
                .AutoSizeMode = asm,
                .LinkBehavior = LinkBehavior.HoverUnderline,
                .ActiveLinkColor = SystemColors.HotTrack,
                .LinkColor = SystemColors.HotTrack,
                .TrackVisitedState = False
            }
    End Function

    Public Overloads Shared Function GetCbCol(headerText As String,
                                              Optional dpn As String = Nothing,
                                              Optional asm As DataGridViewAutoSizeColumnMode = DataGridViewAutoSizeColumnMode.DisplayedCells,
                                              Optional isReadOnly As Boolean = False) As DataGridViewCheckBoxColumn
        dpn = If(dpn, headerText)
        Return New DataGridViewCheckBoxColumn With {
                .HeaderText = headerText,
                .DataPropertyName = dpn,
                .AutoSizeMode = asm,
                .ReadOnly = isReadOnly
            }
    End Function

    Private Sub DgvSafe_DataBindingComplete(sender As Object, dbce As DataGridViewBindingCompleteEventArgs) Handles Me.DataBindingComplete
        ' This runs after every binding completion, not only the first, so a rebind also clears
        ' the selection.
        If Not NoRowSelectOnInitialLoad Then Return
        ClearSelection()
        Return
    End Sub

    Private Sub DgvSafe_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
        If Not NoRowSelectOnInitialLoad Then Return
        Dim hti As HitTestInfo = Me.HitTest(e.X, e.Y)
        ' Only a click that hits no cell, header or other grid part clears the selection.
        If hti.Type = DataGridViewHitTestType.None Then
            ClearSelection()
        End If
    End Sub
End Class
