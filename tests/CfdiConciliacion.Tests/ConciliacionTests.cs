/*
 * Exercises Conciliacion, which applies payments, payment receipts and credit notes to invoices
 * held in recepcion_cfd and can undo them, against a running SQL Server database. Each test seeds
 * its own invoices of 100.00 under fresh GUIDs through Factura. It then builds a Conciliacion with
 * a connection string and the input the method reads (Pagos, XmlDoc, DoctosRelacionados or
 * CfdiRelacionados), calls one Cargar or RollBack method, and reads the invoice's balances back
 * through Saldo. Nothing is deleted, so rows pile up across runs, and every assertion is keyed by
 * the UUIDs or file names the test itself created.
 */
using System;
using System.Data.SqlClient;
using System.Globalization;
using System.IO;
using System.Xml;
using CfdiConciliacion.Clases;
using Xunit;

namespace CfdiConciliacion.Tests
{
    // Runs against the SQL Server stand-in (stubs/SqlServer) on 127.0.0.1:14330.
    public class ConciliacionTests
    {
        /// <summary>
        /// Receipt database; Lic names the licence database on the same server, which only the
        /// unblocking test touches.
        /// </summary>
        const string Cfd = "Data Source=127.0.0.1,14330;Initial Catalog=CfdRecepcion;User ID=sa;Password=sa;";
        const string Lic = "Data Source=127.0.0.1,14330;Initial Catalog=CfdLicencias;User ID=sa;Password=sa;";

        static object Sql(string cn, string sql, params object[] valores)
        {
            using (var con = new SqlConnection(cn))
            using (var cmd = new SqlCommand(sql, con))
            {
                for (int i = 0; i < valores.Length; i++) cmd.Parameters.AddWithValue("@p" + i, valores[i]);
                con.Open();
                return cmd.ExecuteScalar();
            }
        }

        // Inserts an invoice of 100.00 and returns its new UUID.
        static string Factura()
        {
            // Upper-case GUID text; every later lookup compares against this same string.
            string uuid = Guid.NewGuid().ToString().ToUpper();
            // Total and outstanding balance both start at 100, the figure every expected Saldo
            // below is worked from.
            Sql(Cfd, "INSERT INTO recepcion_cfd (cfdUUID, cfdTotal, peTotalInsoluto) VALUES (@p0, 100, 100)", uuid);
            return uuid;
        }

        // Paid, offset, unpaid and payment status of the invoice.
        static string Saldo(string uuid)
        {
            // Builds "paid/offset/outstanding/status"; for example, 40 applied to an invoice of
            // 100 reads "40.00/0.00/60.00/2". The invariant culture keeps the dot as decimal
            // separator whatever culture the machine runs under.
            string saldo = "";
            foreach (string col in new[] { "peTotalAcumulado", "peTotalCompensado", "peTotalInsoluto" })
                saldo += Convert.ToDecimal(Sql(Cfd, "SELECT " + col + " FROM recepcion_cfd WHERE cfdUUID = @p0", uuid)).ToString("0.00", CultureInfo.InvariantCulture) + "/";
            return saldo + Sql(Cfd, "SELECT estatusPagoEncId FROM recepcion_cfd WHERE cfdUUID = @p0", uuid);
        }

        static XmlDocument Xml(string cuerpo)
        {
            var doc = new XmlDocument();
            // The root's start tag is left open, so cuerpo must begin with its attributes and the
            // closing ">" (for example "Total='0'>...") and hold the whole body, since only the
            // end tag is appended; the cfdi and pago10 prefixes are declared here for everything
            // inside.
            doc.LoadXml("<cfdi:Comprobante xmlns:cfdi='http://www.sat.gob.mx/cfd/3' xmlns:pago10='http://www.sat.gob.mx/Pagos' " + cuerpo + "</cfdi:Comprobante>");
            return doc;
        }

        static XmlDocument Crp(string a, string b)
        {
            // One Pago of 100 with two related documents: a pays 40 as instalment 1, and b carries
            // no ImpPagado as instalment 2. The tests expect b to end fully paid.
            return Xml("Total='0'><cfdi:Complemento><pago10:Pagos><pago10:Pago Monto='100'>"
                + "<pago10:DoctoRelacionado IdDocumento='" + a + "' ImpPagado='40' NumParcialidad='1'/>"
                + "<pago10:DoctoRelacionado IdDocumento='" + b + "' NumParcialidad='2'/></pago10:Pago></pago10:Pagos></cfdi:Complemento>");
        }

        static XmlDocument Egreso(params string[] uuids)
        {
            string rel = "";
            // With no UUIDs, the CfdiRelacionados element is left empty, which is the case
            // CargarEgreso rejects as CRP120-1.
            foreach (string u in uuids) rel += "<cfdi:CfdiRelacionado UUID='" + u + "'/>";
            // A Total of 30 is what gets offset against the related invoice: 100 − 30 leaves 70
            // outstanding.
            return Xml("Total='30'><cfdi:CfdiRelacionados>" + rel + "</cfdi:CfdiRelacionados>");
        }

        [Fact]
        public void CargarPagoGuardaLosConocidosYRegistraLaCarga()
        {
            // The file name carries a's UUID, so the log row written by the load can be found by
            // name alone.
            string a = Factura(), b = Factura(), desconocido = Guid.NewGuid().ToString(), archivo = "pagos" + a + ".txt";
            var c = new Conciliacion { Conexion = Cfd, Usuario = "cobranza", FileNameWithExt = archivo, MsFile = new MemoryStream(new byte[] { 1, 2 }) };
            c.Pagos = new[] {
                new ClassPago { Uuid = a, Parcialidad = 1, MontoPago = 40, FechaPago = "20240115" },
                new ClassPago { Uuid = b, Parcialidad = 1, MontoPago = 100, FechaPago = "20240116" },
                new ClassPago { Uuid = desconocido, Parcialidad = 1, MontoPago = 5, FechaPago = "20240117" } };

            // One unknown UUID is enough for the load to report failure with 1101-1. The two known
            // payments are still stored and listed in UuidsCorrecto in input order.
            Assert.False(c.CargarPago());
            Assert.Equal("1101-1", c.ErrorCodigo);
            Assert.Equal(new[] { a, b }, c.UuidsCorrecto);
            Assert.Contains("UUID: " + desconocido + " - ", c.UuidsError);
            // The stored payment links to its invoice through ppCfdId.
            Assert.Equal(40m, Convert.ToDecimal(Sql(Cfd, "SELECT ppMonto FROM recepcion_pagoPublicado p INNER JOIN recepcion_cfd f ON f.cfdId = p.ppCfdId WHERE f.cfdUUID = @p0", a)));
            Assert.Equal("cobranza", Sql(Cfd, "SELECT bitUsuario FROM recepcion_bitacoraPago WHERE bitNombreArchivo = @p0", archivo));
        }

        [Fact]
        public void CargarCrpAplicaLasParcialidades()
        {
            string a = Factura(), b = Factura();
            var c = new Conciliacion { Conexion = Cfd, XmlDoc = Crp(a, b) };
            // Resultado is passed as the failure message, so a failing load shows its own
            // explanation.
            Assert.True(c.CargarCrp(), c.Resultado);
            // Status codes seen in these tests: 1 untouched, 2 partly paid or offset, 3 settled.
            Assert.Equal("40.00/0.00/60.00/2", Saldo(a));
            Assert.Equal("100.00/0.00/0.00/3", Saldo(b));

            // A Pago with no DoctoRelacionado is refused with CRP110-1.
            c = new Conciliacion { Conexion = Cfd, XmlDoc = Xml("Total='0'><cfdi:Complemento><pago10:Pagos><pago10:Pago Monto='1'/></pago10:Pagos></cfdi:Complemento>") };
            Assert.False(c.CargarCrp());
            Assert.Equal("CRP110-1", c.ErrorCodigo);
        }

        [Fact]
        public void CargarArrCrpAplicaLaLista()
        {
            string a = Factura(), b = Factura();
            // Same amounts as Crp(a, b), given as a list; b's 100 is explicit here, and the
            // balances come out the same.
            var c = new Conciliacion { Conexion = Cfd, DoctosRelacionados = new[] {
                new ClassDoctoRelacionado { IdDocumento = a, NumParcialidad = 1, ImpPagado = 40 },
                new ClassDoctoRelacionado { IdDocumento = b, NumParcialidad = 1, ImpPagado = 100 } } };
            Assert.True(c.CargarArrCrp(), c.Resultado);
            Assert.Equal("40.00/0.00/60.00/2", Saldo(a));
            Assert.Equal("100.00/0.00/0.00/3", Saldo(b));
        }

        [Fact]
        public void CargarEgresoCompensaLaFacturaRelacionada()
        {
            string a = Factura();
            var c = new Conciliacion { Conexion = Cfd, XmlDoc = Egreso(a) };
            Assert.True(c.CargarEgreso(), c.Resultado);
            Assert.Equal("0.00/30.00/70.00/2", Saldo(a));

            // No related invoice gives CRP120-1 and two give CRP120-2, while a single one is
            // accepted above.
            c = new Conciliacion { Conexion = Cfd, XmlDoc = Egreso() };
            Assert.False(c.CargarEgreso());
            Assert.Equal("CRP120-1", c.ErrorCodigo);
            c = new Conciliacion { Conexion = Cfd, XmlDoc = Egreso(a, Factura()) };
            Assert.False(c.CargarEgreso());
            Assert.Equal("CRP120-2", c.ErrorCodigo);
        }

        [Fact]
        public void CargarArrEgresoRepartaElTotal()
        {
            string a = Factura(), b = Factura();
            var rel = new[] { new ClassCfdiRelacionados { CfdiRelacionado = a, Monto = 30 }, new ClassCfdiRelacionados { CfdiRelacionado = b, Monto = 20 } };
            var c = new Conciliacion { Conexion = Cfd, CfdiRelacionados = rel, TotalEgreso = 49 };
            // The Monto values add up to 30 + 20 = 50, which differs from TotalEgreso 49, so the
            // load is refused with CRP130-3. With 50 it passes, and each invoice is offset by its
            // own Monto.
            Assert.False(c.CargarArrEgreso());
            Assert.Equal("CRP130-3", c.ErrorCodigo);

            c = new Conciliacion { Conexion = Cfd, CfdiRelacionados = rel, TotalEgreso = 50 };
            Assert.True(c.CargarArrEgreso(), c.Resultado);
            Assert.Equal("0.00/30.00/70.00/2", Saldo(a));
            Assert.Equal("0.00/20.00/80.00/2", Saldo(b));
        }

        [Fact]
        public void RollBackCrpDeshaceLaCarga()
        {
            string a = Factura(), b = Factura();
            var c = new Conciliacion { Conexion = Cfd, XmlDoc = Crp(a, b) };
            Assert.True(c.CargarCrp(), c.Resultado);
            // RollBackCrp on the same object reverts what CargarCrp applied, returning both
            // invoices to 100 outstanding with status 1.
            Assert.True(c.RollBackCrp(), c.Resultado);
            Assert.Equal("0.00/0.00/100.00/1", Saldo(a));
            Assert.Equal("0.00/0.00/100.00/1", Saldo(b));

            // The second payment of instalment 1 fails; only the stored one is reverted.
            c = new Conciliacion { Conexion = Cfd, DoctosRelacionados = new[] {
                new ClassDoctoRelacionado { IdDocumento = a, NumParcialidad = 1, ImpPagado = 40 },
                new ClassDoctoRelacionado { IdDocumento = a, NumParcialidad = 1, ImpPagado = 50 } } };
            Assert.False(c.CargarArrCrp());
            Assert.Equal("CRP111-4", c.ErrorCodigo);
            Assert.True(c.RollBackCrp(), c.Resultado);
            Assert.Equal("0.00/0.00/100.00/1", Saldo(a));
        }

        [Fact]
        public void RollBackEgresoDeshaceLaCompensacion()
        {
            string a = Factura();
            var c = new Conciliacion { Conexion = Cfd, XmlDoc = Egreso(a) };
            Assert.True(c.CargarEgreso(), c.Resultado);
            // The offset of 30 is undone, so paid, offset and outstanding return to 0/0/100 with
            // status 1.
            Assert.True(c.RollBackEgreso(), c.Resultado);
            Assert.Equal("0.00/0.00/100.00/1", Saldo(a));
        }

        [Fact]
        public void DesbloqueoUsuarioLocalYNube()
        {
            // Runs the same check once against each database. Local picks which one the unblocking
            // acts on, while both connection strings are supplied every time.
            foreach (string cn in new[] { Cfd, Lic })
            {
                string usuario = Guid.NewGuid().ToString();
                // SCOPE_IDENTITY returns the new user's identity, which then keys a permission row
                // created as blocked (1).
                object id = Sql(cn, "INSERT INTO T201_Usuario ([201USUARIO]) VALUES (@p0); SELECT SCOPE_IDENTITY()", usuario);
                Sql(cn, "INSERT INTO T204_UsuarioPermisoRecepcion ([204usuarioId], [204pBloqueado]) VALUES (@p0, 1)", id);
                var c = new Conciliacion { Conexion = Cfd, ConexionLic = Lic, Local = cn == Cfd, Usuario = usuario, UsuarioId = id.ToString() };
                Assert.True(c.DesbloqueoUsuario(), c.Resultado);
                // The flag read back must be false, meaning unblocked, in the database that Local
                // chose.
                Assert.False(Convert.ToBoolean(Sql(cn, "SELECT [204pBloqueado] FROM T204_UsuarioPermisoRecepcion WHERE [204usuarioId] = @p0", id)));
            }
        }

        [Fact]
        public void InsBitacoraGuardaNombreUsuarioYBytes()
        {
            string archivo = Guid.NewGuid() + ".xml";
            // The four bytes form a tiny XML text; the log must hold them byte for byte.
            var c = new Conciliacion { Conexion = Cfd, Usuario = "cobranza", FileNameWithExt = archivo, MsFile = new MemoryStream(new byte[] { 60, 97, 47, 62 }) };
            Assert.True(c.InsBitacora(), c.Resultado);
            Assert.Equal(new byte[] { 60, 97, 47, 62 }, (byte[])Sql(Cfd, "SELECT bitArchivo FROM recepcion_bitacoraPago WHERE bitNombreArchivo = @p0 AND bitUsuario = 'cobranza'", archivo));
        }
    }
}
