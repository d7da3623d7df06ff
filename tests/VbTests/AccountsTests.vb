Imports Accounts
Imports DAL
Imports DAL.Models
Imports Xunit

''' <summary>
''' A family of the practice made for one test: a doctor, a parent, its patients, and the ledgers and
''' payments the desktop program would record for them.
''' </summary>
Friend Class TestFamily
    Public ReadOnly Doctor As New User With {.Username = "dr.test", .Title = "Dr", .GivenName = "Test", .FamilyName = "Doctor"}
    Public ReadOnly Parent As New Parent
    ''' <summary>
    ''' A fresh id used only as the care program of each ledger this family makes, so Balance and
    ''' PrePayCalcs by program see just these ledgers.
    ''' </summary>
    Public ReadOnly PcpId As Guid = Guid.NewGuid()
    Public ReadOnly Patients As New List(Of Patient)

    ''' <summary>
    ''' Config and database are set up, and the events service started, before the first Save. The
    ''' doctor and parent are saved before the first patient and any ledger, because those take
    ''' their ids.
    ''' </summary>
    Public Sub New()
        TestConfig.Use()
        TestDb.Connect()
        Udp.SlEvents.InitSlEventsSrvc()
        Doctor.Save(True)
        Parent.Save(True)
        AddPatient()
    End Sub

    ''' <summary>
    ''' The first patient, made by the constructor. AddPatient only appends siblings after it, so
    ''' this stays the same patient.
    ''' </summary>
    Public ReadOnly Property Patient As Patient
        Get
            Return Patients(0)
        End Get
    End Property

    Public Function AddPatient() As Patient
        ' The GUID in the last name keeps each patient distinct in a database that other tests
        ' also write to.
        Dim p As New Patient With {.ParentID = Parent.ParentID, .FirstName = "Pat", .LastName = $"Test {Guid.NewGuid():N}"}
        p.Save(True)
        Patients.Add(p)
        Return p
    End Function

    Public Shared Function NewProduct(type As String, price As Decimal, Optional gst As Boolean = False, Optional stateTax As Boolean = False) As Product
        ' Each call makes a new product whose sale price is the given price, so a test never
        ' reprices a product that another test uses.
        Dim p As New Product With {.ProductName = $"{type} {Guid.NewGuid():N}", .ProductType = type, .SalePrice = price, .GST = gst, .StateTaxApplies = stateTax}
        p.Save(True)
        Return p
    End Function

    ''' <summary>
    ''' Dates the charge daysAgo days back from now so tests can order charges by age; Charge(30, 5)
    ''' is older than Charge(50, 1). Each charge gets its own product priced at the total, flagged
    ''' for GST when gst is non-zero, and falls on the first patient unless another is given.
    ''' </summary>
    Public Function Charge(total As Decimal, daysAgo As Integer, Optional gst As Decimal = 0, Optional patient As Patient = Nothing,
                           Optional productType As String = "Service") As Ledger
        Dim l As New Ledger With {.PatientID = If(patient, Me.Patient).PatientID, .ParentID = Parent.ParentID, .PatientsCareProgramID = PcpId,
            .DoctorID = Doctor.UserID, .UserID = Doctor.UserID, .ProductID = NewProduct(productType, total, gst <> 0).ProductID,
            .LedgerDate = Now.AddDays(-daysAgo), .Total = total, .GST = gst, .Quantity = 1}
        l.Save(True)
        Return l
    End Function

    ''' <summary>A pre-payment: a ledger of the Payment product paid in full by EFTPOS.</summary>
    Public Function PrePay(amount As Decimal, bankAccountId As Guid) As Payment
        ' Dated ten days back, earlier than any charge these tests make (at most nine days), so
        ' the credit comes first in date order. The ledger is paid in full through
        ' AllocatePayment, then UpdateLedgers is run on it.
        Dim l As New Ledger With {.PatientID = Patient.PatientID, .ParentID = Parent.ParentID, .PatientsCareProgramID = PcpId,
            .DoctorID = Doctor.UserID, .ProductID = Product.GetSystemProduct(Product.SystemProducts.Payment).ProductID,
            .LedgerDate = Now.AddDays(-10), .Total = amount}
        l.Save(True)
        Dim res = New AllocatePayment With {.Patient = Patient, .Ledgers = New List(Of Ledger) From {l}, .Amount = amount,
            .BankAccountId = bankAccountId, .PaymentPrefix = SystemSettings.PaymentPrefixes.EFT, .Source = "Test"}.Allocate()
        PatientAccount.UpdateLedgers(New List(Of Guid) From {l.LedgerID})
        Return res.Payment
    End Function

    ''' <summary>
    ''' Reads the ledger again by id, so asserts see what was saved rather than the object in
    ''' memory.
    ''' </summary>
    Public Shared Function Reload(l As Ledger) As Ledger
        Return New Ledger(l.LedgerID)
    End Function
End Class

''' <summary>
''' Accounts' money rules on the database through the SQL Server stand-in.
''' </summary>
Public Class AccountsTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own family and bank
    ''' account.
    ''' </summary>
    Private ReadOnly _f As New TestFamily()
    Private ReadOnly _bank As New BankAccount With {.Name = "Cheque", .AccountType = "Domestic"}

    Public Sub New()
        _bank.Save(True)
    End Sub

    <Fact>
    Public Sub AllocatePayment_PaysTheLedgersOldestFirstAndNumbersEachAllocation()
        ' The newer charge is listed first, so the outcome shows that allocation follows ledger
        ' date, not list order.
        Dim newer = _f.Charge(50, 1)
        Dim older = _f.Charge(30, 5)

        ' The 70 is applied oldest first: the older 30 is paid in full and the remaining 40 goes
        ' to the 50 charge, leaving it part paid.
        Dim res = New AllocatePayment With {.Patient = _f.Patient, .Ledgers = New List(Of Ledger) From {newer, older}, .Amount = 70,
            .BankAccountId = _bank.BankAccountID, .PaymentPrefix = SystemSettings.PaymentPrefixes.EFT,
            .Last4 = "4242", .CardExpiry = #2030-12-31#, .Source = "Test", .ReceiptNumber = "R-1"}.Allocate()

        Dim saved = Payment.GetOneById(res.Payment.PaymentID)
        Assert.Equal(70D, saved.Amount)
        Assert.Equal(_f.Parent.ParentID, saved.ParentID)
        Assert.Equal(_bank.BankAccountID, saved.BankAccountID)
        Assert.Equal("R-1", saved.ReceiptNumber)
        ' The EFT prefix records the payment under the EFTPOS method.
        Assert.Equal(PaymentMethod.Methods.EFTPOS, saved.PaymentMethod().GetMethod())
        Dim lpjs = LedgerPaymentJunction.GetListByPaymentId(saved.PaymentID)
        Assert.Equal(2, lpjs.Count)
        Dim lpjOf = Function(l As Ledger) lpjs.Single(Function(j) j.LedgerID = l.LedgerID)
        Assert.Equal({30D, 40D}, {lpjOf(older).PaidAmount, lpjOf(newer).PaidAmount})
        ' Each allocation number is the prefix EFT followed by digits; Substring(3) below strips
        ' the prefix so the numbers can be compared.
        Assert.All(lpjs, Sub(j) Assert.Matches("^EFT\d+$", j.PaymentNo))
        ' The older ledger is paid first, so it takes the lower payment number.
        Assert.True(CLng(lpjOf(older).PaymentNo.Substring(3)) < CLng(lpjOf(newer).PaymentNo.Substring(3)))
        Dim olderNow = TestFamily.Reload(older), newerNow = TestFamily.Reload(newer)
        Assert.True(olderNow.Paid)
        Assert.Equal(30D, olderNow.PaidAmount)
        Assert.False(newerNow.Paid)
        Assert.Equal(40D, newerNow.PaidAmount)
    End Sub

    <Fact>
    Public Sub ProductCalculations_TaxIncludedInThePriceByGstAndStateTax()
        Dim withGst = TestFamily.NewProduct("Service", 110, gst:=True)
        Dim withStateTax = TestFamily.NewProduct("Service", 105, stateTax:=True)
        Dim untaxed = TestFamily.NewProduct("Service", 80)
        Dim calc As New ProductCalculations()
        ' The cached settings object is shared, so its state tax rate is set for this test and put
        ' back in Finally even if an assert fails.
        Dim ss = SystemSettings.GetCachedSystemSettings(10)
        Dim stateTaxRate = ss.StateTaxRate
        ss.StateTaxRate = 0.05D
        Try
            ' The price includes tax: 110 with GST at 0.1 gives 110 / 1.1 = 100 net and 10 GST.
            Dim g = calc.GetProductFromId(withGst.ProductID)
            Assert.Equal({110D, 10D, 0D, 0.1D, 0D}, {g.Total, g.GSTPayable, g.StateTaxPayable, g.GSTRate, g.StateTaxRate})
            ' Two at 105 is 210. With 5% state tax included, 210 / 1.05 = 200 net, so 10 state tax
            ' and no GST.
            Dim s = calc.GetProductFromId(withStateTax.ProductID, quantity:=2)
            Assert.Equal({210D, 0D, 10D, 0D, 0.05D}, {s.Total, s.GSTPayable, s.StateTaxPayable, s.GSTRate, s.StateTaxRate})
            ' The fee replaces the 80 sale price and is rounded: 99.999 gives a total of 100.
            Dim u = calc.GetProductFromId(untaxed.ProductID, fee:=99.999D)
            Assert.Equal({100D, 0D, 0D}, {u.Total, u.GSTPayable, u.StateTaxPayable})
        Finally
            ss.StateTaxRate = stateTaxRate
        End Try
        ' An id with no product gives Nothing rather than throwing.
        Assert.Null(calc.GetProductFromId(Guid.NewGuid()))
    End Sub

    <Fact>
    Public Sub ProductCalculations_DiscountByProductType()
        Dim service = TestFamily.NewProduct("Service", 10)
        Dim product = TestFamily.NewProduct("Product", 10)
        Dim payment = TestFamily.NewProduct("Payment", 10)
        Dim calc As New ProductCalculations()

        ' Service: 10 less 15% is 8.5 billed each, and 3 of them total 25.5.
        Dim s = calc.GetProductFromId(service.ProductID, discount:=0.15D, quantity:=3)
        Assert.Equal({8.5D, 25.5D}, {s.Billed, s.Total})
        Assert.False(s.BillAsOffProgram)
        Assert.Equal(8.5D, calc.GetProductFromId(product.ProductID, discount:=0.15D).Total)
        ' A new item of type Product takes no discount and is billed as off program, so its total
        ' stays at the full 10.
        Dim newProduct = calc.GetProductFromId(product.ProductID, newItem:=True, discount:=0.15D)
        Assert.Equal({0D, 10D}, {newProduct.Discount, newProduct.Total})
        Assert.True(newProduct.BillAsOffProgram)
        ' A Payment-type product comes out at zero total whatever its price.
        Assert.Equal(0D, calc.GetProductFromId(payment.ProductID, discount:=0.15D).Total)
    End Sub

    <Fact>
    Public Sub Balance_CountsPaymentsAgainstChargesAndLeavesTheRestAsCredit()
        ' Prepaid 200, charges of 110 (with 10 GST) and 55, and 20 paid on the 55: billed 165,
        ' paid 220, payable 110 + 35 = 145.
        _f.PrePay(200, _bank.BankAccountID)
        _f.Charge(110, 3, gst:=10)
        Dim partly = _f.Charge(55, 2)
        Dim partPayment = New AllocatePayment With {.Patient = _f.Patient, .Ledgers = New List(Of Ledger) From {partly}, .Amount = 20,
            .BankAccountId = _bank.BankAccountID, .PaymentPrefix = SystemSettings.PaymentPrefixes.EFT, .Source = "Test"}.Allocate()

        Dim b As New Balance(_f.Patient.PatientID, _f.PcpId)
        Assert.Equal(3, b.SubItems.Count)
        Assert.Equal({165D, 220D, 145D, 0D}, {b.Billed, b.Paid, b.Payable, b.PaidByPpc})
        ' Paid 220 less billed 165, plus the 145 still owed that the credit can settle.
        Assert.Equal(200D, b.PpCreditAvailable)
        Assert.Equal(b.PpCreditAvailable, Balance.GetPpCreditAvailable(_f.Patient.PatientID, _f.PcpId))
        ' Running balance in date order: 200 credit, less 110 is 90, less 55 plus the 20 paid is
        ' 55.
        Assert.Equal({200D, 90D, 55D}, b.SubItems.Select(Function(si) si.RunningBalance))
        Dim calcs As New PrePayCalcs()
        ' Both calculations give paid less billed: 220 - 165 = 55.
        Assert.Equal(55D, calcs.PatientBalance(_f.Patient.PatientID))
        Assert.Equal(55D, calcs.ProgramBalance(_f.Patient.PatientID, _f.PcpId, PrePayCalcs.ProductTypes.None, False))
    End Sub

    <Fact>
    Public Sub PrePayCalcs_CountsChargesOfTheSameDateAndChargesWithoutAProduct()
        ' Two charges of 50 and 30 on the same day; a balance of -80 shows that neither is lost.
        For Each l In {_f.Charge(50, 2), _f.Charge(30, 2)}
            l.LedgerDate = Today.AddDays(-2)   ' a date without a time, as a write-off's
            l.Save(True)
        Next
        Dim calcs As New PrePayCalcs()
        Assert.Equal(-80D, calcs.ProgramBalance(_f.Patient.PatientID, _f.PcpId, PrePayCalcs.ProductTypes.None, False))
        Dim noProduct = _f.Charge(20, 1)
        ' With its product cleared, the 20 charge still counts: -80 - 20 = -100.
        noProduct.ProductID = Guid.Empty
        noProduct.Save(True)
        Assert.Equal(-100D, calcs.PatientBalance(_f.Patient.PatientID))
    End Sub

    <Fact>
    Public Sub WriteOff_SettlesWhatIsOwedWithoutMakingCredit()
        _f.Charge(50, 2)

        ' Writing off 50 against the 50 owed makes a ledger of the WriteOff system product. It is
        ' paid by a WriteOff-method payment whose number has the WRI prefix.
        Dim wo As New WriteOff(_f.Patient.PatientID, _f.PcpId, 50, Today, _f.Doctor.UserID, _bank.BankAccountID)

        Assert.Equal(Product.GetSystemProduct(Product.SystemProducts.WriteOff).ProductID, TestFamily.Reload(wo.Ledger).ProductID)
        Assert.Equal(50D, TestFamily.Reload(wo.Ledger).PaidAmount)
        Assert.Equal(PaymentMethod.Methods.WriteOff, Payment.GetOneById(wo.Payment.PaymentID).PaymentMethod().GetMethod())
        Assert.Matches("^WRI\d+$", LedgerPaymentJunction.GetListByPaymentId(wo.Payment.PaymentID).Single().PaymentNo)
        Dim b As New Balance(_f.Patient.PatientID, _f.PcpId)
        ' The write-off counts as paid and as excess, yet the patient balance ends at zero and no
        ' prepaid credit appears.
        Assert.Equal({50D, 50D, 50D}, {b.PaidByWriteOff, b.ExcessWriteOff, b.Payable})
        Assert.Equal(0D, b.PpCreditAvailable)
        Assert.Equal(0D, Balance.GetPpCreditAvailable(_f.Patient.PatientID, _f.PcpId))
        Assert.Equal(0D, New PrePayCalcs().PatientBalance(_f.Patient.PatientID))
    End Sub

    <Fact>
    Public Sub UnAllocatedCredit_SettlesUnpaidChargesOldestFirstFromCredit()
        _f.PrePay(100, _bank.BankAccountID)
        ' A charge with a NeedsToPayID is left out of the allocation, even though it is the
        ' oldest.
        Dim owedByNeedsToPay = _f.Charge(30, 9)
        owedByNeedsToPay.NeedsToPayID = Guid.NewGuid()
        owedByNeedsToPay.Save(True)
        Dim older = _f.Charge(60, 5)
        Dim newer = _f.Charge(70, 1)

        ' The 100 credit goes oldest first: 60 pays the older charge in full and the remaining 40
        ' part-pays the 70 one, leaving no credit.
        UnAllocatedCredit.Allocate(_f.Patient.PatientID, _f.PcpId, _bank.BankAccountID)

        Assert.Equal({True, 60D}, {TestFamily.Reload(older).Paid, TestFamily.Reload(older).PaidAmount})
        Assert.Equal({False, 40D}, {TestFamily.Reload(newer).Paid, TestFamily.Reload(newer).PaidAmount})
        Assert.Equal(0D, TestFamily.Reload(owedByNeedsToPay).PaidAmount)
        Dim lpj = LedgerPaymentJunction.GetListByLedgerId(newer.LedgerID).Single()
        ' Credit allocations are numbered with the Payment prefix and recorded under the
        ' PrePaidCredit method.
        Assert.Matches("^Payment\d+$", lpj.PaymentNo)
        Assert.Equal(PaymentMethod.Methods.PrePaidCredit, lpj.GetPayment().PaymentMethod().GetMethod())
        Assert.Equal(0D, Balance.GetPpCreditAvailable(_f.Patient.PatientID, _f.PcpId))
    End Sub

    <Fact>
    Public Sub PatientAccount_ChangeFamilySplitsTheFamilyPaymentAndMovesThePatientsShare()
        Dim sibling = _f.AddPatient()
        Dim mine = _f.Charge(60, 3)
        Dim theirs = _f.Charge(40, 2, patient:=sibling)
        ' One payment of 100 covers both children's charges, 60 and 40.
        Dim paid = New AllocatePayment With {.Patient = _f.Patient, .Ledgers = New List(Of Ledger) From {mine, theirs}, .Amount = 100,
            .BankAccountId = _bank.BankAccountID, .PaymentPrefix = SystemSettings.PaymentPrefixes.EFT, .Source = "Test"}.Allocate().Payment
        Dim newFamily As New Parent
        newFamily.Save(True)
        Dim steps As New List(Of String)

        ' The callback gets each step's number and the total; this move reports five steps.
        PatientAccount.ChangeFamily(_f.Patient.PatientID, newFamily.ParentID, Sub(stepName, n, total) steps.Add($"{n}/{total}"))

        Assert.Equal(newFamily.ParentID, Patient.GetOneById(_f.Patient.PatientID).ParentID)
        Assert.Equal(newFamily.ParentID, TestFamily.Reload(mine).ParentID)
        Assert.Equal(_f.Parent.ParentID, TestFamily.Reload(theirs).ParentID)
        ' The family payment is split: 40 stays for the sibling, and a new 60 payment with the
        ' same method follows the moved patient.
        Assert.Equal(40D, Payment.GetOneById(paid.PaymentID).Amount)
        Dim moved = LedgerPaymentJunction.GetListByLedgerId(mine.LedgerID).Single().GetPayment()
        Assert.NotEqual(paid.PaymentID, moved.PaymentID)
        Assert.Equal(60D, moved.Amount)
        Assert.Equal(newFamily.ParentID, moved.ParentID)
        Assert.Equal(paid.PaymentMethodID, moved.PaymentMethodID)
        Assert.Equal({"1/5", "2/5", "3/5", "4/5", "5/5"}, steps)
        ' The old family keeps its other patient, so it stays.
        Assert.NotNull(Parent.GetOneById(_f.Parent.ParentID))

        ' Moving the last patient leaves the old family empty, so it is removed along with its
        ' payment.
        PatientAccount.ChangeFamily(sibling.PatientID, newFamily.ParentID)
        Assert.Null(Parent.GetOneById(_f.Parent.ParentID))
        Assert.Null(Payment.GetOneById(paid.PaymentID))
    End Sub
End Class
