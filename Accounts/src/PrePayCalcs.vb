' Works out patient and care-program money figures from ledger rows, and records pre-paid credit
' against a single ledger. ProgramBalance and PatientBalance read ledgers left-joined to their
' allocations. Each adds a ledger's charge once and each allocation once, and returns allocations
' minus charges rounded by RoundMoney. ProgramRemainingToBill compares an agreed program fee with
' what has been billed so far. ArrivalAndAdjustmentPrePay drives the write path: GetDataAaapp
' fills the shared DataSet and views and computes the ledger's Balance, then one allocation row,
' one payment row and one receipt row are added and the whole DataSet is saved. The private
' helpers depend on the instance fields that path sets, so they only work after GetDataAaapp has
' run for the ledger.
Imports DAL


Public Class PrePayCalcs

#Region "Properties"

    ''' <summary>
    ''' Decimal places that RoundMoney rounds to; the constructor loads it from cached system
    ''' settings and uses 2 if that load fails.
    ''' </summary>
    Public Property CurrencyDPs As Integer

    ''' <summary>
    ''' Running total of the allocation amounts added during ArrivalAndAdjustmentPrePay; it is reset
    ''' to zero at the start of that method and written as the new payment's Amount.
    ''' </summary>
    Private _paidAmountOnPayment As Decimal = 0
    ''' <summary>
    ''' Taken from the ledger's ParentID and stored as the new payment's ParentID.
    ''' </summary>
    Private _parentId As Guid
    Private _prePaidPaymentMethodId As Guid

    ''' <summary>
    ''' Holds the tables GetDataAaapp loads for one ledger plus the rows added to them;
    ''' ArrivalAndAdjustment_SavePrePay saves it as a whole.
    ''' </summary>
    Private ReadOnly _ds As New DataSet
    ''' <summary>
    ''' Both views are sorted on LedgerID so Find can locate a ledger by its ID;
    ''' CalculateBalanceColumn also changes the RowFilter of _vueLpjs.
    ''' </summary>
    Private _vueLedgers As DataView
    Private _vueLpjs As DataView

#End Region

#Region "public methods"

    Public Sub New()
        Try
            CurrencyDPs = DAL.Models.SystemSettings.GetCachedSystemSettings(10).CurrencyDecimalPlaces
        Catch ex As Exception
            ' Transient SQL errors are not logged, but every failure still falls back to 2 decimal
            ' places below.
            If Not Retries.IsTransientSqlError(ex) Then
                AccountLogging.SendError("PrePayCalcs - New()", ex, Nothing)
            End If
            CurrencyDPs = 2
        End Try
    End Sub

    ''' <summary>
    ''' Cleans the value to a number and rounds it with Math.Round's default midpoint rule, which
    ''' rounds to even: with 2 places, 2.345 becomes 2.34 and 2.355 becomes 2.36.
    ''' </summary>
    Public Function RoundMoney(amount As Object) As Decimal
        Return Math.Round(Clean.CleanNumber(amount), Me.CurrencyDPs)
    End Function

    Private Function GetPrePaidPaymentMethodId() As Guid
        ' Looks the method up by its text 'Pre-Paid Credit', the same text the balance methods
        ' compare PaymentMethod against.
        Return DAL.DatabaseUtils.ExecuteScalarAsGuid("Select PaymentMethodID FROM PaymentMethods WHERE Method = 'Pre-Paid Credit'")
    End Function

    ''' <summary>
    ''' Each member's ToString is compared with a row's Products.ProductType text, so None excludes
    ''' nothing unless some ProductType is literally 'None'.
    ''' </summary>
    Enum ProductTypes
        Product
        Service
        None
    End Enum

    Public Function ProgramBalance(patientId As Guid, pcpId As Guid, exclude As ProductTypes, includeVirtualCredit As Boolean) As Decimal
        Try
            'NOTE! In this scenario exclude = "None" is the NORMAL mode of operation, in which we combine all the products and services.
            'we exclude one or the other when we need to prorate a pre-pay (in Prog Review).
            Dim dt = DatabaseUtils.GetDataTable(
                $"select ledgers.LedgerDate, ledgers.ledgerid, Ledgers.Total as Total, Ledgers.PaidAmount as Paid, Products.ProductType, LedgerPaymentJunction.PaidAmount as LPJPaid, 
NeedsToPay.Amount AS NTPAmount, PaymentMethods.Method AS PaymentMethod 
from Ledgers 
left join Products on products.productid = ledgers.productid 
left join ledgerpaymentjunction on ledgerpaymentjunction.ledgerid = Ledgers.ledgerid 
left join payments on ledgerpaymentjunction.paymentid = payments.paymentid 
left join PaymentMethods on payments.paymentmethodid = PaymentMethods.paymentmethodid 
left join NeedsToPay on Ledgers.NeedsToPayID = NeedsToPay.NeedsToPayID 
WHERE Ledgers.PatientID = '{patientId}' AND Ledgers.PatientsCareProgramID = '{pcpId}' order by ledgers.ledgerDate, ledgers.ledgerid", False, True, Nothing)

            ' Starts as Guid.Empty, so the first row counts as a new ledger unless its own ID is
            ' also empty.
            Dim previousLedgerId As Guid = Nothing
            ' ptTotal sums ledger charges, ptLpjTotal sums the allocations of the ledger being
            ' read, and ledgerTotal sums the allocations of every finished ledger.
            Dim ptTotal = 0D, ptLpjTotal = 0D, ledgerTotal = 0D
            For Each r As DataRow In dt.Rows
                Dim ledgerProductType = Clean.CleanString(r("ProductType"), "", False)
                Dim currentLedgerId = Clean.CleanGuid(r("ledgerid"))

                ' Each joined row repeats its ledger's Total once per allocation. Totals are
                ' added only when LedgerID changes, so the query must keep each ledger's rows
                ' together.
                If currentLedgerId <> previousLedgerId Then
                    'if this is a new ledger, then we know there will be no more allocations, so add the total to the pt total
                    If exclude.ToString <> ledgerProductType Then
                        ' Payment ledgers add nothing to the charges; only their allocations count
                        ' below.
                        ptTotal = ptTotal + If(ledgerProductType = "Payment", 0, Clean.CleanNumber(r("Total")))
                    End If
                    'and add the previous ledger's lpj total to the pt total
                    ledgerTotal = ledgerTotal + ptLpjTotal
                    'clear the ledger's lpj total
                    ptLpjTotal = 0D
                    'set the new ledger
                    previousLedgerId = currentLedgerId
                End If
                'now count only the LPJs - the paid amounts
                If ledgerProductType = "Payment" Then
                    ' Paid holds Ledgers.PaidAmount; when it reads as false and virtual credit is
                    ' wanted, the NeedsToPay amount is counted in place of the allocation.
                    If includeVirtualCredit AndAlso Not Clean.CleanBoolean(r("Paid"), False) Then
                        'whatever amount of the payment wasn't allocated to perscriptoins etc
                        ptLpjTotal = ptLpjTotal + Clean.CleanNumber(r("NTPAmount"))
                    Else
                        ptLpjTotal = ptLpjTotal + Clean.CleanNumber(r("LPJPaid"))
                    End If
                Else
                    ' Allocations from pre-paid credit payments are skipped, and so are those on
                    ' the excluded product type.
                    If Clean.CleanString(r("PaymentMethod"), "", False) <> "Pre-Paid Credit" Then
                        If exclude.ToString <> Clean.CleanString(r("ProductType"), "", False) Then
                            ptLpjTotal = ptLpjTotal + Clean.CleanNumber(r("LPJPaid"))
                        End If
                    End If
                End If
            Next
            'now add the final ledger's total
            ledgerTotal = ledgerTotal + ptLpjTotal

            ' Allocations minus charges: a Product ledger of 100 with allocations of 30 cash and
            ' 50 pre-paid credit gives 30 - 100 = -70; with exclude = Product both the 100 and the
            ' 30 drop out, giving 0.
            Return RoundMoney(ledgerTotal - ptTotal)

        Catch ex As Exception
            AccountLogging.SendError("PrePayCalcs - ProgramBalance", ex, Nothing)
            ' A failure returns 0, the same value as a settled balance.
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Same sums as ProgramBalance, but over every care program of the patient; rows are grouped by
    ''' sorting a DataView on LedgerID rather than by an ORDER BY.
    ''' </summary>
    Public Function PatientBalance(patientId As Guid, Optional exclude As ProductTypes = ProductTypes.None, Optional includeVirtualCredit As Boolean = False) As Decimal
        Try
            'NOTE! In this scenario exclude = "None" is the NORMAL mode of operation, in which we combine all the products and services.
            'we exclude one or the other when we need to prorate a pre-pay (in Prog Review).
            Dim dt = DatabaseUtils.GetDataTable(
                $"select ledgers.ledgerid, Ledgers.Total as Total, Ledgers.PaidAmount as Paid, Products.ProductType, LedgerPaymentJunction.PaidAmount as LPJPaid, NeedsToPay.Amount AS NTPAmount, PaymentMethods.Method AS PaymentMethod 
from Ledgers 
left join Products on products.productid = ledgers.productid 
left join ledgerpaymentjunction on ledgerpaymentjunction.ledgerid = Ledgers.ledgerid 
left join payments on ledgerpaymentjunction.paymentid = payments.paymentid 
left join PaymentMethods on payments.paymentmethodid = PaymentMethods.paymentmethodid 
left join NeedsToPay on Ledgers.NeedsToPayID = NeedsToPay.NeedsToPayID 
WHERE Ledgers.PatientID = '{patientId}'", False, False, Nothing)

            ' Sorting by LedgerID puts each ledger's joined rows next to each other, which the
            ' change-of-ledger test below depends on.
            Dim dv As New DataView(dt, "", "LedgerID", DataViewRowState.CurrentRows)

            Dim previousLedgerId As Guid = Nothing
            Dim ledgerTotal As Decimal = 0, ptTotal As Decimal = 0, grandTotal As Decimal = 0
            For Each rv As DataRowView In dv
                If Clean.CleanGuid(rv("LedgerID")) <> previousLedgerId Then
                    If exclude.ToString <> rv("ProductType").ToString Then
                        ptTotal = ptTotal + If(rv("ProductType").ToString = "Payment", 0, rv("Total"))
                    End If
                    grandTotal = grandTotal + ledgerTotal
                    ledgerTotal = 0D
                    previousLedgerId = Clean.CleanGuid(rv("LedgerID"))
                End If
                'now count only the LPJs - the paid amounts
                If rv("ProductType").ToString = "Payment" Then
                    ' Here Paid is tested as a number equal to zero, where ProgramBalance tests it
                    ' as a boolean.
                    If includeVirtualCredit AndAlso Clean.CleanNumber(rv("Paid")) = 0 Then
                        'whatever amount of the payment wasn't allocated to perscriptoins etc
                        ledgerTotal = ledgerTotal + Clean.CleanNumber(rv("NTPAmount"))
                    Else
                        ledgerTotal = ledgerTotal + Clean.CleanNumber(rv("LPJPaid"))
                    End If
                Else
                    'exclude pre paid credit, we don't want to count that as a payment
                    'ALSO we don't need to select by productid since payments dont have one
                    If Clean.CleanString(rv("PaymentMethod"), "", False) <> "Pre-Paid Credit" Then
                        If exclude.ToString <> rv("ProductType").ToString Then
                            'ie not calculating the product balance
                            ledgerTotal = ledgerTotal + Clean.CleanNumber(rv("LPJPaid"))
                        End If
                    End If
                End If
            Next
            'now add the final ledger's total
            grandTotal = grandTotal + ledgerTotal

            Return RoundMoney(grandTotal - ptTotal)

        Catch ex As Exception
            AccountLogging.SendError("PrePayCalcs - PatientBalance", ex, Nothing)
            Return 0
        End Try
    End Function

    Public Function ProgramRemainingToBill(pcpId As Guid) As Decimal
        Try
            ' Large ceiling returned when there is no program or no agreed fee limit to measure
            ' against.
            Dim limit As Decimal = 9999999
            Dim program = DAL.Models.ObjectCrud(Of Pcp).GetOneById(pcpId)

            If program Is Nothing OrElse Not program.AgreedFeeLimit Then Return limit

            Dim sqlBilledToDate As String = $"SELECT SUM(Total) FROM Ledgers WHERE PatientsCareProgramID = '{pcpId}'"
            Dim alreadyBilled = DAL.DatabaseUtils.ExecuteScalarAsDecimal(sqlBilledToDate)

            ' Assigning to the function name sets the return value. With a fee of 1000 and 650
            ' billed this gives 350, and billing past the fee gives a negative figure. The result
            ' is not passed through RoundMoney.
            ProgramRemainingToBill = program.ProgramTotalFee - alreadyBilled

        Catch ex As Exception
            AccountLogging.SendError("PrePayCalcs - ProgramRemainingToBill", ex, Nothing)
            Return 0
        End Try
    End Function

    Public Sub ArrivalAndAdjustmentPrePay(ledgerId As Guid)
        ' New ID shared by the allocation, payment and receipt rows this call creates.
        Dim newPaymentId = Guid.NewGuid
        _paidAmountOnPayment = 0D
        GetDataAaapp(ledgerId)
        ' Next number from the Payment prefix sequence, stored on the allocation row.
        Dim paymentNo = DAL.Models.SystemSettings.GetNextPaymentNo(DAL.Models.SystemSettings.PaymentPrefixes.Payment)
        ' _vueLedgers is sorted on LedgerID, so Find returns the row index or -1.
        Dim lpjRowIndex = _vueLedgers.Find(ledgerId)
        If lpjRowIndex = -1 Then Throw New Exception($"ArrivalAndAdjustmentPrePay: ledger {ledgerId} not found - save the ledger before allocating pre-paid credit")
        If lpjRowIndex > -1 Then
            _vueLpjs.AllowNew = True
            Dim ledgerRow As DataRow = _vueLedgers.Item(lpjRowIndex).Row
            ' The new allocation row is built on the table directly and links the ledger to the
            ' new payment.
            Dim lpjRow As DataRow = _ds.Tables("LedgerPaymentJunction").NewRow
            lpjRow("LedgerID") = ledgerRow("LedgerID")
            lpjRow("PaymentID") = newPaymentId
            ' A non-null ProviderID keeps this row among those CalculateBalanceColumn looks at;
            ' because its payment uses the pre-paid method, it is still left out of the allocated
            ' sum.
            lpjRow("ProviderID") = 0
            lpjRow("PaymentNo") = paymentNo
            _parentId = ledgerRow("ParentID")
            ' Allocates the whole unpaid Balance: a ledger Total of 120 with a 50 cash allocation
            ' and a 20 pre-paid allocation has a Balance of 70, so 70 is allocated and becomes the
            ' payment amount.
            lpjRow("PaidAmount") = ledgerRow("Balance")
            _paidAmountOnPayment = lpjRow("PaidAmount") + _paidAmountOnPayment
            _ds.Tables("LedgerPaymentJunction").Rows.Add(lpjRow)
            _vueLpjs.AllowNew = False
        End If
        ' Order matters: the payment needs _parentId and _paidAmountOnPayment set above, and the
        ' receipt and the save need these rows already in _ds.
        CreateNewPaymentRecord(newPaymentId, _prePaidPaymentMethodId)
        CreateNewReceiptRecord(newPaymentId)
        ' Save errors are handled inside and not rethrown, so this method returns normally even
        ' when nothing was saved.
        ArrivalAndAdjustment_SavePrePay()
    End Sub

    Private Sub GetDataAaapp(ledgerId As Guid)
        With New DAL.Retries.FillDataSetParallel
            ' Each table is filtered to the one ledger; Payments holds only payments already
            ' allocated to it.
            .Add("LedgerPaymentJunction", $"SELECT LedgerID,PaymentID,ProviderID,PaymentNo,PaidAmount FROM LedgerPaymentJunction WHERE LedgerID='{ledgerId}'", False, False, 0, True)
            .Add("Ledgers", $"SELECT LedgerID, PatientID, ParentID, PatientsCareProgramID, UserID, DoctorID, LedgerDate, ProductID, Fee, Billed, GST, Quantity, Total, Paid, PaidAmount, ModifiedByUserID, Void, ModifiedDate, PatientsAppointmentID, InsurancePaid, InsuranceDate, ThirdPartyPaid, NeedsToPayID FROM Ledgers WHERE LedgerID='{ledgerId}'", False, False, 0, True)
            .Add("Payments", $"SELECT PaymentID, ParentID, Date, Amount, PaymentMethodID, Notes, BankAccountID FROM Payments WHERE PaymentID IN (SELECT PaymentID FROM LedgerPaymentJunction WHERE LedgerID = '{ledgerId}')", False, False, 0, True)
            ' TOP 0 loads only the Receipt schema, giving an empty table that
            ' CreateNewReceiptRecord can add a row to.
            .Add("Receipt", "SELECT TOP 0 * FROM Receipt", False, False, 0, True)
            .AddAllToDataSet(_ds)
        End With
        ' Must be set before CalculateBalanceColumn, which filters payments on this ID.
        _prePaidPaymentMethodId = GetPrePaidPaymentMethodId()
        'make sure ledgers table has this column (no need to pass it back to db)
        Dim column = New DataColumn("Balance", Type.GetType("System.Decimal"))
        _ds.Tables("Ledgers").Columns.Add(column)
        _vueLpjs = New DataView(_ds.Tables("LedgerPaymentJunction"), "", "LedgerID", DataViewRowState.CurrentRows)
        _vueLedgers = New DataView(_ds.Tables("Ledgers"), "", "LedgerID", DataViewRowState.CurrentRows)
        CalculateBalanceColumn()
    End Sub

    ''' <summary>
    ''' Sets each loaded ledger's Balance to its Total minus what non-pre-paid payments have already
    ''' covered.
    ''' </summary>
    Private Sub CalculateBalanceColumn()
        ' Keeps only payments not made with pre-paid credit, sorted on PaymentID so Find can match
        ' allocations to them.
        Dim vuePayments As New DataView(_ds.Tables("Payments"), "PaymentMethodID<>'" + _prePaidPaymentMethodId.ToString + "'", "PaymentID", DataViewRowState.CurrentRows)
        For Each rv As DataRowView In _vueLedgers
            Dim paymentFilter As String = String.Empty
            Dim ledgerRow As DataRow = rv.Row
            ' Limits the allocation view to this ledger's rows that have a ProviderID; the filter
            ' stays set after the loop.
            _vueLpjs.RowFilter = "ProviderID IS Not Null AND LedgerID='" + ledgerRow("LedgerID").ToString + "'"
            For Each rvLpj As DataRowView In _vueLpjs
                Dim rowIndexP As Integer = vuePayments.Find(rvLpj("PaymentID"))
                If rowIndexP > -1 Then
                    ' Builds an OR list of matching payments, with each piece starting with ' Or
                    ' '.
                    paymentFilter += " Or PaymentID='" + vuePayments.Item(rowIndexP)("PaymentID").ToString + "'"
                End If
            Next
            ' Removes the leading ' Or ' (4 characters) so the list forms a filter expression; a
            ' non-zero Length counts as True.
            If paymentFilter.Length Then paymentFilter = paymentFilter.Remove(0, 4)
            If _vueLpjs.Count Then
                Dim alocatedTotal As Decimal
                Try
                    If paymentFilter.Length Then
                        ' Sums the allocations on this ledger that belong to the listed payments;
                        ' any Compute failure is treated as nothing allocated.
                        alocatedTotal = _ds.Tables("LedgerPaymentJunction").Compute("Sum(PaidAmount)", "LedgerID='" + ledgerRow("LedgerID").ToString + "' AND ProviderID IS Not Null AND (" + paymentFilter + ")")
                    Else
                        alocatedTotal = 0
                    End If
                Catch
                    alocatedTotal = 0
                End Try
                ledgerRow("Balance") = ledgerRow("Total") - alocatedTotal
            Else
                ' With no allocations at all, the whole Total is outstanding.
                ledgerRow("Balance") = ledgerRow("Total")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds the payment for the summed allocation, rounded to the currency's places, dated with
    ''' server time and tied to the ledger's parent.
    ''' </summary>
    Private Sub CreateNewPaymentRecord(newPaymentId As Guid, paymentMethodId As Guid)
        Dim paymentRow As DataRow = _ds.Tables("Payments").NewRow
        paymentRow("PaymentID") = newPaymentId
        paymentRow("ParentID") = _parentId
        paymentRow("Date") = MyDateAndTime.GetServerTime()
        paymentRow("Amount") = RoundMoney(_paidAmountOnPayment)
        paymentRow("PaymentMethodID") = paymentMethodId
        paymentRow("Notes") = ""
        paymentRow("BankAccountID") = Guid.Empty
        _ds.Tables("Payments").Rows.Add(paymentRow)
    End Sub

    ''' <summary>
    ''' Adds the receipt row for the new payment to the empty Receipt table.
    ''' </summary>
    Private Sub CreateNewReceiptRecord(newPaymentId As Guid)
        Dim rRow As DataRow = _ds.Tables("Receipt").NewRow
        rRow("PaymentID") = newPaymentId
        rRow("Notes") = ""
        _ds.Tables("Receipt").Rows.Add(rRow)
    End Sub

    Private Sub ArrivalAndAdjustment_SavePrePay()
        Try
            DataTableWithAdapter.SaveDataset(_ds)
        Catch ex As Exception
            ' Transient SQL errors show a connection message and are not logged; other errors are
            ' logged and shown with their message.
            If Retries.IsTransientSqlError(ex) Then
                MsgBox($"Could not save - the Ixmenex database could not be reached.{vbCrLf}{vbCrLf}Please check your network connection and try again.", vbOKOnly, "Ixmenex")
                Exit Sub
            End If
            AccountLogging.SendError("ClsPrePay - ArrivalAndAdjustment_SavePrePay", ex, Nothing)
            Dim myMessage As String = $"Error in ArrivalAndAdjustment_SavePrePay. Details sent to Ixmenex Support.{vbCrLf}{vbCrLf}{ex.Message}"
            MsgBox(myMessage, vbOKOnly, "Ixmenex")
        End Try
    End Sub

#End Region
End Class
