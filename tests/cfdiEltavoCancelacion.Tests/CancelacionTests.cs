/*
 * Runs EltavoCancelacion, which acts on an Opcion with a JSON or plain Data string and reports
 * through BoolProceso, Error and Respuesta. It works against the cancellation database and the PAC
 * service. Tests seed requests in recepcion_PeticionCancelacion and in the PAC's record files,
 * call one option through Ejecuta or RegistraCsd, then check the JSON-like answer and the stored
 * status. The tests that answer requests for Rfc register the test CSD first.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Text.RegularExpressions;
using cfdiEltavoCancelacion;
using Xunit;

namespace cfdiEltavoCancelacion.Tests
{
    // Runs against the SQL Server stand-in on 127.0.0.1:14330 and the PAC stand-in of stubs/Services on
    // 127.0.0.1:18080, whose record folder is $SERVICES_RECORDS (both started by run-tests.sh).
    // csd.cer/csd.key are a test CSD made with:
    //   openssl req -x509 -newkey rsa:2048 -nodes -keyout k.pem -days 36500 -outform DER -out csd.cer
    //     -subj "/CN=EMPRESA DE PRUEBA/x500UniqueIdentifier=EKU9003173C9/OU=Matriz"
    //     -set_serial 0x3330303031303030303030353030303033343136
    //   openssl pkcs8 -topk8 -v2 des3 -v2prf hmacWithSHA1 -in k.pem -outform DER -out csd.key -passout pass:12345678a
    public class CancelacionTests
    {
        const string Cadena = "Data Source=127.0.0.1,14330;Initial Catalog=CfdCancelacion;User ID=sa;Password=sa;";
        /// <summary>
        /// Matches the x500UniqueIdentifier in csd.cer, so the registered certificate belongs to
        /// this RFC.
        /// </summary>
        const string Rfc = "EKU9003173C9";

        static object Sql(string sql, params object[] valores)
        {
            using (var con = new SqlConnection(Cadena))
            using (var cmd = new SqlCommand(sql, con))
            {
                for (int i = 0; i < valores.Length; i++) cmd.Parameters.AddWithValue("@p" + i, valores[i]);
                con.Open();
                return cmd.ExecuteScalar();
            }
        }

        /// <summary>
        /// One option runs per object; the caller reads BoolProceso, Error and Respuesta from the
        /// returned instance.
        /// </summary>
        static EltavoCancelacion Ejecuta(string opcion, string data, string filtro = "")
        {
            var e = new EltavoCancelacion { Opcion = opcion, Cadena = Cadena, Data = data, FiltroCancelaciones = filtro };
            e.Main();
            return e;
        }

        /// <summary>
        /// Sends both files as bytes, plus a JSON Data holding the RFC and, under Datos, the key's
        /// password and the PAC user and password.
        /// </summary>
        static EltavoCancelacion RegistraCsd(string contrasena)
        {
            var e = new EltavoCancelacion
            {
                Opcion = "insCertificado", Cadena = Cadena,
                CertificadoCer = File.ReadAllBytes(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "csd.cer")),
                CertificadoKey = File.ReadAllBytes(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "csd.key")),
                Data = "{\"txtCertificadoRfc\":\"" + Rfc + "\",\"Datos\":[{\"txtCertificadoContrasena\":\"" + contrasena
                     + "\",\"txtCertificadoUsuarioPac\":\"pac\",\"txtCertificadoContrasenaPac\":\"secreto\"}]}"
            };
            e.Main();
            return e;
        }

        // A new cancellation request for the receiver, pending in the database (and at the PAC unless told); returns its ID.
        static string Peticion(string uuid, string rfcReceptor, string fecha, bool enPac = true)
        {
            // pac-usuarios.txt is rewritten each time, so the PAC holds exactly one user, while
            // requests are appended and accumulate.
            string registros = Environment.GetEnvironmentVariable("SERVICES_RECORDS");
            File.WriteAllText(Path.Combine(registros, "pac-usuarios.txt"), "pac|secreto\n");
            if (enPac) File.AppendAllText(Path.Combine(registros, "pac-peticiones.txt"), uuid + "|" + rfcReceptor + "\n");
            // The issuer RFC is fixed, status 1 is the one the tests read as "Pendiente", and
            // fecha is yyyyMMdd text.
            Sql("INSERT INTO recepcion_PeticionCancelacion (UUID, RFCEMISOR, RFCRECEPTOR, ESTATUSID, FECHAPETICION) VALUES (@p0, 'AAA010101AAA', @p1, 1, @p2)",
                uuid, rfcReceptor, fecha);
            // The UUID is fresh, so this finds exactly the row just inserted.
            return Sql("SELECT ID FROM recepcion_PeticionCancelacion WHERE UUID = @p0", uuid).ToString();
        }

        static string Uuid() { return Guid.NewGuid().ToString().ToUpper(); }

        static string Estatus(string uuid)
        {
            return Sql("SELECT ESTATUSID FROM recepcion_PeticionCancelacion WHERE UUID = @p0", uuid).ToString();
        }

        [Fact]
        public void EstatusCancelacion()
        {
            var e = Ejecuta("getEstatusCancelacion", "");
            Assert.True(e.BoolProceso, e.Error);
            // Status "2" is listed as "Aceptada".
            Assert.Contains("{\"ESTATUS\":\"2\",\"ESTATUSDESC\":\"Aceptada\"}", e.Respuesta);
            // With no statuses stored the grid is still well formed, and empty.
            var estatus = new DataTable();
            // Copies the statuses aside before deleting them. The finally block reinserts them
            // even when the assert fails, so other tests still find them.
            new SqlDataAdapter("SELECT ESTATUS, ESTATUSDESC FROM recepcion_EstatusCancelacion", Cadena).Fill(estatus);
            Sql("DELETE FROM recepcion_EstatusCancelacion");
            try
            {
                // An empty table still gives totalCount "0" and an empty data array.
                Assert.Equal("{\"totalCount\":\"0\",\"data\":[]}", Ejecuta("getEstatusCancelacion", "").Respuesta);
            }
            finally
            {
                foreach (DataRow fila in estatus.Rows)
                    Sql("INSERT INTO recepcion_EstatusCancelacion (ESTATUS, ESTATUSDESC) VALUES (@p0, @p1)", fila[0], fila[1]);
            }
        }

        [Fact]
        public void CancelacionesPorFechaYReceptor()
        {
            // Ticks modulo 1000000000 gives up to nine digits after REC, a receptor that earlier
            // runs have not used.
            string receptor = "REC" + DateTime.Now.Ticks % 1000000000, a = Uuid();
            Peticion(a, receptor, "20240110");
            Peticion(Uuid(), receptor, "20240220");
            Peticion(Uuid(), "OTR010101AAA", "20240115");
            // This fourth request falls inside the range but is set to status 2, so the status-1
            // filter drops it.
            Sql("UPDATE recepcion_PeticionCancelacion SET ESTATUSID = 2 WHERE ID = @p0", int.Parse(Peticion(Uuid(), receptor, "20240115")));
            // The receptor goes in as the filter. With status 1 and a one-month range, only a of
            // the four requests qualifies: one is outside the dates, one belongs to another
            // receptor, and one has status 2.
            var e = Ejecuta("loadCancelaciones", "{\"txtBusquedaUuid\":\"\",\"cmbBusquedaEstatus\":\"1\",\"fechaInicio\":\"20240101\",\"fechaFinal\":\"20240131\"}", receptor);
            Assert.True(e.BoolProceso, e.Error);
            Assert.StartsWith("{\"totalCount\":\"1\",\"data\":[{", e.Respuesta);
            Assert.Contains("\"UUID\":\"" + a + "\"", e.Respuesta);
            // FECHAEMISION is empty because the inserted request has none, and the request date is
            // shown as dd/MM/yyyy.
            Assert.Contains("\"ESTATUSDESC\":\"Pendiente\",\"FECHAEMISION\":\"\",\"FECHAPETICION\":\"10/01/2024\"", e.Respuesta);
        }

        [Fact]
        public void InsCertificado()
        {
            // The right password gives a '1|' answer. Any other leaves the key unreadable, and the
            // answer starts '0|' with the empty-key message while success stays true.
            Assert.StartsWith("{ success:true, msg:'1|", RegistraCsd("12345678a").Respuesta);
            Assert.StartsWith("{ success:true, msg:'0|La llave privada esta vacia", RegistraCsd("otra").Respuesta);
        }

        [Fact]
        public void CertificadosYRevocacion()
        {
            RegistraCsd("12345678a");
            // ID of an active ('A') certificate row for the RFC.
            string id = Sql("SELECT ID FROM recepcion_CertificadoCancelacion WHERE RFC = @p0 AND ESTADO = 'A'", Rfc).ToString();
            var e = Ejecuta("getCertificados", Rfc);
            Assert.True(e.BoolProceso, e.Error);
            // FECHAVIG only has to look like dd/MM/yyyy HH:mm:ss, and [^}]* lets other fields sit
            // in between without leaving the record.
            Assert.Matches("\"ID\":\"" + id + "\",\"NOCER\":\"30001000000500003416\",\"RFC\":\"" + Rfc + "\",\"FECHAVIG\":\"../../.... ..:..:..\",[^}]*\"ESTADO\":\"Activo\"", e.Respuesta);

            // Revocation takes the bare ID as Data, and the next listing shows ESTADO as Revocado.
            Assert.Equal("{\"success\":true,\"msg\":\"Certificado revocado correctamente.\"}", Ejecuta("revocarCertificado", id).Respuesta);
            Assert.Matches("\"ID\":\"" + id + "\"[^}]*\"ESTADO\":\"Revocado\"", Ejecuta("getCertificados", Rfc).Respuesta);
        }

        [Fact]
        public void ConfiguracionEstatusYBitacora()
        {
            Assert.Contains("{\"ESTATUSID\":\"1\",\"ESTATUSDESC\":\"Pendiente\",\"RESPUESTAAUT\":", Ejecuta("loadEstatusConfig", "").Respuesta);
            // Setting Aceptacion and then Rechazo makes the latest log entry read old Aceptacion,
            // new Rechazo, whatever status was held before.
            foreach (string respuesta in new[] { "Aceptacion", "Rechazo" })
                Assert.Equal("{ success:true, msg:'Estatus actualizado correctamente.'}",
                    Ejecuta("configuracionEstatus", "{\"EstatusId\":\"1\",\"RespuestaAut\":\"" + respuesta + "\",\"UsuarioId\":\"7\",\"Usuario\":\"bitacora\"}").Respuesta);
            Assert.Contains("{\"ESTATUSID\":\"1\",\"ESTATUSDESC\":\"Pendiente\",\"RESPUESTAAUT\":\"Rechazo\"}", Ejecuta("loadEstatusConfig", "").Respuesta);

            var e = Ejecuta("loadBitacoraEstatus", "");
            // The date part must be today's dd/MM/yyyy, and the time is matched by pattern;
            // RESPUESTAATUOLD is the key as the answer spells it.
            Assert.Matches("\"USUARIOID\":\"7\",\"USUARIO\":\"bitacora\",\"ESTATUSID\":\"1\",\"ESTATUS\":\"Pendiente\",\"RESPUESTAAUT\":\"Rechazo\",\"RESPUESTAATUOLD\":\"Aceptacion\",\"FECHA\":\"" + DateTime.Now.ToString("dd/MM/yyyy") + " ..:..:..\"", e.Respuesta);
        }

        [Fact]
        public void ConfiguracionPeticiones()
        {
            Assert.StartsWith("{\"success\":true,\"ejecucionDiaria\":", Ejecuta("getConfiguracionPeticiones", "").Respuesta);
            Assert.Equal("{ success:true, msg:'Estatus actualizado correctamente.'}", Ejecuta("configuracionPeticiones",
                "{\"EjecucionDiaria\":true,\"HoraEjecucion\":\"23:00\",\"EjecucionHora\":false,\"RangoHora\":\"02\",\"Usuario\":\"prueba\"}").Respuesta);
            // Saved values come back under lower camel-case keys, together with today's date as
            // yyyyMMdd and the user.
            Assert.Equal("{\"success\":true,\"ejecucionDiaria\":true,\"horaEjecucion\":\"23:00\",\"ejecucionHora\":false,\"rangoHora\":\"02\",\"fecha\":\""
                + DateTime.Now.ToString("yyyyMMdd") + "\",\"usuario\":\"prueba\"}", Ejecuta("getConfiguracionPeticiones", "").Respuesta);
        }

        [Fact]
        public void AceptarRechazar()
        {
            RegistraCsd("12345678a");
            string uuid = Uuid(), id = Peticion(uuid, Rfc, DateTime.Now.ToString("yyyyMMdd"));
            // Aceptacion moves the request to status 2 and stores an acknowledgement containing
            // EstatusUUID 1000.
            var e = Ejecuta("aceptarRechazar", "{\"Id\":\"" + id + "\",\"RfcReceptor\":\"" + Rfc + "\",\"Uuid\":\"" + uuid + "\",\"Respuesta\":\"Aceptacion\"}");
            Assert.Equal("{ success:true, msg:'Se recibió la respuesta de la petición de forma exitosa<br><br>Estatus: Cancelación aceptada'}", e.Respuesta);
            Assert.Equal("2", Estatus(uuid));
            Assert.Contains("<EstatusUUID>1000</EstatusUUID>", Sql("SELECT ACUSE FROM recepcion_PeticionCancelacion WHERE UUID = @p0", uuid).ToString());

            // Any other answer is refused and the request stays pending.
            uuid = Uuid(); id = Peticion(uuid, Rfc, DateTime.Now.ToString("yyyyMMdd"));
            // "Acepta" is neither of the two answers the option takes.
            e = Ejecuta("aceptarRechazar", "{\"Id\":\"" + id + "\",\"RfcReceptor\":\"" + Rfc + "\",\"Uuid\":\"" + uuid + "\",\"Respuesta\":\"Acepta\"}");
            Assert.StartsWith("{ success:false", e.Respuesta);
            Assert.Equal("1", Estatus(uuid));
        }

        [Fact]
        public void AceptarRechazarMasiva()
        {
            RegistraCsd("12345678a");
            // c is not pending at the PAC: SAT's code 1001 leaves it refused (5).
            string a = Uuid(), b = Uuid(), c = Uuid(), hoy = DateTime.Now.ToString("yyyyMMdd");
            // Each request is created while the JSON is built, so every Id matches a seeded row;
            // c's line is not appended to the PAC's request file.
            string data = "{\"AceptacionRechazo\":[{\"Id\":\"" + Peticion(a, Rfc, hoy) + "\",\"RfcReceptor\":\"" + Rfc + "\",\"Uuid\":\"" + a + "\",\"Respuesta\":\"Aceptacion\"},"
                        + "{\"Id\":\"" + Peticion(b, Rfc, hoy) + "\",\"RfcReceptor\":\"" + Rfc + "\",\"Uuid\":\"" + b + "\",\"Respuesta\":\"Rechazo\"},"
                        + "{\"Id\":\"" + Peticion(c, Rfc, hoy, false) + "\",\"RfcReceptor\":\"" + Rfc + "\",\"Uuid\":\"" + c + "\",\"Respuesta\":\"Rechazo\"}]}";
            var e = Ejecuta("aceptarRechazarMasiva", data);
            Assert.True(e.BoolProceso, e.Error);
            // The answer joins the per-request messages, each prefixed with its UUID.
            Assert.Contains(b + ": Se recibió la respuesta de la petición de forma exitosa<br><br>Estatus: Cancelación rechazada", e.Respuesta);
            // Accepted a ends in 2, refused b in 3, and c, which the PAC does not hold, in 5.
            Assert.Equal("2", Estatus(a));
            Assert.Equal("3", Estatus(b));
            Assert.Equal("5", Estatus(c));
        }
    }
}
