' Builds the account balance for one patient within one care program from its ledger lines. The
' two-argument constructor loads each line's paid, pre-paid-credit and write-off totals into a
' session temp table, reads it back joined to ledgers, and wraps every row in a child Balance
' through the DataRow constructor. Running balances are then assigned in date order and the
' children are summed into the parent, which alone gets PpCreditAvailable. GetPpCreditAvailable
' produces that credit figure in one aggregate query without building objects.
Imports System.Data.SqlClient
Imports DAL
Imports ErrorReporter

Public Class Balance
    Public Property PatientId As Guid
    Public Property PcpId As Guid
    Public Property LedgerDate As Date
    Public Property ProductType As String
    Public Property Paid As Decimal
    Public Property PaidByPpc As Decimal
    Public Property PaidByWriteOff As Decimal
    Public Property ExcessWriteOff As Decimal
    Public Property Billed As Decimal
    Public Property NetBalance As Decimal
    Public Property UnPaidPayments As Decimal
    Public Property PpCreditAvailable As Decimal
    Public Property Payable As Decimal
    Public Property RunningBalance As Decimal

    Public Property SubItems As List(Of Balance)

    ''' <summary>
    ''' Local temp table; it is visible only on the connection that creates it, so it must be
    ''' created and queried on the same connection.
    ''' </summary>
    Const LineBalancesTableName As String = "#TempLineBalances"

    Sub New(patientId As Guid, pcpId As Guid, dr As DataRow)
        Me.PatientId = patientId
        Me.PcpId = pcpId
        ' Builds one ledger line; SubItems stays unset and RunningBalance is filled later by the
        ' parent.
        Me.LedgerDate = Clean.CleanDate(dr("LedgerDate"))
        Me.ProductType = Clean.CleanString(dr("ProductType"))
        Me.Paid = Clean.CleanNumber(dr("paidAmount"))
        Me.Billed = Clean.CleanNumber(dr("total"))
        Me.UnPaidPayments = Clean.CleanNumber(dr("UnPaidPayments"))
        Me.PaidByPpc = Clean.CleanNumber(dr("paidAmountPpc"))
        Me.PaidByWriteOff = Clean.CleanNumber(dr("paidAmountWriteOff"))
        Me.NetBalance = Paid - Billed
        ' Payment lines have Billed forced to 0 by the SQL, so their payable is taken from
        ' UnPaidPayments instead. Example: Billed 100, Paid 80, PaidByPpc 10 gives Payable 10.
        Me.Payable = If(Me.ProductType = "Payment", Me.UnPaidPayments, Math.Max(0, Billed - Paid - PaidByPpc))
        ' Example: Billed 50, Paid 70 of which 40 is write-off, no credit: remaining is 50 minus
        ' 30, so 20, and ExcessWriteOff is 40 minus 20, so 20. NetBalance is 20.
        Dim remainingAfterNonWriteOffPayments = Math.Max(0, Billed - (Paid - PaidByWriteOff) - PaidByPpc)
        Me.ExcessWriteOff = Math.Max(0, PaidByWriteOff - remainingAfterNonWriteOffPayments)
    End Sub

    Sub New(patientId As Guid, pcpId As Guid)
        Me.PatientId = patientId
        Me.PcpId = pcpId

        ' For non-payment lines l.Total equals lb.Total, so UnPaidPayments is 0; for payment lines
        ' lb.Total is 0, so it is the full ledger total.
        Dim sql = $"SELECT l.Total - lb.Total as UnPaidPayments, l.LedgerDate, lb.* 
FROM Ledgers l 
INNER JOIN LineBalances lb on l.LedgerID = lb.LedgerID 
WHERE l.PatientID='{patientId}' AND l.PatientsCareProgramID='{pcpId}' 
ORDER BY l.LedgerDate ASC"
        Dim tempTable As DataTable = GetDataTableWithLineBalances(sql)

        Me.SubItems = (From dr As DataRow In tempTable.Rows Select New Balance(patientId, pcpId, dr)).ToList
        SetRunningBalance()

        UpdateFromSubItems()
    End Sub

    Private Sub SetRunningBalance()
        Dim runningTotal As Decimal = 0
        ' OrderBy sorts a copy of the list but the lambda mutates the shared Balance objects, so
        ' SubItems keeps query order while holding date-ordered totals. Example: nets of -100 then
        ' +60 give running balances -100 and -40.
        Me.SubItems.OrderBy(Function(si) si.LedgerDate).ToList.ForEach(Sub(si)
                                                                           runningTotal += si.NetBalance
                                                                           si.RunningBalance = runningTotal
                                                                       End Sub)
    End Sub

    Private Sub UpdateFromSubItems()

        Me.Paid = Me.SubItems.Sum(Function(b) b.Paid)

        Me.Billed = Me.SubItems.Sum(Function(b) b.Billed)

        Me.UnPaidPayments = Me.SubItems.Sum(Function(b) b.UnPaidPayments)

        Me.PaidByPpc = Me.SubItems.Sum(Function(b) b.PaidByPpc)

        Me.Payable = Me.SubItems.Sum(Function(b) b.Payable)

        Me.PaidByWriteOff = Me.SubItems.Sum(Function(b) b.PaidByWriteOff)

        Me.ExcessWriteOff = Me.SubItems.Sum(Function(b) b.ExcessWriteOff)

        ' Payment lines are excluded because their Payable is unpaid payment money, not an unpaid
        ' charge.
        Dim nonPaymentPayable = Me.SubItems.Where(Function(b) b.ProductType <> "Payment").Sum(Function(b) b.Payable)
        Me.NetBalance = Paid - Billed
        ' Adding back unpaid charges keeps them from consuming credit, while write-offs beyond
        ' what a line needed are removed. Example: Paid 200, Billed 150, no unpaid charges, excess
        ' write-off 20 gives 30.
        Me.PpCreditAvailable = Math.Max(0, NetBalance + nonPaymentPayable - ExcessWriteOff)
        ' this is real balance positive mean we have money
    End Sub

    Shared Function GetDataTableWithLineBalances(sql As String) As DataTable
        ' The drop lets SELECT INTO run even when the session already holds a table of this name.
        Dim tempSQL = $"IF OBJECT_ID(N'tempdb..{LineBalancesTableName}', N'U') IS NOT NULL DROP TABLE {LineBalancesTableName}
select
	l.ledgerId, l.patientid, l.PatientsCareProgramID, l.LedgerDate,
	(case products.ProductType when 'payment' then 0 else l.total end) as total,
	products.ProductType,
	COALESCE(t.paidAmount, 0) as paidAmount,
	COALESCE(t2.paidAmount, 0) as paidAmountPpc,
	COALESCE(t3.paidAmount, 0) as paidAmountWriteOff,
	COALESCE(t.paidAmount, 0) - (case products.ProductType when 'payment' then 0 else l.total end) as lineBalance
into {LineBalancesTableName}
from ledgers l
inner join products on products.productid = l.ProductID
left join (
	select ledgerID, sum(paidamount) as paidAmount from LedgerPaymentJunction lpj 
	left join Payments pay on pay.PaymentID = lpj.PaymentID
	left join PaymentMethods pm on pm.PaymentMethodID = pay.PaymentMethodID
	where pm.Method <> 'Pre-Paid Credit'
	group by LedgerID
) t on l.ledgerid = t.ledgerid
left join (
	select ledgerID, sum(paidamount) as paidAmount from LedgerPaymentJunction lpj 
	left join Payments pay on pay.PaymentID = lpj.PaymentID
	left join PaymentMethods pm on pm.PaymentMethodID = pay.PaymentMethodID
	where pm.Method = 'Pre-Paid Credit'
	group by LedgerID
) t2 on l.ledgerid = t2.ledgerid
left join (
	select ledgerID, sum(paidamount) as paidAmount from LedgerPaymentJunction lpj 
	left join Payments pay on pay.PaymentID = lpj.PaymentID
	left join PaymentMethods pm on pm.PaymentMethodID = pay.PaymentMethodID
	where pm.Method IN ('Write Off')
	group by LedgerID
) t3 on l.ledgerid = t3.ledgerid"
        ' Every occurrence of the substring is rewritten, so callers name the plain table
        ' LineBalances in their SQL.
        sql = sql.Replace("LineBalances", LineBalancesTableName)

        Using cn As New SqlClient.SqlConnection(Properties.SlbeConnectionString)
            cn.Open()
            ' Creation and query share this connection and transaction so the temp table is still
            ' present for the second statement.
            Using tran = cn.BeginTransaction
                DatabaseUtils.ExecuteNonQuery(tempSQL, cn, tran, 120)

                Dim resultTable = DatabaseUtils.GetDataTable(sql, cn, tran, 120)
                tran.Commit()
                GetDataTableWithLineBalances = resultTable
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Calculates PpCreditAvailable using set-based SQL aggregation instead of loading Balance objects.
    ''' </summary>
    Public Shared Function GetPpCreditAvailable(patientId As Guid, pcpId As Guid) As Decimal
        ' Computes per line the same paid-minus-billed, non-payment payable and excess write-off
        ' expressions as the DataRow constructor, then applies the same final formula as
        ' UpdateFromSubItems.
        Dim sql = $"
;WITH LedgerPayments AS (
    SELECT
        lpj.LedgerID,
        SUM(CASE WHEN pm.Method <> 'Pre-Paid Credit' THEN lpj.PaidAmount ELSE 0 END) as paidAmount,
        SUM(CASE WHEN pm.Method = 'Pre-Paid Credit' THEN lpj.PaidAmount ELSE 0 END) as paidAmountPpc,
        SUM(CASE WHEN pm.Method = 'Write Off' THEN lpj.PaidAmount ELSE 0 END) as paidAmountWriteOff
    FROM LedgerPaymentJunction lpj
    INNER JOIN Payments pay ON pay.PaymentID = lpj.PaymentID
    INNER JOIN PaymentMethods pm ON pm.PaymentMethodID = pay.PaymentMethodID
    WHERE lpj.LedgerID IN (SELECT LedgerID FROM Ledgers WHERE PatientID='{patientId}' AND PatientsCareProgramID='{pcpId}')
    GROUP BY lpj.LedgerID
),
LedgerLines AS (
    SELECT
        CASE p.ProductType WHEN 'Payment' THEN 0 ELSE l.Total END as Billed,
        p.ProductType as ProductType,
        COALESCE(lp.paidAmount, 0) as paidAmount,
        COALESCE(lp.paidAmountPpc, 0) as paidAmountPpc,
        COALESCE(lp.paidAmountWriteOff, 0) as paidAmountWriteOff
    FROM Ledgers l
    INNER JOIN Products p ON p.ProductID = l.ProductID
    LEFT JOIN LedgerPayments lp ON lp.LedgerID = l.LedgerID
    WHERE l.PatientID='{patientId}' AND l.PatientsCareProgramID='{pcpId}'
),
LedgerCalc AS (
    SELECT
        paidAmount - Billed as Balance,
        CASE WHEN ProductType <> 'Payment' AND (Billed - paidAmount - paidAmountPpc) > 0
             THEN Billed - paidAmount - paidAmountPpc ELSE 0 END as NonPaymentPayable,
        CASE WHEN paidAmountWriteOff -
                  (CASE WHEN Billed - (paidAmount - paidAmountWriteOff) - paidAmountPpc > 0
                        THEN Billed - (paidAmount - paidAmountWriteOff) - paidAmountPpc ELSE 0 END) > 0
             THEN paidAmountWriteOff -
                  (CASE WHEN Billed - (paidAmount - paidAmountWriteOff) - paidAmountPpc > 0
                        THEN Billed - (paidAmount - paidAmountWriteOff) - paidAmountPpc ELSE 0 END)
             ELSE 0 END as ExcessWriteOff
    FROM LedgerLines
)
SELECT
    COALESCE(SUM(Balance), 0) as totalBalance,
    COALESCE(SUM(NonPaymentPayable), 0) as totalNonPaymentPayable,
    COALESCE(SUM(ExcessWriteOff), 0) as totalExcessWriteOff
FROM LedgerCalc"

        Using cn As New SqlClient.SqlConnection(Properties.SlbeConnectionString)
            cn.Open()
            Dim dt = DatabaseUtils.GetDataTable(sql, cn, Nothing, 30)
            ' An aggregate query without GROUP BY returns a single row, and COALESCE turns the
            ' sums of a patient with no lines into 0.
            If dt.Rows.Count = 0 Then Return 0
            Dim dr = dt.Rows(0)
            Dim totalBalance = Clean.CleanNumber(dr("totalBalance"))
            Dim totalNonPaymentPayable = Clean.CleanNumber(dr("totalNonPaymentPayable"))
            Dim totalExcessWriteOff = Clean.CleanNumber(dr("totalExcessWriteOff"))
            Return Math.Max(0, totalBalance + totalNonPaymentPayable - totalExcessWriteOff)
        End Using
    End Function

End Class
