' Converts between plain text and RTF, and checks or repairs RTF strings, by loading them into a
' hidden RichTextBox. Each thread lazily creates its own control, while IsValid is a shared flag
' recording whether the latest conversion or check succeeded. RepairRtfColumn walks a DataTable
' and rewrites invalid RTF cells through RepairRtf, which tries progressively more lossy
' recoveries.
Imports System.Data
Imports System.Windows.Forms
Imports DAL

Public Module RtfSl
    <ThreadStatic>
    Private _rtb As RichTextBox

    Private ReadOnly Property Rtb As RichTextBox
        Get
            ' Created on first use per thread, because ThreadStatic gives each thread its own
            ' field.
            If _rtb Is Nothing Then _rtb = New RichTextBox()
            Return _rtb
        End Get
    End Property

    ''' <summary>
    ''' Overwritten by TextToRtf, RtfToText and IsValidRtf, so it must be read straight after the
    ''' call of interest.
    ''' </summary>
    Public Property IsValid As Boolean

#Region "Public Functions"

    Public Function TextToRtf(text As String) As String
        Try
            If text Is Nothing Then
                text = ""
            End If

            Rtb.Text = text
            IsValid = True
            Return Rtb.Rtf
        Catch ex As Exception
            IsValid = False
            Return ""
        End Try
    End Function

    Public Function RtfToText(rtf As String) As String
        Try
            ' Blank input returns an empty string without touching IsValid.
            If String.IsNullOrWhiteSpace(rtf) Then Return ""

            Rtb.Rtf = rtf
            IsValid = True
            Return Rtb.Text
        Catch ex As Exception
            IsValid = False
            ' On a parse failure the input is returned unchanged.
            Return rtf
        End Try
    End Function

    Public Function IsValidRtf(rtf As String) As Boolean
        Try
            Rtb.Rtf = rtf
            IsValid = True
        Catch ex As Exception
            IsValid = False
        End Try

        Return IsValid
    End Function

    Public Function RepairRtf(rtf As String) As String
        If String.IsNullOrEmpty(rtf) Then Return rtf
        If IsValidRtf(rtf) Then Return rtf

        Dim i = rtf.IndexOf("{\rtf", StringComparison.Ordinal)
        ' An index above zero means other text comes before the RTF header, so the check is
        ' retried from the header onwards.
        If i > 0 Then
            Dim trimmed = rtf.Substring(i)
            If IsValidRtf(trimmed) Then Return trimmed
        End If

        ' Because RtfToText returns unparseable input unchanged, this step can wrap the raw markup
        ' as literal text in fresh RTF.
        Dim textOnly = RtfToText(rtf)
        Dim reRtf = TextToRtf(textOnly)
        If IsValidRtf(reRtf) Then
            Return reRtf
        End If

        ' The last resort is an empty RTF document.
        Return TextToRtf("")
    End Function

    Public Function RepairRtfColumn(dt As DataTable, columnName As String) As Integer
        If dt Is Nothing OrElse Not dt.Columns.Contains(columnName) Then
            Return 0
        End If

        Dim RepairsCount = 0
        For Each dr As DataRow In dt.Rows
            If DatabaseUtils.RowIsInValid(dr) Then Continue For

            Dim s = Clean.CleanString(dr(columnName), "", False)
            If String.IsNullOrEmpty(s) Then Continue For

            If IsValidRtf(s) Then Continue For

            dr(columnName) = RepairRtf(s)
            RepairsCount += 1
        Next

        ' Counts only cells that were rewritten.
        Return RepairsCount
    End Function

#End Region

End Module
