Imports System.Data.SqlClient
Imports DAL
Imports Xunit

''' <summary>
''' DatabaseUtils and Retries run against the test database: plain and parameterised SQL, retrying
''' only transient errors, the server clock, batched commands that fail as a whole, and schema steps
''' that can run twice.
''' </summary>
Public Class DalSqlTests
    Public Sub New()
        TestDb.Connect()
    End Sub

    <Fact>
    Public Sub RunsScalarTableAndParameterisedSql()
        Assert.Equal(5, DatabaseUtils.ExecuteScalarAsInteger("SELECT 2 + 3"))
        Dim name = $"Sql {Guid.NewGuid}"
        ' Cmd pairs each parameter name with the value after it. ExecuteNonQuery returns the
        ' affected row count, 1 for this insert.
        Assert.Equal(1, DatabaseUtils.ExecuteNonQuery(Cmd("INSERT INTO PaymentMethods (PaymentMethodID, Method) VALUES (@id, @m)", "@id", Guid.NewGuid, "@m", name)))
        Dim dt = DatabaseUtils.GetDataTable(Cmd("SELECT Method, IsCheque FROM PaymentMethods WHERE Method = @m", "@m", name))
        Assert.Equal(name, dt.Rows.Cast(Of DataRow).Single()("Method"))
        ' GetDataRow returns Nothing when the query matches no row.
        Assert.Null(DatabaseUtils.GetDataRow(Cmd("SELECT * FROM PaymentMethods WHERE Method = @m", "@m", name & "x")))
    End Sub

    <Fact>
    Public Sub RetriesTransientErrorsOnly()
        Dim tries = 0
        ' The first attempt throws with a deadlock message, which SqlRetry treats as transient. It
        ' calls the function again, so there are two tries and the result is 7.
        Dim r = Retries.SqlRetry(Of Integer)(Function()
                                                 tries += 1
                                                 If tries = 1 Then Throw New Exception("Transaction was deadlocked on lock resources with another process")
                                                 Return DatabaseUtils.ExecuteScalarAsInteger("SELECT 7")
                                             End Function)
        Assert.Equal(7, r)
        Assert.Equal(2, tries)

        tries = 0
        ' A missing table is not transient: the SqlException comes straight out after a single
        ' try.
        Assert.ThrowsAny(Of SqlException)(Sub() Retries.SqlRetry(Sub()
                                                                     tries += 1
                                                                     DatabaseUtils.ExecuteScalar("SELECT * FROM NoSuchTableAnywhere")
                                                                 End Sub))
        Assert.Equal(1, tries)
    End Sub

    <Fact>
    Public Sub ServerTimeIsTheDatabaseClock()
        Dim db = DatabaseUtils.ExecuteScalarAsDate("SELECT GETDATE()")
        ' GetServerTime follows the database's GETDATE to within five seconds either way.
        Assert.InRange(MyDateAndTime.GetServerTime(), db.AddSeconds(-5), db.AddSeconds(5))
    End Sub

    <Fact>
    Public Sub MergedCommandsCommitTogetherOrNotAtAll()
        Dim insert = Function(id As Guid) Cmd("INSERT INTO PaymentMethods (PaymentMethodID, Method) VALUES (@id, @m)", "@id", id, "@m", $"Merge {id}")
        Dim a = Guid.NewGuid, b = Guid.NewGuid, c = Guid.NewGuid
        ' The two inserts are merged into one command run by a single ExecuteNonQuery, and both
        ' rows exist afterwards.
        DatabaseUtils.ExecuteNonQuery(DatabaseUtils.MergeCommands({insert(a), insert(b)}))
        Assert.NotNull(PaymentMethod.GetOneById(a))
        Assert.NotNull(PaymentMethod.GetOneById(b))

        ' The second insert repeats a's key, so the first one of this batch is rolled back too.
        Assert.ThrowsAny(Of SqlException)(Function() DatabaseUtils.ExecuteNonQuery(DatabaseUtils.MergeCommands({insert(c), insert(a)})))
        Assert.Null(PaymentMethod.GetOneById(c))
    End Sub

    <Fact>
    Public Sub SchemaUpkeepCanRunAgain()
        Const t = "DalSchemaProbes"
        ' Dropping a table that may not exist must not throw, so the test starts from no table
        ' whatever an earlier run left.
        DatabaseUtils.DropTable(t)
        ' Each step runs twice, so creating an existing table, adding an existing column and
        ' altering it again must all pass without error.
        For i = 1 To 2
            DatabaseUtils.CreateTable(t)
            DatabaseUtils.AddColumn(t, "Note", "VARCHAR(5)", allowNull:=True)
            DatabaseUtils.AlterColumn(t, "Note", "VARCHAR(40)", allowNull:=True)
        Next
        Assert.True(DatabaseUtils.TableExists(t))
        Assert.True(DatabaseUtils.DbColumnExists(t, "Note"))
        ' CreateTable adds a key column named from the singular of the table name plus ID:
        ' DalSchemaProbes gives DalSchemaProbeID.
        Assert.Equal({"DalSchemaProbeID", "Note"}, DatabaseUtils.GetTableColumns(t).OrderBy(Function(x) x).ToArray())
        ' The second-pass AlterColumn widened Note from 5 to 40 characters.
        Assert.Equal(40, DatabaseUtils.ExecuteScalarAsInteger(Cmd("SELECT CHARACTER_MAXIMUM_LENGTH FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = @t AND COLUMN_NAME = 'Note'", "@t", t)))
        DatabaseUtils.DropColumn(t, "Note")
        Assert.False(DatabaseUtils.DbColumnExists(t, "Note"))
        DatabaseUtils.DropTable(t)
        Assert.False(DatabaseUtils.TableExists(t))
    End Sub
End Class
