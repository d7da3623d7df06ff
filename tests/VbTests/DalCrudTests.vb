Imports DAL
Imports DAL.Models
Imports Xunit

''' <summary>
''' Models loaded, saved and deleted through ObjectCrud and Lists, and bound tables saved back.
''' </summary>
Public Class DalCrudTests
    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so this connection to the test
    ''' database is opened before every test that follows.
    ''' </summary>
    Public Sub New()
        TestDb.Connect()
    End Sub

    ''' <summary>
    ''' Each call inserts a new row whose Method carries a fresh Guid, so rows from different tests
    ''' or runs do not share a name. Save gives the row the PaymentMethodID that the tests then look
    ''' it up by.
    ''' </summary>
    Private Shared Function NewMethod(Optional settings As String = Nothing) As PaymentMethod
        Dim pm As New PaymentMethod With {.Method = $"Crud {Guid.NewGuid}", .Settings = settings}
        pm.Save()
        Return pm
    End Function

    <Fact>
    Public Sub SavesOnlyChangedFieldsAndDeletes()
        ' A freshly loaded model reports no changes. That is what lets the later Save write only
        ' the column touched after loading.
        Dim pm = NewMethod("a")
        Dim loaded = PaymentMethod.GetOneById(pm.PaymentMethodID)
        Assert.Equal("a", loaded.Settings)
        Assert.False(loaded.HasChanges())

        ' Someone else changes Settings meanwhile; saving IsCheque here leaves their change alone.
        DatabaseUtils.ExecuteNonQuery(Cmd("UPDATE PaymentMethods SET Settings = 'b' WHERE PaymentMethodID = @id", "@id", pm.PaymentMethodID))
        ' Setting IsCheque marks only that field as changed, so Save writes IsCheque alone. The
        ' 'b' written straight to the database just before survives, as the reload below shows.
        loaded.IsCheque = True
        Assert.Equal({"IsCheque"}, loaded.GetChangedFields())
        loaded.Save()
        ' The reload goes through Lists with a where clause instead of GetOneById, so the list
        ' loader is checked against the same row.
        Dim again = Lists(Of PaymentMethod).GetList("PaymentMethods", $"PaymentMethodID = '{pm.PaymentMethodID}'").Single()
        Assert.True(again.IsCheque)
        Assert.Equal("b", again.Settings)

        ' After Delete, the two ways of loading by id differ: GetOneById returns Nothing, while
        ' the constructor that takes an id throws.
        again.Delete()
        Assert.Null(PaymentMethod.GetOneById(pm.PaymentMethodID))
        Assert.Throws(Of Exception)(Function() New PaymentMethod(pm.PaymentMethodID))
    End Sub

    <Fact>
    Public Sub SavesABoundTablesAddedChangedAndDeletedRowsPerModel()
        ' One change of each kind is made: a's Settings is edited, b is deleted and a third row is
        ' added.
        Dim a = NewMethod(), b = NewMethod()
        ' CreateWhereInClause builds the IN condition over both ids, so the table holds exactly
        ' these two rows.
        Dim dt = DatabaseUtils.GetDataTable($"SELECT * FROM PaymentMethods WHERE {DatabaseUtils.CreateWhereInClause("PaymentMethodID", {a.PaymentMethodID, b.PaymentMethodID}.ToList())}")
        Dim rows = dt.Rows.Cast(Of DataRow).ToList()
        rows.Single(Function(r) r("PaymentMethodID").Equals(a.PaymentMethodID))("Settings") = "edited"
        rows.Single(Function(r) r("PaymentMethodID").Equals(b.PaymentMethodID)).Delete()
        ' The added row has its key set here and Method filled; every other column is left unset.
        Dim c = dt.NewRow()
        c("PaymentMethodID") = Guid.NewGuid
        c("Method") = "Crud added"
        dt.Rows.Add(c)

        ' Each added, modified and deleted row is saved through the PaymentMethod model, and one
        ' entry is returned per row change, 3 here. Afterwards GetChanges is Nothing, so the table
        ' has accepted its changes.
        Dim changes = ChangeSet.SaveDataTableChanges(Of PaymentMethod)(dt, "PaymentMethods")
        Assert.Equal(3, changes.Count)
        Assert.Null(dt.GetChanges())
        Assert.Equal("edited", PaymentMethod.GetOneById(a.PaymentMethodID).Settings)
        Assert.Null(PaymentMethod.GetOneById(b.PaymentMethodID))
        Assert.Equal("Crud added", PaymentMethod.GetOneById(CType(c("PaymentMethodID"), Guid)).Method)
    End Sub

    <Fact>
    Public Sub ATableWithItsOwnAdapterSavesItself()
        Dim a = NewMethod(), b = NewMethod()
        Dim dt As New DataTableWithAdapter($"SELECT * FROM PaymentMethods WHERE {DatabaseUtils.CreateWhereInClause("PaymentMethodID", {a.PaymentMethodID, b.PaymentMethodID}.ToList())}", "PaymentMethods")
        dt.Fill()
        ' The second Fill must not duplicate rows: the count stays at the 2 the query selects.
        dt.Fill()   ' filled again, as a retry does
        Assert.Equal(2, dt.Rows.Count)
        For Each r As DataRow In dt.Rows
            If r("PaymentMethodID").Equals(a.PaymentMethodID) Then r("Settings") = "via adapter" Else r.Delete()
        Next
        ' The table writes its edited and deleted rows back through its own adapter, with no
        ' ChangeSet call.
        dt.Save()
        Assert.Equal("via adapter", PaymentMethod.GetOneById(a.PaymentMethodID).Settings)
        Assert.Null(PaymentMethod.GetOneById(b.PaymentMethodID))
    End Sub

    <Fact>
    Public Sub APaymentMethodIsCreatedOnceWhenAbsent()
        Dim name = $"Method {Guid.NewGuid}"
        ' GetOneByMethodName creates the row when no match exists, and the second call finds that
        ' same row instead of inserting another. The COUNT below confirms a single row.
        Dim first = PaymentMethod.GetOneByMethodName(name)
        Dim second = PaymentMethod.GetOneByMethodName(name)
        Assert.Equal(first.PaymentMethodID, second.PaymentMethodID)
        Assert.Equal(1, DatabaseUtils.ExecuteScalarAsInteger(Cmd("SELECT COUNT(*) FROM PaymentMethods WHERE Method = @m", "@m", name)))

        ' The ZER prefix maps to VelbeDex and WRI to WriteOff. Unknown gives Nothing, while
        ' CreditCard comes back as itself.
        Assert.Equal(PaymentMethod.Methods.VelbeDex, PaymentMethod.GetOneByPrefixName(SystemSettings.PaymentPrefixes.ZER).GetMethod())
        Assert.Equal(PaymentMethod.Methods.WriteOff, PaymentMethod.GetOneByPrefixName(SystemSettings.PaymentPrefixes.WRI).GetMethod())
        Assert.Null(PaymentMethod.GetOneByMethod(PaymentMethod.Methods.Unknown))
        Assert.Equal(PaymentMethod.Methods.CreditCard, PaymentMethod.GetOneByMethod(PaymentMethod.Methods.CreditCard).GetMethod())
    End Sub

    <Fact>
    Public Sub ACachedModelIsServedUntilItExpires()
        Dim pm = NewMethod("first")
        ' With a two-second lifetime, this first read caches the model. The direct update to
        ' 'second' is therefore not seen by the next read with the same lifetime.
        Assert.Equal("first", PaymentMethod.GetCached(pm.PaymentMethodID, 2).Settings)
        DatabaseUtils.ExecuteNonQuery(Cmd("UPDATE PaymentMethods SET Settings = 'second' WHERE PaymentMethodID = @id", "@id", pm.PaymentMethodID))
        Assert.Equal("first", PaymentMethod.GetCached(pm.PaymentMethodID, 2).Settings)
        ' A lifetime of 0 skips the cached copy and reads 'second' from the database.
        Assert.Equal("second", PaymentMethod.GetCached(pm.PaymentMethodID, 0).Settings)
        ' Waiting 2.1 seconds outlasts the two-second lifetime, so the next read goes to the
        ' database and sees 'third'.
        Threading.Thread.Sleep(2100)
        DatabaseUtils.ExecuteNonQuery(Cmd("UPDATE PaymentMethods SET Settings = 'third' WHERE PaymentMethodID = @id", "@id", pm.PaymentMethodID))
        Assert.Equal("third", PaymentMethod.GetCached(pm.PaymentMethodID, 2).Settings)
        ' An id with no row gives Nothing instead of throwing.
        Assert.Null(PaymentMethod.GetCached(Guid.NewGuid))
    End Sub
End Class
