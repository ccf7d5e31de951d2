/*
 * Checks a payments complement, version 1.0, against the version 3.3 comprobante that carries it.
 * ValidarPagos10 deserializes the Complemento XML text into a Pagos object and checks the
 * comprobante-level rules against Cfd33. It then walks each Pago, its DoctoRelacionado nodes and
 * its Impuestos nodes, and stops at the first rule that fails. Every check writes ErrorCode and
 * ErrorMetodo when it starts, and on failure sets RechazoId and Resultado, which the caller reads
 * after a false return. Per-payment totals are reset for each Pago, filled by the related-document
 * checks and then compared by ValidarMontoP, so the call order matters.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml;
using System.Xml.Serialization;

namespace CfdiEltavo.Clases.Complementos.Pagos.Version10
{

    /// <summary>
    /// Holds both the input (Cfd33, Complemento) and the outcome (RechazoId, Resultado, ErrorCode,
    /// ErrorMetodo) of one validation run. All checks share its fields, so one instance should not
    /// run two validations at the same time.
    /// </summary>
    internal class ValPagos10
    {
        /// <summary>
        /// Message for the last failure. It holds either a fixed Spanish rule text or a cleaned
        /// exception message. It is not cleared at the start of a run, so it is only meaningful
        /// after a false return.
        /// </summary>
        private string _strResultado = string.Empty;
        private string _sqlConexion = string.Empty;
        private string _strRechazoId = string.Empty;
        private string _strErrorCode = string.Empty;
        private string _strErrorMetodo = string.Empty;
        private string _strComplemento = string.Empty;
        private string _versionCfd = string.Empty;
        /// <summary>
        /// The comprobante whose header, concepts and complements the type-specific rules inspect.
        /// It starts as an empty instance, so callers assign the parsed comprobante through Cfd33
        /// before calling ValidarPagos10.
        /// </summary>
        private CfdiEltavo.Clases.Comprobante33.Comprobante cfd33 = new Comprobante33.Comprobante();
        /// <summary>
        /// Per-payment flag set by validarDoctoRelacionado when a Pago has more than one
        /// DoctoRelacionado. ValidarImpPagado reads it to require ImpPagado on every document.
        /// </summary>
        private bool _boolMulDoctoRel = false;
        /// <summary>
        /// Monto of the current Pago, copied in by validarDoctoRelacionado. ValidarImpSaldoInsoluto
        /// uses it when a document has no ImpPagado of its own.
        /// </summary>
        private decimal _decMonto = 0;
        /// <summary>
        /// Running sum of ImpPagado across the current Pago's documents, converted into MonedaP
        /// where TipoCambioDR is present. ValidarMontoP requires it to be no greater than Monto.
        /// </summary>
        private decimal _decImpPagado = 0;
        /// <summary>
        /// Output slots that every getTotalDecimales call fills by ref. intMonto receives the
        /// counted decimal digits and intMoneda the currency's allowed digits. The failure messages
        /// then quote intMoneda.
        /// </summary>
        int intMonto = 0;
        int intMoneda = 0;
        /// <summary>
        /// Currency code mapped to the maximum number of decimal digits an amount in that currency
        /// may carry. It stays empty until CargaCatMonedas fills it, which ValidarPagos10 does
        /// before any amount check.
        /// </summary>
        Dictionary<string, int> DictCatMonedas = new Dictionary<string, int>();
        Funciones f = new Funciones();

        /// <summary>
        /// The caller sets this before validating. The version, type, payment-method, Receptor,
        /// Conceptos and Complemento rules all read from this object.
        /// </summary>
        public CfdiEltavo.Clases.Comprobante33.Comprobante Cfd33
        {
            get { return cfd33; }
            set { cfd33 = value; }
        }


        public string VersionCfd
        {
            get { return _versionCfd; }
            set { _versionCfd = value; }
        }
        /// <summary>
        /// Identifier of the specific failed rule, such as "CRP200-2" for a foreign MonedaP without
        /// TipoCambioP. It is set only on rule failures and in the ValidarPagos10 exception
        /// handler.
        /// </summary>
        public string RechazoId
        {
            get { return _strRechazoId; }
            set { _strRechazoId = value; }
        }
        /// <summary>
        /// Each check overwrites this with its own group code as it starts. After a false return it
        /// therefore names the last check entered, for example "CRP210" for ValidarMontoP. Most
        /// exception handlers replace it with a code carrying a 9000-series suffix.
        /// </summary>
        public string ErrorCode
        {
            get { return _strErrorCode; }
            set { _strErrorCode = value; }
        }
        /// <summary>
        /// Name of the last check entered, written alongside ErrorCode. In a few checks it differs
        /// from the C# method name, such as "validarFecha" for validarFechaP.
        /// </summary>
        public string ErrorMetodo
        {
            get { return _strErrorMetodo; }
            set { _strErrorMetodo = value; }
        }
        /// <summary>
        /// Failure text. Exception-derived text has single quotes, slashes and newlines removed,
        /// and any inner exception message is appended after an HTML "&lt;br&gt;".
        /// </summary>
        public string Resultado
        {
            get { return _strResultado; }
            set { _strResultado = value; }
        }
        /// <summary>
        /// Raw XML of the Pagos node. ValidarPagos10 encodes it as UTF-8 and deserializes it, so it
        /// must be set before the call.
        /// </summary>
        public string Complemento
        {
            get { return _strComplemento; }
            set { _strComplemento = value; }
        }



        /// <summary>
        /// Entry point. It returns true only when every rule passes for every Pago. The order is:
        /// deserialize, comprobante version, comprobante type rules, currency table, then for each
        /// Pago its attributes, related documents, Monto and taxes. Any exception, including
        /// malformed XML, is caught here or in the inner check and turned into a false return with
        /// Resultado filled.
        /// </summary>
        public bool ValidarPagos10()
        {
            // Written first so that a failure before any inner check, such as deserialization,
            // still reports the top-level code. Each inner check then replaces it with its own.
            _strErrorCode = "CRP100"; //CRP100
            _strErrorMetodo = "ValidarPagos10";
            try
            {
                // The string is turned back into UTF-8 bytes because XmlSerializer reads from a
                // stream. The reader then sees exactly the text held in Complemento.
                var mstrm = new MemoryStream(Encoding.UTF8.GetBytes(_strComplemento));
                var reader = new XmlTextReader(mstrm);
                var serializer = new XmlSerializer(typeof(Clases.Complementos.Pagos.Version10.Pagos));

                // Invalid XML or XML that does not fit the Pagos shape throws here. That lands in
                // the catch below with RechazoId "CRP100-9000" before any business rule runs.
                Pagos PAGOS = (Pagos)serializer.Deserialize(reader);

                // The version check runs after deserialization, so malformed XML is reported ahead
                // of a wrong comprobante version.
                if (!validarVersion())
                    return false;

                // The type-specific checks run once per comprobante, before any per-payment rule.
                if (!validarTipoDeComprobante(PAGOS))
                    return false;
                                
                // The table must be loaded before the loop because every decimal-digit check looks
                // currencies up in it. CargaCatMonedas fills it only while it is empty, so
                // repeated runs on the same instance reuse it.
                CargaCatMonedas();

                for (int i = 0; i < PAGOS.Pago.Length; i++)
                {
                    PagosPago pago = PAGOS.Pago[i];
                    // The payment currency is captured once and passed down. The document and tax
                    // checks compare their amounts and currencies against it.
                    c_Moneda monedaP = PAGOS.Pago[i].MonedaP;

                    // The per-payment totals must start at zero for each Pago. Otherwise, for
                    // example, 60 paid under the first Pago would be added to the second Pago's
                    // documents and wrongly fail its Monto comparison.
                    limpiarVariables();

                    // Runs the header rules for this Pago (date, form, currency, foreign bank
                    // name, payment-chain fields) before any of its children are looked at.
                    if (!validarAtributosPago(pago))
                        return false;

                    // A Pago without related documents skips both the document checks and the
                    // setting of _decMonto. _decImpPagado then stays 0, and ValidarMontoP's sum
                    // comparison passes for any positive Monto.
                    if (pago.DoctoRelacionado != null)
                    {
                        // Must run before the per-document loop. It sets _boolMulDoctoRel and
                        // _decMonto, which ValidarImpPagado and ValidarImpSaldoInsoluto read for
                        // every document.
                        if (!validarDoctoRelacionado(pago))
                            return false;

                        for (int ii = 0; ii < pago.DoctoRelacionado.Length; ii++)
                        {
                            if (!validarAtributosDoctoRel(monedaP, pago.DoctoRelacionado[ii]))
                                return false;
                        }
                    }


                    // Placed after the document loop so that _decImpPagado already holds the
                    // converted sum of all this Pago's ImpPagado values.
                    if (!ValidarMontoP(pago))
                        return false;

                    // Tax nodes are optional. Each one present gets the full set of tax rules
                    // against this Pago's currency.
                    if (pago.Impuestos != null)
                    {
                        for (int ii = 0; ii < pago.Impuestos.Length; ii++)
                        {
                            if (!validarAtributosImpuestos(monedaP, pago.Impuestos[ii]))
                                return false;
                        }
                    }
                }

                // Reached only when every Pago passed. An empty Pago array reaches it with no
                // per-payment rule run.
                return true;
            }
            catch (Exception error)
            {
                // Unlike the inner handlers, this one puts its 9000-series code into RechazoId and
                // leaves ErrorCode at the code of the last check entered.
                _strRechazoId = "CRP100-9000";
                // Quotes, slashes and newlines are removed from the exception text before it
                // becomes Resultado.
                _strResultado = error.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (error.InnerException != null)
                    _strResultado = _strResultado + "<br>" + error.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");

                return false;
            }
        }



        /// <summary>
        /// Requires Cfd33.Version to be exactly the text "3.3". Any other text, including "3.30" or
        /// a null version, fails with CRP140-1.
        /// </summary>
        private bool validarVersion()
        {
            _strErrorCode = "CRP140";
            _strErrorMetodo = "validarVersion";
            try
            {
                if (cfd33.Version != "3.3")
                {
                    _strResultado = "La Versión del Comprobante debe ser la Version 3.3 cuando este contiene Complemento de Pagos";
                    _strRechazoId = "CRP140-1";
                    return false;
                }

                return true;
            }
            catch (Exception error)
            {
                _strErrorCode = "CRP140-9004";
                _strErrorMetodo = "validarVersion";
                _strResultado = error.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (error.InnerException != null)
                    _strResultado = _strResultado + "<br>" + error.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");

                return false;
            }
        }
        private bool validarTipoDeComprobante(Clases.Complementos.Pagos.Version10.Pagos CRP10)
        {
            _strErrorCode = "CRP120";
            _strErrorMetodo = "validarTipoDeComprobante";
            try
            {
                // Within each case the sub-checks run in order and the first false return ends the
                // method, so only one failure message is ever reported.
                switch (cfd33.TipoDeComprobante)
                {
                    case Comprobante33.c_TipoDeComprobante.T:
                    case Comprobante33.c_TipoDeComprobante.N:
                        if (!validarTipoDeComprobanteTN(CRP10))
                            return false;
                        break;
                    case Comprobante33.c_TipoDeComprobante.I:
                    case Comprobante33.c_TipoDeComprobante.E:
                        if (!validarTipoDeComprobanteIE())
                            return false;

                        if (!validarOtrosComplementosIE())
                            return false;
                        break;
                    case Comprobante33.c_TipoDeComprobante.P:
                        if (!validarTipoDeComprobanteP())
                            return false;
                        break;
                }
                return true;
            }
            catch (Exception error)
            {
                _strErrorCode = "CRP120-9002";
                _strErrorMetodo = "validarTipoDeComprobante";
                _strResultado = error.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (error.InnerException != null)
                    _strResultado = _strResultado + "<br>" + error.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");

                return false;
            }
        }
        /// <summary>
        /// Fails as soon as the Pagos node holds at least one Pago, because T and N comprobantes
        /// must not carry payments.
        /// </summary>
        private bool validarTipoDeComprobanteTN(Clases.Complementos.Pagos.Version10.Pagos CRP10)
        {
            _strErrorCode = "CRP110";
            _strErrorMetodo = "validarTipoDeComprobanteTN";
            try
            {
                if (CRP10.Pago.Length > 0)
                {
                    _strResultado = "El complemento de pago no debe de existir cuando el CFDI:TipoDeComprobante es T o N.";
                    _strRechazoId = "CRP110-1";
                    return false;
                }

                return true;
            }
            catch (Exception error)
            {
                _strErrorCode = "CRP110-9001";
                _strErrorMetodo = "validarTipoDeComprobanteTN";
                _strResultado = error.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (error.InnerException != null)
                    _strResultado = _strResultado + "<br>" + error.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");

                return false;
            }
        }
        /// <summary>
        /// The *Specified flags follow the XmlSerializer convention for optional attributes, so
        /// true means the attribute appeared in the XML. FormaPago is tested first and reported as
        /// CRP120-2; MetodoPago follows as CRP120-3.
        /// </summary>
        private bool validarTipoDeComprobanteIE()
        {
            _strErrorCode = "CRP120";
            _strErrorMetodo = "validarTipoDeComprobanteIE";
            try
            {
                if (cfd33.FormaPagoSpecified)
                {
                    _strResultado = "El atributo CFDI:FormaPago no debe existir si CFDI:TipoDeComprobante tiene el valor I o E";
                    _strRechazoId = "CRP120-2";
                    return false;
                }

                if (cfd33.MetodoPagoSpecified)
                {
                    _strResultado = "El atributo CFDI:FormaPago no debe existir si CFDI:TipoDeComprobante tiene el valor I o E";
                    _strRechazoId = "CRP120-3";
                    return false;
                }

                return true;
            }
            catch (Exception error)
            {
                _strErrorCode = "CRP120-9002";
                _strErrorMetodo = "validarTipoDeComprobanteIE";
                _strResultado = error.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (error.InnerException != null)
                    _strResultado = _strResultado + "<br>" + error.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");

                return false;
            }
        }
        /// <summary>
        /// Scans every raw XML element under every Complemento node and rejects the comprobante
        /// when any element's local name is Nomina or Complemento_SPEI. The namespace is not looked
        /// at, only the local name.
        /// </summary>
        private bool validarOtrosComplementosIE()
        {
            _strErrorCode = "CRP130";
            _strErrorMetodo = "validarOtrosComplementosIE";
            try
            {

                for (int i = 0; i < cfd33.Complemento.Length; i++)
                {
                    for (int ii = 0; ii < cfd33.Complemento[i].Any.Length; ii++)
                    {
                        // String.Equals here is ordinal and case-sensitive, so "nomina" in lower
                        // case would not match.
                        if (cfd33.Complemento[i].Any[ii].LocalName.Equals("Nomina") ||
                            cfd33.Complemento[i].Any[ii].LocalName.Equals("Complemento_SPEI"))
                        {
                            _strResultado = "Si el tipo de comprobante es I o E el complemento para recepción de pagos no debe coexistir con los complementos SPEI de tercero a tercero y Nomina.";
                            _strRechazoId = "CRP130-1";
                            return false;
                        }
                    }
                }

                return true;
            }
            catch (Exception error)
            {
                _strErrorCode = "CRP130-9003";
                _strErrorMetodo = "validarOtrosComplementosIE";
                _strResultado = error.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (error.InnerException != null)
                    _strResultado = _strResultado + "<br>" + error.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");

                return false;
            }
        }


        /// <summary>
        /// Applies the type-P header rules in a fixed order: currency and exchange rate,
        /// Receptor.UsoCFDI, the single Concepto, then the allowed complements. The first failure
        /// stops the chain.
        /// </summary>
        private bool validarTipoDeComprobanteP()
        {
            if (!validarAtributosComprobante())
                return false;

            else if (!validarUsoCFDI())
                return false;

            else if (!validarConceptos())
                return false;

            else if (!validarOtrosComplementosP())
                return false;

            else
                return true;
        }
        /// <summary>
        /// Comprobante currency must be XXX and TipoCambio must be absent. The currency is compared
        /// by enum name text, which works whether or not cfd33.Moneda uses the same enum type as
        /// the Pagos c_Moneda.
        /// </summary>
        private bool validarAtributosComprobante()
        {
            _strErrorCode = "CRP150";
            _strErrorMetodo = "validarAtributosComprobante";
            try
            {
                if (cfd33.Moneda.ToString() != c_Moneda.XXX.ToString())
                {
                    _strResultado = "El atributo CFDI:Moneda debe contener el valor XXX en el TipoDeComprobante P";
                    _strRechazoId = "CRP150-1";
                    return false;
                }

                if (cfd33.TipoCambioSpecified)
                {
                    _strResultado = "El atributo CFDI:TipoCambio no debe existir en el TipoDeComprobante P";
                    _strRechazoId = "CRP150-2";
                    return false;
                }

                return true;
            }
            catch (Exception error)
            {
                _strErrorCode = "CRP150-9005";
                _strErrorMetodo = "validarAtributosComprobante";
                _strResultado = error.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (error.InnerException != null)
                    _strResultado = _strResultado + "<br>" + error.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");

                return false;
            }
        }
        /// <summary>
        /// Receptor.UsoCFDI must be the P01 member. A Receptor that is missing raises an exception,
        /// which is reported through the catch as CRP160-9006.
        /// </summary>
        private bool validarUsoCFDI()
        {
            _strErrorCode = "CRP160";
            _strErrorMetodo = "validarUsoCFDI";
            try
            {
                if (!cfd33.Receptor.UsoCFDI.Equals(Comprobante33.c_UsoCFDI.P01))
                {
                    _strResultado = "El atributo Receptor.UsoCFDI se debe registrar el valor “P01”";
                    _strRechazoId = "CRP160-1";
                    return false;
                }

                return true;
            }
            catch (Exception error)
            {
                _strErrorCode = "CRP160-9006";
                _strErrorMetodo = "validarUsoCFDI";
                _strResultado = error.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (error.InnerException != null)
                    _strResultado = _strResultado + "<br>" + error.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");

                return false;
            }
        }
        /// <summary>
        /// Checks the lone Concepto attribute by attribute and reports only the first mismatch. For
        /// example, a Concepto with ClaveUnidad ACT but Cantidad 2 fails with CRP170-4 before the
        /// unit is ever looked at.
        /// </summary>
        private bool validarConceptos()
        {
            _strErrorCode = "CRP170";
            _strErrorMetodo = "validarConceptos";
            try
            {
                // The short-circuiting OR tests Length first, so Conceptos[0] is read only when
                // exactly one Concepto exists. A second Concepto, or any child node such as
                // Impuestos or Parte, fails with CRP170-1.
                if (cfd33.Conceptos.Length != 1 ||
                   cfd33.Conceptos[0].Impuestos != null ||
                   cfd33.Conceptos[0].InformacionAduanera != null ||
                   cfd33.Conceptos[0].CuentaPredial != null ||
                   cfd33.Conceptos[0].ComplementoConcepto != null ||
                   cfd33.Conceptos[0].Parte != null)
                {
                    _strResultado = "Se debe registrar solo un nodo Concepto y este nodo no debe tener hijos";
                    _strRechazoId = "CRP170-1";
                    return false;
                }
                else if (cfd33.Conceptos[0].ClaveProdServ != "84111506")
                {
                    _strResultado = "En el atributo Concepto:ClaveProdServ se debe registrar el valor “84111506”";
                    _strRechazoId = "CRP170-2";
                    return false;
                }
                else if (cfd33.Conceptos[0].NoIdentificacion != null)
                {
                    _strResultado = "El atributo Concepto:NoIdentificacion se debe omitir";
                    _strRechazoId = "CRP170-3";
                    return false;
                }
                else if (cfd33.Conceptos[0].Cantidad != 1)
                {
                    _strResultado = "En el atributo Concepto:Cantidad se debe registrar el valor “1”";
                    _strRechazoId = "CRP170-4";
                    return false;
                }
                else if (!cfd33.Conceptos[0].ClaveUnidad.Equals(Comprobante33.c_ClaveUnidad.ACT))
                {
                    _strResultado = "El atributo Concepto:ClaveUnidad se debe registrar el valor “ACT”";
                    _strRechazoId = "CRP170-5";
                    return false;
                }
                else if (cfd33.Conceptos[0].Unidad != null)
                {
                    _strResultado = "El atributo Concepto:Unidad se debe omitir";
                    _strRechazoId = "CRP170-6";
                    return false;
                }
                else if (cfd33.Conceptos[0].Descripcion != "Pago")
                {
                    _strResultado = "En el atributo Concepto:Descripcion se debe registrar el valor “Pago”";
                    _strRechazoId = "CRP170-7";
                    return false;
                }
                else if (cfd33.Conceptos[0].ValorUnitario != 0)
                {
                    _strResultado = "En el atributo Concepto:ValorUnitario se debe registrar el valor 0";
                    _strRechazoId = "CRP170-8";
                    return false;
                }
                else if (cfd33.Conceptos[0].Importe != 0)
                {
                    _strResultado = "En el atributo Concepto:Importe se debe registrar el valor 0";
                    _strRechazoId = "CRP170-9";
                    return false;
                }
                else if (cfd33.Conceptos[0].DescuentoSpecified)
                {
                    _strResultado = "El atributo Concepto:Descuento se debe omitir";
                    _strRechazoId = "CRP170-10";
                    return false;
                }

                return true;
            }
            catch (Exception error)
            {
                _strErrorCode = "CRP170-9007";
                _strErrorMetodo = "validarConceptos";
                _strResultado = error.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (error.InnerException != null)
                    _strResultado = _strResultado + "<br>" + error.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");

                return false;
            }
        }
        /// <summary>
        /// Allow-list check. Every element under every Complemento node must have the local name
        /// Pagos, TimbreFiscalDigital or CFDIRegistroFiscal, otherwise the comprobante fails.
        /// </summary>
        private bool validarOtrosComplementosP()
        {
            _strErrorCode = "CRP131";
            _strErrorMetodo = "validarOtrosComplementosP";
            try
            {
                for (int i = 0; i < cfd33.Complemento.Length; i++)
                {
                    for (int ii = 0; ii < cfd33.Complemento[i].Any.Length; ii++)
                    {
                        if (!cfd33.Complemento[i].Any[ii].LocalName.Equals("Pagos") &&
                            !cfd33.Complemento[i].Any[ii].LocalName.Equals("TimbreFiscalDigital") &&
                            !cfd33.Complemento[i].Any[ii].LocalName.Equals("CFDIRegistroFiscal"))
                        {
                            _strResultado = "Si el tipo de comprobante es P el complemento para recepción de pagos solo puede coexistir con los complementos Timbre fiscal digital y CFDI Registro fiscal.";
                            // Failures here set RechazoId "CRP130-1", the same identifier
                            // validarOtrosComplementosIE uses, while ErrorCode stays "CRP131".
                            // ErrorCode is what separates the two cases.
                            _strRechazoId = "CRP130-1";
                            return false;
                        }
                    }
                }

                return true;
            }
            catch (Exception error)
            {
                _strErrorCode = "CRP110-9003";
                _strErrorMetodo = "validarOtrosComplementosP";
                _strResultado = error.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (error.InnerException != null)
                    _strResultado = _strResultado + "<br>" + error.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");

                return false;
            }
        }
        /// <summary>
        /// Runs the five header rules for one Pago in order: FechaPago, FormaDePagoP, MonedaP with
        /// TipoCambioP, NomBancoOrdExt, and the payment-chain fields. The first failure returns
        /// false.
        /// </summary>
        private bool validarAtributosPago(PagosPago pago)
        {
            if (!validarFechaP(pago))
                return false;

            else if (!ValidarFormaDePagoP(pago))
                return false;

            else if (!ValidarMonedaP(pago))
                return false;

            else if (!validarNomBancoOrdExtP(pago))
                return false;

            else if (!validarTipoCadPago(pago))
                return false;

            else
                return true;
        }
        /// <summary>
        /// Formats FechaPago as text and tests it against a date-time pattern. The year group
        /// accepts only 2010 through 2099, so a payment dated in 2009 fails with CRP180-1.
        /// </summary>
        private bool validarFechaP(PagosPago pago)
        {
            _strErrorCode = "CRP180";
            _strErrorMetodo = "validarFecha";
            try
            {
                // formato yyyy-MM-ddTHH:mm:ss
                Regex expression = new Regex("(20[1-9][0-9])-(0[1-9]|1[0-2])-(0[1-9]|[12][0-9]|3[01])T(([01][0-9]|2[0-3]):[0-5][0-9]:[0-5][0-9])");
                Match match = null;

                // The "hh" specifier writes the 12-hour clock. A payment at 14:30:00 on 2018-03-15
                // becomes "2018-03-15T02:30:00", which the hour group [01][0-9] accepts.
                match = expression.Match(pago.FechaPago.ToString("yyyy-MM-ddThh:mm:ss"));
                if (!match.Success)
                {
                    _strResultado = "Modulo:Valida Fecha<br><br><br>Descripcion:<br>El atributo FechaPago no cumple con el patrón requerido";
                    _strRechazoId = "CRP180-1";
                    return false;
                }

                return true;
            }
            catch (Exception error)
            {
                _strErrorCode = "CRP180-9008";
                _strErrorMetodo = "validarFecha";
                // This handler builds its message differently from the others. It trims the text,
                // turns single quotes into spaces, drops double quotes and does not append any
                // inner exception.
                _strResultado = "El atributo FechaPago no cumple con el patrón requerido<br><br>Descripcion:<br>" + error.Message.ToString().Trim().Replace("'", " ").Replace("\"", "").Replace(Environment.NewLine, " ");
                return false;
            }
        }
        /// <summary>
        /// Rejects FormaDePagoP when it is the Item99 member of c_FormaPago. Every other member
        /// passes.
        /// </summary>
        private bool ValidarFormaDePagoP(PagosPago pago)
        {
            _strErrorCode = "CRP190";
            _strErrorMetodo = "ValidarFormaDePagoP";
            try
            {
                if (pago.FormaDePagoP.Equals(c_FormaPago.Item99))
                {
                    _strResultado = "El atributo FormaDePagoP debe ser diferente de 99";
                    _strRechazoId = "CRP190-1";
                    return false;
                }

                return true;
            }
            catch (Exception error)
            {
                _strErrorCode = "CRP190-9009";
                _strErrorMetodo = "ValidarFormaDePagoP";
                _strResultado = error.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (error.InnerException != null)
                    _strResultado = _strResultado + "<br>" + error.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");

                return false;
            }
        }
        /// <summary>
        /// MonedaP must not be XXX. TipoCambioP is required when MonedaP is not MXN and forbidden
        /// when it is MXN. For example, USD without TipoCambioP fails with CRP200-2, and MXN with
        /// TipoCambioP fails with CRP200-3.
        /// </summary>
        private bool ValidarMonedaP(PagosPago pago)
        {
            _strErrorCode = "CRP200";
            _strErrorMetodo = "ValidarMonedaP";
            try
            {
                if (pago.MonedaP.Equals(c_Moneda.XXX))
                {
                    _strResultado = "El atributo MonedaP debe ser diferente de XXX";
                    _strRechazoId = "CRP200-1";
                    return false;
                }
                else if (!pago.MonedaP.Equals(c_Moneda.MXN) && !pago.TipoCambioPSpecified)
                {
                    _strResultado = "El atributo TipoCambioP debe existir dado que no es mondea MXN";
                    _strRechazoId = "CRP200-2";
                    return false;
                }
                else if (pago.MonedaP.Equals(c_Moneda.MXN) && pago.TipoCambioPSpecified)
                {
                    _strResultado = "El atributo TipoCambioP no debe existir dado que es mondea MXN";
                    _strRechazoId = "CRP200-3";
                    return false;
                }

                return true;
            }
            catch (Exception error)
            {
                _strErrorCode = "CRP200-9010";
                _strErrorMetodo = "ValidarMonedaP";
                _strResultado = error.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (error.InnerException != null)
                    _strResultado = _strResultado + "<br>" + error.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");

                return false;
            }
        }
        /// <summary>
        /// Checks Monto in a fixed order: decimal digits allowed by MonedaP, then positive, then
        /// not less than the summed ImpPagado of its documents. For example, Monto 100.005 in MXN
        /// counts 3 digits against the table's 2 and fails with CRP210-1.
        /// </summary>
        private bool ValidarMontoP(PagosPago pago)
        {
            _strErrorCode = "CRP210";
            _strErrorMetodo = "ValidarMontoP";
            try
            {
                if (!getTotalDecimales(pago.Monto, pago.MonedaP.ToString(), ref intMonto, ref intMoneda))
                {
                    _strResultado = "EL atributo Monto no es correcto dado que la moneda " + pago.MonedaP.ToString() + " soporta hasta  " + intMoneda + " decimales";
                    _strRechazoId = "CRP210-1";
                    return false;
                }
                else if (pago.Monto <= 0)
                {
                    _strResultado = "El atributo Monto debe ser mayor a 0";
                    _strRechazoId = "CRP210-2";
                    return false;
                }
                else if (!(_decImpPagado <= pago.Monto))
                {
                    _strResultado = "El total ImpPagado debe ser menor o igual al monto padre " + pago.Monto;
                    _strRechazoId = "CRP210-3";
                    return false;
                }

                return true;
            }
            catch (Exception error)
            {
                _strErrorCode = "CRP210-9011";
                _strErrorMetodo = "ValidarMontoP";
                _strResultado = error.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (error.InnerException != null)
                    _strResultado = _strResultado + "<br>" + error.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");

                return false;
            }
        }
        /// <summary>
        /// Only when RfcEmisorCtaOrd is present and equals the shown literal must NomBancoOrdExt be
        /// non-empty. Any other RFC, or none at all, passes.
        /// </summary>
        private bool validarNomBancoOrdExtP(PagosPago pago)
        {
            _strErrorCode = "CRP220";
            _strErrorMetodo = "validarNomBancoOrdExt";
            try
            {
                if (pago.RfcEmisorCtaOrd != null)
                    if (pago.RfcEmisorCtaOrd.Equals("XEXX010101000"))
                        if (string.IsNullOrEmpty(pago.NomBancoOrdExt))
                        {
                            _strResultado = "El atributo NomBancoOrdExt debe existir dado que RfcEmisorCtaOrd es XEXX010101000";
                            _strRechazoId = "CRP220-1";
                            return false;
                        }

                return true;
            }
            catch (Exception error)
            {
                _strErrorCode = "CRP220-9012";
                _strErrorMetodo = "validarNomBancoOrdExt";
                _strResultado = error.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (error.InnerException != null)
                    _strResultado = _strResultado + "<br>" + error.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");

                return false;
            }
        }
        /// <summary>
        /// When TipoCadPago is present, CertPago, CadPago and SelloPago must all be present and
        /// non-empty. They are checked in that order, and a missing value reports CRP230-1, -2 or
        /// -3 respectively. When TipoCadPago is absent, none of the three is required.
        /// </summary>
        private bool validarTipoCadPago(PagosPago pago)
        {
            _strErrorCode = "CRP230";
            _strErrorMetodo = "validarTipoCadPago";
            try
            {
                if (pago.TipoCadPagoSpecified)
                {
                    if (pago.CertPago == null || pago.CertPago.Length < 1)
                    {
                        _strResultado = "El atributo CertPago debe existir dado que TipoCadPag contiene información";
                        _strRechazoId = "CRP230-1";
                        return false;
                    }
                    else if (string.IsNullOrEmpty(pago.CadPago))
                    {
                        _strResultado = "El atributo CadPago debe existir dado que TipoCadPag contiene información";
                        _strRechazoId = "CRP230-2";
                        return false;
                    }
                    else if (pago.SelloPago == null || pago.SelloPago.Length < 1)
                    {
                        _strResultado = "El atributo SelloPago debe existir dado que TipoCadPag contiene información";
                        _strRechazoId = "CRP230-3";
                        return false;
                    }
                }
                return true;
            }
            catch (Exception error)
            {
                _strErrorCode = "CRP230-9013";
                _strErrorMetodo = "validarTipoCadPago";
                _strResultado = error.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (error.InnerException != null)
                    _strResultado = _strResultado + "<br>" + error.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");

                return false;
            }
        }

        private bool validarDoctoRelacionado(PagosPago pago)
        {
            _strErrorCode = "CRP240";
            _strErrorMetodo = "validarDoctoRelacionado";
            try
            {
                if (pago.DoctoRelacionado != null)
                {
                    if (pago.DoctoRelacionado.Length > 0 &&
                      (cfd33.TipoDeComprobante.Equals(Comprobante33.c_TipoDeComprobante.I) ||
                      cfd33.TipoDeComprobante.Equals(Comprobante33.c_TipoDeComprobante.E)))
                    {
                        _strResultado = "El elemento pago no debe de tener elementos hijos (DoctoRelacionado, Impuestos) cuando el CFDI:TipoDeComprobante es I o E.";
                        _strRechazoId = "CRP240-1";
                        return false;
                    }
                    else if (pago.DoctoRelacionado.Length > 1)
                        _boolMulDoctoRel = true;
                }

                // Set whether or not the documents array exists. ValidarImpSaldoInsoluto subtracts
                // this value when a document has no ImpPagado.
                _decMonto = pago.Monto;

                return true;
            }
            catch (Exception error)
            {
                _strErrorCode = "CRP240-9014";
                _strErrorMetodo = "validarDoctoRelacionado";
                _strResultado = error.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (error.InnerException != null)
                    _strResultado = _strResultado + "<br>" + error.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");

                return false;
            }
        }
        /// <summary>
        /// Runs the five document rules in order. ValidarImpPagado adds to the payment's running
        /// total before ValidarImpSaldoInsoluto runs, and a failure in any earlier rule leaves that
        /// document out of the total.
        /// </summary>
        private bool validarAtributosDoctoRel(c_Moneda MonedaP, PagosPagoDoctoRelacionado doctoRel)
        {
            if (!ValidarMonedaDR(MonedaP, doctoRel))
                return false;

            else if (!ValidarMetodoDePagoDR(doctoRel))
                return false;

            else if (!ValidarImpSaldoAnt(doctoRel))
                return false;

            else if (!ValidarImpPagado(MonedaP, doctoRel))
                return false;

            else if (!ValidarImpSaldoInsoluto(doctoRel))
                return false;

            else
                return true;
        }
        /// <summary>
        /// MonedaDR must not be XXX. TipoCambioDR must be present exactly when MonedaDR differs
        /// from MonedaP. When an MXN document is paid in another currency, TipoCambioDR must be 1.
        /// For example, MonedaP USD with MonedaDR MXN and TipoCambioDR 18.5 fails with CRP250-4.
        /// </summary>
        private bool ValidarMonedaDR(c_Moneda MonedaP, PagosPagoDoctoRelacionado doctoRel)
        {
            _strErrorCode = "CRP250";
            _strErrorMetodo = "ValidarMonedaDR";
            try
            {
                if (doctoRel.MonedaDR.Equals(c_Moneda.XXX))
                {
                    _strResultado = "El atributo MonedaDR debe ser diferente de XXX";
                    _strRechazoId = "CRP250-1";
                    return false;
                }
                else if (!doctoRel.MonedaDR.Equals(MonedaP) && !doctoRel.TipoCambioDRSpecified)
                {
                    _strResultado = "El atributo TipoCambioDR debe existir dado que MonedaDR no es igual MonedaP";
                    _strRechazoId = "CRP250-2";
                    return false;
                }
                else if (doctoRel.MonedaDR.Equals(MonedaP) && doctoRel.TipoCambioDRSpecified)
                {
                    _strResultado = "El atributo TipoCambioDR no debe existir dado que MonedaDR es igual MonedaP";
                    _strRechazoId = "CRP250-3";
                    return false;
                }
                else if (doctoRel.MonedaDR.Equals(c_Moneda.MXN) &&
                         !doctoRel.MonedaDR.Equals(MonedaP) &&
                         doctoRel.TipoCambioDR != 1)
                {
                    _strResultado = "El atributo TipoCambioDR debe ser 1 dado que MonedaDR es MXN y diferente a MonedaP";
                    _strRechazoId = "CRP250-4";
                    return false;
                }


                return true;
            }
            catch (Exception error)
            {
                _strErrorCode = "CRP250-9015";
                _strErrorMetodo = "ValidarMonedaDR";
                _strResultado = error.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (error.InnerException != null)
                    _strResultado = _strResultado + "<br>" + error.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");

                return false;
            }
        }
        /// <summary>
        /// Applies only when MetodoDePagoDR is PPD. Then NumParcialidad must be non-empty and
        /// ImpSaldoAnt and ImpSaldoInsoluto must both be present, checked in that order. Other
        /// payment methods pass unchanged.
        /// </summary>
        private bool ValidarMetodoDePagoDR(PagosPagoDoctoRelacionado doctoRel)
        {
            _strErrorCode = "CRP260";
            _strErrorMetodo = "ValidarMetodoDePagoDR";
            try
            {
                if (doctoRel.MetodoDePagoDR.Equals(c_MetodoPago.PPD))
                {
                    if (string.IsNullOrEmpty(doctoRel.NumParcialidad))
                    {
                        _strResultado = "El atributo NumParcialidad debe existir dado que MetodoDePagoDR es PPD";
                        _strRechazoId = "CRP260-1";
                        return false;
                    }
                    else if (!doctoRel.ImpSaldoAntSpecified)
                    {
                        _strResultado = "El atributo ImpSaldoAnt debe existir dado que MetodoDePagoDR es PPD";
                        _strRechazoId = "CRP260-2";
                        return false;
                    }
                    else if (!doctoRel.ImpSaldoInsolutoSpecified)
                    {
                        _strResultado = "El atributo ImpSaldoInsoluto debe existir dado que MetodoDePagoDR es PPD";
                        _strRechazoId = "CRP260-3";
                        return false;
                    }
                }

                return true;
            }
            catch (Exception error)
            {
                _strErrorCode = "CRP260-9016";
                _strErrorMetodo = "ValidarMetodoDePagoDR";
                _strResultado = error.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (error.InnerException != null)
                    _strResultado = _strResultado + "<br>" + error.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");

                return false;
            }
        }
        /// <summary>
        /// Applies only when ImpSaldoAnt is present. The value must be greater than zero and carry
        /// no more decimal digits than the table allows for MonedaDR.
        /// </summary>
        private bool ValidarImpSaldoAnt(PagosPagoDoctoRelacionado doctoRel)
        {
            _strErrorCode = "CRP1270";
            _strErrorMetodo = "ValidarImpSaldoAnt";
            try
            {
                if (doctoRel.ImpSaldoAntSpecified)
                {
                    if (doctoRel.ImpSaldoAnt <= 0)
                    {
                        _strResultado = "El atributo ImpSaldoAnt debe ser mayor a 0";
                        _strRechazoId = "CRP1270-1";
                        return false;
                    }

                    if (!getTotalDecimales(doctoRel.ImpSaldoAnt, doctoRel.MonedaDR.ToString(), ref intMonto, ref intMoneda))
                    {
                        _strResultado = "EL atributo ImpSaldoAnt no es correcto dado que la moneda " + doctoRel.MonedaDR + " soporta hasta  " + intMoneda + " decimales";
                        _strRechazoId = "CRP1270-2";
                        return false;
                    }
                }
                return true;
            }
            catch (Exception error)
            {
                _strErrorCode = "CRP1270-9017";
                _strErrorMetodo = "ValidarImpSaldoAnt";
                _strResultado = error.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (error.InnerException != null)
                    _strResultado = _strResultado + "<br>" + error.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");

                return false;
            }

        }
        /// <summary>
        /// Decides whether ImpPagado is required and converts it into the payment currency before
        /// adding it to _decImpPagado. Values with TipoCambioDR are divided by it and passed
        /// through f.getRedondeo with MonedaP's digit count. Values without it are added as stored.
        /// </summary>
        private bool ValidarImpPagado(c_Moneda MonedaP, PagosPagoDoctoRelacionado doctoRel)
        {
            _strErrorCode = "CRP280";
            _strErrorMetodo = "ValidarImpPagado";
            decimal imppagado = 0;
            try
            {
                // With two or more documents in this Pago, or with an exchange rate on this
                // document, a missing ImpPagado fails with CRP280-1. This check comes before the
                // other ImpPagado rules.
                if ((_boolMulDoctoRel || doctoRel.TipoCambioDRSpecified) &&
                    !doctoRel.ImpPagadoSpecified)
                {
                    _strResultado = "El atributo ImpPagado debe existir cuando existe mas de un documento relacionado o existe un documento relacionado y el TipoCambioDR tiene un valor";
                    _strRechazoId = "CRP280-1";
                    return false;
                }
                else if (doctoRel.TipoCambioDRSpecified)
                {
                    if (!doctoRel.ImpPagadoSpecified)
                    {
                        _strResultado = "El atributo ImpPagado debe existir dado que MetodoDePagoDR contiene información";
                        _strRechazoId = "CRP280-2";
                        return false;
                    }
                    else if (doctoRel.ImpPagado <= 0)
                    {
                        _strResultado = "El atributo ImpPagado debe ser mayor a 0";
                        _strRechazoId = "CRP280-3";
                        return false;
                    }

                    else if (!getTotalDecimales(doctoRel.ImpPagado, doctoRel.MonedaDR.ToString(), ref intMonto, ref intMoneda))
                    {
                        _strResultado = "EL atributo ImpPagado no es correcto dado que la moneda " + doctoRel.MonedaDR + " soporta hasta  " + intMoneda + " decimales";
                        _strRechazoId = "CRP280-4";
                        return false;
                    }

                    // Looks up the digit count for MonedaP by taking the first key that contains
                    // its code. With MonedaP USD this yields 2. A code absent from the table
                    // yields the int default, 0.
                    int intMoneda_nueva = DictCatMonedas.FirstOrDefault(x => x.Key.Contains(MonedaP.ToString())).Value;
                    // Converts the document amount into the payment currency. For example,
                    // ImpPagado 1850 in MXN with TipoCambioDR 18.5 gives 100, which is then passed
                    // with USD's 2 digits to f.getRedondeo.
                    imppagado = f.getRedondeo(doctoRel.ImpPagado / doctoRel.TipoCambioDR, intMoneda_nueva);
                }
                else
                    imppagado = doctoRel.ImpPagado;

                // Adds this document's share to the Pago total that ValidarMontoP compares with
                // Monto once all documents are done.
                _decImpPagado = _decImpPagado + imppagado;

                return true;
            }
            catch (Exception error)
            {
                _strErrorCode = "CRP280-9018";
                _strErrorMetodo = "ValidarImpPagado";
                _strResultado = error.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (error.InnerException != null)
                    _strResultado = _strResultado + "<br>" + error.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");

                return false;
            }
        }
        /// <summary>
        /// Applies only when ImpSaldoInsoluto is present. The value must be zero or more and within
        /// MonedaDR's decimal digits, and it must equal the previous balance minus what was paid.
        /// What was paid is this document's ImpPagado when present, otherwise the parent Monto from
        /// _decMonto.
        /// </summary>
        private bool ValidarImpSaldoInsoluto(PagosPagoDoctoRelacionado doctoRel)
        {
            _strErrorCode = "CRP290";
            _strErrorMetodo = "ImpSaldoInsoluto";
            decimal resta = 0;
            try
            {
                if (doctoRel.ImpSaldoInsolutoSpecified)
                {
                    if (doctoRel.ImpSaldoInsoluto < 0)
                    {
                        _strResultado = "El atributo ImpSaldoInsoluto debe ser mayor o igual a 0";
                        _strRechazoId = "CRP290-1";
                        return false;
                    }

                    if (!getTotalDecimales(doctoRel.ImpSaldoInsoluto, doctoRel.MonedaDR.ToString(), ref intMonto, ref intMoneda))
                    {
                        _strResultado = "EL atributo ImpSaldoInsoluto no es correcto dado que la moneda " + doctoRel.MonedaDR + " soporta hasta  " + intMoneda + " decimales";
                        _strRechazoId = "CRP290-2";
                        return false;
                    }


                    // Worked case: ImpSaldoAnt 500 and ImpPagado 200 require ImpSaldoInsoluto 300.
                    // The comparison is decimal equality, so 300.00 also matches.
                    if (doctoRel.ImpPagadoSpecified)
                    {
                        resta = doctoRel.ImpSaldoAnt - doctoRel.ImpPagado;
                        if (doctoRel.ImpSaldoInsoluto != resta)
                        {
                            _strResultado = "EL atributo ImpSaldoInsoluto " + doctoRel.ImpSaldoInsoluto + " debe de ser igual a la resta de el ImpSaldoAnt " + doctoRel.ImpSaldoAnt + " menos el ImpPagado " + doctoRel.ImpPagado;
                            _strRechazoId = "CRP290-3";
                            return false;
                        }
                    }
                    else
                    {
                        if (doctoRel.TipoCambioDRSpecified)
                        {
                            // Without ImpPagado but with TipoCambioDR, Monto is converted into the
                            // document currency before subtraction. For example, ImpSaldoAnt 2000,
                            // Monto 100 and TipoCambioDR 18.5 give 2000 − 1850 = 150, passed to
                            // f.getRedondeo with the shared intMoneda field.
                            resta = f.getRedondeo(doctoRel.ImpSaldoAnt - (_decMonto * doctoRel.TipoCambioDR), intMoneda);
                        }
                        else
                        {
                            // Same currency and no ImpPagado: the whole parent Monto counts
                            // against this document. For example, ImpSaldoAnt 500 and Monto 200
                            // require 300.
                            resta = doctoRel.ImpSaldoAnt - _decMonto;
                        }

                        if (doctoRel.ImpSaldoInsoluto != resta)
                        {
                            _strResultado = "EL atributo ImpSaldoInsoluto " + doctoRel.ImpSaldoInsoluto + " debe de ser igual a la resta del ImpSaldoAnt " + doctoRel.ImpSaldoAnt + " menos el Monto padre " + resta;
                            _strRechazoId = "CRP290-4";
                            return false;
                        }
                    }
                }
                return true;
            }
            catch (Exception error)
            {
                _strErrorCode = "CRP290-9019";
                _strErrorMetodo = "ImpSaldoInsoluto";
                _strResultado = error.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (error.InnerException != null)
                    _strResultado = _strResultado + "<br>" + error.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");

                return false;
            }

        }
        /// <summary>
        /// Validates one Impuestos node. It requires at least one retention or transfer, checks
        /// both totals' decimal digits against MonedaP, and then checks each retention or transfer
        /// list only when its matching total attribute is present.
        /// </summary>
        private bool validarAtributosImpuestos(c_Moneda MonedaP, PagosPagoImpuestos impuestos)
        {
            if (!validarImpuestos(impuestos))
                return false;

            else if (!ValidarTotalImpuestosRetenidos(MonedaP, impuestos))
                return false;

            else if (!ValidarTotalImpuestosTrasladados(MonedaP, impuestos))
                return false;

            else
            {
                // Retentions are checked for duplicate tax codes first and then each retention
                // Importe is checked for decimal digits. This block is skipped entirely when
                // TotalImpuestosRetenidos is absent.
                if (impuestos.TotalImpuestosRetenidosSpecified)
                {
                    if (!ValidarImpuestoRetencionImpuesto(impuestos))
                        return false;

                    for (int ii = 0; ii < impuestos.Retenciones.Length; ii++)
                    {
                        if (!ValidarImpuestoRetencionImporte(MonedaP, impuestos.Retenciones[ii]))
                            return false;
                    }
                }

                // Each transfer is checked for a valid factor, tax and rate combination before its
                // Importe digits, so a bad rate is reported ahead of a bad amount.
                if (impuestos.TotalImpuestosTrasladadosSpecified)
                {
                    if (!ValidarImpuestoTrasladoImpuesto(impuestos))
                        return false;

                    for (int ii = 0; ii < impuestos.Traslados.Length; ii++)
                    {
                        if (!ValidarImpuestoTrasladoTasaOCuota(impuestos.Traslados[ii]))
                            return false;

                        if (!ValidarImpuestoTrasladoImporte(MonedaP, impuestos.Traslados[ii]))
                            return false;
                    }
                }
                return true;
            }
        }
        /// <summary>
        /// Requires the Impuestos node to have at least one Retencion or Traslado.
        /// </summary>
        private bool validarImpuestos(PagosPagoImpuestos impuestos)
        {
            _strErrorCode = "CRP300";
            _strErrorMetodo = "validarImpuestos";
            try
            {
                // A missing array counts as empty, so the node fails only when neither array
                // has an element.
                if ((impuestos.Retenciones == null || impuestos.Retenciones.Length < 1) &&
                   (impuestos.Traslados == null || impuestos.Traslados.Length < 1))
                {
                    _strResultado = "En el nodo Impuestos debe existir al menos un elemento hijo con una retención o traslado";
                    _strRechazoId = "CRP300-1";
                    return false;
                }

                return true;
            }
            catch (Exception error)
            {
                _strErrorCode = "CRP300-9020";
                _strErrorMetodo = "validarImpuestos";
                _strResultado = error.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (error.InnerException != null)
                    _strResultado = _strResultado + "<br>" + error.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");

                return false;
            }
        }
        /// <summary>
        /// Applies only when TotalImpuestosRetenidos is present. An empty Retenciones list fails
        /// with CRP310-1, and the total may not carry more decimal digits than MonedaP allows.
        /// </summary>
        private bool ValidarTotalImpuestosRetenidos(c_Moneda monedaP, PagosPagoImpuestos impuestos)
        {
            _strErrorCode = "CRP310";
            _strErrorMetodo = "ValidarTotalImpuestosRetenidos";
            try
            {
                if (impuestos.TotalImpuestosRetenidosSpecified)
                {
                    if (impuestos.Retenciones.Length < 1)
                    {
                        _strResultado = "El atributo TotalImpuestosRetenidos no debe existir si no hay hijos en el nodo Retenciones";
                        _strRechazoId = "CRP310-1";
                        return false;
                    }

                    if (!getTotalDecimales(impuestos.TotalImpuestosRetenidos, monedaP.ToString(), ref intMonto, ref intMoneda))
                    {
                        _strResultado = "EL atributo TotalImpuestosRetenidos no es correcto dado que la moneda " + monedaP + " soporta hasta  " + intMoneda + " decimales";
                        _strRechazoId = "CRP310-2";
                        return false;
                    }
                }
                return true;
            }
            catch (Exception error)
            {
                _strErrorCode = "CRP310-9021";
                _strErrorMetodo = "ValidarTotalImpuestosRetenidos";
                _strResultado = error.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (error.InnerException != null)
                    _strResultado = _strResultado + "<br>" + error.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");

                return false;
            }
        }
        /// <summary>
        /// Mirrors the retention-total check for transfers. A present TotalImpuestosTrasladados
        /// needs at least one Traslado and no more decimal digits than MonedaP allows.
        /// </summary>
        private bool ValidarTotalImpuestosTrasladados(c_Moneda monedaP, PagosPagoImpuestos impuestos)
        {
            _strErrorCode = "CRP320";
            _strErrorMetodo = "ValidarTotalImpuestosTrasladados";
            try
            {
                if (impuestos.TotalImpuestosTrasladadosSpecified)
                {
                    if (impuestos.Traslados.Length < 1)
                    {
                        _strResultado = "El atributo TotalImpuestosTrasladados no debe existir si no hay hijos en el nodo Traslados";
                        _strRechazoId = "CRP320-1";
                        return false;
                    }

                    if (!getTotalDecimales(impuestos.TotalImpuestosTrasladados, monedaP.ToString(), ref intMonto, ref intMoneda))
                    {
                        _strResultado = "EL atributo TotalImpuestosTrasladados no es correcto dado que la moneda " + monedaP + " soporta hasta  " + intMoneda + " decimales";
                        _strRechazoId = "CRP320-2";
                        return false;
                    }
                }
                return true;
            }
            catch (Exception error)
            {
                _strErrorCode = "CRP320-9022";
                _strErrorMetodo = "ValidarTotalImpuestosTrasladados";
                _strResultado = error.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (error.InnerException != null)
                    _strResultado = _strResultado + "<br>" + error.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");

                return false;
            }
        }
        /// <summary>
        /// Counts retentions per tax code and fails when any of the three counted codes appears
        /// twice or more. For example, two Item002 retentions give IVA = 2 and fail with CRP330-1.
        /// Codes outside the three cases are not counted.
        /// </summary>
        private bool ValidarImpuestoRetencionImpuesto(PagosPagoImpuestos impuestos)
        {
            _strErrorCode = "CRP330";
            _strErrorMetodo = "ValidarImpuestoRetencionImpuesto";
            try
            {
                int ISR = 0, IVA = 0, IEPS = 0;
                for (int i = 0; i < impuestos.Retenciones.Length; i++)
                {
                    switch (impuestos.Retenciones[i].Impuesto)
                    {
                        case c_Impuesto.Item001: ISR++; break;
                        case c_Impuesto.Item002: IVA++; break;
                        case c_Impuesto.Item003: IEPS++; break;
                    }
                }

                if (ISR > 1 || IVA > 1 || IEPS > 1)
                {
                    _strRechazoId = "CRP330-1";
                    _strResultado = "Debe de haber solo un registro por cada tipo de impuesto retenido";
                    return false;
                }

                return true;
            }
            catch (Exception error)
            {
                _strErrorCode = "CRP330-9023";
                _strErrorMetodo = "ValidarImpuestoRetencionImpuesto";
                _strResultado = error.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (error.InnerException != null)
                    _strResultado = _strResultado + "<br>" + error.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");

                return false;
            }
        }
        /// <summary>
        /// Checks that one retention Importe carries no more decimal digits than the payment
        /// currency allows. For example, 10.125 in MXN fails with CRP340-1.
        /// </summary>
        private bool ValidarImpuestoRetencionImporte(c_Moneda monedaP, PagosPagoImpuestosRetencion retencion)
        {
            _strErrorCode = "CRP340";
            _strErrorMetodo = "ValidarImpuestoRetencionImporte";
            try
            {
                if (!getTotalDecimales(retencion.Importe, monedaP.ToString(), ref intMonto, ref intMoneda))
                {
                    _strResultado = "EL atributo Importe " + retencion.Importe + " del nodo Retencion no es correcto dado que la moneda " + monedaP + " soporta hasta  " + intMoneda + " decimales";
                    _strRechazoId = "CRP340-1";
                    return false;
                }

                return true;
            }
            catch (Exception error)
            {
                _strErrorCode = "CRP340-9024";
                _strErrorMetodo = "ValidarImpuestoRetencionImporte";
                _strResultado = error.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (error.InnerException != null)
                    _strResultado = _strResultado + "<br>" + error.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");

                return false;
            }
        }
        /// <summary>
        /// Same duplicate rule as for retentions, applied to transfers and reported as CRP350-1.
        /// </summary>
        private bool ValidarImpuestoTrasladoImpuesto(PagosPagoImpuestos impuestos)
        {
            _strErrorCode = "CRP350";
            _strErrorMetodo = "ValidarImpuestoTrasladoImpuesto";
            try
            {
                int ISR = 0, IVA = 0, IEPS = 0;
                for (int i = 0; i < impuestos.Traslados.Length; i++)
                {
                    switch (impuestos.Traslados[i].Impuesto)
                    {
                        case c_Impuesto.Item001: ISR++; break;
                        case c_Impuesto.Item002: IVA++; break;
                        case c_Impuesto.Item003: IEPS++; break;
                    }
                }

                if (ISR > 1 || IVA > 1 || IEPS > 1)
                {
                    _strRechazoId = "CRP350-1";
                    _strResultado = "Debe de haber solo un registro por cada tipo de impuesto traslado";
                    return false;
                }

                return true;
            }
            catch (Exception error)
            {
                _strErrorCode = "CRP350-9025";
                _strErrorMetodo = "ValidarImpuestoTrasladoImpuesto";
                _strResultado = error.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (error.InnerException != null)
                    _strResultado = _strResultado + "<br>" + error.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");

                return false;
            }
        }
        /// <summary>
        /// Validates a transfer's rate against its TipoFactor and Impuesto. Named rates must use
        /// Tasa with the tax noted beside each case. Rates not listed are accepted only as an
        /// Item003 Cuota between 0 and 43.77. The closing check then also requires factor Tasa or
        /// Cuota and tax Item002 or Item003.
        /// </summary>
        private bool ValidarImpuestoTrasladoTasaOCuota(PagosPagoImpuestosTraslado traslado)
        {
            _strErrorCode = "CRP360";
            _strErrorMetodo = "ValidarTasaOCuotaTraslado";
            bool ret = true;
            try
            {
                decimal tasa = traslado.TasaOCuota;
                c_TipoFactor tipofactor = traslado.TipoFactor;
                c_Impuesto impuesto = traslado.Impuesto;

                // The rate is matched by its decimal text, which keeps the value's scale. A rate
                // of 0.16 stored with two digits prints as "0.16", misses the "0.160000" case and
                // falls to the default branch.
                switch (tasa.ToString())
                {
                    // Zero passes the switch with any factor and tax. The closing check still
                    // rejects it unless the factor is Tasa or Cuota and the tax is Item002 or
                    // Item003.
                    case "0.000000":
                        break;
                    case "0.160000":
                        if (!tipofactor.Equals(c_TipoFactor.Tasa) ||
                                    !impuesto.Equals(c_Impuesto.Item002)) // IVA
                            ret = false;
                        break;
                    case "0.265000":
                    case "0.300000":
                    case "0.530000":
                    case "0.500000":
                    case "1.600000":
                    case "0.304000":
                    case "0.250000":
                    case "0.090000":
                    case "0.080000":
                    case "0.070000":
                    case "0.060000":
                    case "0.030000":
                        if (!tipofactor.Equals(c_TipoFactor.Tasa) ||
                                    !impuesto.Equals(c_Impuesto.Item003)) // IEPS
                            ret = false;
                        break;
                    default:
                        // Example: factor Cuota, Item003, rate 1.2 passes the range test. The same
                        // rate with Tasa, or with Item002, sets ret to false.
                        if (tipofactor.Equals(c_TipoFactor.Cuota) &&
                                   impuesto.Equals(c_Impuesto.Item003)) // Cuota e IEPS
                        {
                            if (!(traslado.TasaOCuota >= Convert.ToDecimal(0.000000) &&
                                  traslado.TasaOCuota <= Convert.ToDecimal(43.770000)))
                                ret = false;
                        }
                        else
                            ret = false;
                        break;
                }

                // Applied after the switch, so it can turn a passing case into a failure. For
                // example, rate 0.000000 with Item001 passes the switch but fails here.
                if ((!tipofactor.Equals(c_TipoFactor.Tasa) && !tipofactor.Equals(c_TipoFactor.Cuota)) ||
                    (!impuesto.Equals(c_Impuesto.Item002) && !impuesto.Equals(c_Impuesto.Item003)))
                    ret = false;

                if (!ret)
                {
                    // The "Item" prefix is removed from the enum names for display, so Item002
                    // appears as 002 in the message.
                    _strResultado = " La combinacion de Tipo de Factor " + tipofactor.ToString().Replace("Item", "") + "  e impuesto " + impuesto.ToString().Replace("Item", "") + " no corresponden con la tasa  " + tasa.ToString() + " segun su catalogo c_TasaOCuota";
                    _strRechazoId = "CRP360-1";
                    return false;
                }
                return true;
            }
            catch (Exception error)
            {
                _strErrorCode = "CRP360-9026";
                _strErrorMetodo = "ValidarTasaOCuotaTraslado";
                _strResultado = error.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (error.InnerException != null)
                    _strResultado = _strResultado + "<br>" + error.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");

                return false;
            }
        }
        /// <summary>
        /// Checks that one transfer Importe carries no more decimal digits than the payment
        /// currency allows, reported as CRP370-1.
        /// </summary>
        private bool ValidarImpuestoTrasladoImporte(c_Moneda monedaP, PagosPagoImpuestosTraslado traslado)
        {
            _strErrorCode = "CRP370";
            _strErrorMetodo = "ValidarImpuestoTrasladoImporte";
            try
            {
                if (!getTotalDecimales(traslado.Importe, monedaP.ToString(), ref intMonto, ref intMoneda))
                {
                    _strResultado = "EL atributo Importe " + traslado.Importe + " del nodo Traslado no es correcto dado que la moneda " + monedaP + " soporta hasta  " + intMoneda + " decimales";
                    _strRechazoId = "CRP370-1";
                    return false;
                }

                return true;
            }
            catch (Exception error)
            {
                _strErrorCode = "CRP370-9027";
                _strErrorMetodo = "ValidarImpuestoTrasladoImporte";
                _strResultado = error.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (error.InnerException != null)
                    _strResultado = _strResultado + "<br>" + error.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");

                return false;
            }
        }


        /// <summary>
        /// Returns false only when the amount has more decimal digits than the table allows for the
        /// currency. An amount printed without a '.' returns true before the lookup, and so does a
        /// currency missing from the table. For example, 12.345 in USD gives 3 digits against 2 and
        /// returns false, and 100.5 in JPY gives 1 against 0 and also returns false.
        /// </summary>
        private bool getTotalDecimales(decimal importe, string moneda, ref int decMonto, ref int decMoneda)
        {
            // The digits counted are those after the '.' in decimal.ToString. A value holding
            // trailing zeros, such as 100.500, therefore counts as 3 digits.
            if (importe.ToString().Contains("."))
                decMonto = importe.ToString().Split('.')[1].Length;
            else
                return true;

            // A linear scan over the table. decMoneda is written only when a key matches, so an
            // unmatched currency leaves the caller's value as it was.
            foreach (KeyValuePair<string, int> o in DictCatMonedas)
                if (o.Key.Equals(moneda))
                {
                    decMoneda = o.Value;
                    if (decMonto > decMoneda)
                        return false;
                    else
                        break;
                }

            return true;
        }
        /// <summary>
        /// Fills the currency table the first time it is called and leaves it alone afterwards. It
        /// always returns true.
        /// </summary>
        private bool CargaCatMonedas()
        {
            if (DictCatMonedas.Count == 0)
            {
                // Each value is the maximum number of decimal digits getTotalDecimales accepts for
                // that code. Dictionary.Add throws on a repeated key, so a duplicate code added to
                // this list would fail inside ValidarPagos10 and be reported as CRP100-9000.
                DictCatMonedas = new Dictionary<string, int>();
                DictCatMonedas.Add("AED", 2);
                DictCatMonedas.Add("AFN", 2);
                DictCatMonedas.Add("ALL", 2);
                DictCatMonedas.Add("AMD", 2);
                DictCatMonedas.Add("ANG", 2);
                DictCatMonedas.Add("AOA", 2);
                DictCatMonedas.Add("ARS", 2);
                DictCatMonedas.Add("AUD", 2);
                DictCatMonedas.Add("AWG", 2);
                DictCatMonedas.Add("AZN", 2);
                DictCatMonedas.Add("BAM", 2);
                DictCatMonedas.Add("BBD", 2);
                DictCatMonedas.Add("BDT", 2);
                DictCatMonedas.Add("BGN", 2);
                DictCatMonedas.Add("BHD", 3);
                DictCatMonedas.Add("BIF", 0);
                DictCatMonedas.Add("BMD", 2);
                DictCatMonedas.Add("BND", 2);
                DictCatMonedas.Add("BOB", 2);
                DictCatMonedas.Add("BOV", 2);
                DictCatMonedas.Add("BRL", 2);
                DictCatMonedas.Add("BSD", 2);
                DictCatMonedas.Add("BTN", 2);
                DictCatMonedas.Add("BWP", 2);
                DictCatMonedas.Add("BYR", 0);
                DictCatMonedas.Add("BZD", 2);
                DictCatMonedas.Add("CAD", 2);
                DictCatMonedas.Add("CDF", 2);
                DictCatMonedas.Add("CHE", 2);
                DictCatMonedas.Add("CHF", 2);
                DictCatMonedas.Add("CHW", 2);
                DictCatMonedas.Add("CLF", 4);
                DictCatMonedas.Add("CLP", 0);
                DictCatMonedas.Add("CNY", 2);
                DictCatMonedas.Add("COP", 2);
                DictCatMonedas.Add("COU", 2);
                DictCatMonedas.Add("CRC", 2);
                DictCatMonedas.Add("CUC", 2);
                DictCatMonedas.Add("CUP", 2);
                DictCatMonedas.Add("CVE", 2);
                DictCatMonedas.Add("CZK", 2);
                DictCatMonedas.Add("DJF", 0);
                DictCatMonedas.Add("DKK", 2);
                DictCatMonedas.Add("DOP", 2);
                DictCatMonedas.Add("DZD", 2);
                DictCatMonedas.Add("EGP", 2);
                DictCatMonedas.Add("ERN", 2);
                DictCatMonedas.Add("ETB", 2);
                DictCatMonedas.Add("EUR", 2);
                DictCatMonedas.Add("FJD", 2);
                DictCatMonedas.Add("FKP", 2);
                DictCatMonedas.Add("GBP", 2);
                DictCatMonedas.Add("GEL", 2);
                DictCatMonedas.Add("GHS", 2);
                DictCatMonedas.Add("GIP", 2);
                DictCatMonedas.Add("GMD", 2);
                DictCatMonedas.Add("GNF", 0);
                DictCatMonedas.Add("GTQ", 2);
                DictCatMonedas.Add("GYD", 2);
                DictCatMonedas.Add("HKD", 2);
                DictCatMonedas.Add("HNL", 2);
                DictCatMonedas.Add("HRK", 2);
                DictCatMonedas.Add("HTG", 2);
                DictCatMonedas.Add("HUF", 2);
                DictCatMonedas.Add("IDR", 2);
                DictCatMonedas.Add("ILS", 2);
                DictCatMonedas.Add("INR", 2);
                DictCatMonedas.Add("IQD", 3);
                DictCatMonedas.Add("IRR", 2);
                DictCatMonedas.Add("ISK", 0);
                DictCatMonedas.Add("JMD", 2);
                DictCatMonedas.Add("JOD", 3);
                DictCatMonedas.Add("JPY", 0);
                DictCatMonedas.Add("KES", 2);
                DictCatMonedas.Add("KGS", 2);
                DictCatMonedas.Add("KHR", 2);
                DictCatMonedas.Add("KMF", 0);
                DictCatMonedas.Add("KPW", 2);
                DictCatMonedas.Add("KRW", 0);
                DictCatMonedas.Add("KWD", 3);
                DictCatMonedas.Add("KYD", 2);
                DictCatMonedas.Add("KZT", 2);
                DictCatMonedas.Add("LAK", 2);
                DictCatMonedas.Add("LBP", 2);
                DictCatMonedas.Add("LKR", 2);
                DictCatMonedas.Add("LRD", 2);
                DictCatMonedas.Add("LSL", 2);
                DictCatMonedas.Add("LYD", 3);
                DictCatMonedas.Add("MAD", 2);
                DictCatMonedas.Add("MDL", 2);
                DictCatMonedas.Add("MGA", 2);
                DictCatMonedas.Add("MKD", 2);
                DictCatMonedas.Add("MMK", 2);
                DictCatMonedas.Add("MNT", 2);
                DictCatMonedas.Add("MOP", 2);
                DictCatMonedas.Add("MRO", 2);
                DictCatMonedas.Add("MUR", 2);
                DictCatMonedas.Add("MVR", 2);
                DictCatMonedas.Add("MWK", 2);
                DictCatMonedas.Add("MXN", 2);
                DictCatMonedas.Add("MXV", 2);
                DictCatMonedas.Add("MYR", 2);
                DictCatMonedas.Add("MZN", 2);
                DictCatMonedas.Add("NAD", 2);
                DictCatMonedas.Add("NGN", 2);
                DictCatMonedas.Add("NIO", 2);
                DictCatMonedas.Add("NOK", 2);
                DictCatMonedas.Add("NPR", 2);
                DictCatMonedas.Add("NZD", 2);
                DictCatMonedas.Add("OMR", 3);
                DictCatMonedas.Add("PAB", 2);
                DictCatMonedas.Add("PEN", 2);
                DictCatMonedas.Add("PGK", 2);
                DictCatMonedas.Add("PHP", 2);
                DictCatMonedas.Add("PKR", 2);
                DictCatMonedas.Add("PLN", 2);
                DictCatMonedas.Add("PYG", 0);
                DictCatMonedas.Add("QAR", 2);
                DictCatMonedas.Add("RON", 2);
                DictCatMonedas.Add("RSD", 2);
                DictCatMonedas.Add("RUB", 2);
                DictCatMonedas.Add("RWF", 0);
                DictCatMonedas.Add("SAR", 2);
                DictCatMonedas.Add("SBD", 2);
                DictCatMonedas.Add("SCR", 2);
                DictCatMonedas.Add("SDG", 2);
                DictCatMonedas.Add("SEK", 2);
                DictCatMonedas.Add("SGD", 2);
                DictCatMonedas.Add("SHP", 2);
                DictCatMonedas.Add("SLL", 2);
                DictCatMonedas.Add("SOS", 2);
                DictCatMonedas.Add("SRD", 2);
                DictCatMonedas.Add("SSP", 2);
                DictCatMonedas.Add("STD", 2);
                DictCatMonedas.Add("SVC", 2);
                DictCatMonedas.Add("SYP", 2);
                DictCatMonedas.Add("SZL", 2);
                DictCatMonedas.Add("THB", 2);
                DictCatMonedas.Add("TJS", 2);
                DictCatMonedas.Add("TMT", 2);
                DictCatMonedas.Add("TND", 3);
                DictCatMonedas.Add("TOP", 2);
                DictCatMonedas.Add("TRY", 2);
                DictCatMonedas.Add("TTD", 2);
                DictCatMonedas.Add("TWD", 2);
                DictCatMonedas.Add("TZS", 2);
                DictCatMonedas.Add("UAH", 2);
                DictCatMonedas.Add("UGX", 0);
                DictCatMonedas.Add("USD", 2);
                DictCatMonedas.Add("USN", 2);
                DictCatMonedas.Add("UYI", 0);
                DictCatMonedas.Add("UYU", 2);
                DictCatMonedas.Add("UZS", 2);
                DictCatMonedas.Add("VEF", 2);
                DictCatMonedas.Add("VND", 0);
                DictCatMonedas.Add("VUV", 0);
                DictCatMonedas.Add("WST", 2);
                DictCatMonedas.Add("XAF", 0);
                DictCatMonedas.Add("XAG", 0);
                DictCatMonedas.Add("XAU", 0);
                DictCatMonedas.Add("XBA", 0);
                DictCatMonedas.Add("XBB", 0);
                DictCatMonedas.Add("XBC", 0);
                DictCatMonedas.Add("XBD", 0);
                DictCatMonedas.Add("XCD", 2);
                DictCatMonedas.Add("XDR", 0);
                DictCatMonedas.Add("XOF", 0);
                DictCatMonedas.Add("XPD", 0);
                DictCatMonedas.Add("XPF", 0);
                DictCatMonedas.Add("XPT", 0);
                DictCatMonedas.Add("XSU", 0);
                DictCatMonedas.Add("XTS", 0);
                DictCatMonedas.Add("XUA", 0);
                DictCatMonedas.Add("XXX", 0);
                DictCatMonedas.Add("YER", 2);
                DictCatMonedas.Add("ZAR", 2);
                DictCatMonedas.Add("ZMW", 2);
                DictCatMonedas.Add("ZWL", 2);
            }
            return true;
        }


        private class moneda
        {
            private string strNombre = string.Empty;
            private int intDecimales = 0;
            private int intPorcentaje = 0;
            public string Nombre { get { return strNombre; } set { strNombre = value; } }
            public int Decimales { get { return intDecimales; } set { intDecimales = value; } }
            public int Porcentaje { get { return intPorcentaje; } set { intPorcentaje = value; } }
        }



        /// <summary>
        /// Clears the three per-payment fields. ValidarPagos10 calls it at the start of every Pago,
        /// before any check that reads or adds to them.
        /// </summary>
        private void limpiarVariables()
        {
            _boolMulDoctoRel = false;
            _decMonto = 0;
            _decImpPagado = 0;
        }
    }
}
