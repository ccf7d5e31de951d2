/*
 * Checks DataAccess lookups of SAT certificates, folio ranges and stored vouchers, plus the SAT
 * catalogue queries, against the database named by the "cadena" setting.
 * ListasDelSatYComprobantesGuardados seeds rows under a fresh RFC, so its expectations hold
 * however much data earlier runs left behind. It checks that each lookup returns true both when it
 * finds rows and when it finds none. CatalogosDelSat counts the rows each catalogue query returns
 * for fixed keys.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using Xunit;

namespace CfdiEltavo.Tests
{
    // sp_dllValidacion of CfdRecepcionDoc (004_dataBase/sql) through 005's DataAccess, on the SQL Server stand-in.
    public class DataAccessTests
    {
        static readonly string Cadena = ValidacionTests.Cadena;

        static void Sql(string sql, params object[] valores)
        {
            using (var con = new SqlConnection(Cadena))
            using (var cmd = new SqlCommand(sql, con))
            {
                for (int i = 0; i < valores.Length; i++) cmd.Parameters.AddWithValue("@p" + i, valores[i]);
                con.Open();
                cmd.ExecuteNonQuery();
            }
        }

        [Fact]
        public void ListasDelSatYComprobantesGuardados()
        {
            // "PRU" plus nine upper-case hex digits gives a 12-character RFC unique to this run.
            string rfc = "PRU" + Guid.NewGuid().ToString("N").Substring(0, 9).ToUpper();
            string uuid = Guid.NewGuid().ToString().ToUpper();
            Sql("INSERT INTO sat_Certificados (rfc, no_Serie, fec_inicial_cert, fec_final_cert) VALUES (@p0, '30001000000400000001', '20170101', '20270101')", rfc);
            Sql("INSERT INTO T103_Folios ([103rfc], [103serie], [103noAprobacion], [103anoAprobacion], [103folioInicial], [103folioFinal]) VALUES (@p0, 'A', '123', '2009', 1, 500)", rfc);
            Sql("INSERT INTO recepcion_cfd (cfdUUID, cfdSerie, cfdFolio, cfdEmisorRfc, cfdFecha) VALUES (@p0, 'A', '7', @p1, '20190510')", uuid, rfc);
            var da = new DataAccess();

            // da.Error becomes the failure message when the lookup itself fails.
            Assert.True(da.Certificados(rfc, "30001000000400000001", Cadena, "", out DataTable dt), da.Error);
            Assert.Equal(new DateTime(2027, 1, 1), DateTime.Parse(dt.Rows[0]["fec_final_cert"].ToString()));
            // A serial that is not on record is not an error: the call returns true with an empty
            // table.
            Assert.True(da.Certificados(rfc, "30001000000400000002", Cadena, "", out dt));
            Assert.Empty(dt.Rows);

            Assert.True(da.Folios(rfc, Cadena, "", out dt), da.Error);
            // Columns come back under their bracketed names; this joins series, approval number,
            // approval year and final folio exactly as inserted.
            Assert.Equal("A|123|2009|500", dt.Rows[0]["103serie"] + "|" + dt.Rows[0]["103noAprobacion"] + "|" + dt.Rows[0]["103anoAprobacion"] + "|" + dt.Rows[0]["103folioFinal"]);

            Assert.True(da.buscarCfdi(uuid, Cadena, "", out dt), da.Error);
            Assert.Single(dt.Rows);
            Assert.True(da.buscarCfdi(Guid.NewGuid().ToString(), Cadena, "", out dt));
            Assert.Empty(dt.Rows);

            // Looked up by series, folio and issuer RFC; folio "8" matches nothing, so the table
            // is empty.
            Assert.True(da.buscarCfd("A", "7", rfc, Cadena, "", out dt), da.Error);
            Assert.Single(dt.Rows);
            Assert.True(da.buscarCfd("A", "8", rfc, Cadena, "", out dt));
            Assert.Empty(dt.Rows);
        }

        [Fact]
        public void CatalogosDelSat()
        {
            var da = new DataAccess();
            var dt = new DataTable();
            // Asserts the call succeeded, takes its row count and swaps in a new table, so each
            // count covers only the call just made.
            int Filas(bool ok) { Assert.True(ok, da.Error); int n = dt.Rows.Count; dt = new DataTable(); return n; }

            Assert.Equal(10, Filas(da.getMetodoPago(Cadena, ref dt)));
            Assert.Equal(1, Filas(da.getPais(Cadena, "USA", ref dt)));
            Assert.Equal(1, Filas(da.getEstado(Cadena, "CMX", "MEX", ref dt)));
            Assert.Equal(2, Filas(da.getEstadoPais(Cadena, "USA", ref dt)));
            Assert.Equal(1, Filas(da.getMunicipio(Cadena, "039", "JAL", ref dt)));
            Assert.Equal(1, Filas(da.getLocalidad(Cadena, "01", "CMX", ref dt)));
            Assert.Equal(1, Filas(da.getColonia(Cadena, "0001", "44100", ref dt)));
            Assert.Equal(1, Filas(da.getCp(Cadena, "06600", "CMX", "015", "01", ref dt)));
            // This combination of keys matches no postal code, so success comes with zero rows.
            Assert.Equal(0, Filas(da.getCp(Cadena, "64000", "JAL", "039", "07", ref dt)));
            Assert.Equal(1, Filas(da.getUnidadMedida(Cadena, "06", ref dt)));
        }
    }
}
