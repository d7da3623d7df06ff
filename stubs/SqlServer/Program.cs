// Stand-in for Microsoft SQL Server, for running this program on a machine without it: a TDS server on
// 127.0.0.1 that the program's System.Data.SqlClient logs in to with a SQL login, and that runs each
// T-SQL batch, translated, on the MariaDB database of the login's Initial Catalog (127.0.0.1, root).
//   server:  dotnet SqlServer.dll --port 1433 --user slbe --password slbe-local [--mariadb-port 3307]
//   script:  dotnet SqlServer.dll --script FILE.sql --database NAME [--recreate] [--mariadb-port 3307]
//            runs the file's GO-separated batches through the same translation, creating the database
//            first; exits non-zero at the first failing batch.
using System.Net;
using System.Net.Sockets;
using System.Text.RegularExpressions;
using MySqlConnector;
using SqlServerStandIn;

var opt = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
for (int i = 0; i < args.Length; i++)
{
    if (!args[i].StartsWith("--")) continue;
    opt[args[i][2..]] = i + 1 < args.Length && !args[i + 1].StartsWith("--") ? args[++i] : "true";
}
if (opt.TryGetValue("mariadb-port", out var mp)) Engine.MariaPort = int.Parse(mp);

if (opt.TryGetValue("script", out var file))
{
    if (!opt.TryGetValue("database", out var db)) { Console.Error.WriteLine("--script needs --database NAME"); return 2; }
    using (var admin = new MySqlConnection(Engine.ConnectionString("")))
    {
        admin.Open();
        if (opt.ContainsKey("recreate")) new MySqlCommand($"DROP DATABASE IF EXISTS {Translator.Q(db)}", admin).ExecuteNonQuery();
        new MySqlCommand($"CREATE DATABASE IF NOT EXISTS {Translator.Q(db)} CHARACTER SET utf8mb4 COLLATE utf8mb4_general_ci", admin).ExecuteNonQuery();
    }
    var batches = Regex.Split(File.ReadAllText(file), @"^\s*GO\s*;?\s*$", RegexOptions.Multiline | RegexOptions.IgnoreCase);
    using var engine = new Engine(db, new NoOutput());
    int n = 0;
    foreach (var b in batches)
    {
        n++;
        if (string.IsNullOrWhiteSpace(b)) continue;
        try { engine.RunBatch(b); }
        catch (Exception ex)
        {
            var te = ex as TsqlException ?? (ex is MySqlException me ? Errors.Map(me) : null);
            Console.Error.WriteLine($"{file}: batch {n} failed: {(te != null ? $"Msg {te.Number}: " : "")}{ex.Message}");
            Console.Error.WriteLine(b.Trim().Length > 400 ? b.Trim()[..400] + "..." : b.Trim());
            return 1;
        }
    }
    Console.WriteLine($"{file}: {n} batches run on database {db}");
    return 0;
}

if (!opt.TryGetValue("user", out var user) || !opt.TryGetValue("password", out var password))
{
    Console.Error.WriteLine("usage: SqlServer --port N --user U --password P | --script FILE --database NAME [--recreate]");
    return 2;
}
int port = int.Parse(opt.GetValueOrDefault("port", "1433"));
var listener = new TcpListener(IPAddress.Loopback, port);
listener.Start();
Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1:{port}, MariaDB on 127.0.0.1:{Engine.MariaPort}");
while (true)
{
    var client = listener.AcceptTcpClient();
    client.NoDelay = true;
    new Thread(() =>
    {
        try { using (client) new Session(client.GetStream(), user, password).Run(); }
        catch (Exception ex) when (ex is IOException or SocketException or ObjectDisposedException) { }
        catch (Exception ex) { Console.Error.WriteLine(ex); }
    }) { IsBackground = true }.Start();
}

sealed class NoOutput : IOutput
{
    public void Results(ResultSet rs, bool browse) { }
    public void Done(int curCmd, long count, bool hasCount) { }
    public void Env(byte type, byte[] newValue, byte[] oldValue) { }
}
