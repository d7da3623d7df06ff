' Writes report lines to a CSV file with Date, Description and Amount columns, formatted for
' export, and can build a file name from the report header.
Imports CsvHelper
Imports DAL

Namespace Reconcile
Public Class ExportCsv
    Public Class ExportCsvReq
        Public Property Data As ReportData
        Public Property Filename As String
    End Class

    Private Class CsvLine
        Public Property [Date] As String
        Public Property Description As String
        Public Property Amount As String

        ''' <summary>
        ''' Dates are in ISO format, descriptions are passed through MyTrim with a length of 100,
        ''' and amounts have exactly two decimals.
        ''' </summary>
        Public Sub New(rl As ReportData.ReportLine)
            [Date] = rl.Date.ToString("yyyy-MM-dd")
            Description = StringProcessing.MyTrim(rl.Description, 100, False, True)
            Amount = rl.Amount.ToString("F2")
        End Sub
    End Class

    Public Shared Function GetFilename(reportData As ReportData) As String

        Return $"{reportData.ReportHeader.Description} {reportData.ReportHeader.DateFrom:yyyy-MM-dd} - {reportData.ReportHeader.DateTo:yyyy-MM-dd}.csv"
    End Function

    Public Shared Sub Export(req As ExportCsvReq)
        ' This query is lazy, so each line is converted only while WriteRecords enumerates it; an
        ' existing file at Filename is overwritten.
        Dim csvList = req.Data.ReportLines.Select(Function(rl) New CsvLine(rl))
        Using sw As New IO.StreamWriter(req.Filename)
            Using csv As New CsvWriter(sw, False)
                csv.WriteRecords(csvList)
            End Using
        End Using
    End Sub

End Class
End Namespace
