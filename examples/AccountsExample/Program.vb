Imports Accounts
Imports Accounts.Reconcile
Imports DAL
Imports DAL.Models

''' <summary>
''' Runs the Accounts jobs that nothing in the program calls, on a family it inserts: balances and
''' pre-paid credit, allocating that credit, a write-off, reconciling the card-terminal takings of a domestic
''' bank account with the CSV export and the posting to Xero, and moving the patient to another family.
''' Usage: AccountsExample.exe [folder for the CSV]
''' </summary>
Module Program
    Sub Main(args As String())
        Dim started = Now
        ' As the program starts: the database connection and the practice's event bus.
        SqlUsers.Connection.InitializeMasterConnection()
        Udp.SlEvents.InitSlEventsSrvc()
        Dim csvFolder = If(args.Length > 0, args(0), IO.Path.GetTempPath())

        ' A doctor, a family with one patient, a second family, and the bank account whose card-terminal
        ' takings are reconciled into Xero.
        Dim doctor As New User With {.Username = "example.dr", .Title = "Dr", .GivenName = "Ann", .FamilyName = "Example"}
        doctor.Save(True)
        Dim family As New Parent With {.Country = "Australia"}
        family.Save(True)
        Dim otherFamily As New Parent With {.Country = "Australia"}
        otherFamily.Save(True)
        Dim patient As New Patient With {.ParentID = family.ParentID, .FirstName = "Sam", .LastName = $"Example {started:HHmmss}"}
        patient.Save(True)
        Dim pcpId = Guid.NewGuid()
        Dim settings As New ReconcileSetting With {
            .TempAccountName = "EFTPOS Clearing", .TempAccountNameXeroId = Guid.NewGuid(),
            .DestAccountName = "Cheque Account", .DestAccountNameXeroId = Guid.NewGuid(),
            .XeroClientId = "example-clinic", .XeroClientSecret = "example-secret",
            .SalesCode = "200 - Sales", .BankFeesCode = "404 - Bank Fees", .PracticeContactName = "Example Clinic"}
        settings.Save(True)
        Dim bank As New BankAccount With {.Name = "Example cheque account", .AccountType = "Domestic", .ReconcileSettingID = settings.ReconcileSettingID}
        bank.Save(True)
        Dim service As New Product With {.ProductName = "Example treatment", .ProductType = "Service", .SalePrice = 110, .GST = True}
        service.Save(True)

        ' A pre-payment of 200 taken on the practice's card terminal (a payment method of this run, so that the
        ' reconcile below shows this run's takings), then three treatments priced by ProductCalculations.
        Dim terminal As New PaymentMethod With {.Method = $"Card terminal {started:yyyyMMdd HHmmss}", .IsEFTPOS = True}
        terminal.Save(True)
        Dim prepay As New Ledger With {.PatientID = patient.PatientID, .ParentID = family.ParentID, .PatientsCareProgramID = pcpId,
            .DoctorID = doctor.UserID, .ProductID = Product.GetSystemProduct(Product.SystemProducts.Payment).ProductID, .Total = 200}
        prepay.Save(True)
        Dim prePayment As New Payment With {.ParentID = family.ParentID, .Amount = 200, .PaymentMethodID = terminal.PaymentMethodID, .BankAccountID = bank.BankAccountID}
        prePayment.Save(True)
        Dim prePaymentLpj As New LedgerPaymentJunction With {.LedgerID = prepay.LedgerID, .PaymentID = prePayment.PaymentID, .PaidAmount = 200,
            .PaymentNo = SystemSettings.GetNextPaymentNo(SystemSettings.PaymentPrefixes.EFT)}
        prePaymentLpj.Save(True)
        Console.WriteLine($"Payment {prePayment.Amount:0.00} by {terminal.Method} recorded as {prePaymentLpj.PaymentNo}")
        PatientAccount.UpdateLedgers(New List(Of Guid) From {prepay.LedgerID})
        prepay = New Ledger(prepay.LedgerID)
        Console.WriteLine($"Pre-payment ledger recomputed: total {prepay.Total:0.00}, paid {prepay.PaidAmount:0.00}, settled {prepay.Paid}")
        Dim calc As New ProductCalculations()
        For Each fee In {110D, 55D, 55D}
            Dim item = calc.GetProductFromId(service.ProductID, fee:=fee)
            Dim charge As New Ledger With {.PatientID = patient.PatientID, .ParentID = family.ParentID, .PatientsCareProgramID = pcpId,
                .DoctorID = doctor.UserID, .ProductID = service.ProductID, .Fee = item.Fee, .Billed = item.Billed, .Quantity = item.Quantity,
                .Total = item.Total, .GST = item.GSTPayable}
            charge.Save(True)
            Console.WriteLine($"Charge {item.Total:0.00} including GST {item.GSTPayable:0.00}")
        Next
        PrintBalance("Before allocating credit", patient.PatientID, pcpId)

        UnAllocatedCredit.Allocate(patient.PatientID, pcpId, bank.BankAccountID)
        PrintBalance("After allocating credit", patient.PatientID, pcpId)

        ' The credit fell 20 short of the charges: that much is written off.
        Dim writeOff As New WriteOff(patient.PatientID, pcpId, 20, Today, doctor.UserID, bank.BankAccountID)
        Console.WriteLine($"Write-off {writeOff.Payment.Amount:0.00} as {writeOff.Lpj.PaymentNo} on ledger {writeOff.Ledger.LedgerID}")
        PrintBalance("After the write-off", patient.PatientID, pcpId)

        ' Reconcile the card terminal's takings, export the report and post it to Xero.
        Dim batch As New ReconcileBatch(bank, terminal)
        batch.Process(started, Today.AddDays(2))
        Dim report As New ReportData(bank, terminal, batch, settings)
        Console.WriteLine($"Reconciled {report.ReportHeader.Description} {report.ReportHeader.DateFrom:g} - {report.ReportHeader.DateTo:g}:")
        report.ReportLines.ForEach(Sub(rl) Console.WriteLine($"  {rl.Date:g}  {rl.Description,-60} {rl.Amount,10:0.00}  GST {rl.Gst:0.00}  balance {rl.RunningBalance:0.00}"))
        Dim csvFile = IO.Path.Combine(csvFolder, ExportCsv.GetFilename(report))
        ExportCsv.Export(New ExportCsv.ExportCsvReq With {.Data = report, .Filename = csvFile})
        Console.WriteLine($"CSV written to {csvFile}:")
        Console.WriteLine(IO.File.ReadAllText(csvFile))
        Dim poster As New ToXero()
        poster.SubmitReport(New ToXero.ToXeroReq With {.Settings = settings, .ReportLines = report.ReportLines})
        Console.WriteLine($"Posted to Xero as client {settings.XeroClientId}; contacts there: {String.Join(", ", XeroSl.ContactsSl.GetList("", XeroSl.Auth.GetToken(settings.XeroClientId, settings.XeroClientSecret)).Select(Function(c) c.Name))}")

        ' Move the patient to the other family: the payments on its ledgers go with it.
        PatientAccount.ChangeFamily(patient.PatientID, otherFamily.ParentID, Sub(stepName, n, total) Console.WriteLine($"  step {n}/{total}: {stepName}"))
        For Each f In {family, otherFamily}
            Dim payments = ObjectCrud(Of Payment).GetList($"ParentID = '{f.ParentID}'")
            Console.WriteLine($"Family {f.ParentID}: {If(Parent.GetOneById(f.ParentID) Is Nothing, "removed", "kept")}, payments {String.Join(", ", payments.Select(Function(p) p.Amount.ToString("0.00")))}")
        Next
        PrintBalance("Balance in the new family", patient.PatientID, pcpId)
        Udp.SlEventsService.SharedSlEventsService.Close()
    End Sub

    Private Sub PrintBalance(title As String, patientId As Guid, pcpId As Guid)
        Dim b As New Balance(patientId, pcpId)
        Console.WriteLine($"{title}: billed {b.Billed:0.00}, paid {b.Paid:0.00}, by credit {b.PaidByPpc:0.00}, by write-off {b.PaidByWriteOff:0.00}, payable {b.Payable:0.00}, credit available {b.PpCreditAvailable:0.00} (SQL: {Balance.GetPpCreditAvailable(patientId, pcpId):0.00}), patient balance {New PrePayCalcs().PatientBalance(patientId):0.00}")
    End Sub
End Module
