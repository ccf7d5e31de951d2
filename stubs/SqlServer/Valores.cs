// Values: conversions between T-SQL types, the SQLite values that hold them (null, long, double,
// string, byte[]) and the .NET values that go out in result sets; and the T-SQL functions that
// SQLite lacks, registered on each database connection.
using System.Globalization;
using System.Numerics;
using System.Text;
using Microsoft.Data.Sqlite;

static class Valores
{
    static readonly CultureInfo Inv = CultureInfo.InvariantCulture;

    // Dates and times are stored as text in this one form, so that they sort and compare.
    public static string Estampa(DateTime d) => d.ToString("yyyy-MM-dd HH:mm:ss.fff", Inv);

    // The stored form (also the SAT files'), the XML's and yyyyMMdd.
    static readonly string[] formatos = { "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyyMMdd" };

    public static DateTime? Fecha(object v)
    {
        if (v == null) return null;
        if (v is long l) v = l.ToString(Inv);
        string s = Texto(v).Trim();
        if (DateTime.TryParseExact(s, formatos, Inv, DateTimeStyles.AllowWhiteSpaces, out var d)) return d;
        throw new ErrorSql(241, "Conversion failed when converting date and/or time from character string.");
    }

    public static string Texto(object v) => v switch
    {
        null => null,
        double d => d.ToString("R", Inv),
        byte[] b => Encoding.UTF8.GetString(b),
        IFormattable f => f.ToString(null, Inv),
        _ => v.ToString(),
    };

    // Splits "decimal(18,2)" into "decimal", 18, 2; "nvarchar(max)" has no length.
    public static (string Base, int? A, int? B) Partir(string tipo)
    {
        tipo = (tipo ?? "").Trim().ToLowerInvariant();
        int p = tipo.IndexOf('(');
        if (p < 0) return (tipo, null, null);
        var args = tipo[(p + 1)..].TrimEnd(')').Split(',');
        int? N(int i) => i < args.Length && int.TryParse(args[i], out var n) ? n : null;
        return (tipo[..p].Trim(), N(0), N(1));
    }

    public static bool EsTexto(string tipo) => Partir(tipo).Base is "char" or "varchar" or "nvarchar";

    static ErrorSql NoConvierte(object v, string tipo) => new(245,
        $"Conversion failed when converting the {(v is string ? "varchar" : "numeric")} value '{Texto(v)}' to data type {tipo}.");

    static double Numero(object v) => v switch
    {
        long l => l,
        double d => d,
        string s when double.TryParse(s.Trim(), NumberStyles.Float, Inv, out var d) => d,
        _ => throw new ErrorSql(8114, $"Error converting data type {(v is string ? "varchar" : "varbinary")} to numeric."),
    };

    // Converts a value to a T-SQL type, giving back the SQLite value that holds it.
    public static object Convertir(object v, string tipo, long estilo = 0)
    {
        if (v == null || v is DBNull) return null;
        var (b, a, esc) = Partir(tipo);
        switch (b)
        {
            case "bigint": case "int":
                if (v is long) return v;
                if (v is double d) return (long)Math.Truncate(d);
                if (v is string s && long.TryParse(s.Trim(), NumberStyles.AllowLeadingSign, Inv, out var l)) return l;
                throw NoConvierte(v, b);
            case "bit":
                if (v is string t)
                {
                    t = t.Trim();
                    if (t.Equals("true", StringComparison.OrdinalIgnoreCase)) return 1L;
                    if (t.Equals("false", StringComparison.OrdinalIgnoreCase)) return 0L;
                    if (!double.TryParse(t, NumberStyles.Float, Inv, out _)) throw NoConvierte(v, b);
                }
                return Numero(v) != 0 ? 1L : 0L;
            case "decimal":
                return Math.Round(Numero(v), esc ?? 0, MidpointRounding.AwayFromZero);
            case "datetime":
                return Estampa(Fecha(v).Value);
            case "varbinary":
                return v as byte[] ?? Encoding.UTF8.GetBytes(Texto(v));
            case "char": case "varchar": case "nvarchar":
                // A stored date in style 112 (yyyyMMdd) or 120 (yyyy-MM-dd HH:mm:ss).
                string x = Texto(v);
                if (estilo != 0 && v is string && x.Length >= 10 && DateTime.TryParseExact(x, formatos[0], Inv, 0, out var fe))
                    x = fe.ToString(estilo == 112 ? "yyyyMMdd" : "yyyy-MM-dd HH:mm:ss", Inv);
                return a != null && x.Length > a ? x[..a.Value] : x;
            default:
                return v;
        }
    }

    // The .NET value of a result column of the given kind (see Col).
    public static object Net(object v, Col c)
    {
        if (v == null) return null;
        switch (c.T)
        {
            case 'i': return (long)Convertir(v, "bigint");
            case 'b': return (long)Convertir(v, "bit") != 0;
            case 'f': return Numero(v);
            case 'd': return v is long l ? (decimal)l : Math.Round((decimal)Numero(v), c.Esc, MidpointRounding.AwayFromZero);
            case 't': return Fecha(v).Value;
            case 'y': return v as byte[] ?? Encoding.UTF8.GetBytes(Texto(v));
            default: return Texto(v);
        }
    }

    // A decimal as TDS sends it: 16 bytes of magnitude, little-endian, at the column's scale.
    public static byte[] Magnitud(decimal d, byte esc)
    {
        var n = BigInteger.Abs(new BigInteger(Math.Round(d * (decimal)Math.Pow(10, esc))));
        var r = new byte[16];
        n.ToByteArray(true).CopyTo(r, 0);
        return r;
    }

    static object N(object v) => v is DBNull ? null : v;

    // The T-SQL functions that SQLite lacks, under their T-SQL names (see the translator for the rest).
    public static void Registrar(SqliteConnection c)
    {
        c.CreateFunction("tsql_cast", (object v, string t) => Convertir(N(v), t));
        c.CreateFunction("tsql_cast", (object v, string t, object e) => Convertir(N(v), t, N(e) is long l ? l : 0));
        c.CreateFunction("getdate", () => Estampa(DateTime.Now));
        c.CreateFunction("datalength", (object v) => N(v) switch { null => null, byte[] y => (object)(long)y.Length, _ => (long)Encoding.Unicode.GetByteCount(Texto(v)) });
        c.CreateFunction("left", (object v, object n) => N(v) == null ? null : Texto(v)[..(int)Math.Min(Texto(v).Length, Math.Max(0, Numero(n)))]);
        c.CreateFunction("right", (object v, object n) => N(v) == null ? null : Texto(v)[(int)Math.Max(0, Texto(v).Length - Math.Max(0, Numero(n)))..]);
    }
}
