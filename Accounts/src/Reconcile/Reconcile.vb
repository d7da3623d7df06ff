' Builds reconciliation summaries that turn payments recorded in the local database into dated,
' GST-tagged line entries for a bank account. Generate picks a path by account type. Stripe
' accounts are reconciled one payout at a time against that payout's balance transactions. Other
' accounts sum local payments between two dates. Both paths fill a Response through
' AddLineEntries, which tags or splits each amount by comparing its GST with a 10% inclusive rate
' and records anomalies in Errors. Item wraps one row of the shared join and derives each
' payment's amount and prorated GST, while GetFirstDateAfter gives the start date of the next
' period.
Namespace Reconcile
Public Class Reconcile
    ''' <summary>
    ''' Product types that are summed into separate lines; the list order fixes the order of grouped
    ''' entries and so the order of their one-minute timestamps.
    ''' </summary>
    Private ReadOnly _groupings As New List(Of String) From {"Product", "Service", "Payment", "Refund"}
    Private ReadOnly _ba As DAL.Models.BankAccount
    Private ReadOnly _sc As StripeSl.Config

    Public Sub New(ba As DAL.Models.BankAccount)
        _ba = ba
        _sc = New StripeSl.Config(ba)
    End Sub

#Region "Common SQL"
    ''' <summary>
    ''' Shared column list and joins for every query; the inner joins drop any ledger allocation
    ''' that lacks a payment, product, bank account, method or doctor row, and Item's constructor
    ''' reads its models from these columns.
    ''' </summary>
    Const CommonSql As String = "l.LedgerID, l.PatientID, l.ParentID, l.DoctorID, l.LedgerDate, l.ProductID, l.Total, l.GST, l.StateTax, 
lpj.PaidAmount, 
u.Username, u.FamilyName, u.GivenName, u.Title, 
prod.ProductName, prod.ProductType, 
pay.Amount, pay.PaymentMethodID, pay.BankAccountID, pay.Date, pay.ReceiptNumber, 
ba.Name, pm.Method
from ledgers l
inner join LedgerPaymentJunction lpj on lpj.LedgerID = l.LedgerID
inner join Payments pay on pay.PaymentID = lpj.PaymentID
inner join Products prod on prod.ProductID = l.ProductID
inner join BankAccounts ba on ba.BankAccountID = pay.BankAccountID
inner join PaymentMethods pm on pm.PaymentMethodID = pay.PaymentMethodID
inner join Users u on u.UserID = l.DoctorID
"

#End Region

    Public Function Generate(pm As DAL.PaymentMethod, fromDate As Date, toDate As Date, dontGroup As Boolean) As Response
        ' SpecifyKind only marks the dates as local without shifting their clock time, so later
        ' ToLocalTime calls on them return them unchanged.
        Dim fd = Date.SpecifyKind(fromDate, DateTimeKind.Local)
        Dim td = Date.SpecifyKind(toDate, DateTimeKind.Local)
        Dim ssl As New StripeSl.PayoutSl(_sc)
        Select Case _ba.GetAccountType()
            Case DAL.Models.BankAccount.AccountTypes.StripeAccount
                ' Get the next payout dataframe from Stripe and work out what the next transactions should be. Then match those to Ixmenex entries.
                Dim payout = ssl.GetNextAfter(fd)
                ' The Stripe path ignores pm, toDate and dontGroup, and yields Nothing when no
                ' payout follows fd.
                Return GenerateForStripe(payout)
            Case Else
                Return GenerateForOther(pm, fd, td, dontGroup)
        End Select
    End Function

    ''' <summary>
    ''' Matches a payout's balance transactions to local payments by charge ID and sums them by
    ''' product type, then adds missing, fee and balancing entries so that the line entries total
    ''' the payout amount.
    ''' </summary>
    Public Function GenerateForStripe(payout As Stripe.Payout) As Response
        If payout Is Nothing Then Return Nothing

        Dim ssl As New StripeSl.BalanceTransactionSl(_sc)
        Dim bts = ssl.GetListByPayoutId(payout.Id)

        ' Find all Stripe chargeIDs
        Dim chargeIDs = bts.Where(Function(bt) If(bt.SourceId?.StartsWith("ch_"), False)).Select(Function(bt) bt.SourceId).ToList

        ' Load the Ixmenex data
        Dim where As String = $"SELECT {CommonSql} WHERE {DAL.DatabaseUtils.CreateWhereInClause("pay.ReceiptNumber", chargeIDs, False)}"
        ' Local payments are looked up by receipt number, which holds the Stripe charge ID;
        ' StripeBt is attached afterwards and takes no part in the sums.
        Dim items = DAL.DatabaseUtils.TableToList(Of Item)(DAL.DatabaseUtils.GetDataTable(where))

        items.ForEach(Sub(item)
                          ' Find the corresponding Stripe ID
                          item.StripeBt = bts.FirstOrDefault(Function(bt) bt.SourceId = item.Payment.ReceiptNumber)
                      End Sub)

        ' Look for any Stripe payments that don't match a Ixmenex payment
        ' E.g. refunds and chargebacks
        Dim missing = bts.Where(Function(bt) bt.Type <> "payout" AndAlso Not items.Any(Function(item) item.Payment.ReceiptNumber = bt.SourceId)).ToList

        ' Now set up the response object
        Dim psl As New StripeSl.PayoutSl(_sc)
        ' The response covers the day before the end of the data frame that follows the payout's
        ' creation; Stripe amounts are in cents, hence each division by 100.
        Dim nextStart = psl.GetDataFrameEnd(payout.Created).ToLocalTime()
        Dim result As New Response(nextStart.AddDays(-1), nextStart)
        ' Every unmatched non-payout transaction, refunds included, gets an error line, and its
        ' amount goes into the missing-entry line below.
        result.Errors = missing.Select(Function(bt) $"{bt.Created.ToLocalTime()} Missing charge {bt.SourceId} in the amount of {bt.Amount / 100:c}. Treating as payment.").ToList
        ' Count is the number of Stripe charges, which can exceed the number of matched local
        ' items.
        result.Count = chargeIDs.Count
        result.Amount = payout.Amount / 100
        result.ArrivalDate = payout.ArrivalDate.ToLocalTime()

        ' Sum from Ixmenex
        _groupings.ForEach(Sub(grouping)
                               Dim key As String = grouping
                               Dim collect = items.Where(Function(item) item.Product.ProductType = key).ToList
                               If collect.Any() Then
                                   result.AddLineEntries(collect.Sum(Function(item) item.Amount()), collect.Sum(Function(item) item.Gst()), key)
                               End If
                           End Sub)

        ' If there are any missing processor entries then we need to add them
        If missing.Any Then
            ' Missing amounts are netted, so a refund and a charge of equal size cancel out and
            ' add no line.
            Dim total = missing.Sum(Function(bt) bt.Amount) / 100
            If total <> 0 Then result.AddLineEntries(total, 0, "Payment - missing from Ixmenex")
        End If

        ' Get the total fee
        Dim bankFee = CDec(-bts.Sum(Function(bt) bt.Fee)) / 100
        ' Fee GST is read from the first fee detail whose description contains GST, with 0 when
        ' there is none; both totals are negated because fees reduce the payout.
        Dim bankFeeGst = -bts.Sum(Function(bt) If(bt.FeeDetails.FirstOrDefault(Function(fd) fd.Description.Contains("GST"))?.Amount, 0L) / 100D)
        result.AddLineEntries(bankFee, bankFeeGst, "Bank Fee")

        ' Add a "balancing" entry for the difference
        Dim resultAmount = result.Amount
        ' Whatever the other lines don't explain goes into one balancing entry; e.g. a payout of
        ' 90.00 with lines of 100.00 and -3.00 gives a pad of -7.00, so the entries sum to the
        ' payout.
        Dim total2 = result.LineEntries.Sum(Function(le) le.Amount)
        Dim pad = (resultAmount - total2)
        If pad <> 0 Then result.AddLineEntries(pad, 0, "Payment - part missing from Ixmenex")

        Return result
    End Function

    ''' <summary>
    ''' Sums payments made with pm from fromDate up to but excluding toDate, and sets Amount from
    ''' the entries produced.
    ''' </summary>
    Private Function GenerateForOther(pm As DAL.PaymentMethod, fromDate As Date, toDate As Date, dontGroup As Boolean) As Response
        ' Find the items
        Dim items = GetItems(pm, fromDate, toDate)
        Dim result As New Response(fromDate, toDate)
        result.Count = items.Count

        If dontGroup Then
            ' All ungrouped entries carry the latest payment date; with no items the ForEach below
            ' adds nothing, so Nothing is never passed on.
            Dim dt = If(items.Any(), Date.SpecifyKind(items.Max(Function(item) item.Date), DateTimeKind.Local), Nothing)
            items.ForEach(Sub(item)
                              ' Each payment becomes its own entry, described by the payment
                              ' method's name rather than its product type.
                              result.AddLineEntries(item.Amount(), item.Gst(), pm.Method, dt)
                          End Sub)
        Else
            ' Sum
            _groupings.ForEach(Sub(grouping)
                                   Dim key As String = grouping
                                   ' Items whose product type matches none of the groupings still
                                   ' count in Count but produce no line.
                                   Dim collect = items.Where(Function(item) item.Product.ProductType = key).ToList
                                   If collect.Any() Then
                                       ' Each grouped line is dated with the latest payment date
                                       ' across all items, not only those in its own group.
                                       result.AddLineEntries(collect.Sum(Function(item) item.Amount()), collect.Sum(Function(item) item.Gst()), key, Date.SpecifyKind(items.Max(Function(item) item.Date), DateTimeKind.Local))
                                   End If
                               End Sub)
        End If

        ' A SomeGst split still sums to its original amount, so Amount equals the summed item
        ' amounts of the groups that produced lines.
        result.Amount = result.LineEntries.Sum(Function(le) le.Amount)

        Return result
    End Function

    Public Function GetFirstDateAfter(pm As DAL.PaymentMethod, fromDate As Date) As Date

        ' Given a date, return the next date range we should be looking at. Probably only Stripe for now
        Dim fd = Date.SpecifyKind(fromDate, DateTimeKind.Local)

        Select Case _ba.GetAccountType()
            Case DAL.Models.BankAccount.AccountTypes.StripeAccount
                ' Get the next payout dataframe from Stripe and work out what the next transactions should be. Then match those to Ixmenex entries.
                Dim ssl As New StripeSl.PayoutSl(_sc)
                Dim payout = ssl.GetNextAfter(fd)
                If payout Is Nothing Then Return Nothing
                ' This gives the same value that GenerateForStripe sets as FromDate for this
                ' payout.
                Return ssl.GetDataFrameEnd(payout.Created).AddDays(-1).ToLocalTime()
            Case Else
                ' GetItems orders by payment date, so the single row is the earliest payment from
                ' fd up to now; returning Nothing yields Date.MinValue when there is none.
                Dim list = GetItems(pm, fd, Now, True)
                If list.Count = 0 Then Return Nothing
                Return list(0).Date.Date
        End Select
    End Function

    Private Function GetItems(pm As DAL.PaymentMethod, fromDate As Date, toDate As Date, Optional firstOnly As Boolean = False) As List(Of Item)
        Dim top As String = If(firstOnly, "TOP(1) ", "")
        ' Stripe accounts filter on the bank account and others on the payment method; single
        ' quotes are doubled before the value is embedded in the SQL.
        Dim idClause As String = If(_ba.GetAccountType() = DAL.Models.BankAccount.AccountTypes.StripeAccount, $"pay.BankAccountID = '{_ba.BankAccountID.ToString().Replace("'", "''")}'", $"pm.PaymentMethodID = '{pm.PaymentMethodID.ToString().Replace("'", "''")}'")
        ' The range includes fromDate and excludes toDate, and allocations of zero or less are
        ' left out.
        Dim where As String = $"select {top}
{CommonSql}
WHERE pay.Date >= {DAL.DatabaseUtils.ToSqlQueryDate(fromDate)} AND pay.Date < {DAL.DatabaseUtils.ToSqlQueryDate(toDate)} AND lpj.PaidAmount > 0
AND {idClause}
ORDER BY pay.Date"
        Dim dt = DAL.DatabaseUtils.GetDataTable(where)
        Return DAL.DatabaseUtils.TableToList(Of Item)(dt)
    End Function

    Public Class Response
        Public Sub New(fromDate As Date, toDate As Date)
            Me.FromDate = fromDate
            Me.ToDate = toDate
            ' Undated entries are stamped from one hour before ToDate, one minute apart; e.g. a
            ' ToDate of midnight gives 23:01 and 23:02 for the first two.
            _lineEntryDate = Me.ToDate.AddHours(-1)
            Me.LineEntries = New List(Of LineEntry)
            Me.Errors = New List(Of String)
        End Sub

        Public Property FromDate As Date
        Public Property ToDate As Date
        Public Property ArrivalDate As Date
        Public Property Count As Integer
        Public Property Amount As Decimal
        Public Property Errors As List(Of String)
        Public Property LineEntries As List(Of LineEntry)

        Private _lineEntryDate As Date

        Private Enum GstStatuses
            NoGst
            AllGst
            SomeGst
            TooMuchGst
        End Enum
        Const GstRate As Decimal = 0.1D
        Const GstVariance As Decimal = 0.1D

        ''' <summary>
        ''' Compares the given GST with the GST included at 10% in amt2; e.g. 110 with GST 10 gives
        ''' diff 0 (AllGst), with 12 gives -0.2 (TooMuchGst), with 5 gives 0.5 (SomeGst);
        ''' differences within 10% either way count as AllGst.
        ''' </summary>
        Private Function GetGstStatus(amt2 As Decimal, gst2 As Decimal) As GstStatuses
            If gst2 = 0 Then Return GstStatuses.NoGst
            Dim gstCalculated = amt2 / (1 + GstRate) * GstRate
            Dim gstDiff = (1 - gst2 / gstCalculated)
            If gstDiff < -GstVariance Then Return GstStatuses.TooMuchGst
            If gstDiff > GstVariance Then Return GstStatuses.SomeGst
            Return GstStatuses.AllGst
        End Function

        ''' <summary>
        ''' Adds one entry, or two when only part of the amount carries GST, tagging each with the
        ''' description and its GST status.
        ''' </summary>
        Friend Sub AddLineEntries(amt1 As Decimal, gst1 As Decimal, description As String, Optional dte As Date = Nothing)
            Dim nextLineEntryDate As Func(Of Date) = Function()
                                                         _lineEntryDate = _lineEntryDate.AddMinutes(1)
                                                         Return _lineEntryDate
                                                     End Function
            ' The VB If operator only evaluates nextLineEntryDate.Invoke when no date is passed.
            ' Each undated entry therefore advances the shared clock by one minute, and dated
            ' entries leave it alone.
            Dim dt = If(dte = Nothing, nextLineEntryDate.Invoke, dte.ToLocalTime())
            Dim tags As New List(Of String) From {description}
            Select Case GetGstStatus(amt1, gst1)
                Case GstStatuses.NoGst
                    tags.Add("GST-free")
                    Me.LineEntries.Add(New LineEntry() With {.Date = dt, .Amount = amt1, .Tags = tags, .Description = String.Join(", ", tags)})
                Case GstStatuses.AllGst
                    tags.Add("GST-included")
                    Me.LineEntries.Add(New LineEntry() With {.Date = dt, .Amount = amt1, .Gst = gst1, .Tags = tags, .Description = String.Join(", ", tags)})
                Case GstStatuses.TooMuchGst
                    tags.Add("GST-included")
                    Me.LineEntries.Add(New LineEntry() With {.Date = dt, .Amount = amt1, .Gst = gst1, .Tags = tags, .Description = String.Join(", ", tags)})
                    Me.Errors.Add($"{dt} Too much GST for amount {amt1:c} with GST {gst1:c}. Treating as OK.")
                Case GstStatuses.SomeGst
                    ' First do the no GST component.
                    Dim gst2 = gst1 / 0.1D * 1.1D
                    Dim amt2 = amt1 - gst2
                    tags.Add("GST-free")
                    Me.LineEntries.Add(New LineEntry() With {.Date = dt, .Amount = amt2, .Tags = tags, .Description = String.Join(", ", tags)})
                    Dim tags2 As List(Of String) = New List(Of String) From {description}
                    tags2.Add("GST-included")
                    Me.LineEntries.Add(New LineEntry() With {.Date = dt, .Amount = gst2, .Gst = gst1, .Tags = tags2, .Description = String.Join(", ", tags2)})
            End Select
        End Sub

        Public Class LineEntry
            Public Property [Date] As Date
            Public Property [Description] As String
            Public Property Tags As List(Of String)
            Public Property Amount As Decimal
            Public Property Gst As Decimal
        End Class
    End Class

    ''' <summary>
    ''' One row of the CommonSql join, split into its models, with StripeBt set only on the Stripe
    ''' path.
    ''' </summary>
    Public Class Item
        Public Property Ledger As DAL.Models.Ledger
        Public Property Lpj As DAL.Models.LedgerPaymentJunction
        Public Property Payment As DAL.Models.Payment
        Public Property BankAccount As DAL.Models.BankAccount
        Public Property PaymentMethod As DAL.PaymentMethod
        Public Property Product As DAL.Models.Product
        Public Property Doctor As DAL.Models.User
        Public Property StripeBt As Stripe.BalanceTransaction

        Public Function [Date]() As Date
            Return Payment.Date
        End Function

        Public Function Amount() As Decimal
            Return Lpj.PaidAmount
        End Function

        Public Function Gst() As Decimal
            ' Prorates the ledger's GST by the share paid; e.g. a total of 110 with GST 10 and 55
            ' paid gives 5 before rounding by AccountUtils.RoundMoney, and a zero total yields 0
            ' instead of dividing.
            Return If(Ledger.Total = 0, 0, AccountUtils.RoundMoney(Ledger.GST / Ledger.Total * Lpj.PaidAmount))
        End Function

        ''' <summary>
        ''' Every model reads from the same row, so the row must carry all the CommonSql columns.
        ''' </summary>
        Public Sub New(dr As DataRow)
            Ledger = New DAL.Models.Ledger(dr)
            Lpj = New DAL.Models.LedgerPaymentJunction(dr)
            Payment = New DAL.Models.Payment(dr)
            BankAccount = New DAL.Models.BankAccount(dr)
            PaymentMethod = New DAL.PaymentMethod(dr)
            Product = New DAL.Models.Product(dr)
            Doctor = New DAL.Models.User(dr)
        End Sub
    End Class
End Class

End Namespace
