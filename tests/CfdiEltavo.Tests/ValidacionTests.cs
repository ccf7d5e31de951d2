/*
 * Drives Eltavo's full validation and the per-complement validators on XML samples from the Datos
 * folder beside the test binaries. It also covers the original-chain XSLT, the SAT status and
 * blacklist queries, and namespace cleanup. Rule tests go through Regla: the sample must pass
 * unchanged, and one text substitution must produce a named rejection ID. Samples are deserialized
 * with XmlSerializer into the Comprobante classes, and complements reach the validators as raw XML
 * found by local name. Tests that query services first append records under $SERVICES_RECORDS, so
 * the answers they expect are on record before the query.
 */
using System;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Xml;
using System.Xml.Serialization;
using CfdiEltavo.Clases;
using CfdiEltavo.Clases.Comprobante33;
using CfdiEltavo.Clases.Complementos.ComercioExterior.Version10;
using CfdiEltavo.Clases.Complementos.ComercioExterior.Version11;
using CfdiEltavo.Clases.Complementos.ECC.Version12;
using CfdiEltavo.Clases.Complementos.INE.Version11;
using CfdiEltavo.Clases.Complementos.Nomina.Version12;
using CfdiEltavo.Clases.Complementos.Pagos.Version10;
using Xunit;

namespace CfdiEltavo.Tests
{
    // Runs against the service stand-ins of stubs/Services on 127.0.0.1:18080 (licence, SAT status,
    // blacklist; addresses in App.config), whose record folder is $SERVICES_RECORDS, and the SQL Server
    // stand-in (appSetting "cadena"), both started by run-tests.sh.
    // Datos/cfdi33.xml is sealed with a test CSD made with openssl: a CA key whose subject carries
    // x500UniqueIdentifier=SAT970701NN3 signed a 1024-bit CSD for EPR010203AB4 (OU=Sucursal 1, serial
    // 0x3330303031303030303030343030303030303031 = 30001000000400000001); Sello is the SHA-256 RSA
    // signature of the cadena original that Estilos/2017/cfdv33.xslt gives.
    public class ValidacionTests
    {
        internal static string Bin => AppDomain.CurrentDomain.BaseDirectory;
        internal static string Cadena => ConfigurationManager.AppSettings["cadena"];
        internal static string Datos(string archivo) => File.ReadAllText(Path.Combine(Bin, "Datos", archivo));

        /// <summary>
        /// XML of a different shape than T makes Deserialize throw, which fails the test.
        /// </summary>
        static T Lee<T>(string xml) => (T)new XmlSerializer(typeof(T)).Deserialize(new StringReader(xml));

        /// <summary>
        /// Searches every Complemento's Any elements in order and returns the first with the given
        /// local name, whatever its prefix or namespace. First throws when there is none.
        /// </summary>
        static string Complemento(Comprobante cfdi, string nombre) =>
            cfdi.Complemento.SelectMany(c => c.Any).First(e => e.LocalName == nombre).OuterXml;

        static XmlDocument Documento(string xml)
        {
            var doc = new XmlDocument();
            doc.LoadXml(xml);
            return doc;
        }

        /// <summary>
        /// Appends rather than overwrites, so records from earlier tests and runs stay in the file.
        /// </summary>
        static void Registro(string archivo, string texto) =>
            File.AppendAllText(Path.Combine(Environment.GetEnvironmentVariable("SERVICES_RECORDS"), archivo), texto);

        [Fact]
        public void ComprobanteValidarTerminaEnLaLicencia()
        {
            var e = new Eltavo
            {
                Xml = Documento(Datos("cfdi33.xml")), Licencia = "LIC-1", AppId = "7",
                PathEsquema = Path.Combine(Bin, "Esquemas") + "/", PathEstilos = Path.Combine(Bin, "Estilos") + "/"
            };

            // The sample gets through the earlier checks and stops at the licence: rejected with
            // 401-2 and status 2, with row 2 of ArrValidacion holding "0" and "-1".
            Assert.False(e.Comprobante_Validar());
            Assert.Equal("401-2", e.RechazoId);
            Assert.Equal("2", e.EstatusId);
            Assert.Contains("CPR040506CD7", e.Resultado);
            Assert.Equal("0", e.ArrValidacion[2, 0]);
            Assert.Equal("-1", e.ArrValidacion[2, 1]);
            Assert.Equal("6F1A3C2E-8B4D-4E5F-9A01-23456789ABCD", e.Uuid);
            // Worked from the sample: emitter and receiver RFCs, the total 116.00 written with 10
            // integer digits and 6 decimals (0000000116.000000), and the stamp's UUID.
            Assert.Equal("?re=EPR010203AB4&rr=CPR040506CD7&tt=0000000116.000000&id=6F1A3C2E-8B4D-4E5F-9A01-23456789ABCD", e.QR);

            // A CFDI 3.0 reads its own stamp, and a CFD 2.2 without a Complemento adds no schema.
            string cuerpo = " fecha=\"2011-05-10T10:00:00\" total=\"116.00\" tipoDeComprobante=\"ingreso\"><{0}:Emisor rfc=\"EPR010203AB4\"/>"
                + "<{0}:Receptor rfc=\"CPR040506CD7\"/><{0}:Conceptos/><{0}:Impuestos/>{1}</{0}:Comprobante>";
            // {0} is the namespace prefix and {1} the optional Complemento, so both older versions
            // share one body; here the stamp sits inside cfdi:Complemento.
            e.Xml = Documento("<cfdi:Comprobante xmlns:cfdi=\"http://www.sat.gob.mx/cfd/3\" version=\"3.0\"" + string.Format(cuerpo, "cfdi",
                "<cfdi:Complemento><tfd:TimbreFiscalDigital xmlns:tfd=\"http://www.sat.gob.mx/TimbreFiscalDigital\" UUID=\"0A1B2C3D-4E5F-6071-8293-A4B5C6D7E8F9\" FechaTimbrado=\"2011-05-10T10:05:00\"/></cfdi:Complemento>"));
            Assert.False(e.Comprobante_Validar());
            Assert.Equal("401-2", e.RechazoId);
            Assert.Equal("0A1B2C3D-4E5F-6071-8293-A4B5C6D7E8F9", e.Uuid);
            // An empty {1} gives a voucher with no Complemento at all.
            e.Xml = Documento("<ns:Comprobante xmlns:ns=\"http://www.sat.gob.mx/cfd/2\" version=\"2.2\"" + string.Format(cuerpo, "ns", ""));
            Assert.False(e.Comprobante_Validar());
            Assert.Equal("401-2", e.RechazoId);
            // AgregaEsquemaXSD must still succeed on this last document.
            Assert.True(e.AgregaEsquemaXSD(), e.Resultado);

            // A CFDI 3.3 not stamped yet (no Complemento) is read and reaches the licence check as well.
            e.Xml = Documento(Regex.Replace(Datos("cfdi33.xml"), "<cfdi:Complemento>.*</cfdi:Complemento>", "", RegexOptions.Singleline));
            Assert.False(e.Comprobante_Validar());
            Assert.Contains("CPR040506CD7", e.Resultado);
        }

        [Fact]
        public void Esquema33AceptaCfdiRelacionadosYConfirmacion()
        {
            // With no ValidationEventHandler set, a schema error throws while reading. The empty
            // loop therefore reads to the end, and any violation fails the test.
            var opciones = new XmlReaderSettings { ValidationType = ValidationType.Schema };
            opciones.Schemas.Add(null, Path.Combine(Bin, "Esquemas", "2017", "cfdv33.xsd"));
            // Adds the optional Confirmacion attribute, and a CfdiRelacionados block placed just
            // before Emisor.
            string xml = Datos("cfdi33.xml").Replace(" LugarExpedicion=", " Confirmacion=\"ECVH1\" LugarExpedicion=").Replace("<cfdi:Emisor",
                "<cfdi:CfdiRelacionados TipoRelacion=\"01\"><cfdi:CfdiRelacionado UUID=\"0A1B2C3D-4E5F-6071-8293-A4B5C6D7E8F9\"/></cfdi:CfdiRelacionados><cfdi:Emisor");
            using (var lector = XmlReader.Create(new StringReader(xml), opciones))
                while (lector.Read()) { }
        }

        // The validator passes the data file as it is ("" is returned for true) and gives rechazoId once
        // the text bueno is replaced with roto.
        static void Regla(string archivo, string bueno, string roto, string rechazoId, Func<Comprobante, string> valida)
        {
            Assert.Equal("", valida(Lee<Comprobante>(Datos(archivo))));
            Assert.Equal(rechazoId, valida(Lee<Comprobante>(Datos(archivo).Replace(bueno, roto))));
        }

        static string Cfd33(Comprobante cfdi)
        {
            // The validator reads the voucher through the comprobante33 field of a CFDI wrapper.
            var v = new ValidacionesCfdi33 { CFDI = new CFDI { comprobante33 = cfdi } };
            return v.ValidarCfd33() ? "" : v.RechazoId;
        }

        [Fact]
        public void ValidarCfd33RechazaTotalEImpuesto()
        {
            // With a 100.00 subtotal and 16.00 of tax, a Total of 117.00 no longer adds up and
            // yields 331500-3.
            Regla("cfdi33.xml", "Total=\"116.00\"", "Total=\"117.00\"", "331500-3", Cfd33);
            // The trailing closing tags and their indentation pick one Importe out of the several
            // 16.00 values in the sample; 15.00 there gives 333000-2.
            Regla("cfdi33.xml", "Importe=\"16.00\"/>\n        </cfdi:Traslados>\n      </cfdi:Impuestos>",
                "Importe=\"15.00\"/>\n        </cfdi:Traslados>\n      </cfdi:Impuestos>", "333000-2", Cfd33);
            // NumRegIdTrib only goes with the foreign RFC, and a customs number's year is one of the last ten.
            Regla("cfdi33.xml", " UsoCFDI=", " ResidenciaFiscal=\"USA\" NumRegIdTrib=\"123456789\" UsoCFDI=", "332000-1", Cfd33);
            // The customs number goes into the concept right after its taxes; this one is refused
            // with 333100-2.
            Regla("cfdi33.xml", "</cfdi:Impuestos>\n    </cfdi:Concepto>",
                "</cfdi:Impuestos>\n      <cfdi:InformacionAduanera NumeroPedimento=\"99  47  3807  8003832\"/>\n    </cfdi:Concepto>", "333100-2", Cfd33);
        }

        [Fact]
        public void ComercioExterior10ConsultaLosCatalogosDeLaBase()
        {
            // This validator reads its catalogues from the database given in sqlConexion.
            var v = new ValComercioExt10 { sqlConexion = Cadena };
            var cfdi = Lee<Clases.Comprobante32.Comprobante>(Datos("cce10.xml"));
            // A 3.2 voucher keeps its complements in one Any array, and the first element is the
            // ComercioExterior complement.
            string cce = cfdi.Complemento.Any[0].OuterXml;
            Assert.True(v.ValidarComExt(cfdi, cce), v.Resultado);

            // Changing the emitter's municipality to 016 makes the catalogue check fail with
            // CCE160-3.
            cfdi.Emisor.DomicilioFiscal.municipio = "016";
            Assert.False(v.ValidarComExt(cfdi, cce));
            Assert.Equal("CCE160-3", v.RechazoId);

            // Without CantidadAduana the concept's own quantity is checked, and a whole number is well formed.
            cfdi = Lee<Clases.Comprobante32.Comprobante>(Datos("cce10.xml").Replace(" CantidadAduana=\"10\" UnidadAduana=\"06\" ValorUnitarioAduana=\"20.00\"", ""));
            // The three customs attributes were removed together, so the concept's own quantity
            // and unit value are the ones checked.
            Assert.True(v.ValidarComExt(cfdi, cfdi.Complemento.Any[0].OuterXml), v.Resultado);
        }

        [Fact]
        public void ComercioExterior11ConsultaLosCatalogosDeArchivo()
        {
            Regla("cce11.xml", "Municipio=\"015\"", "Municipio=\"016\"", "CCE210-4", c =>
            {
                // Catalogues come from files under Catalogos in the binaries folder, not from the
                // database.
                var v = new ValComercioExt11 { Complemento = Complemento(c, "ComercioExterior"), PathCatalogos = Bin + "\\Catalogos\\" };
                return v.ValidarComExt11_33(c) ? "" : v.RechazoId;
            });
        }

        [Fact]
        public void Nomina12SumaLasPercepciones()
        {
            // Lowering TotalGravado to 900.00 leaves it out of line with the 1000.00 of taxed
            // perceptions, giving Nomina320-4.
            Regla("nomina12.xml", "TotalGravado=\"1000.00\"", "TotalGravado=\"900.00\"", "Nomina320-4", c =>
            {
                var v = new ValNomina12 { Cfd33 = c, Complemento = Complemento(c, "Nomina") };
                return v.ValidarNom12_33() ? "" : v.RechazoId;
            });

            // A final settlement holds ordinary salary beside a severance perception, each with its own total.
            var cfdi = Lee<Comprobante>(Datos("nomina12.xml").Replace("SubTotal=\"1000.00\"", "SubTotal=\"1500.00\"").Replace("Total=\"900.00\"", "Total=\"1400.00\"")
                .Replace("ValorUnitario=\"1000.00\" Importe=\"1000.00\"", "ValorUnitario=\"1500.00\" Importe=\"1500.00\"").Replace("TotalPercepciones=\"1000.00\"", "TotalPercepciones=\"1500.00\"")
                .Replace("TotalGravado=\"1000.00\"", "TotalSeparacionIndemnizacion=\"500.00\" TotalGravado=\"1500.00\"")
                .Replace("</nomina12:Percepciones>", "<nomina12:Percepcion TipoPercepcion=\"025\" Clave=\"025\" Concepto=\"Indemnizacion\" ImporteGravado=\"500.00\" ImporteExento=\"0.00\"/>"
                    + "<nomina12:SeparacionIndemnizacion TotalPagado=\"500.00\" NumAñosServicio=\"4\" UltimoSueldoMensOrd=\"2000.00\" IngresoAcumulable=\"500.00\" IngresoNoAcumulable=\"0.00\"/></nomina12:Percepciones>"));
            // The edited sample adds 500 consistently. Subtotal goes 1000→1500, total 900→1400,
            // the concept and TotalPercepciones become 1500, and taxed amounts become 1000 + 500 =
            // 1500. The severance total of 500 matches both the new perception and
            // SeparacionIndemnizacion's TotalPagado.
            var nomina = new ValNomina12 { Cfd33 = cfdi, Complemento = Complemento(cfdi, "Nomina") };
            Assert.True(nomina.ValidarNom12_33(), nomina.Resultado);
        }

        [Fact]
        public void Pagos10ComparaElSaldoInsoluto()
        {
            // Declaring 10.00 still unpaid where the sample leaves 0.00 gives CRP290-3.
            Regla("pagos10.xml", "ImpSaldoInsoluto=\"0.00\"", "ImpSaldoInsoluto=\"10.00\"", "CRP290-3", c =>
            {
                var v = new ValPagos10 { Cfd33 = c, Complemento = Complemento(c, "Pagos") };
                return v.ValidarPagos10() ? "" : v.RechazoId;
            });

            // Taxes with transfers and no withholdings are well formed.
            var cfdi = Lee<Comprobante>(Datos("pagos10.xml").Replace("</pago10:Pago>", "<pago10:Impuestos TotalImpuestosTrasladados=\"16.00\">"
                + "<pago10:Traslados><pago10:Traslado Impuesto=\"002\" TipoFactor=\"Tasa\" TasaOCuota=\"0.160000\" Importe=\"16.00\"/></pago10:Traslados></pago10:Impuestos></pago10:Pago>"));
            // The sample plus a Pago-level Impuestos block, with one 0.16 transfer of 16.00 and a
            // matching total, must validate.
            var pagos = new ValPagos10 { Cfd33 = cfdi, Complemento = Complemento(cfdi, "Pagos") };
            Assert.True(pagos.ValidarPagos10(), pagos.Resultado);
        }

        [Fact]
        public void Ine11PideElTipoDeComiteEnProcesoOrdinario()
        {
            // Removing TipoComite together with its leading space leaves the attribute list well
            // formed and gives INE110-1.
            Regla("ine11.xml", " TipoComite=\"Ejecutivo Estatal\"", "", "INE110-1", c =>
            {
                var v = new ValINE11 { Cfd33 = c, Complemento = Complemento(c, "INE") };
                return v.ValidarINE11() ? "" : v.RechazoId;
            });
        }

        [Fact]
        public void Ecc12SumaElTotal()
        {
            // A Total of 465.00 instead of 464.00 gives ECC130-2.
            Regla("ecc12.xml", "Total=\"464.00\"", "Total=\"465.00\"", "ECC130-2", c =>
            {
                var v = new ValEcc12 { Complemento = Complemento(c, "EstadoDeCuentaCombustible") };
                return v.ValidarECc12(c) ? "" : v.RechazoId;
            });
        }

        [Fact]
        public void GeneraCadenaOriginalConElXslt()
        {
            // Version "3.3" selects the stylesheet under Estilos, and the chain comes back in co.
            Assert.True(new Eltavo().generaCadenaOriginal("3.3", Datos("cfdi33.xml"), Path.Combine(Bin, "Estilos") + "/", out string co));
            // Fields are joined by single pipes and wrapped in double pipes at both ends, in the
            // order the stylesheet emits them.
            Assert.Equal("||3.3|A|1|2019-05-10T10:00:00|03|30001000000400000001|100.00|MXN|116.00|I|PUE|06600|EPR010203AB4|"
                + "EMPRESA DE PRUEBA SA DE CV|601|CPR040506CD7|CLIENTE DE PRUEBA SA DE CV|G03|84111506|1|E48|Servicio de prueba|"
                + "100.00|100.00|100.00|002|Tasa|0.160000|16.00|16.00|002|Tasa|0.160000|16.00||", co);
        }

        [Fact]
        public void ValidaVigenciaSatPreguntaAlSat()
        {
            // Two UUIDs recorded with their SAT status, one per line as uuid|status.
            Registro("sat-uuids.txt", "11111111-2222-3333-4444-555555555555|Vigente\n66666666-7777-8888-9999-000000000000|Cancelado\n");
            var e = new Eltavo();
            Assert.True(e.validaVigenciaSat("EPR010203AB4", "CPR040506CD7", "116.00", "11111111-2222-3333-4444-555555555555", "3.3"));
            Assert.Contains("Vigente", e.Resultado);
            Assert.False(e.validaVigenciaSat("EPR010203AB4", "CPR040506CD7", "116.00", "66666666-7777-8888-9999-000000000000", "3.3"));
            // The cancelled UUID makes the check return false with 2401-1.
            Assert.Equal("2401-1", e.RechazoId);
        }

        [Fact]
        public void ValidaListaNegraRechazaElDefinitivo()
        {
            // A login for the blacklist service, recorded as user|password before any query.
            Registro("listanegra-usuarios.txt", "consulta|secreto\n");
            // Fields are RFC, status, name and two publication dates; the first date comes back as
            // satPubDate.
            Registro("listanegra-rfcs.txt", "FAN010101AB1|Definitivo|EMPRESA FANTASMA SA|2019-01-10|2019-01-15\n");
            var e = new Eltavo();
            Assert.False(e.validaListaNegra("FAN010101AB1"));
            Assert.Equal("Definitivo", e.EstatusListasNegras);
            // Definitivo status rejects with LN100-1000, while an RFC not on the list reads as
            // Confiable.
            Assert.Equal("LN100-1000", e.RechazoId);
            Assert.Equal("2019-01-10", e.RegistroListasNegras.listRecords[0].satPubDate);

            Assert.True(e.validaListaNegra("EPR010203AB4"));
            Assert.Equal("Confiable", e.EstatusListasNegras);

            // Each login frees its connection: more logins than Mono's two per host leave one for the query.
            for (int i = 0; i < 3; i++) Assert.True(new ListaNegraSAT().obtenerTokenApi());
            Assert.True(e.validaListaNegra("EPR010203AB4"));
            Assert.Equal("Confiable", e.EstatusListasNegras);
        }

        [Fact]
        public void LimpiaNsQuitaLosEspaciosDeNombresAjenos()
        {
            // Declares a foreign namespace and adds its pair to schemaLocation beside the SAT
            // schema.
            string xml = Datos("cfdi33.xml").Replace("xmlns:xsi=", "xmlns:otro=\"http://ejemplo.com/otro\" xmlns:xsi=")
                .Replace("cfdv33.xsd\"", "cfdv33.xsd http://ejemplo.com/otro http://ejemplo.com/otro.xsd\"");
            var e = new Eltavo { Xml = Documento(xml) };
            // Takes the text by ref and returns the cleaned text; the asserts check only the
            // return value.
            string limpio = e.LimpiaNS(ref xml);
            Assert.DoesNotContain("xmlns:otro", limpio);
            Assert.DoesNotContain("otro.xsd", limpio);
            Assert.Contains("http://www.sat.gob.mx/sitio_internet/cfd/3/cfdv33.xsd", limpio);
        }
    }
}
