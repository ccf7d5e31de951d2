// Stand-in for Microsoft SQL Server, which can't be had here: a small TDS 7.4 server on 127.0.0.1
// that System.Data.SqlClient (Mono's managed one) talks to unchanged. Each database, the connection
// string's Initial Catalog, is one SQLite file <Database>.sqlite in the data folder, made on first
// use from the T-SQL script <Database>.sql found in the script folders (batches split on GO lines)
// and made again when that script has changed. Any SQL login is accepted. A script line ":r <file>"
// (the SQLCMD include) stands for the text of that file, from the script's folder.
// Usage: dotnet SqlServer.dll <port> <script folder>... <data folder>
//
// The T-SQL it understands (what the database scripts, their procedures and the project's code use):
// - CREATE TABLE with the types int, bigint, bit, decimal(p,s), char/varchar/nvarchar(n|max), datetime,
//   varbinary(n|max); IDENTITY(1,1) (SQLite's rowid, read back as int), PRIMARY KEY (on the column or
//   as [CONSTRAINT x] PRIMARY KEY [CLUSTERED] (cols)), UNIQUE, NOT NULL, DEFAULT value or (expression).
//   Strings compare without case; bit and datetime columns take strings ('true', '1', '20200131').
// - CREATE PROCEDURE name @p type [= default], ... AS [BEGIN] ... [END], the rest of its batch. A
//   parameter that is not sent holds its default, or NULL. EXEC name [@p =] value, ... runs one.
// - SELECT (JOIN, WHERE, GROUP BY, ORDER BY, TOP n, DISTINCT, subqueries), INSERT INTO t [(cols)]
//   VALUES/SELECT (no column list: every column but the identity), UPDATE t SET [t.]c = ... [FROM t]
//   [WHERE ...], DELETE FROM t, BULK INSERT t FROM 'file' [WITH (FIELDTERMINATOR = 'x', FIRSTROW = n)]
//   (a text file's lines into the columns in order).
// - DECLARE @v type, SET @v = expr, IF cond stmt [ELSE stmt] (cond as SQL: @opcion = 'x', EXISTS(...)),
//   BEGIN ... END, RETURN, RAISERROR('msg %s', 16, 1, @v) (an error numbered 50000, and the statements
//   after it still run), SET NOCOUNT ON and other SET options (ignored). Other errors end the request.
// - Expressions: [names], dbo. and [dbo]. prefixes, N'..', 0x.., GETDATE(), ISNULL, NULLIF, CASE,
//   CAST/CONVERT(type, x [, style 112/120]), SUBSTRING, LEFT, RIGHT, UPPER, LTRIM/RTRIM, REPLACE,
//   DATALENGTH, SCOPE_IDENTITY(), @@ROWCOUNT, LIKE, IN, BETWEEN, and + joining strings when one side is
//   a string literal.
// - Results: columns typed from the declared column types, a column that is a variable from its
//   declared type, any other expression from its values (integer as int, real as float, text as
//   nvarchar, or datetime when it holds a stored date). Write CAST(expr AS type) as the whole column
//   to give it a type, e.g. CAST(SCOPE_IDENTITY() AS int), CAST(1 AS bit).
// A request's errors go to stderr too, with the SQLite text when SQLite refused it.
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;
using SQLitePCL;

if (args.Length < 3)
{
    Console.Error.WriteLine("usage: SqlServer <port> <script folder>... <data folder>");
    return 2;
}
Encoding.RegisterProvider(CodePagesEncodingProvider.Instance);
Base.Carpetas = args[1..^1].Select(Path.GetFullPath).ToArray();
Base.Datos = Path.GetFullPath(args[^1]);
Directory.CreateDirectory(Base.Datos);
var oyente = new TcpListener(IPAddress.Loopback, int.Parse(args[0]));
oyente.Start();
Console.WriteLine($"SQL Server stand-in on 127.0.0.1:{args[0]}, data in {Base.Datos}");
while (true)
{
    var cliente = oyente.AcceptTcpClient();
    new Thread(() => new Sesion(cliente).Atender()) { IsBackground = true }.Start();
}

/// One database: its SQLite connection, used by one request at a time.
sealed class Base
{
    public static string[] Carpetas;
    public static string Datos;
    static readonly Dictionary<string, Base> abiertas = new(StringComparer.OrdinalIgnoreCase);

    public sealed class Columna
    {
        public string Nombre, Tipo;
        public bool Identidad;
    }

    public readonly string Nombre;
    readonly SqliteConnection con;
    Dictionary<string, List<Columna>> tablas;
    readonly Dictionary<string, Procedimiento> procs = new(StringComparer.OrdinalIgnoreCase);

    Base(string nombre, string archivo)
    {
        Nombre = nombre;
        con = new SqliteConnection(new SqliteConnectionStringBuilder { DataSource = archivo, Pooling = false }.ToString());
        con.Open();
        Valores.Registrar(con);
        Ejecutar("CREATE TABLE IF NOT EXISTS _procedimientos (nombre TEXT PRIMARY KEY COLLATE NOCASE, texto TEXT);"
            + "CREATE TABLE IF NOT EXISTS _script (huella TEXT)");
    }

    public sqlite3 Db => con.Handle;

    public static Base Abrir(string nombre)
    {
        lock (abiertas)
        {
            if (abiertas.TryGetValue(nombre, out var b)) return b;
            string script = Carpetas.Where(Directory.Exists).SelectMany(c => Directory.GetFiles(c, "*.sql"))
                .FirstOrDefault(f => Path.GetFileNameWithoutExtension(f).Equals(nombre, StringComparison.OrdinalIgnoreCase));
            if (script == null) throw new ErrorSql(4060, $"Cannot open database \"{nombre}\" requested by the login. The login failed.", 11);
            string texto = Regex.Replace(File.ReadAllText(script), @"^[ \t]*:r[ \t]+(\S+)[ \t]*\r?$", m =>
                File.ReadAllText(Path.Combine(Path.GetDirectoryName(script), m.Groups[1].Value)), RegexOptions.Multiline | RegexOptions.IgnoreCase);
            string huella = Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(texto)));
            string archivo = Path.Combine(Datos, nombre + ".sqlite");
            b = new Base(nombre, archivo);
            if (b.Cadena("SELECT huella FROM _script") != huella)
            {
                b.con.Close();
                File.Delete(archivo);
                b = new Base(nombre, archivo);
                b.Crear(script, texto, huella);
            }
            return abiertas[nombre] = b;
        }
    }

    void Crear(string script, string texto, string huella)
    {
        var lotes = Regex.Split(texto, @"^[ \t]*GO[ \t]*;?[ \t]*\r?$", RegexOptions.Multiline | RegexOptions.IgnoreCase);
        Ejecutar("BEGIN");
        for (int i = 0; i < lotes.Length; i++)
        {
            var salida = new List<Res>();
            try { new Ejecucion(this, salida).Lote(lotes[i]); }
            catch (ErrorSql e) { salida.Add(new Res { Error = e }); }
            var error = salida.Find(r => r.Error?.Clase > 10)?.Error;
            if (error == null) continue;
            con.Close();
            string msg = $"{Path.GetFileName(script)}, batch {i + 1}: {error.Message}";
            Console.Error.WriteLine($"[{Nombre}] {msg}");
            throw new ErrorSql(4060, $"Cannot open database \"{Nombre}\": {msg}", 11);
        }
        Ejecutar($"INSERT INTO _script VALUES ('{huella}')");
        Ejecutar("COMMIT");
    }

    /// Runs one request (a batch or an RPC) under this database's lock. An error ends it.
    public List<Res> Peticion(Action<Ejecucion> trabajo)
    {
        var salida = new List<Res>();
        lock (this)
        {
            try { trabajo(new Ejecucion(this, salida)); }
            catch (ErrorSql e) { salida.Add(new Res { Error = e }); }
            catch (Exception e) { salida.Add(new Res { Error = new ErrorSql(0, e.Message) }); }
        }
        foreach (var r in salida)
            if (r.Error?.Clase > 10) Console.Error.WriteLine($"[{Nombre}] {r.Error.Numero}: {r.Error.Message}");
        return salida;
    }

    void Ejecutar(string sql)
    {
        if (raw.sqlite3_exec(Db, sql) != raw.SQLITE_OK) throw Error(sql);
    }

    string Cadena(string sql, string valor = null)
    {
        using var cmd = con.CreateCommand();
        cmd.CommandText = sql;
        cmd.Parameters.AddWithValue("$v", (object)valor ?? DBNull.Value);
        return cmd.ExecuteScalar() as string;
    }

    /// SQLite's last error, worded as SQL Server words it where the project reads the text.
    public ErrorSql Error(string sql)
    {
        string m = raw.sqlite3_errmsg(Db).utf8_to_string();
        int ext = raw.sqlite3_extended_errcode(Db);
        Console.Error.WriteLine($"[{Nombre}] SQLite: {m} in: {sql}");
        Match x;
        if ((x = Regex.Match(m, @"^UNIQUE constraint failed: ([^.]+)\.")).Success)
            return new ErrorSql(2627, ext == 1555 // SQLITE_CONSTRAINT_PRIMARYKEY
                ? $"Violation of PRIMARY KEY constraint 'PK_{x.Groups[1]}'. Cannot insert duplicate key in object 'dbo.{x.Groups[1]}'."
                : $"Violation of UNIQUE KEY constraint 'UQ_{x.Groups[1]}'. Cannot insert duplicate key in object 'dbo.{x.Groups[1]}'.");
        if ((x = Regex.Match(m, @"^no such table: (?:main\.)?(.+)$")).Success) return new ErrorSql(208, $"Invalid object name '{x.Groups[1]}'.");
        return new ErrorSql(0, m);
    }

    // --- Schema, for INSERT without columns and BULK INSERT ---

    public void CambioEsquema(string tabla)
    {
        tablas = null;
        // bit and datetime columns hold what SQL Server would have converted: 1/0 and the stored date form.
        var norm = Tabla(tabla).Where(c => Valores.Partir(c.Tipo).Base is "bit" or "datetime")
            .Select(c => $"\"{c.Nombre}\" = tsql_cast(\"{c.Nombre}\", '{c.Tipo}')").ToList();
        if (norm.Count > 0)
            foreach (var ev in new[] { "INSERT", "UPDATE" })
                Ejecutar($"CREATE TRIGGER \"{tabla}_tsql_{ev}\" AFTER {ev} ON \"{tabla}\" BEGIN UPDATE \"{tabla}\" SET {string.Join(", ", norm)} WHERE rowid = NEW.rowid; END");
    }

    void Cargar()
    {
        if (tablas != null) return;
        tablas = new(StringComparer.OrdinalIgnoreCase);
        using var cmd = con.CreateCommand();
        cmd.CommandText = "SELECT m.name, p.name, p.type, p.pk FROM sqlite_master m, pragma_table_info(m.name) p WHERE m.type = 'table'";
        using var r = cmd.ExecuteReader();
        while (r.Read())
        {
            if (!tablas.TryGetValue(r.GetString(0), out var cols)) tablas[r.GetString(0)] = cols = new List<Columna>();
            cols.Add(new Columna { Nombre = r.GetString(1), Tipo = r.GetString(2), Identidad = r.GetString(2) == "INTEGER" && r.GetInt64(3) == 1 });
        }
    }

    public List<Columna> Tabla(string nombre)
    {
        Cargar();
        return tablas.GetValueOrDefault(nombre);
    }

    // --- Procedures, kept as their CREATE PROCEDURE text ---

    public Procedimiento Proc(string nombre)
    {
        if (procs.TryGetValue(nombre, out var p)) return p;
        string texto = Cadena("SELECT texto FROM _procedimientos WHERE nombre = $v", nombre);
        return texto == null ? null : procs[nombre] = Analizador.Proc(texto);
    }

    public void GuardarProc(string nombre, string texto)
    {
        Analizador.Proc(texto);
        using var cmd = con.CreateCommand();
        cmd.CommandText = "INSERT INTO _procedimientos VALUES ($n, $t)";
        cmd.Parameters.AddWithValue("$n", nombre);
        cmd.Parameters.AddWithValue("$t", texto);
        cmd.ExecuteNonQuery();
    }
}
