' Plain stand-in for the Stimulsoft reporting engine. It does not read the report layout in the
' .mrt file: Render lays out every table of the registered DataSet as a text grid on A4 pages,
' under the report's name; StiPreviewControl shows those pages and Print sends them to a printer
' through a PrintDocument. Design shows the same pages, since there is no designer.
Imports System.Drawing.Printing

Namespace Stimulsoft.Report

    Public Class StiReport
        ''' <summary>A4 in hundredths of an inch, the unit of PrintDocument page bounds.</summary>
        Friend Shared ReadOnly PageSize As New Size(827, 1169)
        Private Const Margin As Integer = 50
        Private Const FontSize As Single = 8.0F

        Private _data As DataSet
        Private _pages As List(Of List(Of String))

        Public ReadOnly Property ReportName As String = ""
        Public ReadOnly Property ReportFile As String

        Public Sub RegData(ds As DataSet)
            _data = ds
        End Sub

        Public Sub Load(path As String)
            If Not IO.File.Exists(path) Then Throw New IO.FileNotFoundException("Report file not found", path)
            _ReportFile = path
            _ReportName = IO.Path.GetFileNameWithoutExtension(path)
        End Sub

        ''' <summary>Line height in hundredths of an inch: the font size in points plus a quarter.</summary>
        Private Const LineHeight As Single = FontSize * 100.0F / 72.0F * 1.25F

        Private Shared Function LinesPerPage() As Integer
            ' One line is kept free at the bottom for the page number.
            Return CInt(Math.Floor((PageSize.Height - 2 * Margin) / LineHeight)) - 1
        End Function

        Public Sub Render(Optional showProgress As Boolean = True)
            Dim lines As New List(Of String) From {ReportName, New String("="c, Math.Max(ReportName.Length, 1)), ""}
            If _data IsNot Nothing Then
                For Each dt As DataTable In _data.Tables
                    lines.Add($"{dt.TableName} ({dt.Rows.Count} rows)")
                    ' Each column is as wide as its longest value, header included.
                    Dim cols = dt.Columns.Cast(Of DataColumn).ToList()
                    Dim rows = dt.Rows.Cast(Of DataRow).Where(Function(r) r.RowState <> DataRowState.Deleted).ToList()
                    Dim widths = cols.Select(Function(c) Math.Max(c.ColumnName.Length, rows.Select(Function(r) CellText(r(c)).Length).DefaultIfEmpty(0).Max())).ToList()
                    lines.Add(String.Join(" | ", cols.Select(Function(c, i) c.ColumnName.PadRight(widths(i)))))
                    lines.Add(String.Join("-+-", widths.Select(Function(w) New String("-"c, w))))
                    For Each r In rows
                        lines.Add(String.Join(" | ", cols.Select(Function(c, i) CellText(r(c)).PadRight(widths(i)))))
                    Next
                    lines.Add("")
                Next
            End If
            Dim perPage = LinesPerPage()
            _pages = New List(Of List(Of String))
            For i = 0 To lines.Count - 1 Step perPage
                _pages.Add(lines.Skip(i).Take(perPage).ToList())
            Next
        End Sub

        Private Shared Function CellText(v As Object) As String
            If v Is Nothing OrElse IsDBNull(v) Then Return ""
            Return v.ToString().Replace(vbCr, " ").Replace(vbLf, " ")
        End Function

        Friend ReadOnly Property PageCount As Integer
            Get
                Return If(_pages Is Nothing, 0, _pages.Count)
            End Get
        End Property

        ''' <summary>Draws one rendered page into bounds given in hundredths of an inch.</summary>
        Friend Sub DrawPage(g As Graphics, pageIndex As Integer, bounds As Rectangle)
            If _pages Is Nothing Then Render(False)
            g.FillRectangle(Brushes.White, bounds)
            Using f As New Font(FontFamily.GenericMonospace, FontSize)
                Dim y As Single = bounds.Top + Margin
                For Each line In _pages(pageIndex)
                    g.DrawString(line, f, Brushes.Black, bounds.Left + Margin, y)
                    y += LineHeight
                Next
                g.DrawString($"Page {pageIndex + 1} of {PageCount}", f, Brushes.Gray, bounds.Left + Margin, bounds.Bottom - Margin)
            End Using
        End Sub

        Public Sub Print(Optional showPrintDialog As Boolean = True, Optional ps As PrinterSettings = Nothing)
            If _pages Is Nothing Then Render(False)
            Using pd As New PrintDocument
                If ps IsNot Nothing Then pd.PrinterSettings = ps
                pd.DocumentName = ReportName
                If showPrintDialog Then
                    Using dlg As New PrintDialog With {.Document = pd}
                        If dlg.ShowDialog() <> DialogResult.OK Then Return
                    End Using
                End If
                Dim page = 0
                AddHandler pd.PrintPage, Sub(s, e)
                                             DrawPage(e.Graphics, page, e.PageBounds)
                                             page += 1
                                             e.HasMorePages = page < PageCount
                                         End Sub
                pd.Print()
            End Using
        End Sub

        Public Sub Design()
            If _pages Is Nothing Then Render(False)
            Using f As New Form With {.Text = $"{ReportName} (no designer in this stand-in)", .Size = New Size(880, 900)}
                f.Controls.Add(New Render.StiPreviewControl With {.Dock = DockStyle.Fill, .Report = Me})
                f.ShowDialog()
            End Using
        End Sub
    End Class

End Namespace

Namespace Stimulsoft.Report.Render

    ''' <summary>Shows the rendered pages of a report one under another, scrolling.</summary>
    Public Class StiPreviewControl
        Inherits Panel

        Private _report As StiReport

        Public Sub New()
            AutoScroll = True
            BackColor = Color.DimGray
        End Sub

        Public Property Report As StiReport
            Get
                Return _report
            End Get
            Set(value As StiReport)
                _report = value
                Controls.Clear()
                If value Is Nothing Then Return
                If value.PageCount = 0 Then value.Render(False)
                For i = 0 To value.PageCount - 1
                    ' Pages are drawn at screen size: hundredths of an inch at 96 dpi.
                    Dim bm As New Bitmap(CInt(StiReport.PageSize.Width * 0.96), CInt(StiReport.PageSize.Height * 0.96))
                    Using g = Graphics.FromImage(bm)
                        g.PageUnit = GraphicsUnit.Display
                        g.PageScale = 0.96F
                        value.DrawPage(g, i, New Rectangle(Point.Empty, StiReport.PageSize))
                    End Using
                    Controls.Add(New PictureBox With {.Image = bm, .SizeMode = PictureBoxSizeMode.AutoSize,
                                 .Location = New Point(10, 10 + i * (bm.Height + 10))})
                Next
            End Set
        End Property
    End Class

End Namespace
