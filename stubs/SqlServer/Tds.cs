// TDS 7.4, the server side of what System.Data.SqlClient sends: PRELOGIN, LOGIN7, SQL batches and RPC
// calls (procedures by name and sp_executesql). Answers are token streams.
using System.Buffers.Binary;
using System.Net.Sockets;
using System.Numerics;
using System.Text;

/// One client connection, served on its own thread.
sealed class Sesion
{
    readonly TcpClient cliente;
    readonly NetworkStream red;
    int tam = 4096, pedido; // packet size, and the one the login asked for
    Base b;

    public Sesion(TcpClient c)
    {
        cliente = c;
        red = c.GetStream();
    }

    public void Atender()
    {
        try
        {
            for (var (tipo, estado, d) = Leer(); d != null; (tipo, estado, d) = Leer())
            {
                var s = new Salida();
                switch (tipo)
                {
                    case 0x12: // PRELOGIN: no encryption
                        s.Prelogin();
                        break;
                    case 0x10: // LOGIN7
                        if (!Login(d, s)) { Enviar(s); return; }
                        break;
                    case 0x01: // SQL batch
                    case 0x03: // RPC
                        if ((estado & 0x18) != 0) s.EnvChange(18, Array.Empty<byte>(), Array.Empty<byte>()); // pooled connection reset
                        if (b == null) throw new IOException("request before login");
                        if (tipo == 0x01) Lote(d, s);
                        else Rpc(d, s);
                        break;
                    default:
                        // Attention (0x06), bulk load (0x07) and transaction manager (0x0E)
                        // messages also end up here as errors, whereas SQL Server handles them.
                        s.Error(new ErrorSql(0, $"TDS message type {tipo} is not supported."));
                        s.Done(0xFD, 0x02, -1);
                        break;
                }
                Enviar(s);
                if (pedido > 0) (tam, pedido) = (pedido, 0);
            }
        }
        catch (IOException) { }
        catch (SocketException) { }
        finally { cliente.Close(); }
    }

    (byte, byte, byte[]) Leer()
    {
        var m = new MemoryStream();
        var h = new byte[8];
        byte estado = 0;
        while (true)
        {
            if (!Exacto(h)) return (0, 0, null);
            if (m.Length == 0) estado = h[1];
            var d = new byte[BinaryPrimitives.ReadUInt16BigEndian(h.AsSpan(2)) - 8];
            if (!Exacto(d)) return (0, 0, null);
            m.Write(d);
            if ((h[1] & 1) != 0) return (h[0], estado, m.ToArray());
        }
    }

    bool Exacto(byte[] d)
    {
        for (int n = 0, r; n < d.Length; n += r)
            if ((r = red.Read(d, n, d.Length - n)) == 0) return false;
        return true;
    }

    void Enviar(Salida s)
    {
        var d = s.M.ToArray();
        byte id = 1;
        int n = 0;
        do
        {
            int c = Math.Min(tam - 8, d.Length - n);
            var h = new byte[] { 4, (byte)(n + c >= d.Length ? 1 : 0), (byte)((c + 8) >> 8), (byte)(c + 8), 0, 51, id++, 0 };
            red.Write(h);
            red.Write(d, n, c);
            n += c;
        } while (n < d.Length);
        red.Flush();
    }

    bool Login(byte[] d, Salida s)
    {
        string Campo(int i) => Encoding.Unicode.GetString(d, BitConverter.ToUInt16(d, i), BitConverter.ToUInt16(d, i + 2) * 2);
        // Only the database name is read from LOGIN7, so the user name and password are never
        // checked, whereas SQL Server authenticates the login and rejects bad credentials.
        string bd = Campo(68);
        try { b = Base.Abrir(bd); }
        catch (ErrorSql e)
        {
            s.Error(e);
            s.Done(0xFD, 0x02, -1);
            return false;
        }
        pedido = Math.Clamp(BitConverter.ToInt32(d, 8), 512, 32767);
        // The previous database, the collation and the language sent here are fixed values,
        // whereas SQL Server reports those of the server and the chosen database.
        s.EnvChange(1, bd, "master");
        s.EnvChange(7, new byte[] { 0x09, 0x04, 0xD0, 0x00, 0x34 }, Array.Empty<byte>()); // SQL_Latin1_General_CP1_CI_AS
        s.EnvChange(2, "us_english", "");
        s.LoginAck();
        s.EnvChange(4, pedido.ToString(), "4096");
        s.Done(0xFD, 0, -1);
        return true;
    }

    static int Encabezados(byte[] d) => d.Length >= 4 && BitConverter.ToInt32(d, 0) is var n && n >= 4 && n <= d.Length ? n : 0;

    void Lote(byte[] d, Salida s)
    {
        int p = Encabezados(d);
        string sql = Encoding.Unicode.GetString(d, p, d.Length - p);
        Escribir(s, b.Peticion(e => e.Lote(sql)), false, null);
    }

    void Rpc(byte[] d, Salida s)
    {
        int p = Encabezados(d);
        int largo = BitConverter.ToUInt16(d, p);
        p += 2;
        string nombre;
        if (largo == 0xFFFF)
        {
            int id = BitConverter.ToUInt16(d, p);
            p += 2;
            // Only procedure id 10 gets a name, so ids such as sp_prepare or sp_execute become "#"
            // names, whereas SQL Server runs every built-in id.
            nombre = id == 10 ? "sp_executesql" : "#" + id;
        }
        else
        {
            nombre = Analizador.NombreProc(Encoding.Unicode.GetString(d, p, largo * 2));
            p += largo * 2;
        }
        p += 2; // option flags
        var args = new List<(string, object)>();
        while (p < d.Length && d[p] != 0x80 && d[p] != 0xFF)
        {
            string n = Encoding.Unicode.GetString(d, p + 1, d[p] * 2);
            p += 1 + d[p] * 2;
            // The output flag (0x01) is ignored and no RETURNVALUE tokens are sent, whereas SQL
            // Server returns output parameter values.
            bool defecto = (d[p++] & 0x02) != 0;
            object v = Valor(d, ref p);
            args.Add((n, defecto ? Ejecucion.Defecto : v));
        }
        bool proc = !nombre.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase);
        // Procedures always get return status 0, whereas SQL Server sends the value that the
        // procedure returns.
        Escribir(s, b.Peticion(e => e.Llamar(nombre, args)), true, proc ? 0 : null);
    }

    static void Escribir(Salida s, List<Res> res, bool rpc, int? estado)
    {
        bool error = false;
        foreach (var r in res)
        {
            if (r.Error != null)
            {
                s.Error(r.Error);
                error |= r.Error.Clase > 10;
                continue;
            }
            if (r.Cols != null) s.Tabla(r);
            s.Done(rpc ? (byte)0xFF : (byte)0xFD, (ushort)(r.Cuenta >= 0 ? 0x11 : 0x01), r.Cuenta);
        }
        if (estado != null) s.ReturnStatus(estado.Value);
        s.Done(rpc ? (byte)0xFE : (byte)0xFD, (ushort)(error ? 0x02 : 0), -1);
    }

    // One RPC parameter value: TYPE_INFO, then the value, as SQLite values (see Valores). These are the
    // types that SqlClient sends for the project's parameters (String, Int32, Int64, Decimal, Boolean, Byte[]).
    static object Valor(byte[] d, ref int p)
    {
        byte t = d[p++];
        int n;
        switch (t)
        {
            case 0x26: case 0x68:                                         // INTN, BITN
                p++;
                n = d[p++];
                p += n;
                if (n == 0) return null;
                var x = d.AsSpan(p - n, n);
                return t == 0x68 ? (x[0] != 0 ? 1L : 0L) : n == 4 ? BitConverter.ToInt32(x) : BitConverter.ToInt64(x);
            case 0x6C:                                                    // numeric (SqlClient's decimal)
                int esc = d[p + 2];
                p += 3;
                n = d[p++];
                p += n;
                if (n == 0) return null;
                var m = new BigInteger(d.AsSpan(p - n + 1, n - 1), true);
                // A numeric parameter becomes a double and can lose digits, whereas SQL Server
                // keeps it exact.
                return (d[p - n] == 1 ? 1 : -1) * (double)m / Math.Pow(10, esc);
            case 0xA7: case 0xE7: case 0xA5:                              // varchar, nvarchar, varbinary
                int max = BitConverter.ToUInt16(d, p);
                p += t == 0xA5 ? 2 : 7;
                byte[] v;
                if (max == 0xFFFF) v = Plp(d, ref p);
                else
                {
                    n = BitConverter.ToUInt16(d, p);
                    p += 2;
                    v = n == 0xFFFF ? null : d[p..(p += n)];
                }
                return Bytes(t, v);
            default:
                // Float, datetime and other parameter types raise this exception here, whereas SQL
                // Server accepts them.
                throw new NotSupportedException($"TDS type 0x{t:X2} is not supported.");
        }
    }

    static object Bytes(byte t, byte[] v) => v == null ? null : t switch
    {
        0xE7 => Encoding.Unicode.GetString(v),
        0xA7 => Encoding.GetEncoding(1252).GetString(v),
        _ => v,
    };

    // A "max" value: total length, then chunks until one of length 0.
    static byte[] Plp(byte[] d, ref int p)
    {
        ulong total = BitConverter.ToUInt64(d, p);
        p += 8;
        if (total == ulong.MaxValue) return null;
        var m = new MemoryStream();
        for (int n; (n = BitConverter.ToInt32(d, p)) != 0; p += n)
        {
            p += 4;
            m.Write(d, p, n);
        }
        p += 4;
        return m.ToArray();
    }
}

/// A token stream being written.
sealed class Salida
{
    public readonly MemoryStream M = new();
    readonly BinaryWriter w;

    public Salida() { w = new BinaryWriter(M); }

    void BVarchar(string s)
    {
        w.Write((byte)s.Length);
        w.Write(Encoding.Unicode.GetBytes(s));
    }

    public void Prelogin()
    {
        // VERSION, ENCRYPTION (2: not supported), INSTOPT, THREADID, MARS
        var op = new (byte, byte[])[] { (0, new byte[] { 15, 0, 0x07, 0xD0, 0, 0 }), (1, new byte[] { 2 }), (2, new byte[] { 0 }), (3, Array.Empty<byte>()), (4, new byte[] { 0 }) };
        int off = op.Length * 5 + 1;
        foreach (var (k, v) in op)
        {
            w.Write(k);
            w.Write(BinaryPrimitives.ReverseEndianness((ushort)off));
            w.Write(BinaryPrimitives.ReverseEndianness((ushort)v.Length));
            off += v.Length;
        }
        w.Write((byte)0xFF);
        foreach (var (_, v) in op) w.Write(v);
    }

    public void EnvChange(byte tipo, string nuevo, string viejo)
    {
        w.Write((byte)0xE3);
        w.Write((ushort)(3 + (nuevo.Length + viejo.Length) * 2));
        w.Write(tipo);
        BVarchar(nuevo);
        BVarchar(viejo);
    }

    public void EnvChange(byte tipo, byte[] nuevo, byte[] viejo)
    {
        w.Write((byte)0xE3);
        w.Write((ushort)(3 + nuevo.Length + viejo.Length));
        w.Write(tipo);
        w.Write((byte)nuevo.Length);
        w.Write(nuevo);
        w.Write((byte)viejo.Length);
        w.Write(viejo);
    }

    public void LoginAck()
    {
        const string nombre = "Microsoft SQL Server";
        w.Write((byte)0xAD);
        w.Write((ushort)(1 + 4 + 1 + nombre.Length * 2 + 4));
        w.Write((byte)1);
        w.Write(new byte[] { 0x74, 0, 0, 4 }); // TDS 7.4
        BVarchar(nombre);
        w.Write(new byte[] { 15, 0, 0x07, 0xD0 });
    }

    public void Done(byte token, ushort estado, long cuenta)
    {
        w.Write(token);
        w.Write(estado);
        w.Write((ushort)0xC1);
        w.Write(Math.Max(cuenta, 0));
    }

    public void ReturnStatus(int estado)
    {
        w.Write((byte)0x79);
        w.Write(estado);
    }

    public void Error(ErrorSql e)
    {
        // The server name is fixed, the procedure name is always empty and the line number is
        // always 1, whereas SQL Server fills these in for each error.
        const string servidor = "SQLSTANDIN";
        string msg = e.Message.Length > 4000 ? e.Message[..4000] : e.Message;
        w.Write(e.Clase > 10 ? (byte)0xAA : (byte)0xAB);
        w.Write((ushort)(4 + 1 + 1 + 2 + msg.Length * 2 + 1 + servidor.Length * 2 + 1 + 4));
        w.Write(e.Numero);
        // The error state is always 1, whereas SQL Server sends the state of each error.
        w.Write((byte)1);
        w.Write(e.Clase);
        w.Write((ushort)msg.Length);
        w.Write(Encoding.Unicode.GetBytes(msg));
        BVarchar(servidor);
        BVarchar("");
        w.Write(1);
    }

    // COLMETADATA and ROW tokens. Strings and binaries go as nvarchar(max) and varbinary(max).
    public void Tabla(Res r)
    {
        w.Write((byte)0x81);
        w.Write((ushort)r.Cols.Count);
        foreach (var c in r.Cols)
        {
            w.Write(0u);           // user type
            w.Write((ushort)1);    // nullable
            switch (c.T)
            {
                case 'i': w.Write((byte)0x26); w.Write(c.Tam); break;
                case 'b': w.Write((byte)0x68); w.Write((byte)1); break;
                case 'f': w.Write((byte)0x6D); w.Write((byte)8); break;
                case 'd': w.Write((byte)0x6A); w.Write((byte)17); w.Write(c.Prec); w.Write(c.Esc); break;
                case 't': w.Write((byte)0x6F); w.Write((byte)8); break;
                case 'y': w.Write((byte)0xA5); w.Write((ushort)0xFFFF); break;
                default: w.Write((byte)0xE7); w.Write((ushort)0xFFFF); w.Write(new byte[] { 0x09, 0x04, 0xD0, 0x00, 0x34 }); break;
            }
            string n = c.Nombre.Length > 128 ? c.Nombre[..128] : c.Nombre;
            BVarchar(n);
        }
        foreach (var f in r.Filas)
        {
            w.Write((byte)0xD1);
            for (int i = 0; i < f.Length; i++) Valor(r.Cols[i], f[i]);
        }
    }

    void Valor(Col c, object v)
    {
        if (c.T is 's' or 'y')
        {
            if (v == null) { w.Write(ulong.MaxValue); return; }
            var d = v as byte[] ?? Encoding.Unicode.GetBytes((string)v);
            w.Write((ulong)d.Length);
            if (d.Length > 0) { w.Write(d.Length); w.Write(d); }
            w.Write(0);
            return;
        }
        if (v == null) { w.Write((byte)0); return; }
        switch (c.T)
        {
            case 'i':
                long l = (long)v;
                w.Write(c.Tam);
                if (c.Tam == 4) w.Write((int)l);
                else w.Write(l);
                break;
            case 'b':
                w.Write((byte)1);
                w.Write((bool)v ? (byte)1 : (byte)0);
                break;
            case 'f':
                w.Write((byte)8);
                w.Write((double)v);
                break;
            case 'd':
                var m = (decimal)v;
                w.Write((byte)17);
                w.Write(m < 0 ? (byte)0 : (byte)1);
                w.Write(Valores.Magnitud(m, c.Esc));
                break;
            case 't':
                var f = (DateTime)v;
                var dias = (f.Date - new DateTime(1900, 1, 1)).Days;
                w.Write((byte)8);
                w.Write(dias);
                w.Write((uint)Math.Min(25919999, Math.Round(f.TimeOfDay.TotalMilliseconds * 0.3)));
                break;
        }
    }
}
