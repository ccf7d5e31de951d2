// T-SQL text: tokens and statements. The statements are run by Ejecucion.
using System.Text;

/// An error that goes back to the client as an ERROR token, numbered and worded as SQL Server does.
sealed class ErrorSql : Exception
{
    public readonly int Numero;
    public readonly byte Clase;
    public ErrorSql(int numero, string mensaje, byte clase = 16) : base(mensaje) { Numero = numero; Clase = clase; }
    public static ErrorSql Sintaxis(string cerca) => new(102, $"Incorrect syntax near '{cerca}'.");
}

sealed class Tok
{
    public char K;   // w word, q [quoted] name, s string, n number, x 0x binary, v @variable, o operator or punctuation
    public string S; // as written
    public string V; // the name or the string's value
    public int P;    // offset in the source
    public bool Es(string palabra) => K == 'w' && S.Equals(palabra, StringComparison.OrdinalIgnoreCase);
    public bool EsNombre => K == 'w' || K == 'q';
}

/// One statement. Tipo: bloque, if, declare, set, sql, return, raiserror, exec, proc, nada.
sealed class Sent
{
    public string Tipo;
    public List<Tok> T;
    public List<Sent> Hijos;
    public Sent Entonces, Sino;
    public List<Decl> Decl;
    public string Texto;
}

/// A variable or procedure parameter: name, type and the tokens of its value or default.
sealed class Decl
{
    public string Nombre, Tipo;
    public List<Tok> Valor;
}

sealed class Procedimiento
{
    public string Nombre;
    public List<Decl> Params;
    public List<Sent> Cuerpo;
}

sealed class Analizador
{
    // Words that begin a statement; a statement without ';' ends where the next one begins.
    static readonly HashSet<string> inicio = new(StringComparer.OrdinalIgnoreCase) { "SELECT", "INSERT", "UPDATE", "DELETE",
        "DECLARE", "SET", "IF", "ELSE", "BEGIN", "END", "RETURN", "RAISERROR", "EXEC", "CREATE", "BULK" };

    readonly List<Tok> t;
    readonly string fuente;
    int p;

    Analizador(string sql) { fuente = sql; t = Leer(sql); }

    public static List<Sent> Lote(string sql)
    {
        var a = new Analizador(sql);
        var r = new List<Sent>();
        while (a.p < a.t.Count)
        {
            var s = a.Sentencia();
            if (s != null) r.Add(s);
        }
        return r;
    }

    // CREATE PROCEDURE name @p type [= default], ... AS body
    public static Procedimiento Proc(string texto)
    {
        var a = new Analizador(texto);
        while (!a.t[a.p].Es("PROCEDURE")) a.p++;
        a.p = Nombre(a.t, a.p + 1, out var nombre);
        var pr = new Procedimiento { Nombre = nombre, Params = a.Declaraciones(true) };
        while (a.p < a.t.Count && !a.t[a.p].Es("AS")) a.p++;
        a.p++;
        pr.Cuerpo = new List<Sent>();
        while (a.p < a.t.Count)
        {
            var s = a.Sentencia();
            if (s != null) pr.Cuerpo.Add(s);
        }
        return pr;
    }

    // The parameter list that sp_executesql receives: "@a int, @b nvarchar(50)".
    public static List<Decl> Params(string texto) => new Analizador(texto ?? "").Declaraciones(true);

    public static string NombreProc(string nombre)
    {
        var t = Leer(nombre);
        Nombre(t, 0, out var n);
        return n;
    }

    /// Reads a name, skipping the database and schema parts: [db].[dbo].[x], dbo.x, x. Gives the index after it.
    public static int Nombre(List<Tok> t, int i, out string nombre)
    {
        nombre = t[i].V ?? t[i].S;
        while (i + 2 < t.Count && t[i + 1].S == "." && t[i + 2].EsNombre) { i += 2; nombre = t[i].V; }
        return i + 1;
    }

    public static int Cierre(List<Tok> t, int abre)
    {
        for (int i = abre, n = 0; i < t.Count; i++)
        {
            if (t[i].S == "(") n++;
            else if (t[i].S == ")" && --n == 0) return i;
        }
        throw new ErrorSql(102, "Incorrect syntax near '('.");
    }

    Tok Sig(int d) => p + d < t.Count ? t[p + d] : new Tok { K = 'o', S = "" };

    Sent Nueva(string tipo, List<Tok> toks = null) => new() { Tipo = tipo, T = toks };

    Sent Sentencia()
    {
        var k = t[p];
        if (k.S == ";") { p++; return null; }
        string u = k.K == 'w' ? k.S.ToUpperInvariant() : "";
        switch (u)
        {
            case "BEGIN":
                p++;
                var b = Nueva("bloque");
                b.Hijos = new List<Sent>();
                while (!Sig(0).Es("END"))
                {
                    if (p >= t.Count) throw new ErrorSql(102, "Incorrect syntax near 'BEGIN'.");
                    var s = Sentencia();
                    if (s != null) b.Hijos.Add(s);
                }
                p++;
                return b;
            case "IF":
                p++;
                var si = Nueva("if", Expresion());
                si.Entonces = Otra();
                while (Sig(0).S == ";") p++;
                if (Sig(0).Es("ELSE")) { p++; si.Sino = Otra(); }
                return si;
            case "DECLARE":
                p++;
                var d = Nueva("declare");
                d.Decl = Declaraciones(false);
                return d;
            case "SET":
                if (Sig(1).K == 'v' && Sig(2).S == "=")
                {
                    var v = Sig(1);
                    p += 3;
                    var set = Nueva("set", Expresion());
                    set.Texto = v.S;
                    return set;
                }
                Hasta(); // SET NOCOUNT ON and other options
                return Nueva("nada");
            case "RETURN":
                p++;
                return Nueva("return");
            case "RAISERROR":
                return Nueva("raiserror", Hasta());
            // Only EXEC is recognised; EXECUTE, which SQL Server accepts as the same statement,
            // has no case here and reaches the syntax error at the end of this method.
            case "EXEC":
                p++;
                return Nueva("exec", Expresion());
            case "CREATE":
                // Only the full word PROCEDURE is matched; CREATE PROC, which SQL Server also
                // accepts, is kept here as a plain sql statement.
                if (Sig(1).Es("PROCEDURE"))
                {
                    var pr = Nueva("proc");
                    pr.Texto = fuente[k.P..];
                    Nombre(t, p + 2, out var nombre);
                    pr.T = new List<Tok> { new() { K = 'q', S = nombre, V = nombre } };
                    p = t.Count; // a procedure takes the rest of its batch
                    return pr;
                }
                return Nueva("sql", Hasta());
            case "SELECT":
            case "INSERT":
            case "UPDATE":
            case "DELETE":
                return Nueva("sql", Hasta());
            case "BULK": // BULK INSERT t FROM 'file' [WITH (...)]
                var bulk = new List<Tok> { t[p++], t[p++] };
                bulk.AddRange(Expresion());
                return Nueva("sql", bulk);
        }
        // Statements without a case above, such as WHILE, PRINT, DROP, TRUNCATE, TRY/CATCH or a
        // WITH common table expression, end here with error 102, where SQL Server runs them.
        throw ErrorSql.Sintaxis(k.S);
    }

    Sent Otra()
    {
        Sent s = null;
        while (s == null && p < t.Count) s = Sentencia();
        return s ?? throw new ErrorSql(102, "Incorrect syntax near the end of the batch.");
    }

    // Tokens up to the next statement at this level.
    List<Tok> Expresion()
    {
        int ini = p, prof = 0, casos = 0;
        for (; p < t.Count; p++)
        {
            var k = t[p];
            if (k.S == "(") prof++;
            else if (k.S == ")") prof--;
            else if (prof == 0 && k.S == ";") break;
            else if (prof == 0 && k.K == 'w')
            {
                if (k.Es("CASE")) casos++;
                else if (casos > 0 && k.Es("END")) casos--;
                else if (casos > 0 && k.Es("ELSE")) continue;
                else if (inicio.Contains(k.S)) break;
            }
        }
        return t.GetRange(ini, p - ini);
    }

    // The statement that begins here, up to the next one. INSERT ... SELECT and UPDATE ... SET stay
    // one statement.
    List<Tok> Hasta()
    {
        var primera = t[p++];
        bool absorbe = primera.Es("INSERT") || primera.Es("UPDATE");
        var r = new List<Tok> { primera };
        while (true)
        {
            r.AddRange(Expresion());
            if (p >= t.Count || t[p].S == ";") { if (p < t.Count) p++; return r; }
            var k = t[p];
            if (absorbe && (primera.Es("INSERT") ? k.Es("SELECT") && !r.Exists(x => x.Es("VALUES")) : k.Es("SET")))
            {
                absorbe = false;
                r.Add(k);
                p++;
                continue;
            }
            return r;
        }
    }

    // @a type [= value], ... (DECLARE, procedure parameters and sp_executesql's list).
    List<Decl> Declaraciones(bool parametros)
    {
        var r = new List<Decl>();
        while (Sig(0).K == 'v')
        {
            var d = new Decl { Nombre = t[p++].S };
            var tipo = new StringBuilder(t[p++].V ?? t[p - 1].S);
            if (Sig(0).S == "(")
            {
                int c = Cierre(t, p);
                for (; p <= c; p++) tipo.Append(t[p].S);
            }
            d.Tipo = tipo.ToString().ToLowerInvariant();
            if (Sig(0).S == "=")
            {
                int ini = ++p, prof = 0;
                for (; p < t.Count; p++)
                {
                    if (t[p].S == "(") prof++;
                    else if (t[p].S == ")" && --prof < 0) break;
                    else if (prof == 0 && (t[p].S == "," || t[p].S == ";" || (t[p].K == 'w' && inicio.Contains(t[p].S))
                        || (parametros && t[p].Es("AS")))) break;
                }
                d.Valor = t.GetRange(ini, p - ini);
            }
            r.Add(d);
            if (Sig(0).S != ",") break;
            p++;
        }
        return r;
    }

    public static List<Tok> Leer(string s)
    {
        var r = new List<Tok>();
        int i = 0;
        char At(int j) => j < s.Length ? s[j] : '\0';
        while (i < s.Length)
        {
            char c = s[i];
            int ini = i;
            char k;
            string v = null;
            if (char.IsWhiteSpace(c)) { i++; continue; }
            if (c == '-' && At(i + 1) == '-') { while (i < s.Length && s[i] != '\n') i++; continue; }
            if (c == '\'' || ((c == 'N' || c == 'n') && At(i + 1) == '\''))
            {
                if (c != '\'') i++;
                var sb = new StringBuilder();
                for (i++; ; i++)
                {
                    if (i >= s.Length) throw new ErrorSql(105, $"Unclosed quotation mark after the character string '{sb}'.");
                    if (s[i] == '\'') { if (At(i + 1) != '\'') break; i++; }
                    sb.Append(s[i]);
                }
                i++;
                k = 's';
                v = sb.ToString();
            }
            else if (c == '[')
            {
                var sb = new StringBuilder();
                // The name ends at the first ], so the ]] escape that SQL Server reads as a
                // literal ] inside a bracketed name is not supported.
                for (i++; i < s.Length && s[i] != ']'; i++) sb.Append(s[i]);
                i++;
                k = 'q';
                v = sb.ToString();
            }
            else if (c == '0' && (At(i + 1) == 'x' || At(i + 1) == 'X'))
            {
                for (i += 2; Uri.IsHexDigit(At(i)); i++) { }
                k = 'x';
            }
            else if (char.IsDigit(c))
            {
                while (char.IsDigit(At(i)) || At(i) == '.') i++;
                // The number has stopped at the first character that is neither a digit nor a dot,
                // so an exponent such as 1E3, which SQL Server takes as a float, splits into a
                // number and a word.
                k = 'n';
            }
            else if (char.IsLetter(c) || c == '_' || c == '@')
            {
                for (i++; char.IsLetterOrDigit(At(i)) || At(i) == '_' || At(i) == '@'; i++) { }
                k = c == '@' ? 'v' : 'w';
                v = k == 'w' ? s[ini..i] : null;
            }
            else
            {
                string dos = s.Substring(i, Math.Min(2, s.Length - i));
                // != and compound operators such as += come out as two one-character tokens, where
                // SQL Server reads each as one operator.
                i += dos is "<>" or ">=" or "<=" ? 2 : 1;
                k = 'o';
            }
            r.Add(new Tok { K = k, S = s[ini..i], V = v, P = ini });
        }
        return r;
    }
}
