// Stand-in for Microsoft SQL Server: rewrites parsed T-SQL into MariaDB SQL. The parse tree comes from
// ScriptDom; the text is rebuilt from its tokens, with the fragments that differ between the two
// dialects (names, TOP, functions, types, string +, DDL) written anew.
using System.Globalization;
using System.Text;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlServerStandIn;

sealed class Translator : TSqlFragmentVisitor
{
    public const string ServerVersion = "15.0.2000.5";
    readonly IList<TSqlParserToken> _toks;
    readonly Dictionary<int, List<TSqlFragment>> _special = new();
    readonly HashSet<TSqlFragment> _plainNames = new();
    readonly HashSet<int> _skip = new();
    readonly Engine _e;
    /// <summary>The top query of a SELECT run under SET FMTONLY ON: it gets LIMIT 0.</summary>
    TSqlFragment _fmtQuery;

    public Translator(TSqlFragment root, Engine e)
    {
        _toks = root.ScriptTokenStream;
        _e = e;
        root.Accept(this);
    }

    void Mark(TSqlFragment f)
    {
        if (f == null || f.FirstTokenIndex < 0) return;
        if (!_special.TryGetValue(f.FirstTokenIndex, out var l)) _special[f.FirstTokenIndex] = l = new();
        l.Add(f);
    }

    // ---- what needs rewriting -------------------------------------------------------------------
    public override void Visit(Identifier node) => Mark(node);
    public override void Visit(SchemaObjectName node) => Mark(node);
    public override void Visit(VariableReference node) => Mark(node);
    public override void Visit(GlobalVariableExpression node) => Mark(node);
    public override void Visit(ParameterlessCall node) => Mark(node);
    public override void Visit(DataTypeReference node) => Mark(node);
    public override void Visit(ConvertCall node) => Mark(node);
    public override void Visit(CastCall node) => Mark(node);
    public override void Visit(TryConvertCall node) => Mark(node);
    public override void Visit(TryCastCall node) => Mark(node);
    public override void Visit(QuerySpecification node) => Mark(node);
    public override void Visit(IIfCall node) => Mark(node);
    public override void Visit(DeclareVariableElement node) => _e.Declare(node);
    public override void Visit(TableHint node) { for (int i = node.FirstTokenIndex; i <= node.LastTokenIndex; i++) _skip.Add(i); }
    public override void Visit(NamedTableReference node)
    {
        // WITH (NOLOCK) and the like: drop the hint list with its WITH and parentheses.
        if (node.TableHints.Count == 0) return;
        int a = node.TableHints[0].FirstTokenIndex, b = node.TableHints[^1].LastTokenIndex;
        int open = Prev(a), close = Next(b);
        if (open >= 0 && _toks[open].TokenType == TSqlTokenType.LeftParenthesis) { _skip.Add(open); int w = Prev(open); if (w >= 0 && _toks[w].TokenType == TSqlTokenType.With) _skip.Add(w); }
        if (close < _toks.Count && _toks[close].TokenType == TSqlTokenType.RightParenthesis) _skip.Add(close);
    }
    public override void Visit(FunctionCall node)
    {
        _plainNames.Add(node.FunctionName);
        if (Functions.Contains(node.FunctionName.Value.ToUpperInvariant())) Mark(node);
    }
    public override void Visit(BinaryExpression node)
    {
        if ((node.BinaryExpressionType == BinaryExpressionType.Add && IsString(node)) ||
            (node.BinaryExpressionType == BinaryExpressionType.Divide && IsInt(node.FirstExpression) && IsInt(node.SecondExpression)))
            Mark(node);
    }
    public override void Visit(InPredicate node)
    {
        if (node.Subquery?.QueryExpression is QuerySpecification q && q.TopRowFilter != null) Mark(node);
    }
    public override void Visit(SelectStatement node)
    {
        if (node.Into == null) return;
        Mark(node);
        for (int i = node.Into.FirstTokenIndex; i <= node.Into.LastTokenIndex; i++) _skip.Add(i);
        int k = Prev(node.Into.FirstTokenIndex);
        if (k >= 0 && _toks[k].TokenType == TSqlTokenType.Into) _skip.Add(k);
    }

    int Prev(int i) { i--; while (i >= 0 && IsBlank(_toks[i])) i--; return i; }
    int Next(int i) { i++; while (i < _toks.Count && IsBlank(_toks[i])) i++; return i; }
    static bool IsBlank(TSqlParserToken t) => t.TokenType is TSqlTokenType.WhiteSpace or TSqlTokenType.SingleLineComment or TSqlTokenType.MultilineComment;

    static readonly HashSet<string> Functions = new()
    {
        "GETDATE", "GETUTCDATE", "SYSDATETIME", "NEWID", "ISNULL", "LEN", "DATALENGTH", "CHARINDEX", "REPLICATE",
        "DATEADD", "DATEDIFF", "DATEPART", "DATENAME", "SCOPE_IDENTITY", "SERVERPROPERTY", "OBJECT_ID", "DB_NAME", "EOMONTH",
    };

    // ---- emitting -------------------------------------------------------------------------------

    /// <summary>MariaDB text of a statement that is run as it is (SELECT, INSERT, UPDATE, DELETE, ...).</summary>
    public string Statement(TSqlStatement st)
    {
        if (_e.FmtOnly && st is SelectStatement s && s.Into == null && s.QueryExpression is QuerySpecification q && q.OffsetClause == null)
            _fmtQuery = q;
        return E(st);
    }

    void Emit(TSqlFragment f, StringBuilder sb, TSqlFragment self = null)
    {
        if (f == null) return;
        EmitRange(f.FirstTokenIndex, f.LastTokenIndex, sb, self ?? f);
    }

    void EmitRange(int from, int to, StringBuilder sb, TSqlFragment self, int skipFrom = -1, int skipTo = -1)
    {
        for (int i = from; i <= to; i++)
        {
            if (_skip.Contains(i) || (i >= skipFrom && i <= skipTo)) continue;
            TSqlFragment best = null;
            if (_special.TryGetValue(i, out var cands))
                foreach (var c in cands)
                    if (c != self && !_active.Contains(c) && c.LastTokenIndex <= to && (best == null || c.LastTokenIndex > best.LastTokenIndex))
                        best = c;
            if (best != null && !(best is Identifier id && _plainNames.Contains(id)))
            {
                Rewrite(best, sb);
                i = best.LastTokenIndex;
                continue;
            }
            var t = _toks[i];
            switch (t.TokenType)
            {
                case TSqlTokenType.WhiteSpace: case TSqlTokenType.SingleLineComment: case TSqlTokenType.MultilineComment:
                    if (sb.Length > 0 && sb[^1] != ' ') sb.Append(' ');
                    break;
                case TSqlTokenType.Semicolon: break;
                case TSqlTokenType.QuotedIdentifier: sb.Append(Q(t.Text.Substring(1, t.Text.Length - 2))); break;
                case TSqlTokenType.Variable: sb.Append(Var(t.Text)); break;
                default: sb.Append(t.Text); break;
            }
        }
    }

    public static string Q(string name) => "`" + name.Replace("`", "``") + "`";

    /// <summary>MariaDB text of a fragment, rewriting the fragment itself where it needs it.</summary>
    public string E(TSqlFragment f)
    {
        if (f == null) return "";
        var sb = new StringBuilder();
        if (_special.TryGetValue(f.FirstTokenIndex, out var l) && l.Contains(f) && !(f is Identifier i && _plainNames.Contains(i))) Rewrite(f, sb);
        else
        {
            // ScriptDom starts EXISTS(...) at its parenthesis when no space follows EXISTS.
            if (f is ExistsPredicate && _toks[f.FirstTokenIndex].TokenType != TSqlTokenType.Exists && Prev(f.FirstTokenIndex) is var k and >= 0 && _toks[k].TokenType == TSqlTokenType.Exists)
                sb.Append("EXISTS ");
            Emit(f, sb, f);
        }
        return sb.ToString().Trim();
    }
    string Self(TSqlFragment f) { var sb = new StringBuilder(); Emit(f, sb, f); return sb.ToString().Trim(); }

    /// <summary>Fragments being rewritten: an inner emit of the same tokens must not start them again.</summary>
    readonly HashSet<TSqlFragment> _active = new();

    void Rewrite(TSqlFragment f, StringBuilder sb)
    {
        if (sb.Length > 0 && char.IsLetterOrDigit(sb[^1])) sb.Append(' ');
        _active.Add(f);
        try { RewriteCore(f, sb); }
        finally { _active.Remove(f); }
    }

    void RewriteCore(TSqlFragment f, StringBuilder sb)
    {
        switch (f)
        {
            case Identifier id: sb.Append(Q(id.Value)); break;
            case SchemaObjectName n: sb.Append(TableName(n)); break;
            case VariableReference v: sb.Append(Var(v.Name)); break;
            case GlobalVariableExpression g: sb.Append(Global(g.Name)); break;
            case ParameterlessCall p:
                // CURRENT_USER, SESSION_USER, SYSTEM_USER and USER all become 'dbo' here. SQL
                // Server instead gives SYSTEM_USER the login name and the user functions the
                // database user.
                sb.Append(p.ParameterlessCallType == ParameterlessCallType.CurrentTimestamp ? "NOW(3)" : "'dbo'"); break;
            case DataTypeReference d: sb.Append(CastType(d)); break;
            case ConvertCall c: sb.Append(Convert(c.DataType, c.Parameter, c.Style)); break;
            // TRY_CONVERT and TRY_CAST are written exactly like CONVERT and CAST. A value that SQL
            // Server would turn into NULL gets whatever MariaDB's CAST makes of it.
            case TryConvertCall c: sb.Append(Convert(c.DataType, c.Parameter, c.Style)); break;
            case CastCall c: sb.Append(Convert(c.DataType, c.Parameter, null)); break;
            case TryCastCall c: sb.Append(Convert(c.DataType, c.Parameter, null)); break;
            case IIfCall c: sb.Append($"IF({E(c.Predicate)}, {E(c.ThenExpression)}, {E(c.ElseExpression)})"); break;
            case FunctionCall fc: sb.Append(Function(fc)); break;
            case BinaryExpression b when b.BinaryExpressionType == BinaryExpressionType.Add:
                sb.Append("CONCAT(" + string.Join(", ", AddOperands(b).Select(E)) + ")"); break;
            case BinaryExpression b: sb.Append($"({E(b.FirstExpression)}) DIV ({E(b.SecondExpression)})"); break;
            case InPredicate ip:
                sb.Append($"{E(ip.Expression)} {(ip.NotDefined ? "NOT IN" : "IN")} (SELECT * FROM ({E(ip.Subquery.QueryExpression)}) AS `_in`)"); break;
            case QuerySpecification q: sb.Append(Query(q)); break;
            case SelectStatement s:
                bool temp = s.Into.BaseIdentifier.Value.StartsWith('#');
                sb.Append($"CREATE {(temp ? "TEMPORARY " : "")}TABLE {TableName(s.Into)} AS {Self(s)}");
                if (temp) _e.TempTables.Add(s.Into.BaseIdentifier.Value.ToLowerInvariant());
                break;
            default: sb.Append(Self(f)); break;
        }
    }

    string Query(QuerySpecification q)
    {
        var sb = new StringBuilder();
        // TOP's PERCENT and WITH TIES are not looked at, so TOP 10 PERCENT returns ten rows here,
        // unlike SQL Server.
        string limit = q.TopRowFilter != null ? E(q.TopRowFilter.Expression) : null;
        if (q == _fmtQuery) limit = "0";
        if (q.TopRowFilter != null) EmitRange(q.FirstTokenIndex, q.LastTokenIndex, sb, q, q.TopRowFilter.FirstTokenIndex, q.TopRowFilter.LastTokenIndex);
        else Emit(q, sb, q);
        if (limit != null) sb.Append(" LIMIT ").Append(limit.Trim('(', ')', ' '));
        return sb.ToString().Trim();
    }

    // ---- names ----------------------------------------------------------------------------------

    public string TableName(SchemaObjectName n)
    {
        // Only the sys and information_schema schemas are kept. dbo.T and any other schema's T
        // name the same MariaDB table, whereas SQL Server keeps schemas apart.
        string b = n.BaseIdentifier.Value, schema = n.SchemaIdentifier?.Value?.ToLowerInvariant(), db = n.DatabaseIdentifier?.Value;
        if (schema == "sys") return Q("sys_" + b.ToLowerInvariant());
        if (schema == "information_schema") return Q("information_schema_" + b.ToLowerInvariant());
        if (db != null && !db.Equals("tempdb", StringComparison.OrdinalIgnoreCase)) return Q(db) + "." + Q(b);
        return Q(b);
    }

    string Var(string name)
    {
        if (_e.Params.TryGetValue(name.ToLowerInvariant(), out var v)) return Literal(v);
        return "@" + name.TrimStart('@');
    }

    public static string Literal(object v) => v switch
    {
        null or DBNull => "NULL",
        string s => "'" + s.Replace("'", "''") + "'",
        Guid g => "'" + g.ToString() + "'",
        bool b => b ? "1" : "0",
        // Milliseconds, as a datetime column keeps them: a value read back then compares equal to the one sent.
        DateTime d => "'" + d.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture) + "'",
        DateTimeOffset d => "'" + d.ToString("yyyy-MM-dd HH:mm:ss.ffffff", CultureInfo.InvariantCulture) + "'",
        TimeSpan t => "'" + t.ToString("c", CultureInfo.InvariantCulture) + "'",
        byte[] b => b.Length == 0 ? "''" : "X'" + System.Convert.ToHexString(b) + "'",
        double d => d.ToString("R", CultureInfo.InvariantCulture),
        float f => f.ToString("R", CultureInfo.InvariantCulture),
        IFormattable f => f.ToString(null, CultureInfo.InvariantCulture),
        _ => "'" + v.ToString().Replace("'", "''") + "'"
    };

    string Global(string name) => name.ToUpperInvariant() switch
    {
        "@@IDENTITY" => "CAST(LAST_INSERT_ID() AS DECIMAL(38,0))",
        "@@ROWCOUNT" => "ROW_COUNT()",
        "@@TRANCOUNT" => _e.TranCount.ToString(CultureInfo.InvariantCulture),
        "@@VERSION" => "'Microsoft SQL Server 2019 (stand-in on MariaDB)'",
        "@@SPID" => "CONNECTION_ID()",
        "@@SERVERNAME" => "'localhost'",
        _ => "NULL"
    };

    // ---- functions ------------------------------------------------------------------------------

    string Function(FunctionCall f)
    {
        var p = f.Parameters;
        string A(int i) => E(p[i]);
        switch (f.FunctionName.Value.ToUpperInvariant())
        {
            case "GETDATE": return "NOW(3)";
            case "GETUTCDATE": return "UTC_TIMESTAMP(3)";
            case "SYSDATETIME": return "NOW(6)";
            case "NEWID": return "UUID()";
            case "ISNULL": return $"IFNULL({A(0)}, {A(1)})";
            case "LEN": return $"CHAR_LENGTH(RTRIM({A(0)}))";
            case "DATALENGTH": return $"OCTET_LENGTH({A(0)})";
            case "CHARINDEX": return p.Count > 2 ? $"LOCATE({A(0)}, {A(1)}, {A(2)})" : $"LOCATE({A(0)}, {A(1)})";
            case "REPLICATE": return $"REPEAT({A(0)}, {A(1)})";
            // After a multi-row insert, LAST_INSERT_ID gives the first generated value, whereas
            // SQL Server's SCOPE_IDENTITY and @@IDENTITY give the last. The two are also identical
            // here, though SQL Server's @@IDENTITY also sees values inserted by triggers.
            case "SCOPE_IDENTITY": return "CAST(LAST_INSERT_ID() AS DECIMAL(38,0))";
            case "DB_NAME": return "DATABASE()";
            case "EOMONTH": return $"LAST_DAY({A(0)})";
            case "SERVERPROPERTY":
                // Only ProductVersion is answered, with a fixed number. Every other property gives
                // NULL, unlike SQL Server.
                return p.Count > 0 && p[0] is StringLiteral s && s.Value.Equals("ProductVersion", StringComparison.OrdinalIgnoreCase) ? $"'{ServerVersion}'" : "NULL";
            case "OBJECT_ID": return ObjectId(p);
            case "DATEADD":
                {
                    var (unit, mul) = Unit(p[0]);
                    return $"TIMESTAMPADD({unit}, {(mul == 1 ? A(1) : $"({A(1)}) * {mul}")}, {DateArg(p[2])})";
                }
            case "DATEDIFF": return DateDiff(DatePart(p[0]), DateArg(p[1]), DateArg(p[2]));
            case "DATEPART":
                // dw always counts Sunday as 1, as DAYOFWEEK does, whereas SQL Server follows SET
                // DATEFIRST.
                return DatePart(p[0]) switch
                {
                    "dw" => $"DAYOFWEEK({A(1)})", "dy" => $"DAYOFYEAR({A(1)})", "wk" => $"(WEEK({A(1)}, 0) + 1)",
                    "ms" => $"(MICROSECOND({A(1)}) DIV 1000)",
                    var u => $"EXTRACT({Unit(p[0]).Unit} FROM {A(1)})"
                };
            case "DATENAME":
                return DatePart(p[0]) switch
                {
                    "mm" => $"MONTHNAME({A(1)})", "dw" => $"DAYNAME({A(1)})",
                    _ => $"CAST(EXTRACT({Unit(p[0]).Unit} FROM {A(1)}) AS CHAR)"
                };
        }
        return Self(f);
    }

    string ObjectId(IList<ScalarExpression> p)
    {
        string type = p.Count > 1 && p[1] is StringLiteral t ? t.Value.Trim().ToUpperInvariant() : "U";
        // The value is a CRC32 of the table name, not an id from sys.objects. Because
        // information_schema.TABLES also lists views, 'U' finds views and 'V' finds tables, and
        // every other type gives NULL. SQL Server matches the type asked for and resolves
        // procedures and other objects too.
        if (type != "U" && type != "V") return "NULL";
        if (p[0] is StringLiteral s)
        {
            var name = s.Value.Replace("[", "").Replace("]", "");
            var last = name[(name.LastIndexOf('.') + 1)..];
            if (last.StartsWith('#')) return _e.TempTables.Contains(last.ToLowerInvariant()) ? "1" : "NULL";
            return $"(SELECT CRC32(LOWER(TABLE_NAME)) FROM information_schema.TABLES WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = {Literal(last)})";
        }
        return $"(SELECT CRC32(LOWER(TABLE_NAME)) FROM information_schema.TABLES WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = SUBSTRING_INDEX(REPLACE(REPLACE({E(p[0])}, '[', ''), ']', ''), '.', -1))";
    }

    /// <summary>A date argument: an integer n stands for 1900-01-01 plus n days in T-SQL.</summary>
    string DateArg(ScalarExpression e)
    {
        if (e is IntegerLiteral i && i.Value == "0") return "TIMESTAMP'1900-01-01 00:00:00'";
        return IsInt(e) ? $"TIMESTAMPADD(DAY, {E(e)}, TIMESTAMP'1900-01-01 00:00:00')" : E(e);
    }

    static string DatePart(ScalarExpression e)
    {
        // An unknown or non-literal date part silently becomes day here, where SQL Server rejects
        // the statement.
        var s = (e is IdentifierLiteral i ? i.Value : e is ColumnReferenceExpression c ? c.MultiPartIdentifier.Identifiers[^1].Value : e is StringLiteral l ? l.Value : "dd").ToLowerInvariant();
        return s switch
        {
            "year" or "yy" or "yyyy" => "yy", "quarter" or "qq" or "q" => "qq", "month" or "mm" or "m" => "mm",
            "dayofyear" or "dy" or "y" => "dy", "day" or "dd" or "d" => "dd", "week" or "wk" or "ww" => "wk",
            "weekday" or "dw" or "w" => "dw", "hour" or "hh" => "hh", "minute" or "mi" or "n" => "mi",
            "second" or "ss" or "s" => "ss", "millisecond" or "ms" => "ms", "microsecond" or "mcs" => "mcs", _ => "dd"
        };
    }

    static (string Unit, int Mul) Unit(ScalarExpression e) => DatePart(e) switch
    {
        "yy" => ("YEAR", 1), "qq" => ("QUARTER", 1), "mm" => ("MONTH", 1), "wk" => ("WEEK", 1),
        "hh" => ("HOUR", 1), "mi" => ("MINUTE", 1), "ss" => ("SECOND", 1), "ms" => ("MICROSECOND", 1000),
        "mcs" => ("MICROSECOND", 1), _ => ("DAY", 1)
    };

    /// <summary>DATEDIFF counts the unit boundaries crossed between a and b, as T-SQL does.</summary>
    static string DateDiff(string part, string a, string b) => part switch
    {
        "yy" => $"(YEAR({b}) - YEAR({a}))",
        "qq" => $"((YEAR({b}) * 4 + QUARTER({b})) - (YEAR({a}) * 4 + QUARTER({a})))",
        "mm" => $"((YEAR({b}) * 12 + MONTH({b})) - (YEAR({a}) * 12 + MONTH({a})))",
        "wk" => $"(((TO_DAYS({b}) - DAYOFWEEK({b})) - (TO_DAYS({a}) - DAYOFWEEK({a}))) DIV 7)",
        "hh" => $"TIMESTAMPDIFF(HOUR, DATE_FORMAT({a}, '%Y-%m-%d %H:00:00'), DATE_FORMAT({b}, '%Y-%m-%d %H:00:00'))",
        "mi" => $"TIMESTAMPDIFF(MINUTE, DATE_FORMAT({a}, '%Y-%m-%d %H:%i:00'), DATE_FORMAT({b}, '%Y-%m-%d %H:%i:00'))",
        "ss" => $"TIMESTAMPDIFF(SECOND, DATE_FORMAT({a}, '%Y-%m-%d %H:%i:%s'), DATE_FORMAT({b}, '%Y-%m-%d %H:%i:%s'))",
        "ms" => $"(TIMESTAMPDIFF(MICROSECOND, {a}, {b}) DIV 1000)",
        "mcs" => $"TIMESTAMPDIFF(MICROSECOND, {a}, {b})",
        _ => $"DATEDIFF({b}, {a})"
    };

    // ---- types ----------------------------------------------------------------------------------

    static readonly Dictionary<int, string> DateStyles = new()
    {
        [1] = "%m/%d/%y", [101] = "%m/%d/%Y", [3] = "%d/%m/%y", [103] = "%d/%m/%Y", [104] = "%d.%m.%Y", [105] = "%d-%m-%Y",
        [106] = "%d %b %Y", [108] = "%H:%i:%s", [110] = "%m-%d-%Y", [111] = "%Y/%m/%d", [112] = "%Y%m%d",
        [20] = "%Y-%m-%d %H:%i:%s", [120] = "%Y-%m-%d %H:%i:%s", [21] = "%Y-%m-%d %H:%i:%s.%f", [121] = "%Y-%m-%d %H:%i:%s.%f",
        [23] = "%Y-%m-%d", [126] = "%Y-%m-%dT%H:%i:%s.%f", [127] = "%Y-%m-%dT%H:%i:%s.%f",
    };

    string Convert(DataTypeReference type, ScalarExpression value, ScalarExpression style)
    {
        string v = E(value), name = TypeName(type);
        int? len = TypeLen(type);
        // A style is honoured only when converting to a character type with one of the listed
        // styles; otherwise it is ignored. A style that tells SQL Server how to parse a string
        // into a date therefore has no effect here.
        if (style is IntegerLiteral sl && IsCharType(name) && DateStyles.TryGetValue(int.Parse(sl.Value, CultureInfo.InvariantCulture), out var fmt))
        {
            var s = $"DATE_FORMAT({v}, '{fmt}')";
            if (fmt.EndsWith("%f")) s = $"LEFT({s}, {fmt.Length + 13})";
            return len is > 0 ? $"LEFT({s}, {len})" : s;
        }
        if (name == "bit") return $"(CASE WHEN ({v}) IS NULL THEN NULL WHEN ({v}) = 0 THEN 0 ELSE 1 END)";
        return $"CAST({v} AS {CastType(type)})";
    }

    static string TypeName(DataTypeReference t) => t is SqlDataTypeReference s ? s.SqlDataTypeOption.ToString().ToLowerInvariant() : t.Name.BaseIdentifier.Value.ToLowerInvariant();
    static bool IsCharType(string n) => n is "char" or "varchar" or "nchar" or "nvarchar" or "text" or "ntext" or "sysname";

    static int? TypeLen(DataTypeReference t)
    {
        if (t is ParameterizedDataTypeReference p && p.Parameters.Count > 0)
        {
            if (p.Parameters[0] is MaxLiteral) return -1;
            if (int.TryParse(p.Parameters[0].Value, out var n)) return n;
        }
        return null;
    }

    static int? TypeScale(DataTypeReference t) =>
        t is ParameterizedDataTypeReference p && p.Parameters.Count > 1 && int.TryParse(p.Parameters[1].Value, out var n) ? n : null;

    /// <summary>The type as a MariaDB CAST target.</summary>
    static string CastType(DataTypeReference t)
    {
        string n = TypeName(t);
        int? len = TypeLen(t);
        // As a CAST target, a character type without a length has no limit, where SQL Server cuts
        // varchar at 30 characters. Every integer type is SIGNED, so CAST(300 AS tinyint) gives
        // 300 instead of SQL Server's overflow error. Real becomes DOUBLE rather than a 4-byte
        // float.
        return n switch
        {
            "char" or "varchar" or "nchar" or "nvarchar" or "text" or "ntext" or "sysname" or "xml" => len is > 0 ? $"CHAR({len})" : "CHAR",
            "uniqueidentifier" => "CHAR(36)",
            "int" or "bigint" or "smallint" or "tinyint" or "bit" => "SIGNED",
            "decimal" or "numeric" => $"DECIMAL({len ?? 18},{TypeScale(t) ?? 0})",
            "money" => "DECIMAL(19,4)", "smallmoney" => "DECIMAL(10,4)",
            "float" or "real" => "DOUBLE",
            "datetime" or "smalldatetime" => "DATETIME(3)", "datetime2" or "datetimeoffset" => "DATETIME(6)",
            "date" => "DATE", "time" => "TIME(6)",
            "binary" or "varbinary" or "image" => "BINARY",
            _ => "CHAR"
        };
    }

    /// <summary>The type as a MariaDB column type.</summary>
    public static string ColumnType(DataTypeReference t)
    {
        string n = TypeName(t);
        int? len = TypeLen(t);
        // In a column definition, char, varchar, binary and varbinary without a length become
        // TEXT, LONGTEXT, BLOB and LONGBLOB, where SQL Server gives them length 1. Bit becomes
        // TINYINT(1), which keeps values other than 0 and 1. Datetimeoffset keeps no offset.
        // Timestamp and rowversion are plain BIGINT, whereas SQL Server fills them on every insert
        // and update.
        return n switch
        {
            "char" or "nchar" => len is > 0 and <= 255 ? $"CHAR({len})" : "TEXT",
            "varchar" or "nvarchar" => len is > 0 and <= 255 ? $"VARCHAR({len})" : len is > 0 and <= 16000 ? "TEXT" : "LONGTEXT",
            "sysname" => "VARCHAR(128)",
            "text" or "ntext" or "xml" => "LONGTEXT",
            "uniqueidentifier" => "CHAR(36)",
            "bit" => "TINYINT(1)", "tinyint" => "TINYINT UNSIGNED", "smallint" => "SMALLINT", "int" => "INT", "bigint" => "BIGINT",
            "decimal" or "numeric" => $"DECIMAL({len ?? 18},{TypeScale(t) ?? 0})",
            "money" => "DECIMAL(19,4)", "smallmoney" => "DECIMAL(10,4)",
            "float" => len is > 0 and <= 24 ? "FLOAT" : "DOUBLE", "real" => "FLOAT",
            "datetime" or "smalldatetime" => "DATETIME(3)", "datetime2" or "datetimeoffset" => $"DATETIME({Math.Min(len ?? 6, 6)})",
            "date" => "DATE", "time" => "TIME(6)",
            "binary" => len is > 0 and <= 255 ? $"BINARY({len})" : "BLOB",
            "varbinary" => len is > 0 and <= 255 ? $"VARBINARY({len})" : len is > 0 and <= 16000 ? "BLOB" : "LONGBLOB",
            "image" => "LONGBLOB",
            "timestamp" or "rowversion" => "BIGINT",
            _ => throw new TsqlException(2715, 16, $"Column, parameter, or variable: Cannot find data type {n}.")
        };
    }

    // ---- type guesses for + and / ---------------------------------------------------------------

    static IEnumerable<ScalarExpression> AddOperands(ScalarExpression e)
    {
        if (e is BinaryExpression b && b.BinaryExpressionType == BinaryExpressionType.Add)
            return AddOperands(b.FirstExpression).Concat(AddOperands(b.SecondExpression));
        return new[] { e };
    }

    static readonly HashSet<string> StringFunctions = new() { "LTRIM", "RTRIM", "TRIM", "UPPER", "LOWER", "SUBSTRING", "LEFT", "RIGHT", "REPLACE", "CONCAT", "STR", "SPACE", "REPLICATE", "FORMAT", "CHAR", "NCHAR", "DATENAME", "QUOTENAME", "STUFF" };

    bool IsString(ScalarExpression e) => e switch
    {
        StringLiteral => true,
        ParenthesisExpression p => IsString(p.Expression),
        BinaryExpression b when b.BinaryExpressionType == BinaryExpressionType.Add => IsString(b.FirstExpression) || IsString(b.SecondExpression),
        VariableReference v => _e.IsStringVar(v.Name),
        FunctionCall f => StringFunctions.Contains(f.FunctionName.Value.ToUpperInvariant()) ||
                          (f.FunctionName.Value.Equals("ISNULL", StringComparison.OrdinalIgnoreCase) && f.Parameters.Any(IsString)),
        CoalesceExpression c => c.Expressions.Any(IsString),
        CastCall c => IsCharType(TypeName(c.DataType)),
        ConvertCall c => IsCharType(TypeName(c.DataType)),
        SearchedCaseExpression c => c.WhenClauses.Any(w => IsString(w.ThenExpression)) || (c.ElseExpression != null && IsString(c.ElseExpression)),
        SimpleCaseExpression c => c.WhenClauses.Any(w => IsString(w.ThenExpression)) || (c.ElseExpression != null && IsString(c.ElseExpression)),
        ColumnReferenceExpression c when c.MultiPartIdentifier != null => _e.IsStringColumn(c.MultiPartIdentifier.Identifiers[^1].Value),
        _ => false
    };

    static readonly HashSet<string> IntTypes = new() { "int", "bigint", "smallint", "tinyint" };
    static readonly HashSet<string> IntFunctions = new() { "DATEDIFF", "LEN", "COUNT", "YEAR", "MONTH", "DAY", "CHARINDEX", "DATEPART", "DATALENGTH" };

    bool IsInt(ScalarExpression e) => e switch
    {
        IntegerLiteral => true,
        ParenthesisExpression p => IsInt(p.Expression),
        UnaryExpression u => IsInt(u.Expression),
        CastCall c => IntTypes.Contains(TypeName(c.DataType)),
        ConvertCall c => IntTypes.Contains(TypeName(c.DataType)),
        FunctionCall f => IntFunctions.Contains(f.FunctionName.Value.ToUpperInvariant()),
        VariableReference v => _e.IsIntVar(v.Name),
        // int op char converts the char to int in T-SQL.
        BinaryExpression b when b.BinaryExpressionType is BinaryExpressionType.Add or BinaryExpressionType.Subtract or BinaryExpressionType.Multiply or BinaryExpressionType.Modulo or BinaryExpressionType.Divide =>
            (IsInt(b.FirstExpression) && (IsInt(b.SecondExpression) || IsString(b.SecondExpression))) ||
            (IsInt(b.SecondExpression) && IsString(b.FirstExpression) && b.BinaryExpressionType != BinaryExpressionType.Add),
        _ => false
    };

    // ---- DDL ------------------------------------------------------------------------------------

    public string CreateTable(CreateTableStatement c)
    {
        var parts = new List<string>();
        var extras = new List<string>();
        foreach (var col in c.Definition.ColumnDefinitions) parts.Add(ColumnDef(col, extras, false));
        // An identity column needs a key in MariaDB; a table-level key on it already is one.
        foreach (var k in c.Definition.TableConstraints.OfType<UniqueConstraintDefinition>())
            foreach (var kc in k.Columns) extras.Remove($"KEY ({E(kc.Column)})");
        parts.AddRange(extras);
        foreach (var k in c.Definition.TableConstraints) { var s = TableConstraint(k, false); if (s != null) parts.Add(s); }
        foreach (var ix in c.Definition.Indexes)
            parts.Add($"{(ix.Unique ? "UNIQUE " : "")}KEY {Q(ix.Name.Value)} ({string.Join(", ", ix.Columns.Select(IndexColumn))})");
        bool temp = c.SchemaObjectName.BaseIdentifier.Value.StartsWith('#');
        if (temp) _e.TempTables.Add(c.SchemaObjectName.BaseIdentifier.Value.ToLowerInvariant());
        return $"CREATE {(temp ? "TEMPORARY " : "")}TABLE {TableName(c.SchemaObjectName)} ({string.Join(", ", parts)})";
    }

    string IndexColumn(ColumnWithSortOrder c) =>
        E(c.Column) + (c.SortOrder == SortOrder.Descending ? " DESC" : "");

    /// <summary>A column definition; keys it implies go to extras (as table elements, or ADD ... with alter).</summary>
    string ColumnDef(ColumnDefinition c, List<string> extras, bool alter)
    {
        var name = Q(c.ColumnIdentifier.Value);
        // A computed column is always VARCHAR(255) VIRTUAL, whatever type its expression has, and
        // PERSISTED is ignored. SQL Server instead takes the column's type from the expression.
        if (c.ComputedColumnExpression != null)
            return $"{name} VARCHAR(255) AS ({E(c.ComputedColumnExpression)}) VIRTUAL";
        var sb = new StringBuilder(name + " " + ColumnType(c.DataType));
        bool? nullable = null;
        // Only the presence of IDENTITY is used; its seed and increment are ignored. IDENTITY(100,
        // 5) therefore counts from MariaDB's auto-increment start instead of from 100 in steps of
        // five.
        bool pk = false, unique = false, identity = c.IdentityOptions != null;
        string def = c.DefaultConstraint != null ? E(c.DefaultConstraint.Expression) : null;
        foreach (var k in c.Constraints)
            switch (k)
            {
                case NullableConstraintDefinition n: nullable = n.Nullable; break;
                case UniqueConstraintDefinition u: if (u.IsPrimaryKey) pk = true; else unique = true; break;
                case DefaultConstraintDefinition d: def = E(d.Expression); break;
                case ForeignKeyConstraintDefinition f:
                    extras.Add((alter ? "ADD " : "") + ForeignKey(f, new[] { c.ColumnIdentifier })); break;
            }
        sb.Append(nullable == false || pk || identity ? " NOT NULL" : " NULL");
        if (identity) sb.Append(" AUTO_INCREMENT");
        if (def != null) sb.Append(" DEFAULT (").Append(def).Append(')');
        if (pk) sb.Append(" PRIMARY KEY");
        else if (unique) sb.Append(" UNIQUE");
        else if (identity) extras.Add($"{(alter ? "ADD " : "")}KEY ({name})");
        return sb.ToString();
    }

    string ForeignKey(ForeignKeyConstraintDefinition f, IEnumerable<Identifier> cols)
    {
        var s = (f.ConstraintIdentifier != null ? $"CONSTRAINT {Q(f.ConstraintIdentifier.Value)} " : "") +
                $"FOREIGN KEY ({string.Join(", ", cols.Select(i => Q(i.Value)))}) REFERENCES {TableName(f.ReferenceTableName)} ({string.Join(", ", f.ReferencedTableColumns.Select(i => Q(i.Value)))})";
        // ON UPDATE SET NULL, ON UPDATE SET DEFAULT and ON DELETE SET DEFAULT are dropped, leaving
        // MariaDB's default action, whereas SQL Server applies them.
        if (f.DeleteAction == DeleteUpdateAction.Cascade) s += " ON DELETE CASCADE";
        if (f.DeleteAction == DeleteUpdateAction.SetNull) s += " ON DELETE SET NULL";
        if (f.UpdateAction == DeleteUpdateAction.Cascade) s += " ON UPDATE CASCADE";
        return s;
    }

    string TableConstraint(ConstraintDefinition k, bool alter)
    {
        string add = alter ? "ADD " : "";
        return k switch
        {
            UniqueConstraintDefinition u => $"{add}{(u.IsPrimaryKey ? "PRIMARY KEY" : "UNIQUE KEY")} ({string.Join(", ", u.Columns.Select(IndexColumn))})",
            ForeignKeyConstraintDefinition f => add + ForeignKey(f, f.Columns),
            CheckConstraintDefinition c => $"{add}CHECK ({E(c.CheckCondition)})",
            DefaultConstraintDefinition d when alter && d.Column != null => $"ALTER COLUMN {Q(d.Column.Value)} SET DEFAULT ({E(d.Expression)})",
            _ => null
        };
    }

    public string AlterAdd(AlterTableAddTableElementStatement a)
    {
        var parts = new List<string>();
        var extras = new List<string>();
        foreach (var col in a.Definition.ColumnDefinitions) parts.Add("ADD COLUMN " + ColumnDef(col, extras, true));
        parts.AddRange(extras);
        foreach (var k in a.Definition.TableConstraints) { var s = TableConstraint(k, true); if (s != null) parts.Add(s); }
        foreach (var ix in a.Definition.Indexes)
            parts.Add($"ADD {(ix.Unique ? "UNIQUE " : "")}KEY {Q(ix.Name.Value)} ({string.Join(", ", ix.Columns.Select(IndexColumn))})");
        return parts.Count == 0 ? null : $"ALTER TABLE {TableName(a.SchemaObjectName)} {string.Join(", ", parts)}";
    }

    /// <summary>ALTER COLUMN becomes MODIFY, which would drop the column's default: that is carried over.</summary>
    public string AlterColumn(AlterTableAlterColumnStatement a, string currentDefault, bool autoIncrement)
    {
        if (a.DataType == null) return null;
        var s = $"ALTER TABLE {TableName(a.SchemaObjectName)} MODIFY COLUMN {Q(a.ColumnIdentifier.Value)} {ColumnType(a.DataType)}";
        s += a.AlterTableAlterColumnOption == AlterTableAlterColumnOption.NotNull ? " NOT NULL" : " NULL";
        if (autoIncrement) s += " AUTO_INCREMENT";
        if (currentDefault != null) s += " DEFAULT " + currentDefault;
        return s;
    }

    public string AlterDrop(AlterTableDropTableElementStatement a)
    {
        var parts = a.AlterTableDropTableElements.Select(d => d.TableElementType switch
        {
            TableElementType.Column or TableElementType.NotSpecified => $"DROP COLUMN {(d.IsIfExists ? "IF EXISTS " : "")}{Q(d.Name.Value)}",
            TableElementType.Index => $"DROP INDEX {(d.IsIfExists ? "IF EXISTS " : "")}{Q(d.Name.Value)}",
            _ => $"DROP CONSTRAINT {(d.IsIfExists ? "IF EXISTS " : "")}{Q(d.Name.Value)}"
        });
        return $"ALTER TABLE {TableName(a.SchemaObjectName)} {string.Join(", ", parts)}";
    }

    /// <summary>Long text columns are indexed on their first 191 characters (MariaDB needs a prefix there).</summary>
    public string CreateIndex(CreateIndexStatement c, ISet<string> longColumns) =>
        $"CREATE {(c.Unique ? "UNIQUE " : "")}INDEX {Q(c.Name.Value)} ON {TableName(c.OnName)} ({string.Join(", ", c.Columns.Select(k =>
            longColumns.Contains(k.Column.MultiPartIdentifier.Identifiers[^1].Value) ? E(k.Column) + "(191)" + (k.SortOrder == SortOrder.Descending ? " DESC" : "") : IndexColumn(k)))})";

    public string DropTable(DropTableStatement d)
    {
        bool temp = d.Objects.All(o => o.BaseIdentifier.Value.StartsWith('#'));
        foreach (var o in d.Objects) _e.TempTables.Remove(o.BaseIdentifier.Value.ToLowerInvariant());
        return $"DROP {(temp ? "TEMPORARY " : "")}TABLE {(d.IsIfExists ? "IF EXISTS " : "")}{string.Join(", ", d.Objects.Select(TableName))}";
    }
}

sealed class TsqlException : Exception
{
    public readonly int Number, Class;
    public TsqlException(int number, int cls, string msg) : base(msg) { Number = number; Class = cls; }
}
