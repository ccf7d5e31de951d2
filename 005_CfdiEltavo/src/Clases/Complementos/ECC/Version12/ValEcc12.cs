/*
 * Reads the fuel account statement 1.2 complement from the XML string in Complemento and checks it
 * against the CFDI 3.3 comprobante passed to ValidarECc12. The caller sets Complemento first, then
 * calls ValidarECc12, which deserializes the string and runs the version, concept and totals
 * checks in that order, stopping at the first false. Each check writes its own ErrorCode and
 * ErrorMetodo before testing, so after a false result they name the step that ran last, while
 * Resultado and RechazoId are written only on failure. Tolerances and rounding come from the
 * Funciones helper, driven by the decimal counts Decimales reads from the parsed values.
 */
using System;
using System.IO;
using System.Text;
using System.Xml;
using System.Xml.Serialization;

namespace CfdiEltavo.Clases.Complementos.ECC.Version12
{
    /// <summary>
    /// Valida el complemento Estado de cuenta de combustibles 1.2 de un CFDI 3.3: la version del
    /// comprobante, el importe de cada concepto y los atributos SubTotal y Total. Se detiene en la
    /// primera regla que falla y deja su mensaje en Resultado y su clave en RechazoId.
    /// </summary>
    public class ValEcc12
    {
        private string _strResultado = string.Empty;
        private string _strRechazoId = string.Empty;
        private string _strErrorCode = string.Empty;
        private string _strErrorMetodo = string.Empty;
        private string _strComplemento = string.Empty;
        /// <summary>
        /// Replaced by the comprobante argument on each ValidarECc12 call; validarVersion reads it.
        /// </summary>
        private CfdiEltavo.Clases.Comprobante33.Comprobante cfd33 = new Comprobante33.Comprobante();
        private Funciones f = new Funciones();

        public CfdiEltavo.Clases.Comprobante33.Comprobante Cfd33
        {
            get { return cfd33; }
            set { cfd33 = value; }
        }
        public string Complemento
        {
            get { return _strComplemento; }
            set { _strComplemento = value; }
        }
        public string Resultado { get { return _strResultado; } }
        public string RechazoId { get { return _strRechazoId; } }
        public string ErrorCode { get { return _strErrorCode; } }
        public string ErrorMetodo { get { return _strErrorMetodo; } }

        public bool ValidarECc12(CfdiEltavo.Clases.Comprobante33.Comprobante comprobante)
        {
            _strErrorCode = "ECC100";
            _strErrorMetodo = "ValidarECc12";
            try
            {
                cfd33 = comprobante;
                XmlTextReader reader = new XmlTextReader(new MemoryStream(Encoding.UTF8.GetBytes(_strComplemento)));
                // With no resolver, DTDs or external entities referenced by the complement are not
                // fetched.
                reader.XmlResolver = null;
                // Invalid XML, another root element or namespace, or a value that does not parse
                // as decimal makes Deserialize throw, reported below as ECC100-9000.
                EstadoDeCuentaCombustible ecc = (EstadoDeCuentaCombustible)new XmlSerializer(typeof(EstadoDeCuentaCombustible)).Deserialize(reader);

                if (!validarVersion())
                    return false;
                if (!validarConceptos(ecc))
                    return false;
                if (!validarTotales(ecc))
                    return false;
                return true;
            }
            catch (Exception ex)
            {
                // Exceptions from later steps land here too: a missing Conceptos wrapper leaves
                // the array null and the Length access throws. ErrorCode then still names the step
                // that was running, such as ECC120.
                _strRechazoId = "ECC100-9000";
                // The message loses apostrophes and slashes and becomes one line; the inner
                // exception, which for XmlSerializer errors carries the underlying parse error, is
                // appended after <br>.
                _strResultado = ex.Message.Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                return false;
            }
        }

        private bool validarVersion()
        {
            _strErrorCode = "ECC110";
            _strErrorMetodo = "validarVersion";
            // Plain string comparison, so "3.30" or " 3.3" fails.
            if (cfd33.Version != "3.3")
            {
                _strResultado = "La Version del Comprobante debe ser la Version 3.3 cuando este contiene el Complemento Estado de Cuenta de Combustibles 1.2";
                _strRechazoId = "ECC110-1";
                return false;
            }
            return true;
        }

        /// <summary>
        /// El Importe de cada concepto es Cantidad por ValorUnitario, dentro de los limites de
        /// redondeo que dan los decimales de cada atributo (como en los conceptos del CFDI 3.3).
        /// </summary>
        private bool validarConceptos(EstadoDeCuentaCombustible ecc)
        {
            _strErrorCode = "ECC120";
            _strErrorMetodo = "validarConceptos";
            for (int i = 0; i < ecc.Conceptos.Length; i++)
            {
                EstadoDeCuentaCombustibleConcepto concepto = ecc.Conceptos[i];
                // The limits come from Funciones with the negated decimal count of each attribute;
                // for Cantidad 2.000, ValorUnitario 15.50 and Importe 31.00 the arguments after
                // the two values are -3, -2 and -2.
                decimal decInferior = f.getLimiteInferior(concepto.Cantidad, concepto.ValorUnitario, -Decimales(concepto.Cantidad), -Decimales(concepto.ValorUnitario), -Decimales(concepto.Importe));
                decimal decSuperior = f.getLimiteSuperior(concepto.Cantidad, concepto.ValorUnitario, -Decimales(concepto.Cantidad), -Decimales(concepto.ValorUnitario), -Decimales(concepto.Importe));
                // Both limits are inclusive; the reported concept number is one-based.
                if (concepto.Importe < decInferior || concepto.Importe > decSuperior)
                {
                    _strResultado = "El Importe " + concepto.Importe + " del concepto numero " + (i + 1) + " no es igual a Cantidad por ValorUnitario (entre " + decInferior + " y " + decSuperior + ")";
                    _strRechazoId = "ECC120-1";
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// SubTotal es la suma de los importes de los conceptos y Total es SubTotal mas los
        /// importes trasladados, redondeadas a los decimales del atributo.
        /// </summary>
        private bool validarTotales(EstadoDeCuentaCombustible ecc)
        {
            _strErrorCode = "ECC130";
            _strErrorMetodo = "validarTotales";
            decimal decSubTotal = 0;
            decimal decTraslados = 0;
            foreach (EstadoDeCuentaCombustibleConcepto concepto in ecc.Conceptos)
            {
                decSubTotal += concepto.Importe;
                if (concepto.Traslados != null)
                {
                    foreach (EstadoDeCuentaCombustibleConceptoTraslado traslado in concepto.Traslados)
                        decTraslados += traslado.Importe;
                }
            }
            // The computed sum is rounded to the decimals written in SubTotal before an exact
            // comparison, and decimal equality ignores trailing zeros. With importes 100.00 and
            // 50.50 the sum is 150.50, and a SubTotal of 150.50 is compared with
            // f.getRedondeo(150.50, 2).
            if (ecc.SubTotal != f.getRedondeo(decSubTotal, Decimales(ecc.SubTotal)))
            {
                _strResultado = "El atributo SubTotal " + ecc.SubTotal + " debe ser igual a la suma de los importes de los conceptos " + decSubTotal;
                _strRechazoId = "ECC130-1";
                return false;
            }
            // Total is built from the declared SubTotal, not the computed sum, plus all
            // transferred amounts; with SubTotal 150.50 and one traslado of 24.08, Total is
            // compared with f.getRedondeo(174.58, Decimales(Total)).
            if (ecc.Total != f.getRedondeo(ecc.SubTotal + decTraslados, Decimales(ecc.Total)))
            {
                _strResultado = "El atributo Total " + ecc.Total + " debe ser igual al SubTotal mas los importes trasladados " + (ecc.SubTotal + decTraslados);
                _strRechazoId = "ECC130-2";
                return false;
            }
            return true;
        }

        // Decimales con que viene escrito el valor en el XML.
        private static int Decimales(decimal valor)
        {
            // The fourth element of decimal.GetBits holds the scale in bits 16 to 23, so 31.00
            // parsed from the XML gives 2 and 31 gives 0.
            return (decimal.GetBits(valor)[3] >> 16) & 0xFF;
        }
    }
}
