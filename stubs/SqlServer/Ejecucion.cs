// Runs T-SQL statements on a database: control flow and variables here, every other statement
// translated to SQLite and run there with the variables bound as SQLite parameters.
using System.Text;
using System.Text.RegularExpressions;
using SQLitePCL;

/// One result of a request: a result set, a row count, or an error.
sealed class Res
{
    public List<Col> Cols;
    public List<object[]> Filas;
    public long Cuenta = -1;
    public ErrorSql Error;
}

/// A result column. T: i integer (Tam bytes), b bit, f float, d decimal (Prec, Esc), t datetime,
/// s text, y binary.
sealed class Col
{
    public string Nombre;
    public char T;
    public byte Tam, Prec, Esc;
}

sealed class Ejecucion
{
    /// The value of a parameter sent as DEFAULT.
    public static readonly object Defecto = new();

    sealed class Var
    {
        public string Tipo;
        public object Valor;
    }

    readonly Base b;
    readonly List<Res> salida;
    readonly Dictionary<string, Var> vars = new(StringComparer.OrdinalIgnoreCase);
    long filas;   // @@ROWCOUNT
    bool fin;     // RETURN was run

    public Ejecucion(Base b, List<Res> salida) { this.b = b; this.salida = salida; }

    public void Lote(string sql) => Correr(Analizador.Lote(sql));

    /// Runs a procedure, or sp_executesql, with the arguments (name or null, value) of an RPC or EXEC.
    public void Llamar(string nombre, List<(string Nombre, object Valor)> args)
    {
        Procedimiento pr;
        if (nombre.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
        {
            pr = new Procedimiento
            {
                Nombre = nombre,
                Cuerpo = Analizador.Lote(Valores.Texto(args[0].Valor)),
                Params = Analizador.Params(args.Count > 1 ? Valores.Texto(args[1].Valor) : null),
            };
            args = args.Skip(2).ToList();
        }
        else pr = b.Proc(nombre) ?? throw new ErrorSql(2812, $"Could not find stored procedure '{nombre}'.");
        var e = new Ejecucion(b, salida);
        // A parameter with no default starts as NULL, and a call that leaves it out still runs;
        // SQL Server refuses such a call with error 201 for a parameter that was not supplied.
        foreach (var d in pr.Params)
            e.vars[d.Nombre] = new Var { Tipo = d.Tipo, Valor = d.Valor == null ? null : Valores.Convertir(e.Escalar(d.Valor), d.Tipo) };
        for (int i = 0; i < args.Count; i++)
        {
            var (n, v) = args[i];
            var d = string.IsNullOrEmpty(n) ? pr.Params.ElementAtOrDefault(i)
                : pr.Params.Find(x => x.Nombre.Equals(n, StringComparison.OrdinalIgnoreCase));
            if (d == null)
                throw string.IsNullOrEmpty(n) ? new ErrorSql(8144, $"Procedure or function {pr.Nombre} has too many arguments specified.")
                    : new ErrorSql(8145, $"{n} is not a parameter for procedure {pr.Nombre}.");
            if (v != Defecto) e.vars[d.Nombre].Valor = Valores.Convertir(v, d.Tipo);
        }
        e.Correr(pr.Cuerpo);
        filas = e.filas;
    }

    void Correr(List<Sent> ss)
    {
        foreach (var s in ss)
        {
            if (fin) return;
            Correr(s);
        }
    }

    void Correr(Sent s)
    {
        switch (s.Tipo)
        {
            case "bloque":
                Correr(s.Hijos);
                break;
            case "if":
                if (Consulta("SELECT CASE WHEN " + Trad(s.T, 0, s.T.Count) + " THEN 1 ELSE 0 END").Filas[0][0] is 1L) Correr(s.Entonces);
                else if (s.Sino != null) Correr(s.Sino);
                break;
            case "declare":
                foreach (var d in s.Decl)
                    vars[d.Nombre] = new Var { Tipo = d.Tipo, Valor = d.Valor == null ? null : Valores.Convertir(Escalar(d.Valor), d.Tipo) };
                break;
            case "set":
                // @@ROWCOUNT keeps the count of the last statement that set filas; SQL Server sets
                // it to 1 after a SET of a local variable.
                Asignar(s.Texto, Escalar(s.T));
                break;
            case "sql":
                Sql(s.T);
                break;
            // The value after RETURN is neither evaluated nor handed back; SQL Server gives it to
            // the caller as the procedure's return status.
            case "return":
                fin = true;
                break;
            case "raiserror":
                RaisError(s.T);
                break;
            case "exec":
                Exec(s.T);
                break;
            case "proc":
                b.GuardarProc(s.T[0].V, s.Texto);
                break;
        }
    }

    object Escalar(List<Tok> t)
    {
        var r = Consulta("SELECT " + Trad(t, 0, t.Count));
        return r.Filas.Count > 0 ? r.Filas[0][0] : null;
    }

    void Asignar(string nombre, object valor)
    {
        if (!vars.TryGetValue(nombre, out var v)) throw new ErrorSql(137, $"Must declare the scalar variable \"{nombre}\".");
        v.Valor = Valores.Convertir(valor, v.Tipo);
    }

    static int Seleccion(List<Tok> t)
    {
        int i = 1;
        if (i < t.Count && t[i].Es("DISTINCT")) i++;
        if (i < t.Count && t[i].Es("TOP")) i += 2;
        return i;
    }

    void Sql(List<Tok> t)
    {
        string u = t[0].S.ToUpperInvariant();
        if (u == "BULK")
        {
            Bulk(t);
            return;
        }
        string tabla = null;
        (string Tipo, bool SinNombre)[] pistas = null;
        string sql;
        switch (u)
        {
            case "SELECT":
                sql = Trad(t, 0, t.Count);
                pistas = Pistas(t);
                break;
            case "INSERT":
                sql = Insert(t);
                break;
            case "UPDATE":
                sql = Update(t);
                break;
            case "DELETE":
                sql = Trad(t, 0, t.Count);
                break;
            default: // CREATE TABLE
                sql = CreateTable(t, out tabla);
                break;
        }
        var r = Consulta(sql, pistas);
        if (r.Cols != null)
        {
            foreach (var f in r.Filas)
                for (int i = 0; i < f.Length; i++) f[i] = Valores.Net(f[i], r.Cols[i]);
            filas = r.Cuenta = r.Filas.Count;
            salida.Add(r);
        }
        else if (u is "INSERT" or "UPDATE" or "DELETE")
        {
            filas = raw.sqlite3_changes(b.Db);
            salida.Add(new Res { Cuenta = filas });
        }
        else filas = 0;
        if (u == "CREATE") b.CambioEsquema(tabla);
    }

    // RAISERROR(message, severity, state [, arguments for %s]): an error (severity 11 and up) or a
    // message; the statements after it still run.
    void RaisError(List<Tok> t)
    {
        int c = Analizador.Cierre(t, 1);
        var a = Partes(t, 2, c).Select(x => Escalar(t.GetRange(x.Item1, x.Item2 - x.Item1))).ToList();
        int k = 3;
        // Only %s is replaced by the arguments, in order. Other placeholders such as %d stay in
        // the text as written, while SQL Server substitutes them too.
        string msg = Regex.Replace(Valores.Texto(a[0]) ?? "", "%s", m => Valores.Texto(a.ElementAtOrDefault(k++)) ?? "(null)");
        int clase = a.Count > 1 ? Convert.ToInt32(Valores.Convertir(a[1], "int") ?? 16L) : 16;
        // Severities above 18 are lowered to 18 here, while SQL Server requires WITH LOG for 19 to
        // 25 and ends the connection from 20 on. @@ROWCOUNT is also left as it was, where SQL
        // Server resets it to 0 after RAISERROR.
        salida.Add(new Res { Error = new ErrorSql(50000, msg, (byte)Math.Clamp(clase, 0, 18)) });
    }

    // BULK INSERT t FROM 'file' [WITH (FIELDTERMINATOR = 'x', FIRSTROW = n, ...)]: the lines of the text
    // file from FIRSTROW on, split at the field terminator (a tab unless named), go into the table's
    // columns but the identity, in order; an empty field is NULL. The other options are not read.
    void Bulk(List<Tok> t)
    {
        int i = Analizador.Nombre(t, 2, out var tabla);
        if (i + 1 >= t.Count || !t[i].Es("FROM") || t[i + 1].K != 's') throw ErrorSql.Sintaxis(t[Math.Min(i, t.Count - 1)].S);
        string archivo = t[i + 1].V, campo = "\t";
        int primera = 1;
        if (i + 3 < t.Count && t[i + 2].Es("WITH") && t[i + 3].S == "(")
            foreach (var (x, y) in Partes(t, i + 4, Analizador.Cierre(t, i + 3)))
            {
                if (t[x].Es("FIELDTERMINATOR")) campo = Regex.Unescape(t[y - 1].V);
                else if (t[x].Es("FIRSTROW")) primera = int.Parse(t[y - 1].S);
            }
        // Identity columns are left out of the field order, so the file's first field goes to the
        // first other column. SQL Server's BULK INSERT without a format file expects a field for
        // the identity column too and skips its value unless KEEPIDENTITY is given.
        var cols = (b.Tabla(tabla) ?? throw new ErrorSql(208, $"Invalid object name '{tabla}'.")).Where(c => !c.Identidad).ToList();
        if (!File.Exists(archivo))
            throw new ErrorSql(4860, $"Cannot bulk load. The file \"{archivo}\" does not exist or you don't have file access rights.");
        string sql = $"INSERT INTO {Q(tabla)} ({string.Join(", ", cols.Select(c => Q(c.Nombre)))}) VALUES ({string.Join(", ", cols.Select((c, k) => "@bulk" + k))})";
        long n = 0;
        foreach (var linea in File.ReadLines(archivo).Skip(primera - 1).Where(l => l.Length > 0))
        {
            var campos = linea.Split(campo);
            for (int k = 0; k < cols.Count; k++)
                vars["@bulk" + k] = new Var { Tipo = "nvarchar", Valor = k < campos.Length && campos[k].Length > 0 ? campos[k] : null };
            Consulta(sql);
            n++;
        }
        filas = n;
        salida.Add(new Res { Cuenta = n });
    }

    // EXEC name [@p =] value, ...
    void Exec(List<Tok> t)
    {
        int i = Analizador.Nombre(t, 0, out var nombre);
        var args = new List<(string, object)>();
        foreach (var (x, y) in Partes(t, i, t.Count))
        {
            int z = x;
            string n = null;
            if (t[x].K == 'v' && x + 1 < y && t[x + 1].S == "=") { n = t[x].S; z = x + 2; }
            // Each argument is run as a full expression, so EXEC p 1 + 1 or a function call works
            // here; SQL Server takes only a constant, a variable or DEFAULT.
            args.Add((n, Escalar(t.GetRange(z, y - z))));
        }
        Llamar(nombre, args);
    }

    // Runs one SQLite statement with the variables bound. Values stay as SQLite gives them.
    Res Consulta(string sql, (string Tipo, bool SinNombre)[] pistas = null)
    {
        var db = b.Db;
        if (raw.sqlite3_prepare_v2(db, sql, out sqlite3_stmt st) != raw.SQLITE_OK) throw b.Error(sql);
        using (st)
        {
            for (int i = 1; i <= raw.sqlite3_bind_parameter_count(st); i++)
            {
                string n = raw.sqlite3_bind_parameter_name(st, i).utf8_to_string();
                if (!vars.TryGetValue(n, out var v)) throw new ErrorSql(137, $"Must declare the scalar variable \"{n}\".");
                switch (v.Valor)
                {
                    case long l: raw.sqlite3_bind_int64(st, i, l); break;
                    case double d: raw.sqlite3_bind_double(st, i, d); break;
                    case string s: raw.sqlite3_bind_text(st, i, s); break;
                    case byte[] y: raw.sqlite3_bind_blob(st, i, y); break;
                    default: raw.sqlite3_bind_null(st, i); break;
                }
            }
            int nc = raw.sqlite3_column_count(st), rc;
            var filas = new List<object[]>();
            while ((rc = raw.sqlite3_step(st)) == raw.SQLITE_ROW)
            {
                var f = new object[nc];
                for (int i = 0; i < nc; i++)
                    f[i] = raw.sqlite3_column_type(st, i) switch
                    {
                        raw.SQLITE_INTEGER => raw.sqlite3_column_int64(st, i),
                        raw.SQLITE_FLOAT => raw.sqlite3_column_double(st, i),
                        raw.SQLITE_TEXT => raw.sqlite3_column_text(st, i).utf8_to_string(),
                        raw.SQLITE_BLOB => raw.sqlite3_column_blob(st, i).ToArray(),
                        _ => null,
                    };
                filas.Add(f);
            }
            if (rc != raw.SQLITE_DONE) throw b.Error(sql);
            if (nc == 0) return new Res();
            var cols = new List<Col>();
            for (int i = 0; i < nc; i++)
            {
                var p = pistas?.ElementAtOrDefault(i);
                cols.Add(Tipar(p?.SinNombre == true ? "" : raw.sqlite3_column_name(st, i).utf8_to_string(),
                    raw.sqlite3_column_decltype(st, i).utf8_to_string() ?? p?.Tipo, filas, i));
            }
            return new Res { Cols = cols, Filas = filas };
        }
    }

    static readonly Regex estampa = new(@"^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\.\d{3}$");

    // The column's type from its declared type, or else from its values.
    static Col Tipar(string nombre, string tipo, List<object[]> filas, int i)
    {
        var c = new Col { Nombre = nombre, T = 's' };
        var vals = filas.Select(f => f[i]).Where(v => v != null).ToList();
        if (tipo != null)
        {
            var (t, p, e) = Valores.Partir(tipo);
            switch (t)
            {
                case "int": case "integer": c.T = 'i'; c.Tam = 4; break;
                case "bigint": c.T = 'i'; c.Tam = 8; break;
                case "bit": c.T = 'b'; break;
                case "decimal": c.T = 'd'; c.Prec = (byte)(p ?? 18); c.Esc = (byte)(e ?? 0); break;
                case "datetime": c.T = 't'; break;
                case "varbinary": c.T = 'y'; break;
            }
        }
        else if (vals.Count > 0)
        {
            if (vals.All(v => v is long)) { c.T = 'i'; c.Tam = 4; }
            else if (vals.All(v => v is long or double)) c.T = 'f';
            else if (vals.All(v => v is string s && estampa.IsMatch(s))) c.T = 't';
            else if (vals.All(v => v is byte[])) c.T = 'y';
        }
        if (c.T == 'i' && c.Tam == 4 && vals.Any(v => v is long l && (l > int.MaxValue || l < int.MinValue))) c.Tam = 8;
        return c;
    }

    // --- Translation ---

    static string Q(string nombre) => "\"" + nombre.Replace("\"", "\"\"") + "\"";

    static int Buscar(List<Tok> t, int a, int b, params string[] palabras)
    {
        for (int i = a, n = 0; i < b; i++)
        {
            if (t[i].S == "(") n++;
            else if (t[i].S == ")") n--;
            else if (n == 0 && palabras.Any(t[i].Es)) return i;
        }
        return -1;
    }

    // The comma-separated parts of [a, b), as ranges.
    static List<(int, int)> Partes(List<Tok> t, int a, int b)
    {
        var r = new List<(int, int)>();
        if (a >= b) return r;
        int ini = a;
        for (int i = a, n = 0; i < b; i++)
        {
            if (t[i].S == "(") n++;
            else if (t[i].S == ")") n--;
            else if (n == 0 && t[i].S == ",") { r.Add((ini, i)); ini = i + 1; }
        }
        r.Add((ini, b));
        return r;
    }

    // The target type of CAST(x AS type) or CONVERT(type, x [, style]) between f and its closing c.
    static string TipoConversion(List<Tok> t, int f, int c, out int a, out int b)
    {
        int x, y;
        if (t[f].Es("CAST"))
        {
            a = f + 2;
            b = c - 1;
            for (int i = a, n = 0; i < c; i++)
            {
                if (t[i].S == "(") n++;
                else if (t[i].S == ")") n--;
                else if (n == 0 && t[i].Es("AS")) b = i;
            }
            (x, y) = (b + 1, c);
        }
        else
        {
            var p = Partes(t, f + 2, c);
            (x, y) = p[0];
            (a, b) = p.Count > 1 ? p[1] : p[0];
        }
        return string.Concat(t.Skip(x).Take(y - x).Select(k => k.V ?? k.S)).ToLowerInvariant();
    }

    // What the select list tells of each result column: the type of a variable, CAST or CONVERT,
    // which SQLite can't type, and whether it is an expression without a name.
    (string Tipo, bool SinNombre)[] Pistas(List<Tok> t)
    {
        int i = Seleccion(t), desde = Buscar(t, i, t.Count, "FROM");
        var r = new List<(string, bool)>();
        foreach (var (x, y) in Partes(t, i, desde < 0 ? t.Count : desde))
        {
            if (t[y - 1].S == "*") return null;
            bool alias = y - x > 1 && t[y - 1].EsNombre && !t[y - 1].Es("END")
                && (t[y - 2].S == ")" || (t[y - 2].K != 'o' && t[y - 2].K != 'x'));
            bool columna = t[y - 1].EsNombre && (y - x == 1 || (y - x == 3 && t[x + 1].S == "."));
            int fin = alias ? (t[y - 2].Es("AS") ? y - 2 : y - 1) : y;
            string tipo = null;
            if (t[x].K == 'v' && fin == x + 1 && vars.TryGetValue(t[x].S, out var v)) tipo = v.Tipo;
            else if ((t[x].Es("CAST") || t[x].Es("CONVERT")) && x + 1 < fin && t[x + 1].S == "(" && Analizador.Cierre(t, x + 1) == fin - 1)
                tipo = TipoConversion(t, x, fin - 1, out _, out _);
            r.Add((tipo, !alias && !columna));
        }
        return r.ToArray();
    }

    // T-SQL tokens [a, b) as SQLite text. ddl: in table definitions string literals keep their collation.
    string Trad(List<Tok> t, int a, int b, bool ddl = false)
    {
        // The + operator becomes || only next to a string literal. Between two string columns or
        // variables it stays +, which SQLite computes as numeric addition, unlike SQL Server's
        // concatenation. SCOPE_IDENTITY() becomes last_insert_rowid(), the rowid of the
        // connection's latest insert from any scope rather than the current one.
        var sb = new StringBuilder();
        string limite = null;
        for (int i = a; i < b; i++)
        {
            var k = t[i];
            string u = k.K == 'w' ? k.S.ToUpperInvariant() : "";
            bool llamada = k.K == 'w' && i + 1 < b && t[i + 1].S == "(";
            if (k.EsNombre && k.V.Equals("dbo", StringComparison.OrdinalIgnoreCase) && i + 2 < b && t[i + 1].S == ".") { i++; continue; }
            if (k.S == "(")
            {
                int c = Analizador.Cierre(t, i);
                sb.Append('(').Append(Trad(t, i + 1, c, ddl)).Append(')');
                i = c;
            }
            else if (u == "SELECT")
            {
                // SELECT [DISTINCT] TOP n ... becomes SELECT [DISTINCT] ... LIMIT n at the end of its level.
                sb.Append("SELECT ");
                if (i + 1 < b && t[i + 1].Es("DISTINCT")) sb.Append(t[++i].S);
                if (i + 1 < b && t[i + 1].Es("TOP"))
                {
                    i += 2;
                    limite = t[i].S;
                }
            }
            else if (llamada && u is "CAST" or "CONVERT")
            {
                int c = Analizador.Cierre(t, i + 1);
                string tipo = TipoConversion(t, i, c, out int x, out int y);
                var estilo = u == "CONVERT" ? Partes(t, i + 2, c).Skip(2).FirstOrDefault() : default;
                // varbinary is SQLite's own CAST AS BLOB: a function's empty blob would come back NULL.
                if (Valores.Partir(tipo).Base == "varbinary") sb.Append("CAST(").Append(Trad(t, x, y)).Append(" AS BLOB)");
                else
                {
                    sb.Append("tsql_cast(").Append(Trad(t, x, y)).Append(", '").Append(tipo).Append('\'');
                    if (estilo != default) sb.Append(", ").Append(Trad(t, estilo.Item1, estilo.Item2));
                    sb.Append(')');
                }
                i = c;
            }
            else if (llamada && u == "ISNULL") sb.Append("ifnull");
            else if (llamada && u == "SCOPE_IDENTITY") sb.Append("last_insert_rowid");
            else if (k.K == 'v') sb.Append(Variable(k.S));
            else if (k.K == 's')
            {
                // NOCASE folds only ASCII letters, so 'Ñ' and 'ñ' or 'É' and 'é' still differ
                // here, while SQL Server's case-insensitive collations treat them as equal.
                sb.Append('\'').Append(k.V.Replace("'", "''")).Append('\'');
                if (!ddl) sb.Append(" COLLATE NOCASE"); // compares as SQL Server's _CI_ collations
            }
            else if (k.K == 'q') sb.Append(Q(k.V));
            else if (k.K == 'x') sb.Append("X'").Append(k.S.Length % 2 == 1 ? "0" : "").Append(k.S[2..]).Append('\'');
            else if (k.S == "+" && i > a && i + 1 < b && (t[i - 1].K == 's' || t[i + 1].K == 's')) sb.Append("||"); // joins strings
            else sb.Append(k.S);
            sb.Append(' ');
        }
        if (limite != null) sb.Append("LIMIT ").Append(limite);
        return sb.ToString();
    }

    string Variable(string n) => n.ToUpperInvariant() switch
    {
        "@@ROWCOUNT" => filas.ToString(),
        _ => n,
    };

    // INSERT [INTO] t [(columns)] VALUES/SELECT ...; without columns, every column but the identity.
    string Insert(List<Tok> t)
    {
        int i = Analizador.Nombre(t, t[1].Es("INTO") ? 2 : 1, out var tabla);
        string cols = "";
        if (i < t.Count && t[i].S == "(")
        {
            int c = Analizador.Cierre(t, i);
            cols = "(" + Trad(t, i + 1, c, true) + ")";
            i = c + 1;
        }
        else if (i < t.Count)
            cols = "(" + string.Join(", ", (b.Tabla(tabla) ?? throw new ErrorSql(208, $"Invalid object name '{tabla}'."))
                .Where(c => !c.Identidad).Select(c => Q(c.Nombre))) + ")";
        return $"INSERT INTO {Q(tabla)} {cols} {Trad(t, i, t.Count)}";
    }

    // UPDATE t SET [t.]c = ... [FROM t] [WHERE ...]: SQLite takes no FROM that names the target.
    string Update(List<Tok> t)
    {
        int n = t.Count;
        int i = Analizador.Nombre(t, 1, out var tabla);
        if (!t[i].Es("SET")) throw ErrorSql.Sintaxis(t[i].S);
        int desde = Buscar(t, i + 1, n, "FROM"), donde = Buscar(t, i + 1, n, "WHERE");
        int finSet = desde >= 0 ? desde : donde >= 0 ? donde : n, finFrom = donde >= 0 ? donde : n;
        if (desde >= 0 && (Analizador.Nombre(t, desde + 1, out var de) != finFrom || !de.Equals(tabla, StringComparison.OrdinalIgnoreCase)))
            throw ErrorSql.Sintaxis(t[desde].S);
        var sets = Partes(t, i + 1, finSet).Select(x => Trad(t, x.Item2 - x.Item1 > 3 && t[x.Item1 + 1].S == "." ? x.Item1 + 2 : x.Item1, x.Item2));
        return $"UPDATE {Q(tabla)} SET {string.Join(", ", sets)}" + (donde >= 0 ? " WHERE " + Trad(t, donde + 1, n) : "");
    }

    // CREATE TABLE with T-SQL types kept as the declared types. An IDENTITY column becomes SQLite's
    // INTEGER PRIMARY KEY AUTOINCREMENT; string columns compare without case.
    string CreateTable(List<Tok> t, out string tabla)
    {
        int i = Analizador.Nombre(t, 2, out tabla);
        var partes = Partes(t, i + 1, Analizador.Cierre(t, i));
        string identidad = partes.Where(x => Buscar(t, x.Item1, x.Item2, "IDENTITY") >= 0).Select(x => t[x.Item1].V).FirstOrDefault();
        var defs = new List<string>();
        foreach (var (x, y) in partes)
        {
            int z = t[x].Es("CONSTRAINT") ? x + 2 : x;
            if (t[z].Es("PRIMARY"))
            {
                int o = t.FindIndex(z, y - z, k => k.S == "(");
                int c = Analizador.Cierre(t, o);
                var claves = Partes(t, o + 1, c);
                if (identidad != null && claves.Count == 1 && t[claves[0].Item1].V.Equals(identidad, StringComparison.OrdinalIgnoreCase)) continue;
                defs.Add((identidad != null ? "UNIQUE " : "PRIMARY KEY ") + Trad(t, o, c + 1, true));
                continue;
            }
            if (t[z].Es("UNIQUE")) { defs.Add(Trad(t, x, y, true)); continue; }
            var col = t.GetRange(x, y - x);
            string nombre = col[0].V, tipo = col[1].V.ToLowerInvariant();
            int k = 2;
            if (k < col.Count && col[k].S == "(")
            {
                int e = Analizador.Cierre(col, k);
                string args = string.Concat(col.Skip(k + 1).Take(e - k - 1).Select(q => q.S));
                // The length stays only in the declared type. SQLite enforces no length, so a
                // longer value is stored whole, where SQL Server raises a truncation error.
                if (!args.Equals("max", StringComparison.OrdinalIgnoreCase)) tipo += "(" + args + ")";
                k = e + 1;
            }
            bool esIdentidad = nombre.Equals(identidad, StringComparison.OrdinalIgnoreCase);
            var resto = new List<Tok>();
            for (; k < col.Count; k++)
            {
                // IDENTITY(seed, increment) is skipped together with its arguments, so the column
                // numbers upward from 1 by 1, as AUTOINCREMENT does, whatever seed and increment
                // were given.
                if (col[k].Es("IDENTITY")) { if (k + 1 < col.Count && col[k + 1].S == "(") k = Analizador.Cierre(col, k + 1); }
                else if (col[k].Es("PRIMARY"))
                {
                    k++;
                    if (!esIdentidad) resto.Add(new Tok { K = 'w', S = identidad == null ? "PRIMARY KEY" : "UNIQUE", V = "" });
                }
                else if (col[k].Es("DEFAULT") && k + 2 < col.Count && col[k + 1].K == 'w' && col[k + 2].S == "(")
                {
                    // DEFAULT getdate() needs parentheses in SQLite.
                    int e = Analizador.Cierre(col, k + 2);
                    resto.Add(col[k]);
                    resto.Add(new Tok { K = 'o', S = "(" });
                    resto.AddRange(col.GetRange(k + 1, e - k));
                    resto.Add(new Tok { K = 'o', S = ")" });
                    k = e;
                }
                else resto.Add(col[k]);
            }
            defs.Add(Q(nombre) + (esIdentidad ? " INTEGER PRIMARY KEY AUTOINCREMENT " : " " + tipo + (Valores.EsTexto(tipo) ? " COLLATE NOCASE " : " "))
                + Trad(resto, 0, resto.Count, true));
        }
        return $"CREATE TABLE {Q(tabla)} ({string.Join(", ", defs)})";
    }
}
