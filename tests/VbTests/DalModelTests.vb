Imports DAL
Imports DAL.Models
Imports Xunit

''' <summary>
''' The models whose own rules the service relies on: settings, locks, payment claims and
''' departure stops.
''' </summary>
Public Class DalModelTests
    ''' <summary>
    ''' Opens the test database connection before each test, since every model here reads or writes
    ''' it.
    ''' </summary>
    Public Sub New()
        TestDb.Connect()
    End Sub

    <Fact>
    Public Sub PaymentNumbersFollowOneSequenceAcrossCallers()
        ' Eight calls for the ZER prefix run in parallel. Every result starts with ZER, and all
        ' eight numbers are distinct.
        Dim nos = Enumerable.Range(0, 8).AsParallel().Select(Function(i) SystemSettings.GetNextPaymentNo(SystemSettings.PaymentPrefixes.ZER)).ToList()
        Assert.All(nos, Sub(n) Assert.StartsWith("ZER", n))
        ' Substring(3) drops the three-letter prefix before the rest is parsed as a number.
        Dim numbers = nos.Select(Function(n) CLng(n.Substring(3))).OrderBy(Function(n) n).ToList()
        Assert.Equal(8, numbers.Distinct().Count())
        ' A Payment number drawn afterwards is larger than every ZER number, so the two prefixes
        ' share one counter instead of counting separately.
        Dim nextNo = SystemSettings.GetNextPaymentNo(SystemSettings.PaymentPrefixes.Payment)
        Assert.True(CLng(nextNo.Substring("Payment".Length)) > numbers.Last())
    End Sub

    <Fact>
    Public Sub SettingsSaveTheOneRowWithoutAnId()
        ' A lifetime of 0 forces a fresh load. Save(True) then updates the single SystemSettings
        ' row, as the count of 1 shows. A new instance read with True sees the new fax, and the
        ' 60-second lookup returns this very object.
        Dim ss = SystemSettings.GetCachedSystemSettings(0)
        Dim fax = $"fax {Guid.NewGuid}"
        ss.PracticeFax = fax
        ss.Save(True)
        Assert.Equal(fax, New SystemSettings(True).PracticeFax)
        Assert.Equal(1, DatabaseUtils.ExecuteScalarAsInteger("SELECT COUNT(*) FROM SystemSettings"))
        Assert.Same(ss, SystemSettings.GetCachedSystemSettings(60))
    End Sub

    <Fact>
    Public Sub ALockHeldByAnotherHolderIsRefusedUntilReleased()
        Dim type = Lock.LockTypes.SqlMaintenance
        Dim subName = Guid.NewGuid.ToString
        ' The same process gets the lock twice, so a holder can take again a lock it already
        ' holds.
        Assert.True(Lock.GetLock(type, TimeSpan.FromMinutes(5), subName))
        Assert.True(Lock.GetLock(type, TimeSpan.FromMinutes(5), subName))

        ' The row passes to a process on another machine, as its own GetLock would leave it.
        DatabaseUtils.ExecuteNonQuery(Cmd("UPDATE Locks SET MachineName = 'OTHER-PC', Pid = 4242 WHERE SubName = @s", "@s", subName))
        ' Once the row names another machine and pid, GetLock is refused, and HolderMachineName
        ' reports that machine.
        Assert.False(Lock.GetLock(type, TimeSpan.FromMinutes(5), subName))
        Assert.Equal("OTHER-PC", Lock.HolderMachineName(type, subName))
        ' A plain ReleaseLock does not free a lock held by another process, so the next GetLock is
        ' still refused.
        Lock.ReleaseLock(type, subName)
        Assert.False(Lock.GetLock(type, TimeSpan.FromMinutes(5), subName))

        ' evenIfNotMine frees the lock whoever holds it, after which this process gets it again.
        Lock.ReleaseLock(type, subName, evenIfNotMine:=True)
        Assert.True(Lock.GetLock(type, TimeSpan.FromMinutes(5), subName))
        Lock.ReleaseLock(type, subName)
        ' After this process releases its own lock, GetOpenLock still returns a row for this type
        ' and sub name.
        Assert.NotNull(Lock.GetOpenLock(type, subName))
    End Sub

    <Fact>
    Public Sub OnlyOneOfSeveralRacingCallersClaimsAPayment()
        ' A fresh PatientID scopes the where clause to this one Pending row.
        Dim ntp As New NeedsToPay With {.PatientID = Guid.NewGuid, .Amount = 12.5D}
        ntp.Save()
        Dim where = $"Status = 'Pending' AND PatientID = '{ntp.PatientID}'"
        ' All six threads wait on this event until Set, so their claims start together.
        Dim start As New Threading.ManualResetEventSlim(False)
        Dim winners = 0
        Dim claimers = Enumerable.Range(0, 6).Select(Function(i) New Threading.Thread(Sub()
                                                                                        start.Wait()
                                                                                        ' GetOneWithStatus moves a Pending row to Processing
                                                                                        ' and returns it, or gives Nothing when none is
                                                                                        ' left. Interlocked keeps the count exact across
                                                                                        ' threads.
                                                                                        If NeedsToPay.GetOneWithStatus(NeedsToPay.Statuses.Pending, NeedsToPay.Statuses.Processing, where) IsNot Nothing Then Threading.Interlocked.Increment(winners)
                                                                                    End Sub)).ToList()
        claimers.ForEach(Sub(t) t.Start())
        start.Set()
        claimers.ForEach(Sub(t) t.Join())
        ' Exactly one of the six threads wins, and the row ends in Processing.
        Assert.Equal(1, winners)
        Assert.Equal(NeedsToPay.Statuses.Processing, NeedsToPay.GetOneById(ntp.NeedstoPayID).GetStatus())
        ' Claimed by id once it has left Pending, it is not there to claim.
        Dim byId = Task.Run(Function() NeedsToPay.GetOneWithStatus(NeedsToPay.Statuses.Pending, NeedsToPay.Statuses.Processing, ntp.NeedstoPayID))
        Assert.True(byId.Wait(5000))
        Assert.Null(byId.Result)
    End Sub

    <Fact>
    Public Sub DepartureStopsAreAddedOnceAndRemovedByPrefix()
        Dim p As New Patient With {.FirstName = "Stop", .LastName = $"Test {Guid.NewGuid}"}
        p.Save()
        ' Creating the same departure stop twice leaves one stop row, in the Completed state.
        Arrival.CreateDepartureStop(p, "ZT payment failed: declined")
        Arrival.CreateDepartureStop(p, "ZT payment failed: declined")
        Dim stopFor = Function() Arrival.GetList($"PatientID = '{p.PatientID}' AND StopOnDeparture = 1")
        Dim st = stopFor().Single()
        Assert.Equal(Arrival.States.Completed, st.GetState())

        ' Reasons are appended with ";", and a reason already in the list is not added again.
        st.AddDepartureStopReason("Balance owing")
        st.AddDepartureStopReason("Balance owing")
        Assert.Equal("ZT payment failed: declined;Balance owing", stopFor().Single().ReasonForDepartureStop)

        ' Only the first reason starts with the prefix, yet afterwards no stop row remains for the
        ' patient.
        Arrival.RemoveDepartureStopsByPrefix(p.PatientID, "ZT payment failed")
        Assert.Empty(stopFor())
    End Sub
End Class
