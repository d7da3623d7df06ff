// Stand-in for Microsoft SQL Server: turns a MariaDB result set into TDS COLMETADATA, TABNAME, COLINFO
// and ROW tokens, with the SQL Server types SqlClient expects for each .NET value type.
using System.Data.Common;
using System.Numerics;
using System.Text;
using MySqlConnector;

namespace SqlServerStandIn;

enum Kind { Int1, Int2, Int4, Int8, Bit, Flt4, Flt8, Decimal, DateTime2, Date, Time, Guid, NVarChar, NVarCharMax, VarBinary, VarBinaryMax }

sealed class Col
{
    public string Name, BaseTable, BaseColumn;
    public Kind Kind;
    public int MaxLen;           // bytes, for NVARCHAR / VARBINARY
    public byte Prec, Scale;     // DECIMAL
    public bool Nullable, Identity, Key, Expression;
}

sealed class ResultSet
{
    public List<Col> Cols = new();
    public List<object[]> Rows = new();

    /// <summary>Reads the reader's current result set whole, so nullability can follow the values seen.</summary>
    public static ResultSet Read(MySqlDataReader r)
    {
        var rs = new ResultSet();
        var schema = r.GetColumnSchema();
        while (r.Read())
        {
            var v = new object[r.FieldCount];
            for (int i = 0; i < v.Length; i++)
            {
                try { v[i] = r.GetValue(i); }
                catch (FormatException) { v[i] = r.GetString(i); }
            }
            rs.Rows.Add(v);
        }
        for (int i = 0; i < schema.Count; i++)
        {
            var c = (MySqlDbColumn)schema[i];
            var col = new Col
            {
                Name = c.ColumnName,
                BaseTable = string.IsNullOrEmpty(c.BaseTableName) ? null : c.BaseTableName,
                BaseColumn = c.BaseColumnName,
                Nullable = c.AllowDBNull ?? true,
                Identity = c.IsAutoIncrement == true,
                Key = c.IsKey == true,
            };
            col.Expression = col.BaseTable == null;
            bool anyNull = rs.Rows.Any(row => row[i] is DBNull);
            if (anyNull) col.Nullable = true;
            var t = c.DataType ?? typeof(string);
            if (t == typeof(Guid) && rs.Rows.Any(row => row[i] is string)) t = typeof(string);
            if (t == typeof(Guid)) col.Kind = Kind.Guid;
            else if (t == typeof(bool)) col.Kind = Kind.Bit;
            else if (t == typeof(byte)) col.Kind = Kind.Int1;
            else if (t == typeof(sbyte) || t == typeof(short)) col.Kind = Kind.Int2;
            else if (t == typeof(ushort) || t == typeof(int)) col.Kind = Kind.Int4;
            else if (t == typeof(uint) || t == typeof(long) || t == typeof(ulong))
                // An expression such as COUNT(*) is int on SQL Server; MariaDB says BIGINT.
                col.Kind = col.Expression && rs.Rows.All(row => row[i] is DBNull || FitsInt(row[i])) ? Kind.Int4 : Kind.Int8;
            else if (t == typeof(float)) col.Kind = Kind.Flt4;
            else if (t == typeof(double)) col.Kind = Kind.Flt8;
            else if (t == typeof(decimal))
            {
                col.Kind = Kind.Decimal;
                int scale = Math.Clamp(c.NumericScale ?? 0, 0, 30), prec = Math.Clamp(c.NumericPrecision ?? 38, 1, 38);
                if (scale > prec) scale = prec;
                col.Prec = (byte)prec; col.Scale = (byte)scale;
            }
            else if (t == typeof(DateTime)) col.Kind = c.ProviderType == MySqlDbType.Date || c.ProviderType == MySqlDbType.Newdate ? Kind.Date : Kind.DateTime2;
            else if (t == typeof(TimeSpan)) col.Kind = Kind.Time;
            else if (t == typeof(byte[]))
            {
                long size = c.ColumnSize ?? int.MaxValue;
                if (size <= 8000 && size > 0) { col.Kind = Kind.VarBinary; col.MaxLen = (int)size; }
                else col.Kind = Kind.VarBinaryMax;
            }
            else
            {
                long size = c.ColumnSize ?? int.MaxValue;
                if (size <= 4000 && size > 0) { col.Kind = Kind.NVarChar; col.MaxLen = (int)size * 2; }
                else col.Kind = Kind.NVarCharMax;
                if (col.Kind == Kind.NVarChar && rs.Rows.Any(row => Str(row[i]).Length * 2 > col.MaxLen)) col.Kind = Kind.NVarCharMax;
            }
            rs.Cols.Add(col);
        }
        // Whole values after the column types are known (e.g. decimal precision may need widening).
        foreach (var row in rs.Rows)
            for (int i = 0; i < row.Length; i++)
                if (row[i] is not DBNull) row[i] = Normalize(rs.Cols[i], row[i]);
        return rs;
    }

    static bool FitsInt(object o) => o switch
    {
        long l => l >= int.MinValue && l <= int.MaxValue,
        ulong u => u <= int.MaxValue,
        uint u => u <= int.MaxValue,
        _ => true
    };

    static string Str(object o) => o switch
    {
        DBNull => "",
        string s => s,
        _ => Convert.ToString(o, System.Globalization.CultureInfo.InvariantCulture) ?? ""
    };

    static object Normalize(Col c, object v) => c.Kind switch
    {
        Kind.Int1 => Convert.ToByte(v), Kind.Int2 => Convert.ToInt16(v), Kind.Int4 => Convert.ToInt32(v), Kind.Int8 => Convert.ToInt64(v),
        Kind.Bit => Convert.ToBoolean(v), Kind.Flt4 => Convert.ToSingle(v), Kind.Flt8 => Convert.ToDouble(v),
        Kind.Decimal => Convert.ToDecimal(v),
        Kind.NVarChar or Kind.NVarCharMax => Str(v),
        _ => v
    };

    /// <summary>COLMETADATA; with browse (KeyInfo) also TABNAME and COLINFO.</summary>
    public void WriteMeta(TokenWriter w, bool browse)
    {
        w.U8(0x81); w.U16(Cols.Count);
        foreach (var c in Cols)
        {
            w.I32(0);
            int flags = (c.Nullable ? 0x01 : 0) | (c.Identity ? 0x10 : 0) | (c.Expression || c.Identity ? 0 : 0x08);
            w.U16(flags);
            WriteTypeInfo(w, c);
            w.BVarChar(c.Name);
        }
        if (!browse) return;
        var tables = Cols.Where(c => c.BaseTable != null).Select(c => c.BaseTable).Distinct(StringComparer.OrdinalIgnoreCase).ToList();
        var tn = new TokenWriter();
        // Every table in TABNAME is given the schema dbo here, whereas SQL Server sends each
        // table's own schema.
        foreach (var t in tables) { tn.U8(2); tn.UsVarChar("dbo"); tn.UsVarChar(t); }
        w.U8(0xA4); w.U16((int)tn.Ms.Length); w.Raw(tn.Ms.ToArray());
        var ci = new TokenWriter();
        for (int i = 0; i < Cols.Count; i++)
        {
            var c = Cols[i];
            int tnum = c.BaseTable == null ? 0 : tables.FindIndex(t => t.Equals(c.BaseTable, StringComparison.OrdinalIgnoreCase)) + 1;
            bool diff = c.BaseTable != null && !string.IsNullOrEmpty(c.BaseColumn) && c.BaseColumn != c.Name;
            ci.U8(i + 1); ci.U8(tnum);
            ci.U8((c.Expression ? 0x04 : 0) | (c.Key ? 0x08 : 0) | (diff ? 0x20 : 0));
            if (diff) ci.BVarChar(c.BaseColumn);
        }
        w.U8(0xA5); w.U16((int)ci.Ms.Length); w.Raw(ci.Ms.ToArray());
    }

    static void WriteTypeInfo(TokenWriter w, Col c)
    {
        switch (c.Kind)
        {
            case Kind.Int1: if (c.Nullable) { w.U8(0x26); w.U8(1); } else w.U8(0x30); break;
            case Kind.Int2: if (c.Nullable) { w.U8(0x26); w.U8(2); } else w.U8(0x34); break;
            case Kind.Int4: if (c.Nullable) { w.U8(0x26); w.U8(4); } else w.U8(0x38); break;
            case Kind.Int8: if (c.Nullable) { w.U8(0x26); w.U8(8); } else w.U8(0x7F); break;
            case Kind.Bit: if (c.Nullable) { w.U8(0x68); w.U8(1); } else w.U8(0x32); break;
            case Kind.Flt4: if (c.Nullable) { w.U8(0x6D); w.U8(4); } else w.U8(0x3B); break;
            case Kind.Flt8: if (c.Nullable) { w.U8(0x6D); w.U8(8); } else w.U8(0x3E); break;
            case Kind.Decimal: w.U8(0x6A); w.U8(DecLen(c.Prec)); w.U8(c.Prec); w.U8(c.Scale); break;
            // Every date-time column is announced as datetime2 with scale 7, whatever its source
            // precision. SQL Server instead reports datetime for a datetime column and the
            // declared scale for a datetime2 one.
            case Kind.DateTime2: w.U8(0x2A); w.U8(7); break;
            case Kind.Date: w.U8(0x28); break;
            // Time columns always carry scale 7 here, unlike SQL Server, which sends the column's
            // declared scale.
            case Kind.Time: w.U8(0x29); w.U8(7); break;
            case Kind.Guid: w.U8(0x24); w.U8(16); break;
            // Every nvarchar column carries the one fixed collation from TokenWriter, whereas SQL
            // Server sends each column's own collation.
            case Kind.NVarChar: w.U8(0xE7); w.U16(c.MaxLen); w.Raw(TokenWriter.Collation); break;
            case Kind.NVarCharMax: w.U8(0xE7); w.U16(0xFFFF); w.Raw(TokenWriter.Collation); break;
            case Kind.VarBinary: w.U8(0xA5); w.U16(c.MaxLen); break;
            case Kind.VarBinaryMax: w.U8(0xA5); w.U16(0xFFFF); break;
        }
    }

    static int DecLen(int prec) => prec <= 9 ? 5 : prec <= 19 ? 9 : prec <= 28 ? 13 : 17;

    public void WriteRows(TokenWriter w)
    {
        foreach (var row in Rows)
        {
            w.U8(0xD1);
            for (int i = 0; i < Cols.Count; i++) WriteValue(w, Cols[i], row[i]);
        }
    }

    static void WriteValue(TokenWriter w, Col c, object v)
    {
        bool isNull = v is DBNull;
        switch (c.Kind)
        {
            case Kind.Int1: case Kind.Int2: case Kind.Int4: case Kind.Int8: case Kind.Bit: case Kind.Flt4: case Kind.Flt8:
                byte[] b = c.Kind switch
                {
                    Kind.Int1 => isNull ? null : new[] { (byte)v },
                    Kind.Int2 => isNull ? null : BitConverter.GetBytes((short)v),
                    Kind.Int4 => isNull ? null : BitConverter.GetBytes((int)v),
                    Kind.Int8 => isNull ? null : BitConverter.GetBytes((long)v),
                    Kind.Bit => isNull ? null : new[] { (byte)((bool)v ? 1 : 0) },
                    Kind.Flt4 => isNull ? null : BitConverter.GetBytes((float)v),
                    _ => isNull ? null : BitConverter.GetBytes((double)v),
                };
                if (c.Nullable) w.U8(b?.Length ?? 0);
                if (b != null) w.Raw(b);
                break;
            case Kind.Decimal:
                if (isNull) { w.U8(0); break; }
                var d = Math.Round((decimal)v, c.Scale);
                var mag = BigInteger.Abs(new BigInteger(d * Pow10(c.Scale)));
                int len = DecLen(c.Prec);
                w.U8(len); w.U8(d < 0 ? 0 : 1);
                var mb = mag.ToByteArray(isUnsigned: true, isBigEndian: false);
                var buf = new byte[len - 1];
                Array.Copy(mb, buf, Math.Min(mb.Length, buf.Length));
                w.Raw(buf);
                break;
            case Kind.DateTime2:
                if (isNull) { w.U8(0); break; }
                var dt = (DateTime)v;
                w.U8(8); WriteTime(w, dt.TimeOfDay.Ticks); WriteDate(w, dt);
                break;
            case Kind.Date:
                if (isNull) { w.U8(0); break; }
                w.U8(3); WriteDate(w, (DateTime)v);
                break;
            case Kind.Time:
                if (isNull) { w.U8(0); break; }
                w.U8(5); WriteTime(w, ((TimeSpan)v).Ticks % TimeSpan.TicksPerDay);
                break;
            case Kind.Guid:
                if (isNull) { w.U8(0); break; }
                w.U8(16); w.Raw(((Guid)v).ToByteArray());
                break;
            case Kind.NVarChar:
                if (isNull) { w.U16(0xFFFF); break; }
                var sb = Encoding.Unicode.GetBytes((string)v);
                w.U16(sb.Length); w.Raw(sb);
                break;
            case Kind.VarBinary:
                if (isNull) { w.U16(0xFFFF); break; }
                var bb = (byte[])v;
                w.U16(bb.Length); w.Raw(bb);
                break;
            case Kind.NVarCharMax: case Kind.VarBinaryMax:
                if (isNull) { w.I64(-1); break; }
                var pb = v as byte[] ?? Encoding.Unicode.GetBytes((string)v);
                w.I64(pb.Length);
                if (pb.Length > 0) { w.I32(pb.Length); w.Raw(pb); }
                w.I32(0);
                break;
        }
    }

    static decimal Pow10(int n) { decimal r = 1; for (int i = 0; i < n; i++) r *= 10; return r; }

    static void WriteDate(TokenWriter w, DateTime dt)
    {
        int days = (int)(dt.Date - DateTime.MinValue).TotalDays;
        w.U8(days); w.U8(days >> 8); w.U8(days >> 16);
    }

    static void WriteTime(TokenWriter w, long ticks)
    {
        for (int i = 0; i < 5; i++) w.U8((int)(ticks >> (8 * i)));
    }
}
