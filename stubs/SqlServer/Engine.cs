// Stand-in for Microsoft SQL Server: runs T-SQL batches on one MariaDB connection. Control flow,
// variables, SET options and transactions are interpreted here; every other statement is translated
// and sent to MariaDB, and its results go to the output (TDS tokens, or nothing in script mode).
using System.Collections.Concurrent;
using Microsoft.SqlServer.TransactSql.ScriptDom;
using MySqlConnector;

namespace SqlServerStandIn;

interface IOutput
{
    void Results(ResultSet rs, bool browse);
    void Done(int curCmd, long count, bool hasCount);
    void Env(byte type, byte[] newValue, byte[] oldValue);
}

sealed class Engine : IDisposable
{
    public static int MariaPort = 3307;
    /// <summary>SQLSERVER_STANDIN_LOG=1 prints every MariaDB statement to stderr.</summary>
    static readonly bool Log = Environment.GetEnvironmentVariable("SQLSERVER_STANDIN_LOG") == "1";
    public const string SqlMode = "STRICT_TRANS_TABLES,NO_BACKSLASH_ESCAPES,NO_ENGINE_SUBSTITUTION";
    static readonly ConcurrentDictionary<string, TSqlScript> ParseCache = new();
    static readonly ConcurrentDictionary<string, bool> CatalogReady = new(StringComparer.OrdinalIgnoreCase);
    static long _txSeq;

    readonly MySqlConnection _my;
    public IOutput Out;
    public Dictionary<string, object> Params = new();
    public bool FmtOnly, Browse, XactAbort, NoCount;
    public readonly HashSet<string> TempTables = new();
    public int TranCount;
    /// <summary>The transaction descriptor the client holds (from a TM begin), 0 when none.</summary>
    public long ClientTx;
    Dictionary<string, DataTypeReference> _vars = new();
    Dictionary<string, bool> _stringColumns;

    public static string ConnectionString(string db) =>
        $"Server=127.0.0.1;Port={MariaPort};User ID=root;Password=;Database={db};AllowUserVariables=true;ConvertZeroDateTime=true;" +
        "Pooling=false;DefaultCommandTimeout=0;GuidFormat=Char36;IgnoreCommandTransaction=true;CharacterSet=utf8mb4";

    public Engine(string db, IOutput output)
    {
        Out = output;
        _my = new MySqlConnection(ConnectionString(db));
        try { _my.Open(); }
        catch (MySqlException ex) when (ex.ErrorCode == MySqlErrorCode.UnknownDatabase)
        {
            throw new TsqlException(4060, 11, $"Cannot open database \"{db}\" requested by the login. The login failed.");
        }
        Sql($"SET SESSION sql_mode = '{SqlMode}'");
        Sql("SET SESSION TRANSACTION ISOLATION LEVEL READ COMMITTED");
        if (!CatalogReady.ContainsKey(db))
            lock (CatalogReady)
                if (!CatalogReady.ContainsKey(db)) { foreach (var v in Catalog.Views) Sql(v); CatalogReady[db] = true; }
    }

    public void Dispose() => _my.Dispose();

    // ---- running batches ------------------------------------------------------------------------

    public void RunBatch(string tsql)
    {
        _vars = new();
        try { RunText(tsql); }
        catch (ReturnSignal) { }
        catch (MySqlException ex)
        {
            var err = Errors.Map(ex);
            if (ex.ErrorCode == MySqlErrorCode.LockDeadlock) { TranCount = 0; EndClientTx(10); }
            else AbortIfXact();
            // Any error ends the rest of the batch. SQL Server, with XACT_ABORT off, ends only the
            // failing statement for most errors and goes on with the next one.
            throw err;
        }
        catch (TsqlException) { AbortIfXact(); throw; }
    }

    void AbortIfXact()
    {
        if (!XactAbort || TranCount == 0) return;
        Sql("ROLLBACK");
        TranCount = 0;
        EndClientTx(10);
    }

    void RunText(string tsql)
    {
        var script = Parse(tsql);
        var tr = new Translator(script, this);
        foreach (var b in script.Batches)
            foreach (var st in b.Statements) Exec(st, tr);
    }

    static TSqlScript Parse(string tsql)
    {
        if (ParseCache.TryGetValue(tsql, out var s)) return s;
        var parser = new TSql160Parser(true);
        var f = parser.Parse(new StringReader(tsql), out var errors);
        if (errors.Count > 0)
            throw new TsqlException(102, 15, $"Incorrect syntax near line {errors[0].Line}: {errors[0].Message}");
        s = (TSqlScript)f;
        if (ParseCache.Count > 5000) ParseCache.Clear();
        ParseCache[tsql] = s;
        return s;
    }

    void Exec(TSqlStatement st, Translator tr)
    {
        switch (st)
        {
            case BeginEndBlockStatement b:
                foreach (var s in b.StatementList.Statements) Exec(s, tr);
                break;
            case IfStatement i:
                if (Bool(tr.E(i.Predicate))) Exec(i.ThenStatement, tr);
                else if (i.ElseStatement != null) Exec(i.ElseStatement, tr);
                break;
            case DeclareVariableStatement d:
                foreach (var v in d.Declarations)
                {
                    Declare(v);
                    // Variables live as MariaDB session user variables. Their values therefore
                    // outlast the batch, where SQL Server drops them at its end, and they are not
                    // converted to the declared type.
                    Sql($"SET @{v.VariableName.Value.TrimStart('@')} = {(v.Value != null ? tr.E(v.Value) : "NULL")}");
                }
                break;
            case SetVariableStatement s:
                Sql($"SET @{s.Variable.Name.TrimStart('@')} = {tr.E(s.Expression)}");
                break;
            case ExecuteStatement e when e.ExecuteSpecification.ExecutableEntity is ExecutableStringList l:
                {
                    // The built string runs on the same session, so it sees the caller's
                    // variables. In SQL Server dynamic SQL runs in its own scope and cannot see
                    // them.
                    var text = Scalar($"SELECT CONCAT({string.Join(", ", l.Strings.Select(tr.E))})") as string;
                    var saved = Params;
                    Params = new();
                    try { if (!string.IsNullOrWhiteSpace(text)) RunText(text); }
                    finally { Params = saved; }
                    break;
                }
            case PredicateSetStatement p:
                if (p.Options.HasFlag(SetOptions.FmtOnly)) FmtOnly = p.IsOn;
                if (p.Options.HasFlag(SetOptions.NoBrowsetable)) Browse = p.IsOn;
                if (p.Options.HasFlag(SetOptions.XactAbort)) XactAbort = p.IsOn;
                if (p.Options.HasFlag(SetOptions.NoCount)) NoCount = p.IsOn;
                break;
            case BeginTransactionStatement: BeginTran(false); break;
            case CommitTransactionStatement: CommitTran(false); break;
            case RollbackTransactionStatement: RollbackTran(false); break;
            // These are accepted and do nothing, unlike SQL Server. The isolation level stays as
            // it was, PRINT sends no message, and USE leaves the login's database in place. SAVE
            // TRANSACTION sets no savepoint, so a later rollback undoes the whole transaction.
            case SetTransactionIsolationLevelStatement: case DropTriggerStatement: case PrintStatement: case SetCommandStatement:
            case UseStatement: case SaveTransactionStatement:
                break;
            case ReturnStatement: throw new ReturnSignal();
            case CreateTableStatement c: Ddl(tr.CreateTable(c)); KeepName(c.SchemaObjectName); break;
            case AlterTableAddTableElementStatement a: Ddl(tr.AlterAdd(a)); break;
            case AlterTableAlterColumnStatement a:
                {
                    string def = null; bool ai = false;
                    using (var cmd = new MySqlCommand("SELECT COLUMN_DEFAULT, EXTRA FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = @t AND COLUMN_NAME = @c", _my))
                    {
                        cmd.Parameters.AddWithValue("@t", a.SchemaObjectName.BaseIdentifier.Value);
                        cmd.Parameters.AddWithValue("@c", a.ColumnIdentifier.Value);
                        using var r = cmd.ExecuteReader();
                        if (r.Read())
                        {
                            if (!r.IsDBNull(0) && r.GetString(0) != "NULL") def = r.GetString(0);
                            ai = r.GetString(1).Contains("auto_increment", StringComparison.OrdinalIgnoreCase);
                        }
                    }
                    Ddl(tr.AlterColumn(a, def, ai));
                    break;
                }
            case AlterTableDropTableElementStatement a: Ddl(tr.AlterDrop(a)); break;
            case CreateIndexStatement c:
                {
                    var longColumns = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
                    using (var cmd = new MySqlCommand("SELECT COLUMN_NAME FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = @t " +
                        "AND (DATA_TYPE IN ('text', 'mediumtext', 'longtext', 'blob', 'mediumblob', 'longblob') OR CHARACTER_OCTET_LENGTH > 764)", _my))
                    {
                        cmd.Parameters.AddWithValue("@t", c.OnName.BaseIdentifier.Value);
                        using var r = cmd.ExecuteReader();
                        while (r.Read()) longColumns.Add(r.GetString(0));
                    }
                    Ddl(tr.CreateIndex(c, longColumns));
                    break;
                }
            case DropTableStatement d: Ddl(tr.DropTable(d)); break;
            default:
                {
                    int curCmd = st switch { SelectStatement => 0xC1, InsertStatement => 0xC3, DeleteStatement => 0xC4, UpdateStatement => 0xC5, _ => 0 };
                    // In SQL Server, FMTONLY returns only column metadata for a SELECT. Here a
                    // SELECT still runs and returns its rows.
                    if (FmtOnly && st is not SelectStatement) { Out.Done(curCmd, 0, false); break; }
                    Run(tr.Statement(st), curCmd);
                    if (st is SelectStatement { Into: not null } si) KeepName(si.Into);
                    break;
                }
        }
    }

    void Ddl(string sql)
    {
        if (sql == null || FmtOnly) return;
        Run(sql, 0);
        _stringColumns = null;
    }

    /// <summary>Keeps the name of a table just made as it was written, for the catalog views (see Catalog).</summary>
    void KeepName(SchemaObjectName n)
    {
        var name = n.BaseIdentifier.Value;
        if (FmtOnly || name.StartsWith('#') || n.DatabaseIdentifier != null) return;
        using var cmd = new MySqlCommand($"REPLACE INTO {Catalog.Names} (lname, name) VALUES (LOWER(@n), @n)", _my);
        cmd.Parameters.AddWithValue("@n", name);
        cmd.ExecuteNonQuery();
    }

    /// <summary>Runs one MariaDB statement and sends its result sets, or its row count.</summary>
    void Run(string sql, int curCmd)
    {
        if (Log) Console.Error.WriteLine("run: " + sql);
        using var cmd = new MySqlCommand(sql, _my);
        using var r = cmd.ExecuteReader();
        bool rows = false;
        do
        {
            if (r.FieldCount == 0) continue;
            var rs = ResultSet.Read(r);
            Out.Results(rs, Browse);
            Out.Done(0xC1, rs.Rows.Count, !NoCount);
            rows = true;
        } while (r.NextResult());
        if (!rows) Out.Done(curCmd, Math.Max(0, r.RecordsAffected), curCmd != 0 && !NoCount);
    }

    public void Sql(string sql)
    {
        if (Log) Console.Error.WriteLine("sql: " + sql);
        using var cmd = new MySqlCommand(sql, _my);
        cmd.ExecuteNonQuery();
    }

    object Scalar(string sql)
    {
        if (Log) Console.Error.WriteLine("scalar: " + sql);
        using var cmd = new MySqlCommand(sql, _my);
        return cmd.ExecuteScalar();
    }

    bool Bool(string condition) => Convert.ToInt64(Scalar($"SELECT CASE WHEN {condition} THEN 1 ELSE 0 END")) == 1;

    // ---- transactions ---------------------------------------------------------------------------

    public void BeginTran(bool client, int isolation = 0)
    {
        if (TranCount == 0)
        {
            var level = isolation switch { 1 => "READ UNCOMMITTED", 3 => "REPEATABLE READ", 4 => "SERIALIZABLE", _ => "READ COMMITTED" };
            Sql($"SET TRANSACTION ISOLATION LEVEL {level}");
            Sql("START TRANSACTION");
        }
        TranCount++;
        if (client)
        {
            ClientTx = Interlocked.Increment(ref _txSeq);
            Out.Env(8, BitConverter.GetBytes(ClientTx), Array.Empty<byte>());
        }
    }

    public void CommitTran(bool client)
    {
        if (TranCount == 0)
        {
            if (client) { EndClientTx(9); return; }
            throw new TsqlException(3902, 16, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.");
        }
        if (client || TranCount == 1) { Sql("COMMIT"); TranCount = 0; EndClientTx(9); }
        else TranCount--;
    }

    /// <summary>
    /// A ROLLBACK that names a savepoint rolls back the whole transaction here, where SQL Server
    /// undoes only the work done after the savepoint.
    /// </summary>
    public void RollbackTran(bool client)
    {
        if (TranCount == 0 && !client)
            throw new TsqlException(3903, 16, "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.");
        if (TranCount > 0) Sql("ROLLBACK");
        TranCount = 0;
        EndClientTx(10);
    }

    void EndClientTx(byte type)
    {
        if (ClientTx == 0) return;
        Out.Env(type, Array.Empty<byte>(), BitConverter.GetBytes(ClientTx));
        ClientTx = 0;
    }

    /// <summary>What a pooled connection's RESETCONNECTION asks for: no transaction, no temp tables, default options.</summary>
    public void Reset()
    {
        if (TranCount > 0) Sql("ROLLBACK");
        foreach (var t in TempTables) Sql($"DROP TEMPORARY TABLE IF EXISTS {Translator.Q(t)}");
        TempTables.Clear();
        TranCount = 0; ClientTx = 0;
        FmtOnly = Browse = XactAbort = NoCount = false;
    }

    // ---- type knowledge for the translator ------------------------------------------------------

    public void Declare(DeclareVariableElement v) => _vars[v.VariableName.Value.ToLowerInvariant()] = v.DataType;

    public bool IsStringVar(string name)
    {
        name = name.ToLowerInvariant();
        if (Params.TryGetValue(name, out var v)) return v is string;
        return _vars.TryGetValue(name, out var t) && t != null && (t.Name.BaseIdentifier.Value.ToLowerInvariant() is "char" or "varchar" or "nchar" or "nvarchar" or "sysname" or "text" or "ntext");
    }

    public bool IsIntVar(string name)
    {
        name = name.ToLowerInvariant();
        if (Params.TryGetValue(name, out var v)) return v is int or long or short or byte;
        return _vars.TryGetValue(name, out var t) && t != null && (t.Name.BaseIdentifier.Value.ToLowerInvariant() is "int" or "bigint" or "smallint" or "tinyint");
    }

    /// <summary>True when every column of that name in the database holds text.</summary>
    public bool IsStringColumn(string column)
    {
        if (_stringColumns == null)
        {
            _stringColumns = new(StringComparer.OrdinalIgnoreCase);
            using var cmd = new MySqlCommand("SELECT COLUMN_NAME, DATA_TYPE FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = DATABASE()", _my);
            using var r = cmd.ExecuteReader();
            while (r.Read())
            {
                bool isText = r.GetString(1) is "varchar" or "char" or "text" or "mediumtext" or "longtext" or "tinytext";
                var name = r.GetString(0);
                _stringColumns[name] = isText && (!_stringColumns.TryGetValue(name, out var prev) || prev);
            }
        }
        return _stringColumns.TryGetValue(column, out var s) && s;
    }

    sealed class ReturnSignal : Exception { }
}

/// <summary>MariaDB errors as the SQL Server errors the program tests for.</summary>
static class Errors
{
    public static TsqlException Map(MySqlException ex)
    {
        string m = ex.Message;
        return ex.ErrorCode switch
        {
            MySqlErrorCode.DuplicateKeyEntry => new TsqlException(2627, 14, $"Violation of PRIMARY KEY constraint. Cannot insert duplicate key. {m}"),
            MySqlErrorCode.RowIsReferenced2 or MySqlErrorCode.NoReferencedRow2 or MySqlErrorCode.RowIsReferenced or MySqlErrorCode.NoReferencedRow =>
                new TsqlException(547, 16, $"The statement conflicted with the FOREIGN KEY constraint. {m}"),
            MySqlErrorCode.LockDeadlock => new TsqlException(1205, 13, "Transaction (Process ID 1) was deadlocked on lock resources with another process and has been chosen as the deadlock victim. Rerun the transaction."),
            MySqlErrorCode.LockWaitTimeout => new TsqlException(1222, 16, "Lock request time out period exceeded."),
            MySqlErrorCode.NoSuchTable => new TsqlException(208, 16, $"Invalid object name. {m}"),
            MySqlErrorCode.BadFieldError => new TsqlException(207, 16, $"Invalid column name. {m}"),
            MySqlErrorCode.ParseError => new TsqlException(102, 15, $"Incorrect syntax. {m}"),
            MySqlErrorCode.ColumnCannotBeNull or MySqlErrorCode.NoDefaultForField => new TsqlException(515, 16, $"Cannot insert the value NULL into a column that does not allow nulls. {m}"),
            MySqlErrorCode.DataTooLong => new TsqlException(8152, 16, $"String or binary data would be truncated. {m}"),
            MySqlErrorCode.TableExists => new TsqlException(2714, 16, $"There is already an object with that name in the database. {m}"),
            MySqlErrorCode.DuplicateFieldName => new TsqlException(2705, 16, $"Column names in each table must be unique. {m}"),
            MySqlErrorCode.TruncatedWrongValueForField or MySqlErrorCode.TruncatedWrongValue => new TsqlException(245, 16, $"Conversion failed. {m}"),
            _ => new TsqlException(50000, 16, m)
        };
    }
}
