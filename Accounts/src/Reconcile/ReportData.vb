Imports DAL
Imports DAL.Models

Namespace Reconcile
''' <summary>
''' Flattens a batch into one header row and date-ordered lines with a running balance, shaped as a
''' DataSet for reporting.
''' </summary>
Public Class ReportData


    Public Property ReportHeader As ReportHeaderClass
    Public Property ReportLines As List(Of ReportLine)

    Private ReadOnly _reconcileBatch As ReconcileBatch

    Public Class ReportHeaderClass
        Public Property Description As String
        Public Property DateFrom As Date
        Public Property DateTo As Date
        Public Property HumanDuration As String

        Public Sub CalcHumanDuration()
            HumanDuration = DAL.MyDateAndTime.HumanizeTimespan(DateFrom - DateTo, DAL.MyDateAndTime.HumanizeTsOptions.None)
        End Sub
    End Class

    Public Class ReportLine
        Public Property [Date] As Date
        Public Property Description As String
        Public Property Amount As Decimal
        Public Property Gst As Decimal
        Public Property RunningBalance As Decimal
        Public Property ArrivalDate As Date
    End Class

    Public Function GetLineErrors() As List(Of String)
        Return _reconcileBatch.Reconciles.SelectMany(Function(rec) rec.Errors).ToList
    End Function

    Public Function ToDataSet(name As String) As DataSet
        'it seems you need to send just one row of a datatable? when for example the reportheader is a db table row,
        'however since this is just a class I need to wrap it in a generic list
        Dim rhList As New List(Of ReportHeaderClass) From {ReportHeader}
        Dim ds As New DataSet(name)
        ds.Tables.Add(DatabaseUtils.ListToDataTable(rhList, "ReportHeader"))
        ds.Tables.Add(DatabaseUtils.ListToDataTable(ReportLines, "ReportLines"))
        ' The errors from every Response in the batch form a third table.
        ds.Tables.Add(DatabaseUtils.ListToDataTable(GetLineErrors, "Errors"))
        Return ds
    End Function

    Public Sub New(ba As BankAccount, pm As PaymentMethod, rb As ReconcileBatch, rs As ReconcileSetting)

        _reconcileBatch = rb

        ReportHeader = New ReportHeaderClass
        With ReportHeader
            .Description = GetReportDesc(ba, pm)

            ' Min and Max throw on an empty list, so the batch must have produced at least one
            ' Response first.
            .DateFrom = rb.Reconciles.Min(Function(rec) rec.FromDate)
            .DateTo = rb.Reconciles.Max(Function(rec) rec.ToDate)
            .CalcHumanDuration()
        End With

        Dim allLineEntries As New List(Of ReportLine)
        rb.Reconciles.ForEach(
            Sub(rec)
                Dim recLineEntries = rec.LineEntries.Select(Function(le) New ReportLine With {
                                                                .Date = le.Date,
                                                                .Description = le.Description,
                                                                .Amount = le.Amount,
                                                                .Gst = le.Gst
                }).ToList
                allLineEntries.AddRange(recLineEntries)

                'Add a transfer line to simulate the withdrawl
                Dim arrivalDtStr = If(rec.ArrivalDate = Nothing, "", $" paid {rec.ArrivalDate:d}")
                ' This text must start with "Transfer", because ToXero decides a line is a
                ' transfer by that prefix.
                Dim descr = $"Transfer from {rs.TempAccountName} to {rs.DestAccountName}{arrivalDtStr}"
                ' The transfer is dated at the period end and carries the negated period amount.
                ' For example, sales of 100 and a fee of -3 with an Amount of 97 give -97, and the
                ' balance returns to 0 when Amount equals the period's line sum.
                allLineEntries.Add(New ReportLine With {
                                    .Date = rec.ToDate,
                                    .Description = descr,
                                    .Amount = -rec.Amount,
                                    .ArrivalDate = rec.ArrivalDate
                })

            End Sub)
        ' OrderBy is stable, so lines with the same date keep the order they were added in. A
        ' period's transfer stays after that period's lines.
        Dim allLinesFormatedOrdered = allLineEntries.OrderBy(Function(rl) rl.Date).ToList

        'running total
        Dim runningBalance = 0D
        allLinesFormatedOrdered.ForEach(
            Sub(rl)
                ' The balance starts at zero, not at the account's opening balance.
                runningBalance += rl.Amount
                rl.RunningBalance = runningBalance
            End Sub)

        ReportLines = allLinesFormatedOrdered

    End Sub

    Private Function GetReportDesc(ba As BankAccount, pm As PaymentMethod) As String
        'So we have reconcile generated from a [stripe, paypal, square] payments accounts
        'We will need [StripeClearing, BankAccount], [PaypalClearing, BankAccount], etc. accounts
        'The Reconcilliations will generate Cash Spend on the [Stripe, Paypal, Square, etc] account and Spend on the bank account for fees
        Select Case ba.GetAccountType
            Case BankAccount.AccountTypes.Domestic
                'IN progress
                Return ba.Name
            Case Else
                'Outstanding payment this will only produce a single Reconcile line much like a cashspend or saleReceipt
                Return pm.Method
        End Select

    End Function

End Class
End Namespace
