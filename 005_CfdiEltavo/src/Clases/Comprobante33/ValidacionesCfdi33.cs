/*
 * Checks a CFDI comprobante33 document against a chain of business rules and reports the first
 * rule it breaks. The caller assigns the document through the CFDI setter, may set RfcProvCertif
 * and Funciones, and then calls ValidarCfd33. That method loads the currency table, then runs
 * header checks, per-concepto checks and header tax checks in a fixed order, stopping at the first
 * false. Every check writes the shared fields behind ErrorCode, RechazoId, ErrorMetodo and
 * Resultado. Flags and counters set by earlier checks, such as _boolPagos, _boolComercio and
 * intMoneda, are read by later ones, so the order of the calls matters.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using CfdiEltavo.Clases.Comprobante33;
using CfdiEltavo.Clases.Catalogos;

namespace CfdiEltavo.Clases.Comprobante33
{
    /// <summary>
    /// Holds one document and the outcome of its latest validation run. An instance can be reused,
    /// but Resultado and RechazoId are written only when something fails and are never cleared, so
    /// after a true result they may still hold text from an earlier failed run. Dispose swaps the
    /// document for a new empty CFDI object.
    /// </summary>
    internal class ValidacionesCfdi33 : IDisposable
    {
        /// <summary>
        /// Human-readable reason for the last failure, exposed through Resultado. It holds either a
        /// rule message or a cleaned exception message.
        /// </summary>
        private string _strResultado = string.Empty;
        /// <summary>
        /// Set to the running check's code when each check starts, and to a 3300xx code in each
        /// catch. After a false result it tells which check failed and whether a rule rejected the
        /// document or an exception was thrown.
        /// </summary>
        private string _strErrorCode = string.Empty;
        /// <summary>
        /// Identifier of the rule that rejected, written as the check code plus a suffix, for
        /// example 331200-2. It is only written when a rule fails, never on exceptions or on
        /// success.
        /// </summary>
        private string _strRechazoId = string.Empty;
        /// <summary>
        /// Name of the check that was running. It is written when each check starts and again in
        /// that check's catch.
        /// </summary>
        private string _strErrorMetodo = string.Empty;
        private string _strFormaPago = string.Empty;
        /// <summary>
        /// Value supplied through RfcProvCertif. ValidarImpuestos upper-cases it and compares it
        /// with a fixed RFC to decide whether validarImpuestosTrasladoTasaOCuota runs. Left empty,
        /// that check runs.
        /// </summary>
        private string _strRfcProvCertif = string.Empty;
        /// <summary>
        /// Set by ValidarFormaPago from the presence of the Pagos complement and read later by
        /// ValidarMetodoPago. ValidarFormaPago must therefore run first.
        /// </summary>
        private bool _boolPagos = false;
        /// <summary>
        /// Set by ValidarResidenciaFiscal from the presence of the ComercioExterior complement.
        /// ValidarNumRegIdTrib and both pedimento checks read it, and ValidarCfd33 runs all of them
        /// after ValidarResidenciaFiscal.
        /// </summary>
        private bool _boolComercio = false;
        /// <summary>
        /// Maps a currency code to the maximum decimal places allowed in amounts. CargaCatMonedas
        /// fills it once, and the two decimal-count helpers look it up using Moneda.ToString() as
        /// the key.
        /// </summary>
        private Dictionary<string, int> DictCatMonedas = new Dictionary<string, int>();
        /// <summary>
        /// Scratch count of decimals in the amount examined last. The decimal helpers write it
        /// through ref, and several checks reset it to 0 beforehand.
        /// </summary>
        private int intMonto = 0;
        /// <summary>
        /// Decimals allowed by the document's currency, written through ref by the decimal helpers.
        /// They write it only when the amount contains a period and the currency is in the table;
        /// otherwise it keeps the value from an earlier call, starting at 0. That value feeds the
        /// rounding comparisons and the error messages.
        /// </summary>
        private int intMoneda = 0;
        /// <summary>
        /// Scratch accumulator shared by ValidarSubTotal, ValidarDescuento and ValidarTotal. Each
        /// of them resets it to 0 before summing.
        /// </summary>
        private decimal suma = 0.0M;
        
        /// <summary>
        /// Document under validation. It starts as an empty CFDI and is replaced through the CFDI
        /// setter, which must be called before ValidarCfd33 for real data to be checked.
        /// </summary>
        private CFDI cfdi = new CFDI();
        /// <summary>
        /// Instance of Funciones created with the validator. The Funciones property can replace it,
        /// and every call written as f.something in this class then goes to the replacement.
        /// </summary>
        private Funciones f = new Funciones();
        /// <summary>
        /// Returns the same instance the checks use, so a caller can share it or replace it before
        /// ValidarCfd33.
        /// </summary>
        public Funciones Funciones
        {
            get { return f; }
            set { f = value; }
        }
        /// <summary>
        /// Read-only views of the result fields. Read them after ValidarCfd33 returns false to
        /// learn which check failed, which rule rejected and why.
        /// </summary>
        public string Resultado { get { return _strResultado; } }
        public string ErrorCode { get { return _strErrorCode; } }
        public string RechazoId { get { return _strRechazoId; } }
        public string ErrorMetodo { get { return _strErrorMetodo; } }

        /// <summary>
        /// Write-only. Only ValidarImpuestos reads the stored value, when it decides whether to run
        /// the header rate check.
        /// </summary>
        public string RfcProvCertif { set { _strRfcProvCertif = value; } }
        /// <summary>
        /// Write-only setter for the document. There is no getter, and the instance keeps this
        /// reference until another is assigned or Dispose replaces it.
        /// </summary>
        public CFDI CFDI {
            set { cfdi = value; }
        }
        /// <summary>
        /// Runs every check in sequence and returns false at the first failure, leaving that
        /// check's codes and message in the fields. CargaCatMonedas comes first because every
        /// decimal-count check reads DictCatMonedas. Header checks come before ValidacionConceptos
        /// and ValidarImpuestos, and ValidarFormaPago and ValidarResidenciaFiscal set flags used
        /// further on. Returns true only when every check passes.
        /// </summary>
        public bool ValidarCfd33()
        {

            // Initial code and method name for this run. Each check overwrites both when it
            // starts, and the catch below replaces them with 330001 if an exception escapes a
            // check.
            _strErrorCode = "331000";
            _strErrorMetodo = "ValidarCfd33";
            try
            {
                // Fills DictCatMonedas on the first run only; later runs on the same instance
                // reuse the table.
                CargaCatMonedas();
                // Must run before ValidarMetodoPago because it sets _boolPagos, which that check
                // reads instead of querying the complement again.
                if (!ValidarFormaPago())
                {
                    return false;
                }

                if (!ValidarSubTotal())
                {
                    return false;
                }
                // Runs after ValidarSubTotal, so Descuento is compared with a SubTotal that has
                // already passed its own decimal and sum checks.
                if (!ValidarDescuento())
                {
                    return false;
                }

                if (!ValidarMoneda())
                {
                    return false;
                }
                // ValidarTotal recomputes the total from SubTotal and Descuento, both already
                // checked, plus header and local tax totals. The header tax totals are only
                // verified later, by ValidarImpuestos.
                if (!ValidarTotal())
                {
                    return false;
                }
                // ValidarTipoComprobante rejects a header Impuestos node for T, P and N before
                // ValidarImpuestos looks at that node.
                if (!ValidarTipoComprobante())
                {
                    return false;
                }
                if (!ValidarMetodoPago())
                {
                    return false;
                }
                if (!ValidarRegimenFiscal())
                {
                    return false;
                }
                // Must run before ValidarNumRegIdTrib and the pedimento checks inside
                // ValidacionConceptos because it sets _boolComercio.
                if (!ValidarResidenciaFiscal())
                {
                    return false;
                }
                if (!ValidarNumRegIdTrib())
                {
                    return false;
                }
                if (!ValidaUsoCFDI())
                {
                    return false;
                }
                // Per-concepto checks. They return at the first concepto that fails, so later
                // conceptos are not examined.
                if (!ValidacionConceptos())
                {
                    return false;
                }
                //validacion del nodo de impuestos a nivel comprobante;
                if (!ValidarImpuestos())
                {
                    return false;
                }
                // True only after all checks ran. ErrorCode then holds the code set by the last
                // check that ran, not an empty string.
                return true;
            }
            catch (Exception ex)
            {
                // Reached when an exception escapes without a handler of its own. One example is
                // an exception thrown directly by ValidacionConceptos while it reads Conceptos;
                // another is one thrown while a check's flag is computed before its try.
                _strErrorCode = "330001";
                _strErrorMetodo = "Comprobante_Validar";
                // Builds the message from the exception text with apostrophes and slashes removed
                // and line breaks turned into spaces, so it fits on one line. Every catch in the
                // class repeats the same cleanup.
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    // Appends the inner exception's message, cleaned the same way, after an HTML
                    // <br> separator.
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                }
                return false;
            }
        }

        /// <summary>
        /// metodo que valida la forma de Pago si esta el complemento pagos ;
        /// </summary>
        /// <returns></returns>
        private bool ValidarFormaPago()
        {
            // A document carrying the Pagos complement may not have FormaPago, and a document
            // whose MetodoPago is PPD must have FormaPago Item99. _boolPagos is computed before
            // the try, so an exception from that lookup is caught by ValidarCfd33, not here.
            _strErrorCode = "331100";
            _strErrorMetodo = "ValidarFormaPago";
            // Stored in a field so that ValidarMetodoPago can apply the Pagos rule without asking
            // f again.
            _boolPagos = f.existeComplementoCFD33(cfdi, "Pagos");
            try
            {
                //si existe complemento Pagos el CFD no debe de tener el atributo formPago
                if (_boolPagos)
                {
                    if (cfdi.comprobante33.FormaPagoSpecified)
                    {
                        _strResultado = "el atributo Forma de pago no debe existir si el _cfdi contiene el complemento de Pagos";
                        _strRechazoId = "331100-1";
                        return false;
                    }

                }
                //si el metodo de pago es PPD la forma de pago debe existir y ser 99;
                if (cfdi.comprobante33.MetodoPagoSpecified)
                {
                    // Example: MetodoPago PPD with FormaPago absent, or present with any value
                    // other than Item99, fails with 331100-2. Any other MetodoPago value, or no
                    // MetodoPago at all, skips the rule.
                    if (cfdi.comprobante33.MetodoPago.Equals(c_MetodoPago.PPD))
                    {
                        if (!cfdi.comprobante33.FormaPagoSpecified || !cfdi.comprobante33.FormaPago.Equals(c_FormaPago.Item99))
                        {
                            _strResultado = "En caso de que el metodo de pago sea PPD la forma de pago debe ser 99 (Por definir)";
                            _strRechazoId = "331100-2";
                            return false;
                        }
                    }
                }
                return true;
            }
            catch (Exception ex)
            {
                // Exception codes in this class follow the 3300xx pattern, distinct from the
                // 33xx00 codes set when each check starts. ErrorCode therefore shows whether a
                // rule rejected the document or an exception was thrown.
                _strErrorCode = "330002";
                _strErrorMetodo = "ValidarFormaPago";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                }
                return false;
            }
        }
        /// <summary>
        /// metodo que Valida el SubTotal
        /// </summary>
        /// <returns></returns>
        private bool ValidarSubTotal()
        {
            // Checks SubTotal's decimal count against the currency. For types I, E and N it must
            // also equal the sum of concepto Importe values; for every other type it must be zero.
            _strErrorCode = "331200";
            _strErrorMetodo = "ValidarSubTotal";

            try
            {
                // Resets the shared scratch values before getTotalDecimales writes intMonto and
                // the loop below adds into suma.
                intMonto = 0;
                suma = 0.0M;
                //validacion si el subtotal tiene  mas decimales de los que la moneda soporta.

                if (!getTotalDecimales(cfdi.comprobante33.SubTotal, ref intMonto, ref intMoneda))
                {
                    // getTotalDecimales only returns false after storing the currency's limit, so
                    // intMoneda here is that limit. Example: Moneda MXN allows 2 decimals,
                    // SubTotal 100.125 has 3, and the check rejects with 331200-1.
                    _strResultado = "EL subtotal no es correcto dado que la moneda " + cfdi.comprobante33.Moneda.ToString() + " soporta hasta  " + intMoneda + " decimales";
                    _strRechazoId = "331200-1";
                    return false;

                }
                //Validar cuando el tipo de comprobante sea I, E o N .
                if (cfdi.comprobante33.TipoDeComprobante.Equals(c_TipoDeComprobante.I) || cfdi.comprobante33.TipoDeComprobante.Equals(c_TipoDeComprobante.E) || cfdi.comprobante33.TipoDeComprobante.Equals(c_TipoDeComprobante.N))
                {
                    // Example: concepto Importe values 50.00 and 30.50 give suma 80.50, so
                    // SubTotal 80.50 passes the first comparison below.
                    for (int i = 0; i < cfdi.comprobante33.Conceptos.Length; i++)
                    {

                        suma = suma + cfdi.comprobante33.Conceptos[i].Importe;

                    }
                    // Decimal Equals compares values, not scale, so 80.5 and 80.50 are equal. When
                    // the exact sum differs, SubTotal may still equal f.getRedondeo(suma,
                    // intMoneda) before the check rejects with 331200-2.
                    if (!cfdi.comprobante33.SubTotal.Equals(suma))
                    {
                        // intMoneda is refreshed by getTotalDecimales only when SubTotal's text
                        // contains a period. For a whole SubTotal it still holds the value from an
                        // earlier call, which is 0 on the first run of the instance.
                        if (!cfdi.comprobante33.SubTotal.Equals(f.getRedondeo(suma, intMoneda)))
                        {
                            _strResultado = "Los importes sumados  " + suma + " no son igual al del atributo subtotal  " + cfdi.comprobante33.SubTotal + "";
                            _strRechazoId = "331200-2";
                            return false;

                        }
                    }

                }
                //VALIDAR CUANO EL tipodecomprodante sea T o P
                else
                {
                    //Si el subtotal no es igual a 0
                    if (!cfdi.comprobante33.SubTotal.Equals((Decimal)0))
                    {
                        _strResultado = "EL subtotal debe de ser igual a cero cuando el tipo de comprobante sea T o P";
                        _strRechazoId = "331200-3";
                        return false;
                    }
                    
                }
                return true;
            }
            catch (Exception ex)
            {
                _strErrorCode = "330003";
                _strErrorMetodo = "ValidarSubTotal";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                }
                return false;
            }
        }
        /// <summary>
        /// Metodo que valida el Descuento a nivel comprobante no es valido validar que el descuento deba de existir a nivel concepto
        /// </summary>
        /// <returns></returns>
        private bool ValidarDescuento()
        {
            // Checks the header Descuento against the currency decimals and against SubTotal. For
            // types I, E and N it must also be present exactly when at least one concepto has a
            // Descuento, and must equal their sum. descuentoGeneral is read before the try, so an
            // exception there goes to ValidarCfd33.
            _strErrorCode = "331300";
            _strErrorMetodo = "ValidarDescuento";
            bool descuentosConceptos = false;
            bool descuentoGeneral = cfdi.comprobante33.DescuentoSpecified;
            try
            {
                intMonto = 0;
                suma = 0.0M;
                //Validar Que si el descuento existe tenga la misma cantidad de decimales que la moneda soporte;
                if (descuentoGeneral)
                {
                    // Same decimal rule as SubTotal. Example: with MXN, Descuento 10.555 is
                    // rejected with 331300-1.
                    if (!getTotalDecimales(cfdi.comprobante33.Descuento, ref intMonto, ref intMoneda))
                    {
                        _strResultado = "EL atributo descuento no es correcto dado que la moneda " + cfdi.comprobante33.Moneda.ToString() + " soporta hasta  " + intMoneda + " decimales";
                        _strRechazoId = "331300-1";
                        return false;
                    }

                    //Validar que si el descuento existe no debe ser mayor al subtotal
                    if (cfdi.comprobante33.Descuento > cfdi.comprobante33.SubTotal)
                    {
                        _strResultado = "EL  atributo descuento no es correcto  debe de ser menor o igual al subtotal";
                        _strRechazoId = "331300-2";
                        return false;
                    }

                }

                //Validar cuando el tipo de comprobante sea I, E o N .
                if (cfdi.comprobante33.TipoDeComprobante.Equals(c_TipoDeComprobante.I) || cfdi.comprobante33.TipoDeComprobante.Equals(c_TipoDeComprobante.E) || cfdi.comprobante33.TipoDeComprobante.Equals(c_TipoDeComprobante.N))
                {
                    // Adds up only the conceptos whose Descuento is specified, and records whether
                    // any was found.
                    for (int i = 0; i < cfdi.comprobante33.Conceptos.Length; i++)
                    {
                        //verificar si lkos conceptos tiene el elemento hijo descuento
                        if (cfdi.comprobante33.Conceptos[i].DescuentoSpecified)
                        {
                            suma = suma + cfdi.comprobante33.Conceptos[i].Descuento;
                            descuentosConceptos = true;
                        }
                    }
                    // si el _cfdi a nivel general tiene descuento
                    if (descuentoGeneral)
                    {
                        //validar que exista descuento en almenos un concepto
                        if (!descuentosConceptos)
                        {
                            _strResultado = "EL atributo descuento no es necesario dado que no se tiene descuento en algun concepto del comprobante";
                            _strRechazoId = "331300-3";
                            return false;
                        }
                        //Validar que el atributo descuento sea igual a la sumatoria de los descuentos a nivel concepto
                        if (!cfdi.comprobante33.Descuento.Equals(suma))
                        {
                            if (!cfdi.comprobante33.Descuento.Equals(f.getRedondeo(suma, intMoneda)))
                            {
                                _strResultado = "EL atributo descuento " + cfdi.comprobante33.Descuento + " no es correcto  debe de ser igual a la suma de los descuentos " + suma + " por concepto";
                                _strRechazoId = "331300-4";
                                return false;
                            }
                        }
                    }
                    //si el _cfdi no tiene descuento a nivel general
                    else
                    {
                        //si los conceptos tienen descuento el general debe existir
                        if (descuentosConceptos)
                        {
                            _strResultado = "EL atributo descuento necesario dado que se tiene descuentos en los conceptos del comprobante";
                            _strRechazoId = "331300-5";
                            return false;

                        }
                    }
                }
                // For types other than I, E and N only the header-level rules above apply.
                // ValidarTipoComprobante rejects concepto discounts for T and P later.
                return true;
            }
            catch (Exception ex)
            {
                _strErrorCode = "330004";
                _strErrorMetodo = "ValidarDescuento";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                }
                return false;
            }
        }
        /// <summary>
        /// Metodo que valida la moneda 
        /// </summary>
        /// <returns></returns>
        private bool ValidarMoneda()
        {
            // Applies three currency rules. TipoCambio is required for any currency other than MXN
            // and XXX, it must be exactly 1 when given with MXN, and type N documents must use
            // MXN. The rules are independent, and the first to fail returns.
            _strErrorCode = "331400";
            _strErrorMetodo = "ValidarMoneda";
            try
            {
                //si la moneda no es MXn o XXX validar que exista el tipo de cambio
                if (!cfdi.comprobante33.Moneda.Equals(c_Moneda.MXN) && !cfdi.comprobante33.Moneda.Equals(c_Moneda.XXX))
                {
                    // Any currency other than MXN and XXX without TipoCambio fails with 331400-1.
                    // XXX without TipoCambio passes.
                    if (!cfdi.comprobante33.TipoCambioSpecified)
                    {
                        _strResultado = "El atributo TipoCambio debe existir dado que no es mondea MXN o XXX";
                        _strRechazoId = "331400-1";
                        return false;
                    }
                }
                //si la moneda es MXN 
                if (cfdi.comprobante33.Moneda.Equals(c_Moneda.MXN))
                {
                    //si la moneda es MXN y existe tipo de cambio debe de ser igual a 1
                    if (cfdi.comprobante33.TipoCambioSpecified)
                    {
                        // Compares decimal values, so 1, 1.0 and 1.000000 all pass, while 1.5
                        // fails with 331400-2. MXN without TipoCambio also passes.
                        if (!cfdi.comprobante33.TipoCambio.Equals((decimal)1))
                        {
                            _strResultado = "El atributo TipoCambio debe de ser 1 cuando la moneda sea MXN de lo contrario omitir el atributo";
                            _strRechazoId = "331400-2";

                            return false;
                        }
                    }
                }
                //si es de comercio y la moneda es diferente de MXN
                if (cfdi.comprobante33.TipoDeComprobante.Equals(c_TipoDeComprobante.N))
                {
                    if (!cfdi.comprobante33.Moneda.Equals(c_Moneda.MXN))
                    {
                        _strResultado = "EL atributo Tipo de Comprobante es N la moneda debe de ser MXN.";
                        _strRechazoId = "331400-3";
                        return false;
                    }
                }
                return true;
            }
            catch (Exception ex)
            {
                _strErrorCode = "330005";
                _strErrorMetodo = "ValidarMoneda";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                }
                return false;
            }
        }
        /// <summary>
        /// metodo que valida el total;
        /// </summary>
        /// <returns></returns>
        private bool ValidarTotal()
        {
            // Checks Total's decimals and forces Total to zero for T and P. It then recomputes
            // SubTotal minus Descuento plus transferred taxes minus withheld taxes, including the
            // totals of the local-tax complement, and requires an exact match. Unlike SubTotal and
            // Descuento, Total gets no rounded alternative.
            _strErrorCode = "331500";
            _strErrorMetodo = "ValidarTotal";

            try
            {
                // The four tax accumulators start at zero, so data that is absent adds nothing to
                // the recomputed total.
                intMonto = 0;
                suma = 0.0M;
                decimal totalTraslados = 0.0M;
                decimal totalRetenciones = 0.0M;
                decimal totalRetenidosLocales = 0.0M;
                decimal totalTrasladosLocales = 0.0M;
                //validar numero de decimales en el atributo total
                if (!getTotalDecimales(cfdi.comprobante33.Total, ref intMonto, ref intMoneda))
                {
                    // Example: with MXN, Total 116.001 has 3 decimals and fails with 331500-1.
                    _strResultado = "EL atributo total no es correcto dado que la moneda " + cfdi.comprobante33.Moneda.ToString() + " soporta hasta  " + intMoneda + " decimales";
                    _strRechazoId = "331500-1";
                    return false;
                }
                //Si el tipo de comprobante es P o T el total debe ser 0;
                if (cfdi.comprobante33.TipoDeComprobante.Equals(c_TipoDeComprobante.T) || cfdi.comprobante33.TipoDeComprobante.Equals(c_TipoDeComprobante.P))
                {
                    // Only T and P are forced to zero. The recomputation below still runs for
                    // them, and for every type.
                    if (!cfdi.comprobante33.Total.Equals((decimal)0))
                    {
                        _strResultado = "EL atributo total debe ser igual a 0 cuando el tipo de comprobante sea T o P.";
                        _strRechazoId = "331500-2";
                        return false;
                    }

                }
                //obtenemos los atributos de TotalDeRetenciones y  totaldetraslados de el _cfdi;

                totalRetenidosLocales = string.IsNullOrEmpty(f.getComplementoValorCFD33(cfdi, "ImpuestosLocales", "TotaldeRetenciones")) ? 0.0M : decimal.Parse(f.getComplementoValorCFD33(cfdi, "ImpuestosLocales", "TotaldeRetenciones"));
                // Each local total is read twice from the ImpuestosLocales complement: once to
                // test for null or empty and once to parse it. An empty value counts as 0. A value
                // decimal.Parse cannot read throws, and the catch reports it as 330006.
                totalTrasladosLocales = string.IsNullOrEmpty(f.getComplementoValorCFD33(cfdi, "ImpuestosLocales", "TotaldeTraslados")) ? 0.0M : decimal.Parse(f.getComplementoValorCFD33(cfdi, "ImpuestosLocales", "TotaldeTraslados"));
                //obtenemos los atributos de TotalImpuestosTrasladados y  TotalImpuestosRetenidos de el elemento Impuestos en el _cfd;
                if (cfdi.comprobante33.Impuestos != null)
                {
                    // Without a header Impuestos node both header totals stay 0, and only the
                    // local totals adjust SubTotal minus Descuento.
                    totalTraslados = cfdi.comprobante33.Impuestos.TotalImpuestosTrasladados; 
                    totalRetenciones = cfdi.comprobante33.Impuestos.TotalImpuestosRetenidos;
                }
                // Descuento is read whether or not DescuentoSpecified is set. Example: SubTotal
                // 1000, Descuento 100, transferred 144, withheld 10 and no local taxes give 1000 -
                // 100 + 144 - 10 = 1034.
                suma = (cfdi.comprobante33.SubTotal - cfdi.comprobante33.Descuento + (totalTraslados + totalTrasladosLocales)) - (totalRetenciones + totalRetenidosLocales);
                //Validar que estemos sumarizando correctamente el total.
                if (!cfdi.comprobante33.Total.Equals(suma))
                {
                    // Total must equal that figure exactly. With the example, 1034.00 passes
                    // because decimal equality ignores trailing zeros, but 1034.01 fails with
                    // 331500-3.
                    _strResultado = "EL atributo total debe de ser igual a la suma de el subtotal - menos descuentos mas impuestos trasladados menos impuestos retenidos";
                    _strRechazoId = "331500-3";
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                _strErrorCode = "330006";
                _strErrorMetodo = "ValidarTotal";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                }
                return false;
            }
        }
        /// <summary>
        /// metodo que valida el tipo de Comprobante;
        /// </summary>
        /// <returns></returns>
        private bool ValidarTipoComprobante()
        {
            // For types T, P and N, forbids CondicionesDePago and the header Impuestos node. For T
            // and P it also forbids any concepto Descuento. Other types pass untouched.
            _strErrorCode = "331600";
            _strErrorMetodo = "ValidarTipoComprobante";
            try
            {
                //validaciones para tipo de comprobante T, P o N
                if (cfdi.comprobante33.TipoDeComprobante.Equals(c_TipoDeComprobante.T) || cfdi.comprobante33.TipoDeComprobante.Equals(c_TipoDeComprobante.P) || cfdi.comprobante33.TipoDeComprobante.Equals(c_TipoDeComprobante.N))
                {
                    // no debe existir condiciones de pago
                    if (cfdi.comprobante33.CondicionesDePago != null)
                    {
                        _strResultado = "El atributo Condiciones de Pago no debe de existir con los tipos de comprobante T,P,N.";
                        _strRechazoId = "331600-1";
                        return false;
                    }
                    // no debe existir los impuestos
                    if (cfdi.comprobante33.Impuestos != null)
                    {
                        // This runs before ValidarImpuestos, so for T and P a header Impuestos
                        // node is rejected here with 331600-2, and 333500-1 is not reached for
                        // that case.
                        _strResultado = "El elemento impuestos no debe de existir cuando el tipo de comprobante T,P,N.";
                        _strRechazoId = "331600-2";
                        return false;
                    }
                    //no debe de existir descuentos en los conceptos
                    if (!cfdi.comprobante33.TipoDeComprobante.Equals(c_TipoDeComprobante.N))
                    {
                        // N is excluded from the concepto discount rule; for N, ValidarDescuento
                        // checks the discounts against the header instead.
                        if (cfdi.comprobante33.Conceptos.Length > 0)
                        {
                            for (int i = 0; i < cfdi.comprobante33.Conceptos.Length; i++)
                            {

                                // Stops at the first concepto with a discount; the rejection text
                                // does not say which concepto it was.
                                if (cfdi.comprobante33.Conceptos[i].DescuentoSpecified)
                                {
                                    _strResultado = "Los descuentos por conceptos no deben de existir para el tipo de comprobante T,P.";
                                    _strRechazoId = "331600-4";
                                    return false;
                                }
                            }
                        }
                    }
                }
                return true;
            }
            catch (Exception ex)
            {
                _strErrorCode = "330007";
                _strErrorMetodo = "ValidarTipoComprobante";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                }
                return false;
            }
        }
        /// <summary>
        /// metodo que valida el metodo de pago
        /// </summary>
        /// <returns></returns>
        private bool ValidarMetodoPago()
        {
            // Second half of the Pagos rule: with the Pagos complement present, MetodoPago must be
            // absent. It relies on _boolPagos from ValidarFormaPago rather than looking the
            // complement up again.
            _strErrorCode = "331700";
            _strErrorMetodo = "ValidarMetodoPago";
            try
            {
                //si existe complemento Pagos el CFD no debe de tener el atributo MetodoPago
                if (_boolPagos)
                {
                    if (cfdi.comprobante33.MetodoPagoSpecified)
                    {
                        _strResultado = "el atributo Metodo de Pago no debe existir si el _cfdi contiene el complemento de Pagos";
                        _strRechazoId = "331700-1";
                        return false;
                    }

                }
                return true;
            }
            catch (Exception ex)
            {
                _strErrorCode = "330008";
                _strErrorMetodo = "ValidarMetodoPago";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                }
                return false;
            }
        }
        /// <summary>
        /// metodo que valida el regimen Fiscal;
        /// </summary>
        /// <returns></returns>
        private bool ValidarRegimenFiscal()
        {
            // Chooses the catalog by the length of the issuer RFC: exactly 12 characters selects
            // c_PersonasMorales, and any other length selects c_PersonasFisicas. RegimenFiscal
            // passes when its enum name matches the name of some member of the chosen catalog.
            _strErrorCode = "331800";
            _strErrorMetodo = "ValidarRegimenFiscal";
            bool existeClave = false;
            try
            {
                //definir si es persona Moral;
                if (cfdi.comprobante33.Emisor.Rfc.Length == 12)
                {
                    //obtener los valores del enumaradores de personas morales;
                    foreach (var value in Enum.GetValues(typeof(c_PersonasMorales)))
                    {
                        //validar que el valor del objeto emisores regimen fiscal se encuentre en el catalogo de personas morales
                        if (value.ToString().Equals(cfdi.comprobante33.Emisor.RegimenFiscal.ToString()))
                        {
                            // Matching is by member name, not by underlying number, so the catalog
                            // enums only need names in common with RegimenFiscal's type. The loop
                            // stops at the first match.
                            existeClave = true;
                            break;
                        }
                    }
                    //validar si existe el regimen fiscla;
                    if (!existeClave)
                    {
                        _strResultado = "el regimen fiscal no corresponde al tipo de persona moral";
                        _strRechazoId = "331800-1";
                        return false;
                    }
                }
                else
                {
                    //obtener los valores del enumaradores de personas Fisicas;
                    foreach (var value in Enum.GetValues(typeof(c_PersonasFisicas)))
                    {
                        //validar que el valor del objeto emisores regimen fiscal se encuentre en el catalogo de personas fisicas
                        if (value.ToString().Equals(cfdi.comprobante33.Emisor.RegimenFiscal.ToString()))
                        {
                            existeClave = true;
                            break;
                        }
                    }
                    //validar si existe el regimen fiscla;
                    if (!existeClave)
                    {
                        // The rejection names the kind of person implied by the RFC length, so the
                        // caller can tell which catalog was used.
                        _strResultado = "el regimen fiscal no corresponde al tipo de persona fisica";
                        _strRechazoId = "331800-2";
                        return false;
                    }
                }
                return true;
            }
            catch (Exception ex)
            {
                _strErrorCode = "330009";
                _strErrorMetodo = "ValidarRegimenFiscal";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                }
                return false;
            }
        }
        /// <summary>
        /// medoto que valida la residencia Fiscal;
        /// </summary>
        /// <returns></returns>
        private bool ValidarResidenciaFiscal()
        {
            // Requires Receptor.ResidenciaFiscal, and forbids the value MEX, in two cases: the
            // receiver RFC is XEXX010101000 and the ComercioExterior complement is present, or
            // NumRegIdTrib is given. _boolComercio is set here, before the try, for the checks
            // that follow.
            _strErrorCode = "331900";
            _strErrorMetodo = "ValidarResidenciaFiscal";
            _boolComercio = f.existeComplementoCFD33(cfdi, "ComercioExterior");
            try
            {
                //validar que si el rfc es XEXX010101000 y existe el complemento comercio exterior o que exista el NumRegIdTrib en ese caso debe de existir el atributo residencia Fiscal.
                if ((cfdi.comprobante33.Receptor.Rfc.ToUpper().Equals("XEXX010101000") && _boolComercio) || cfdi.comprobante33.Receptor.NumRegIdTrib != null)
                {
                    // Example: NumRegIdTrib present without ResidenciaFiscal fails with 331900-1
                    // whatever the RFC. The RFC is upper-cased before comparison, so case does not
                    // matter.
                    if (!cfdi.comprobante33.Receptor.ResidenciaFiscalSpecified)
                    {
                        _strResultado = "error en el elemento receptor el atributo residencia fiscal debe de existir";
                        _strRechazoId = "331900-1";
                        return false;
                    }
                    //Validar que el valor de colmpemento reptor residencia Fiscal sea diferente de MEX.
                    if (cfdi.comprobante33.Receptor.ResidenciaFiscal.Equals(c_Pais.MEX))
                    {
                        // A ResidenciaFiscal of MEX in either triggering case fails with 331900-2.
                        _strResultado = "error en el elemento receptor el atributo residencia fiscal no debe ser igual a MEX";
                        _strRechazoId = "331900-2";
                        return false;
                    }
                }
                return true;
            }
            catch (Exception ex)
            {
                _strErrorCode = "330010";
                _strErrorMetodo = "ValidarResidenciaFiscal";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                }
                return false;
            }
        }
        /// <summary>
        /// Mirrors ValidarResidenciaFiscal from the NumRegIdTrib side. The attribute is allowed
        /// only with the RFC XEXX010101000, and is required when ResidenciaFiscal is given or when
        /// that RFC comes with the ComercioExterior complement. It reads _boolComercio, so it must
        /// run after ValidarResidenciaFiscal.
        /// </summary>
        private bool ValidarNumRegIdTrib()
        {
            _strErrorCode = "332000";
            _strErrorMetodo = "ValidarNumRegIdTrib";
            try
            {
                //Validar que si el Receptor rfc no es XEXX010101000 y ademas tiene el atributo NumRegIdTrib en ese caso no deberia de existir en el elemento receptor
                if (!cfdi.comprobante33.Receptor.Rfc.ToUpper().Equals("XEXX010101000") && cfdi.comprobante33.Receptor.NumRegIdTrib != null)
                {
                    // Upper-casing before the comparison means a lower-case spelling of
                    // XEXX010101000 counts as the same RFC. Any other RFC with NumRegIdTrib fails
                    // with 332000-1.
                    _strResultado = "error en el elemento receptor el atributo NumRegIdTrib no debe de existir ";
                    _strRechazoId = "332000-1";
                    return false;
                }
                // si el elemento receptor tiene registrado  residencia fiscal pero no NumRegIdTrib o si el rfc es XEXX010101000 y exista el complemento de Comercio 
                if ((cfdi.comprobante33.Receptor.ResidenciaFiscalSpecified && cfdi.comprobante33.Receptor.NumRegIdTrib == null) || (cfdi.comprobante33.Receptor.Rfc.ToUpper().Equals("XEXX010101000") && _boolComercio && cfdi.comprobante33.Receptor.NumRegIdTrib == null))
                {
                    // Example: ResidenciaFiscal present without NumRegIdTrib fails here even for
                    // another RFC, since the first condition does not look at the RFC.
                    _strResultado = "error en el elemento receptor el atributo NumRegIdTrib debe de existir ";
                    _strRechazoId = "332000-2";
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                _strErrorCode = "330011";
                _strErrorMetodo = "ValidarNumRegIdTrib";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                }
                return false;
            }
        }
        /// <summary>
        /// metodo que valida el Uso Del CFDi
        /// </summary>
        /// <returns></returns>
        private bool ValidaUsoCFDI()
        {
            // Uses the same length-based split as ValidarRegimenFiscal, but on the receiver RFC.
            // Exactly 12 characters selects c_usoCFDIMorales, any other length selects
            // c_UsoCFDIFisicas, and UsoCFDI must match a member name of the chosen enum.
            _strErrorCode = "332100";
            _strErrorMetodo = "ValidaUsoCFDI";
            bool existeClave = false;
            try
            {
                //definir si es persona Moral;
                if (cfdi.comprobante33.Receptor.Rfc.Length == 12)
                {
                    //obtener los valores del enumaradores de uso cfdi morales;
                    foreach (var value in Enum.GetValues(typeof(c_usoCFDIMorales)))
                    {
                        //validar que el valor del uso del cfdi se encuentre en el catalogo
                        if (value.ToString().Equals(cfdi.comprobante33.Receptor.UsoCFDI.ToString()))
                        {
                            // Stops at the first matching name; the flag only records that some
                            // member matched.
                            existeClave = true;
                            break;
                        }
                    }
                    //validar si existe la clave de uso del cfdi
                    if (!existeClave)
                    {
                        // The rejection includes the refused UsoCFDI name and the kind of person
                        // implied by the RFC length.
                        _strResultado = "error la clave del uso del _cfdi " + cfdi.comprobante33.Receptor.UsoCFDI.ToString() + " no corresponde con el tipo de persona Moral ";
                        _strRechazoId = "332100-1";
                        return false;
                    }
                }
                else
                {
                    //obtener los valores del enumaradores de personas Fisicas;
                    foreach (var value in Enum.GetValues(typeof(c_UsoCFDIFisicas)))
                    {
                        //validar que el valor del uso del cfdi se encuentre en el catalogo
                        if (value.ToString().Equals(cfdi.comprobante33.Receptor.UsoCFDI.ToString()))
                        {
                            existeClave = true;
                            break;
                        }
                    }
                    //validar si existe la clave de uso del cfdi
                    if (!existeClave)
                    {
                        _strResultado = "error la clave del uso del _cfdi " + cfdi.comprobante33.Receptor.UsoCFDI.ToString() + " no corresponde con el tipo de persona Fisica ";
                        _strRechazoId = "332100-2";
                        return false;
                    }
                }
                return true;
            }
            catch (Exception ex)
            {
                _strErrorCode = "330012";
                _strErrorMetodo = "ValidaUsoCFDI";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                }
                return false;
            }
        }
        /// <summary>
        /// medoto que valida los conceptos;
        /// </summary>
        /// <returns></returns>
        private bool ValidacionConceptos()
        {
            // Runs the per-concepto checks for each index in order and returns false at the first
            // failure. An empty Conceptos array passes. It has no handler of its own, so an
            // exception from reading Conceptos here reaches ValidarCfd33's catch.
            for (int i = 0; i < cfdi.comprobante33.Conceptos.Length; i++)
            {

                if (!ValidaClaveProdServ(i))
                {
                    return false;
                }
                if (!ValidarValorUnitario(i))
                {
                    return false;
                }
                if (!ValidarImporte(i))
                {
                    return false;
                }
                // This is the overload that takes an index, the concepto-level discount check, not
                // the header ValidarDescuento.
                if (!ValidarDescuento(i))
                {
                    return false;
                }
                if (!ValidarConceptosImpuestos(i))
                {
                    return false;
                }
                // The customs and Parte checks run last for each concepto. They set no codes
                // themselves, so a failure there carries the code of the pedimento, unit-value or
                // amount check that rejected.
                if (!ValidarConceptosInformacionAduanera(i))
                {
                    return false;
                }
                if (!ValidarConceptosParte(i))
                {
                    return false;
                }
            }
            return true;
        }
        /// <summary>
        /// metodo que valida los impuestos a nivel concepto
        /// </summary>
        /// <returns></returns>
        private bool ValidarConceptosImpuestos(int numConcepto)
        {
            // Validates one concepto's Impuestos node, first its Traslados and then its
            // Retenciones. Every entry gets five checks in a fixed order: base, required fields,
            // factor, rate and amount. A concepto without Impuestos passes.
            _strErrorCode = "332600";
            _strErrorMetodo = "ValidarConceptosImpuestos";
            // Passed to each helper, which compares it with the literal traslados; any other value
            // makes a helper read Retenciones.
            string strTipoImpuesto = string.Empty;
            try
            {
                //validar si el nodo impuestos a nivel concepto existe;
                if (cfdi.comprobante33.Conceptos[numConcepto].Impuestos != null)
                {
                    //validar nodo traslados en caso que exista;
                    if (cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Traslados != null)
                    {
                        // A present but empty array fails with 332600-1. A null array is treated
                        // as absent and skipped.
                        if (cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Traslados.Length < 1)
                        {
                            // Messages number conceptos from 1, so index 0 is reported as concepto
                            // 1.
                            _strResultado = "El concepto numero " + (numConcepto + 1) + " el elemento Impuestos traslados debe de tener por lo menos un elemento hijo.";
                            _strRechazoId = "332600-1";
                            return false;
                        }
                        // Set before the loop because every helper uses it to pick the list and to
                        // build messages from its first characters.
                        strTipoImpuesto = "traslados";
                        //hacer un for por cada elemento Traslado para validar ;
                        for (int s = 0; s < cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Traslados.Length; s++)
                        {
                            //validar el importe base de nodos traslados;
                            if (!ValidarImpuestoBase(numConcepto, s, strTipoImpuesto))
                            {
                                return false;
                            }
                            //validar el impuesto en los nodos traslados;
                            if (!ValidarImpuestoTipoImpuesto(numConcepto, s, strTipoImpuesto))
                            {
                                return false;
                            }
                            //validar el tipo Factor;
                            if (!ValidarImpuestoTipoFactor(numConcepto, s, strTipoImpuesto))
                            {
                                return false;
                            }
                            //validar el atributo TasaOCuota en cada uno de los Traslados;
                            if (!ValidarImpuestoTasaOCuota(numConcepto, s, strTipoImpuesto))
                            {
                                return false;
                            }
                            //validar el atributo importe en cada uno de los traslados;
                            if (!ValidarImpuestoImporte(numConcepto, s, strTipoImpuesto))
                            {
                                return false;
                            }
                        }
                    }
                    //validar nodo retenciones
                    if (cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Retenciones != null)
                    {
                        if (cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Retenciones.Length < 1)
                        {
                            _strResultado = "El concepto numero " + (numConcepto + 1) + " el elemento Impuestos retenciones debe de tener por lo menos un elemento hijo.";
                            _strRechazoId = "332600-2";
                            return false;
                        }
                        // For retenciones, ValidarImpuestoTipoFactor rejects an exempt factor
                        // before ValidarImpuestoTasaOCuota runs. The rate check can therefore skip
                        // its table for exempt entries without letting an exempt retention pass.
                        strTipoImpuesto = "retenciones";
                        //hacer un for por cada elemento Retenciones para validar ;
                        for (int e = 0; e < cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Retenciones.Length; e++)
                        {
                            //validar el importe base de nodos Retenciones;
                            if (!ValidarImpuestoBase(numConcepto, e, strTipoImpuesto))
                            {
                                return false;
                            }

                            //validar el impuesto en los nodos Retenciones;
                            if (!ValidarImpuestoTipoImpuesto(numConcepto, e, strTipoImpuesto))
                            {
                                return false;
                            }

                            //validar el tipo Factor;
                            if (!ValidarImpuestoTipoFactor(numConcepto, e, strTipoImpuesto))
                            {
                                return false;
                            }

                            //validar el atributo TasaOCuota en cada uno de las Retenciones;
                            if (!ValidarImpuestoTasaOCuota(numConcepto, e, strTipoImpuesto))
                            {
                                return false;
                            }

                            //validar el atributo importe en cada uno de los Retenciones;
                            if (!ValidarImpuestoImporte(numConcepto, e, strTipoImpuesto))
                            {
                                return false;
                            }

                        }
                    }

                }

                return true;
            }
            catch (Exception ex)
            {
                // ValidarImpuestoBase's catch uses the same code, 330017, so the two can only be
                // told apart through ErrorMetodo.
                _strErrorCode = "330017";
                _strErrorMetodo = "ValidarConceptosImpuestos";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                }
                return false;
            }
        }
        /// <summary>
        /// metodo que valida el informacion aduanera por concepto si existe;
        /// </summary>
        /// <param name="numConcepto"></param>
        /// <returns></returns>
        private bool ValidarConceptosInformacionAduanera(int numConcepto)
        {

            // verificar si existe el elemento informacion aduanera;
            if (cfdi.comprobante33.Conceptos[numConcepto].InformacionAduanera != null)
            {

                // Null and empty arrays both pass. Each entry's pedimento is checked in order, and
                // the first failure returns with the code set by ValidarAduanasNumPedimento, since
                // this method sets none.
                if (cfdi.comprobante33.Conceptos[numConcepto].InformacionAduanera.Length > 0)
                {
                    for (int a = 0; a < cfdi.comprobante33.Conceptos[numConcepto].InformacionAduanera.Length; a++)
                    {
                        //Validar el elemento aduanas numero Pedimento;
                        if (!ValidarAduanasNumPedimento(numConcepto, a))
                        {
                            return false;
                        }
                    }
                }
            }

            return true;
        }
        /// <summary>
        /// metodo que valida el la informacion parte
        /// </summary>
        /// <param name="numConcepto"></param>
        /// <returns></returns>
        private bool ValidarConceptosParte(int numConcepto)
        {
            // For each Parte of the concepto, checks its ValorUnitario and Importe and then the
            // pedimento of each of its own InformacionAduanera entries. Like the concepto-level
            // customs check it sets no code and has no handler, so codes and exceptions come from
            // the called checks.
            if (cfdi.comprobante33.Conceptos[numConcepto].Parte != null)
            {

                if (cfdi.comprobante33.Conceptos[numConcepto].Parte.Length > 0)
                {
                    for (int p = 0; p < cfdi.comprobante33.Conceptos[numConcepto].Parte.Length; p++)
                    {
                        if (!ValidarParteValorUnitario(numConcepto, p))
                        {
                            return false;
                        }
                        if (!ValidarParteImporte(numConcepto, p))
                        {
                            return false;
                        }
                        // verificar si existe el elemento informacion aduanera;
                        if (cfdi.comprobante33.Conceptos[numConcepto].Parte[p].InformacionAduanera != null)
                        {

                            if (cfdi.comprobante33.Conceptos[numConcepto].Parte[p].InformacionAduanera.Length > 0)
                            {
                                for (int a = 0; a < cfdi.comprobante33.Conceptos[numConcepto].Parte[p].InformacionAduanera.Length; a++)
                                {
                                    //Validar el elemento aduanas numero Pedimento;
                                    if (!ValidarParteAduanasNumPedimento(numConcepto, p, a))
                                    {
                                        return false;
                                    }
                                }
                            }
                        }
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// Ties ClaveProdServ keys to complements. A key found in c_ClaveProdServDivisas needs the
        /// Divisas complement, and a key found in c_ClaveProdServIEDU needs instEducativas. The
        /// test only runs when at least one of the two complements is present; with neither, every
        /// key passes.
        /// </summary>
        private bool ValidaClaveProdServ(int numConcepto)
        {
            _strErrorCode = "332200";
            _strErrorMetodo = "ValidaClaveProdServ";
            bool existeClave = false;
            bool existeInstEducativas = false;
            bool existeDivisasArtisticas = false;

            try
            {

                //Validar si el comprobante no contiene el complemento de instEducativas            
                existeInstEducativas = f.existeComplementoConceptoCFD33(cfdi, "instEducativas");
                //Validar si el comprobante no contiene el complemento de Divisas
                existeDivisasArtisticas = f.existeComplementoCFD33(cfdi, "Divisas");
                // instEducativas is looked up at concepto level and Divisas at comprobante level,
                // through two different helpers on f. Either one being present enables the catalog
                // scans below.
                if (existeInstEducativas || existeDivisasArtisticas)
                {
                    //obtener los valores del enumarador de claves de divisas;
                    foreach (var value in Enum.GetValues(typeof(c_ClaveProdServDivisas)))
                    {
                        //validar que el valor de claveProdServ se encuentre en el catalogo de divisas
                        if (((int)value).Equals(int.Parse(cfdi.comprobante33.Conceptos[numConcepto].ClaveProdServ.ToString())))
                        {
                            // ClaveProdServ is converted to text, parsed as an int and compared
                            // with each enum member's integer value. A key that is not a whole
                            // number makes int.Parse throw, reported as 330013.
                            existeClave = true;
                        }
                        //si no existe el complemento pero se registro una clave correspondiente al mismo catalogo
                        if (!existeDivisasArtisticas && existeClave)
                        {
                            // Checked on every pass of the loop, so it fires on the member that
                            // matched. Example: Divisas absent, instEducativas present and a key
                            // equal to a c_ClaveProdServDivisas value fails with 332200-1. The
                            // message shows the zero-based index numConcepto.
                            _strResultado = "La claveProdServ: " + cfdi.comprobante33.Conceptos[numConcepto].ClaveProdServ.ToString() + " contenida en el Concepto numero " + numConcepto + " debe tener el complemento de Divisas ";
                            _strRechazoId = "332200-1";
                            return false;
                        }
                        //reset variable de la existencia de claveProd;
                        existeClave = false;
                    }
                    //obtener los valores del enumarador de claves de instEducativas;
                    foreach (var value in Enum.GetValues(typeof(c_ClaveProdServIEDU)))
                    {
                        //validar que el valor de claveProdServ se encuentre en el catalogo de instEducativas
                        if (((int)value).Equals(int.Parse(cfdi.comprobante33.Conceptos[numConcepto].ClaveProdServ.ToString())))
                        {
                            // The flag is cleared after each member, so a match only affects the
                            // pass that found it.
                            existeClave = true;
                        }
                        //validar que si la clave es del catalogo el concepto contenga el complemento instEducativas
                        if (!existeInstEducativas && existeClave)
                        {
                            // Same pattern for the instEducativas catalog. Example: instEducativas
                            // absent, Divisas present and a key equal to a c_ClaveProdServIEDU
                            // value fails with 332200-2.
                            _strResultado = "La claveProdServ: " + cfdi.comprobante33.Conceptos[numConcepto].ClaveProdServ + " contenida en el Concepto numero " + numConcepto + " debe tener el complemento de instEducativas ";
                            _strRechazoId = "332200-2";
                            return false;
                        }
                        //reset variable de la existencia de claveProd;
                        existeClave = false;
                    }
                }
                return true;
            }
            catch (Exception ex)
            {
                _strErrorCode = "330013";
                _strErrorMetodo = "ValidaClaveProdServ";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                }
                return false;
            }
        }

        private bool ValidarValorUnitario(int numConcepto)
        {
            // For types I, E and N, each concepto's ValorUnitario must be above zero. Other types
            // accept any value, including zero.
            _strErrorCode = "332300";
            _strErrorMetodo = "ValidarValorUnitario";
            try
            {
                intMonto = 0;

                //validar que el valor unitario sea mayor a 0 cuando el tipo de comprobante sea I, E o N
                if (cfdi.comprobante33.TipoDeComprobante.Equals(c_TipoDeComprobante.I) || cfdi.comprobante33.TipoDeComprobante.Equals(c_TipoDeComprobante.E) || cfdi.comprobante33.TipoDeComprobante.Equals(c_TipoDeComprobante.N))
                {
                    if (cfdi.comprobante33.Conceptos[numConcepto].ValorUnitario <= 0.0M)
                    {
                        _strResultado = "EL Valor unitario del concepto numero " + numConcepto + " debe ser mayor a 0 cuando el tipo de comprobante es I,E,N ";
                        _strRechazoId = "332300-2";
                        return false;
                    }

                }
                return true;
            }
            catch (Exception ex)
            {
                _strErrorCode = "330014";
                _strErrorMetodo = "ValidarValorUnitario";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                }
                return false;
            }
        }
        /// <summary>
        /// medoto que valida el Importe
        /// </summary>
        /// <param name="numConcepto"></param>
        /// <returns></returns>
        private bool ValidarImporte(int numConcepto)
        {
            // Checks that a concepto's Importe lies within a lower and an upper limit computed by
            // f from Cantidad, ValorUnitario and the decimal counts of the three values. The
            // counts are taken before the try, from the text of each decimal.
            _strErrorCode = "332400";
            _strErrorMetodo = "ValidarImporte";
            intMonto = 0;
            int decCant = 0;
            int decPrecio = 0;
            int decImpo = 0;
            //validar la presicion del importe en cuanto a la cantidad ;
            if (cfdi.comprobante33.Conceptos[numConcepto].Cantidad.ToString().Contains("."))
            {
                // Counts the digits after the period in the decimal's text, which keeps the stored
                // scale. Example: Cantidad 2.500 gives decCant 3, and a whole 2 gives 0.
                decCant = cfdi.comprobante33.Conceptos[numConcepto].Cantidad.ToString().Split('.')[1].Length;

            }
            //validar la precision del importe en cuanto a VALORUNITARIO;
            if (cfdi.comprobante33.Conceptos[numConcepto].ValorUnitario.ToString().Contains("."))
            {
                decPrecio = cfdi.comprobante33.Conceptos[numConcepto].ValorUnitario.ToString().Split('.')[1].Length;
            }
            //validar la presicion del importe en cuanto a importe;
            if (cfdi.comprobante33.Conceptos[numConcepto].Importe.ToString().Contains("."))
            {
                decImpo = cfdi.comprobante33.Conceptos[numConcepto].Importe.ToString().Split('.')[1].Length;
            }
            try
            {
                // The counts are passed negated. Example: Cantidad 2.500, ValorUnitario 10.00 and
                // Importe 25.00 pass -3, -2 and -2 to f.getLimiteInferior and f.getLimiteSuperior.
                Decimal decLimiteInferior = f.getLimiteInferior(cfdi.comprobante33.Conceptos[numConcepto].Cantidad, cfdi.comprobante33.Conceptos[numConcepto].ValorUnitario, -decCant, -decPrecio, -decImpo);
                Decimal decLimiteSuperior = f.getLimiteSuperior(cfdi.comprobante33.Conceptos[numConcepto].Cantidad, cfdi.comprobante33.Conceptos[numConcepto].ValorUnitario, -decCant, -decPrecio, -decImpo);
                //VALIDAR QUE EL IMPORTE SEA MAYOR O IGUAL AL LIMITE INFERIOR
                if (!(cfdi.comprobante33.Conceptos[numConcepto].Importe >= decLimiteInferior))
                {

                    // Both limits are inclusive, so an Importe equal to either limit passes. Below
                    // the lower limit fails with 332400-2 and above the upper limit with 332400-3.
                    _strResultado = "EL importe " + cfdi.comprobante33.Conceptos[numConcepto].Importe + " del concepto numero " + numConcepto + " no entra dentro del limite inferior permitido " + decLimiteInferior + "";
                    _strRechazoId = "332400-2";
                    return false;
                }
                //VALIDAR QUE EL IMPORTE SEA menor O IGUAL AL LIMITE SUPERIOR
                if (!(cfdi.comprobante33.Conceptos[numConcepto].Importe <= decLimiteSuperior))
                {

                    _strResultado = "EL importe " + cfdi.comprobante33.Conceptos[numConcepto].Importe + " del concepto numero " + numConcepto + " no entra dentro del limite superior  permitido " + decLimiteSuperior + "";
                    _strRechazoId = "332400-3";
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                _strErrorCode = "330015";
                _strErrorMetodo = "ValidarImporte";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                }
                return false;
            }
        }
        /// <summary>
        /// metodo que valida el Descuento
        /// </summary>
        /// <param name="numConcepto"></param>
        /// <returns></returns>
        private bool ValidarDescuento(int numConcepto)
        {
            // Concepto-level discount. When present, it may not have more decimal digits than the
            // concepto's Importe and may not exceed that Importe. A concepto without Descuento
            // passes.
            _strErrorCode = "332500";
            _strErrorMetodo = "ValidarDescuento";
            int decDcto = 0;
            int decImpo = 0;

            try
            {
                //si el elemento descuento existe;
                if (cfdi.comprobante33.Conceptos[numConcepto].DescuentoSpecified)
                {
                    // Digit counts come from the text of each decimal, so trailing zeros count.
                    // Example: Importe 100.00 has 2 and Descuento 5.5 has 1.
                    if (cfdi.comprobante33.Conceptos[numConcepto].Importe.ToString().Contains("."))
                    {
                        decImpo = cfdi.comprobante33.Conceptos[numConcepto].Importe.ToString().Split('.')[1].Length;
                    }
                    if (cfdi.comprobante33.Conceptos[numConcepto].Descuento.ToString().Contains("."))
                    {
                        decDcto = cfdi.comprobante33.Conceptos[numConcepto].Descuento.ToString().Split('.')[1].Length;
                    }
                    //Validar que el descuento tenga la misma cantidad decimal o menor de los decimales del importe;                
                    if (decDcto > decImpo)
                    {
                        // Example: Importe 100.00 with Descuento 5.125 gives 3 > 2 and fails with
                        // 332500-1, while Descuento 5.12 passes. Messages number conceptos from 1.
                        int numConceptoMasUno = numConcepto + 1;
                        _strResultado = "El valor del atributo descuento en el concepto numero " + numConceptoMasUno + " debe de tener hasta la cantidad de decimales que tenga registrado el atributo importe de este concepto";
                        _strRechazoId = "332500-1";
                        return false;
                    }
                    //Validar que el descuento sea menor o igual al importe
                    if (!(cfdi.comprobante33.Conceptos[numConcepto].Descuento <= cfdi.comprobante33.Conceptos[numConcepto].Importe))
                    {
                        // Equal values pass. Example: Descuento 100.01 on Importe 100.00 fails
                        // with 332500-2.
                        int numConceptoMasUno = numConcepto + 1;
                        _strResultado = "El valor del atributo descuento en el concepto numero " + numConceptoMasUno + " debe de ser menor o igual al atributo importe del mismo concepto";
                        _strRechazoId = "332500-2";
                        return false;
                    }
                }
                return true;
            }
            catch (Exception ex)
            {
                _strErrorCode = "330016";
                _strErrorMetodo = "ValidarDescuento";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                }
                return false;
            }
        }
        /// <summary>
        /// metodo que valida los Impuestos a nivel concepto en el atributo base de cada uno de los traslados y retenciones;
        /// </summary>
        /// <param name="numConcepto"></param>
        /// <param name="numImpuesto"></param>
        /// <param name="strTipoImpuesto"></param>
        /// <returns></returns>
        private bool ValidarImpuestoBase(int numConcepto, int numImpuesto, String strTipoImpuesto)
        {
            // Requires Base to be strictly greater than zero for the entry at numImpuesto in the
            // chosen list. It shares code 332600 with ValidarConceptosImpuestos; only the rechazo
            // suffix, 332600-2, tells them apart.
            _strErrorCode = "332600";
            _strErrorMetodo = "ValidarImpuestoBase";
            try
            {
                // One-based numbers for messages. Example: concepto index 0 and impuesto index 1
                // are reported as 1 and 2.
                int numConceptoMasUno = numConcepto + 1;
                int numImpuestoMasUno = numImpuesto + 1;
                //validar si la base es mayor a 0
                if (!((strTipoImpuesto.Equals("traslados") ? cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Traslados[numImpuesto].Base : cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Retenciones[numImpuesto].Base) > 0))
                {
                    // Substring(0, 9) turns traslados into traslados and retenciones into
                    // retencion for the message.
                    _strResultado = "El concepto  numero " + numConceptoMasUno + " presenta en " + strTipoImpuesto.Substring(0, 9) + " numero " + numImpuestoMasUno + " en el atributo base un valor incorrecto debe de ser mayor a 0 ";
                    _strRechazoId = "332600-2";
                    return false;
                }

                return true;
            }
            catch (Exception ex)
            {
                _strErrorCode = "330017";
                _strErrorMetodo = "ValidarImpuestoBase";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                }
                return false;
            }
        }

        /// <summary>
        /// medoto que valida el impuesto dentro del elemento Traslados o retenciones en el concepto
        /// </summary>
        /// <param name="numConcepto"></param>
        /// <param name="numImpuesto"></param>
        /// <param name="strTipoImpuesto"></param>
        /// <returns></returns>
        private bool ValidarImpuestoTipoImpuesto(int numConcepto, int numImpuesto, string strTipoImpuesto)
        {
            // Checks that an entry carries the fields needed to total taxes. For traslados with a
            // factor other than exempt, TasaOCuota and Importe must be specified and Base must be
            // positive. For retenciones on types I, E and N, a positive TasaOCuota requires a
            // positive Base and a positive Importe.
            _strErrorCode = "332700";
            _strErrorMetodo = "ValidarImpuestoTipoImpuesto";
            int numConceptoMasUno = numConcepto + 1;
            int numImpuestoMasUno = numImpuesto + 1;
            try
            {
                if (strTipoImpuesto.Equals("traslados"))
                {
                    //validar en caso de TipoFactor es correspondiente a tasa o cuota validar Importe, base y tasaOCuota como obligatorios
                    if (!(cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Traslados[numImpuesto].TipoFactor).Equals(c_TipoFactor.Exento) & (!cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Traslados[numImpuesto].TasaOCuotaSpecified || !cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Traslados[numImpuesto].ImporteSpecified || !(cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Traslados[numImpuesto].Base > 0)))
                    {
                        // Example: a Tasa traslado with TasaOCuota given but Importe not specified
                        // fails with 332700-1. An exempt traslado skips this rule.
                        _strResultado = "El concepto  numero " + numConceptoMasUno + " presenta en " + strTipoImpuesto.Substring(0, 9) + " numero " + numImpuestoMasUno + " en el atributo impuesto deben de existir los campos para sumarizar el total impuestos [base,tasaOCuota,importe]";
                        _strRechazoId = "332700-1";
                        return false;
                    }
                }
                else
                {
                    //en caso de que sea retencion y la tasa sea mayor a 0 los elementos base e importe deben ser mayores a 0;
                    if (cfdi.comprobante33.TipoDeComprobante.Equals(c_TipoDeComprobante.I) || cfdi.comprobante33.TipoDeComprobante.Equals(c_TipoDeComprobante.E) || cfdi.comprobante33.TipoDeComprobante.Equals(c_TipoDeComprobante.N))
                    {
                        // A rate of zero skips the rule, so a retention with TasaOCuota 0 may
                        // carry a zero Importe here. ValidarImpuestoBase, which runs first, has
                        // already required a positive Base.
                        if (cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Retenciones[numImpuesto].TasaOCuota > 0)
                        {
                            if (!(cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Retenciones[numImpuesto].Base > 0) || !(cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Retenciones[numImpuesto].Importe > 0))
                            {
                                _strResultado = "El concepto  numero " + numConceptoMasUno + " presenta en " + strTipoImpuesto.Substring(0, 9) + " numero " + numImpuestoMasUno + " en el atributo impuesto deben de existir los campos para sumarizar el total impuestos [base,tasaOCuota,importe]";
                                _strRechazoId = "332700-2";
                                return false;
                            }
                        }
                    }



                }
                return true;
            }
            catch (Exception ex)
            {
                _strErrorCode = "330018";
                _strErrorMetodo = "ValidarImpuestoTipoImpuesto";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                }
                return false;
            }
        }
        /// <summary>
        /// metodo que valida el Impuesto TipoFactor en el elemento  por concepto 
        /// </summary>
        /// <param name="numConcepto"></param>
        /// <param name="numImpuesto"></param>
        /// <param name="strTipoImpuesto"></param>
        /// <returns></returns>
        private bool ValidarImpuestoTipoFactor(int numConcepto, int numImpuesto, string strTipoImpuesto)
        {
            // Matches TipoFactor to the presence of TasaOCuota and Importe. For traslados, an
            // exempt factor cannot carry both, and any other factor cannot lack both. Retentions
            // may never be exempt.
            _strErrorCode = "332800";
            _strErrorMetodo = "ValidarImpuestoTipoFactor";
            try
            {
                int numConceptoMasUno = numConcepto + 1;
                int numImpuestoMasUno = numImpuesto + 1;
                if (strTipoImpuesto.Equals("traslados"))
                {
                    //en caso de tipo factor exento no puenden incluirse los elementos hijos de tasa o cuota e importe;
                    if ((cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Traslados[numImpuesto].TipoFactor).Equals(c_TipoFactor.Exento) & cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Traslados[numImpuesto].TasaOCuotaSpecified & cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Traslados[numImpuesto].ImporteSpecified)
                    {
                        // Both attributes must be present for this to fire; an exempt traslado
                        // with only one of the two is not rejected here.
                        _strResultado = "El concepto  numero " + numConceptoMasUno + " presenta en " + strTipoImpuesto.Substring(0, 9) + " numero " + numImpuestoMasUno + " en el atributo Tipo Factor si el valor registrado es exento  no se debe de registrar los atributos TasaOCuota ni importe.";
                        _strRechazoId = "332800-1";
                        return false;
                    }
                    //en caso de tipo factor tasa o cuota deben existir los elementos TasaOcuota e Importe;
                    if (!(cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Traslados[numImpuesto].TipoFactor).Equals(c_TipoFactor.Exento) & !cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Traslados[numImpuesto].TasaOCuotaSpecified & !cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Traslados[numImpuesto].ImporteSpecified)
                    {
                        // This also fires only when both attributes are missing. The case of a
                        // single missing attribute was already rejected by
                        // ValidarImpuestoTipoImpuesto, which runs first.
                        _strResultado = "El concepto  numero " + numConceptoMasUno + " presenta en " + strTipoImpuesto.Substring(0, 9) + " numero " + numImpuestoMasUno + " en el atributo Tipo Factor si el valor registrado es Tasa o Cuota se deben registrar los atributos TasaOCuota e importe.";
                        _strRechazoId = "332800-2";
                        return false;
                    }

                }
                else
                {
                    //en las retenciones el tipo factor no puede ser exento;
                    if ((cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Retenciones[numImpuesto].TipoFactor).Equals(c_TipoFactor.Exento))
                    {
                        // An exempt retention stops here with 332800-3, before
                        // ValidarImpuestoTasaOCuota runs.
                        _strResultado = "El concepto  numero " + numConceptoMasUno + " presenta en " + strTipoImpuesto.Substring(0, 9) + " numero " + numImpuestoMasUno + " en el atributo Tipo Factor  el valor  no es correcto debe de ser diferente a exento";
                        _strRechazoId = "332800-3";
                        return false;
                    }
                }
                return true;
            }
            catch (Exception ex)
            {
                _strErrorCode = "330019";
                _strErrorMetodo = "ValidarImpuestoTipoFactor";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                }
                return false;
            }
        }
        /// <summary>
        /// medoto que valida el Impuestos TasaOCuota  por concepto   en el elemento traslados o retenciones 
        /// </summary>
        /// <param name="numConcepto"></param>
        /// <param name="numImpuesto"></param>
        /// <param name="strTipoImpuesto"></param>
        /// <returns></returns>
        private bool ValidarImpuestoTasaOCuota(int numConcepto, int numImpuesto, string strTipoImpuesto)
        {
            // Checks the rate, factor and impuesto of one entry against a fixed table keyed by the
            // rate's text. isTasaValida starts true and each branch sets it, and a false value at
            // the end rejects with 332900-1. For traslados, the franja fronteriza rule can reject
            // earlier with 332900-2 or 332900-3.
            _strErrorCode = "332900";
            _strErrorMetodo = "ValidarImpuestoTasaOCuota";
            // Stays true when no branch assigns it. That happens for exempt entries and for the
            // matching retention 0.265000 case.
            bool isTasaValida = true;
            try
            {
                int numConceptoMasUno = numConcepto + 1;
                int numImpuestoMasUno = numImpuesto + 1;
                Decimal ddlTasaSel;//tasaOCuota seleccionada
                c_TipoFactor ddlTipoFactorSel;//Tipo Factor seleccionado
                c_Impuesto ddlImpuestoSel;//impuesto seleccionado

                if (strTipoImpuesto.Equals("traslados"))
                {
                    // The three values are read up front so the switch and the follow-up rule can
                    // share them.
                    ddlTasaSel = cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Traslados[numImpuesto].TasaOCuota;
                    ddlTipoFactorSel = cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Traslados[numImpuesto].TipoFactor;
                    ddlImpuestoSel = cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Traslados[numImpuesto].Impuesto;

                    // Exempt traslados skip the table and pass this check.
                    if (!((c_TipoFactor)ddlTipoFactorSel).Equals(c_TipoFactor.Exento))
                    {
                        //El TipoFactor es Tasa o Cuota; según ddlTasaOCuota y ddlImpuesto
                        switch (ddlTasaSel.ToString())
                        {
                            // The switch matches on the decimal's text, so the rate must be stored
                            // with six decimal places to hit a case. Example: 0.160000 matches its
                            // case, but 0.16 prints as 0.16 and falls to default, where only a
                            // Cuota with Item003 can pass.
                            case "0.000000":
                                // A zero rate accepts any Tasa entry, or a Cuota entry whose
                                // impuesto is Item002 or Item003.
                                if (((c_TipoFactor)ddlTipoFactorSel).Equals(c_TipoFactor.Tasa) || (((c_TipoFactor)ddlTipoFactorSel).Equals(c_TipoFactor.Cuota) && (((c_Impuesto)ddlImpuestoSel).Equals(c_Impuesto.Item002) || ((c_Impuesto)ddlImpuestoSel).Equals(c_Impuesto.Item003))))
                                {
                                    isTasaValida = true;
                                }
                                else
                                {
                                    isTasaValida = false;
                                }

                                break;
                            case "0.160000":
                                // This rate is accepted only as Tasa with Item002.
                                if (((c_TipoFactor)ddlTipoFactorSel).Equals(c_TipoFactor.Tasa) && ((c_Impuesto)ddlImpuestoSel).Equals(c_Impuesto.Item002))
                                {
                                    isTasaValida = true;
                                }
                                else
                                {
                                    isTasaValida = false;
                                }

                                break;
                            // This rate and most of those that follow accept only Tasa with
                            // Item003.
                            case "0.265000":
                                if (((c_TipoFactor)ddlTipoFactorSel).Equals(c_TipoFactor.Tasa) && ((c_Impuesto)ddlImpuestoSel).Equals(c_Impuesto.Item003))
                                {
                                    isTasaValida = true;
                                }
                                else
                                {
                                    isTasaValida = false;
                                }
                                break;
                            case "0.300000":
                                if (((c_TipoFactor)ddlTipoFactorSel).Equals(c_TipoFactor.Tasa) && ((c_Impuesto)ddlImpuestoSel).Equals(c_Impuesto.Item003))
                                {
                                    isTasaValida = true;
                                }
                                else
                                {
                                    isTasaValida = false;
                                }
                                break;
                            case "0.530000":
                                if (((c_TipoFactor)ddlTipoFactorSel).Equals(c_TipoFactor.Tasa) && ((c_Impuesto)ddlImpuestoSel).Equals(c_Impuesto.Item003))
                                {
                                    isTasaValida = true;
                                }
                                else
                                {
                                    isTasaValida = false;
                                }
                                break;
                            case "0.500000":
                                if (((c_TipoFactor)ddlTipoFactorSel).Equals(c_TipoFactor.Tasa) && ((c_Impuesto)ddlImpuestoSel).Equals(c_Impuesto.Item003))
                                {
                                    isTasaValida = true;
                                }
                                else
                                {
                                    isTasaValida = false;
                                }
                                break;
                            case "1.600000":
                                if (((c_TipoFactor)ddlTipoFactorSel).Equals(c_TipoFactor.Tasa) && ((c_Impuesto)ddlImpuestoSel).Equals(c_Impuesto.Item003))
                                {
                                    isTasaValida = true;
                                }
                                else
                                {
                                    isTasaValida = false;
                                }
                                break;
                            case "0.304000":
                                if (((c_TipoFactor)ddlTipoFactorSel).Equals(c_TipoFactor.Tasa) && ((c_Impuesto)ddlImpuestoSel).Equals(c_Impuesto.Item003))
                                {
                                    isTasaValida = true;
                                }
                                else
                                {
                                    isTasaValida = false;
                                }
                                break;
                            case "0.250000":
                                if (((c_TipoFactor)ddlTipoFactorSel).Equals(c_TipoFactor.Tasa) && ((c_Impuesto)ddlImpuestoSel).Equals(c_Impuesto.Item003))
                                {
                                    isTasaValida = true;
                                }
                                else
                                {
                                    isTasaValida = false;
                                }
                                break;
                            case "0.090000":
                                if (((c_TipoFactor)ddlTipoFactorSel).Equals(c_TipoFactor.Tasa) && ((c_Impuesto)ddlImpuestoSel).Equals(c_Impuesto.Item003))
                                {
                                    isTasaValida = true;
                                }
                                else
                                {
                                    isTasaValida = false;
                                }
                                break;
                            case "0.080000":
                                // 0.080000 accepts Tasa with either Item002 or Item003. The
                                // Item002 combination also triggers the franja fronteriza lookups
                                // further down.
                                if (((c_TipoFactor)ddlTipoFactorSel).Equals(c_TipoFactor.Tasa) && (((c_Impuesto)ddlImpuestoSel).Equals(c_Impuesto.Item002) || ((c_Impuesto)ddlImpuestoSel).Equals(c_Impuesto.Item003)))
                                {
                                    isTasaValida = true;
                                }
                                else
                                {
                                    isTasaValida = false;
                                }
                                break;
                            case "0.070000":
                                if (((c_TipoFactor)ddlTipoFactorSel).Equals(c_TipoFactor.Tasa) && ((c_Impuesto)ddlImpuestoSel).Equals(c_Impuesto.Item003))
                                {
                                    isTasaValida = true;
                                }
                                else
                                {
                                    isTasaValida = false;
                                }
                                break;
                            case "0.060000":
                                if (((c_TipoFactor)ddlTipoFactorSel).Equals(c_TipoFactor.Tasa) && ((c_Impuesto)ddlImpuestoSel).Equals(c_Impuesto.Item003))
                                {
                                    isTasaValida = true;
                                }
                                else
                                {
                                    isTasaValida = false;
                                }
                                break;
                            case "0.030000":
                                if (((c_TipoFactor)ddlTipoFactorSel).Equals(c_TipoFactor.Tasa) && ((c_Impuesto)ddlImpuestoSel).Equals(c_Impuesto.Item003))
                                {
                                    isTasaValida = true;
                                }
                                else
                                {
                                    isTasaValida = false;
                                }
                                break;
                            default:
                                // Any rate text not listed above is valid only as a Cuota with
                                // Item003 between 0 and 43.77 inclusive. Example: Cuota 1.2500
                                // with Item003 passes, while Tasa 0.100000 with Item002 fails.
                                if (((c_TipoFactor)ddlTipoFactorSel).Equals(c_TipoFactor.Cuota) && ((c_Impuesto)ddlImpuestoSel).Equals(c_Impuesto.Item003))
                                {
                                    if (cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Traslados[numImpuesto].TasaOCuota >= 0 && cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Traslados[numImpuesto].TasaOCuota <= 43.77M)
                                    {
                                        isTasaValida = true;
                                    }
                                    else
                                    {
                                        isTasaValida = false;
                                    }
                                }
                                else
                                {
                                    isTasaValida = false;
                                }

                                break;
                        }
                        //En caso de que la tasaOCuota e Impuesto sea el de franja_fronteriza 


                        if (isTasaValida)
                        {
                            // Applies only to a valid 0.080000 Tasa with Item002. LugarExpedicion
                            // must convert through Enumeraciones.GetEnum into
                            // CatFranjaFronteriza.c_CodigoPostal, checked first, and the
                            // concepto's ClaveProdServ must convert into
                            // CatFranjaFronteriza.c_ClaveProdServ.
                            if (ddlTasaSel.ToString() == "0.080000" && ((c_TipoFactor)ddlTipoFactorSel).Equals(c_TipoFactor.Tasa) && ((c_Impuesto)ddlImpuestoSel).Equals(c_Impuesto.Item002))
                            {
                                // A new Enumeraciones is created for each qualifying entry. Only
                                // the boolean results of GetEnum are used; the out values are not
                                // read afterwards.
                                Enumeraciones tEnum = new Enumeraciones();
                                CfdiEltavo.Clases.CatFranjaFronteriza.c_CodigoPostal CodigoPostalEnum;
                                CfdiEltavo.Clases.CatFranjaFronteriza.c_ClaveProdServ ClaveProdServEnumerador;

                                if (!tEnum.GetEnum<CfdiEltavo.Clases.CatFranjaFronteriza.c_CodigoPostal>(cfdi.comprobante33.LugarExpedicion, "LugarExpedicion", out CodigoPostalEnum))
                                {
                                    _strResultado = "Etiqueta  LugarExpedicion | " + cfdi.comprobante33.LugarExpedicion + " no esta dentro del Estimulo Franja Fronteriza conforme a su catalogo c_CodigoPostal";
                                    _strRechazoId = "332900-2";
                                    return false;
                                }
                                //validar que el claveProdServ del concepto se encuentre registrada en el Catalogo de  estimulos;
                                if (!tEnum.GetEnum<CfdiEltavo.Clases.CatFranjaFronteriza.c_ClaveProdServ>(cfdi.comprobante33.Conceptos[numConcepto].ClaveProdServ, "ClaveProdServ", out ClaveProdServEnumerador))
                                {
                                    _strResultado = "Concepto  numero " + numConceptoMasUno + ". Etiqueta  ClaveProdServ | " + cfdi.comprobante33.Conceptos[numConcepto].ClaveProdServ + " no esta dentro del Estimulo Franja Fronteriza conforme a su catalogo c_ClaveProdServ";
                                    _strRechazoId = "332900-3";
                                    return false;
                                }
                            }
                        }




                    }
                }
                else
                {
                    // Retenciones use a smaller table, with no 0.000000, 0.160000 or 0.030000
                    // case, and a default branch that accepts three ranges.
                    ddlTasaSel = cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Retenciones[numImpuesto].TasaOCuota;
                    ddlTipoFactorSel = cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Retenciones[numImpuesto].TipoFactor;
                    ddlImpuestoSel = cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Retenciones[numImpuesto].Impuesto;
                    // Exempt retentions would skip the switch, but ValidarImpuestoTipoFactor has
                    // already rejected them.
                    if (!((c_TipoFactor)ddlTipoFactorSel).Equals(c_TipoFactor.Exento))
                    {
                        //El TipoFactor es Tasa o Cuota; según ddlTasaOCuota y ddlImpuesto
                        switch (ddlTasaSel.ToString())
                        {
                            // The matching branch is empty, which leaves isTasaValida at its
                            // initial true. A mismatch sets it to false, as in the other cases.
                            case "0.265000":
                                if (((c_TipoFactor)ddlTipoFactorSel).Equals(c_TipoFactor.Tasa) && ((c_Impuesto)ddlImpuestoSel).Equals(c_Impuesto.Item003))
                                {

                                }
                                else
                                {
                                    isTasaValida = false;
                                }
                                break;
                            case "0.300000":
                                if (((c_TipoFactor)ddlTipoFactorSel).Equals(c_TipoFactor.Tasa) && ((c_Impuesto)ddlImpuestoSel).Equals(c_Impuesto.Item003))
                                {
                                    isTasaValida = true;
                                }
                                else
                                {
                                    isTasaValida = false;
                                }
                                break;
                            case "0.530000":
                                if (((c_TipoFactor)ddlTipoFactorSel).Equals(c_TipoFactor.Tasa) && ((c_Impuesto)ddlImpuestoSel).Equals(c_Impuesto.Item003))
                                {
                                    isTasaValida = true;
                                }
                                else
                                {
                                    isTasaValida = false;
                                }
                                break;
                            case "0.500000":
                                if (((c_TipoFactor)ddlTipoFactorSel).Equals(c_TipoFactor.Tasa) && ((c_Impuesto)ddlImpuestoSel).Equals(c_Impuesto.Item003))
                                {
                                    isTasaValida = true;
                                }
                                else
                                {
                                    isTasaValida = false;
                                }
                                break;
                            case "1.600000":
                                if (((c_TipoFactor)ddlTipoFactorSel).Equals(c_TipoFactor.Tasa) && ((c_Impuesto)ddlImpuestoSel).Equals(c_Impuesto.Item003))
                                {
                                    isTasaValida = true;
                                }
                                else
                                {
                                    isTasaValida = false;
                                }
                                break;
                            case "0.304000":
                                if (((c_TipoFactor)ddlTipoFactorSel).Equals(c_TipoFactor.Tasa) && ((c_Impuesto)ddlImpuestoSel).Equals(c_Impuesto.Item003))
                                {
                                    isTasaValida = true;
                                }
                                else
                                {
                                    isTasaValida = false;
                                }
                                break;
                            case "0.250000":
                                if (((c_TipoFactor)ddlTipoFactorSel).Equals(c_TipoFactor.Tasa) && ((c_Impuesto)ddlImpuestoSel).Equals(c_Impuesto.Item003))
                                {
                                    isTasaValida = true;
                                }
                                else
                                {
                                    isTasaValida = false;
                                }
                                break;
                            case "0.090000":
                                if (((c_TipoFactor)ddlTipoFactorSel).Equals(c_TipoFactor.Tasa) && ((c_Impuesto)ddlImpuestoSel).Equals(c_Impuesto.Item003))
                                {
                                    isTasaValida = true;
                                }
                                else
                                {
                                    isTasaValida = false;
                                }
                                break;
                            case "0.080000":
                                // As in the traslados table, 0.080000 accepts Tasa with Item002 or
                                // Item003, but no franja fronteriza lookup follows for retentions.
                                if (((c_TipoFactor)ddlTipoFactorSel).Equals(c_TipoFactor.Tasa) && (((c_Impuesto)ddlImpuestoSel).Equals(c_Impuesto.Item002) || ((c_Impuesto)ddlImpuestoSel).Equals(c_Impuesto.Item003)))
                                {
                                    isTasaValida = true;
                                }
                                else
                                {
                                    isTasaValida = false;
                                }
                                break;
                            case "0.070000":
                                if (((c_TipoFactor)ddlTipoFactorSel).Equals(c_TipoFactor.Tasa) && ((c_Impuesto)ddlImpuestoSel).Equals(c_Impuesto.Item003))
                                {
                                    isTasaValida = true;
                                }
                                else
                                {
                                    isTasaValida = false;
                                }
                                break;
                            case "0.060000":
                                if (((c_TipoFactor)ddlTipoFactorSel).Equals(c_TipoFactor.Tasa) && ((c_Impuesto)ddlImpuestoSel).Equals(c_Impuesto.Item003))
                                {
                                    isTasaValida = true;
                                }
                                else
                                {
                                    isTasaValida = false;
                                }
                                break;
                            default:
                                // The retention default tries three ranges in turn, all inclusive:
                                // Tasa with Item002 from 0 to 0.16, Cuota with Item003 from 0 to
                                // 43.77, and Tasa with Item001 from 0 to 0.35. Example: Tasa
                                // 0.106667 with Item002 passes, while Tasa 0.400000 with Item001
                                // fails.
                                if (((c_TipoFactor)ddlTipoFactorSel).Equals(c_TipoFactor.Tasa) && ((c_Impuesto)ddlImpuestoSel).Equals(c_Impuesto.Item002))
                                {
                                    if (cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Retenciones[numImpuesto].TasaOCuota >= 0 && cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Retenciones[numImpuesto].TasaOCuota <= 0.16M)
                                    {
                                        isTasaValida = true;
                                    }
                                    else
                                    {
                                        isTasaValida = false;
                                    }
                                }
                                else
                                {
                                    if (((c_TipoFactor)ddlTipoFactorSel).Equals(c_TipoFactor.Cuota) && ((c_Impuesto)ddlImpuestoSel).Equals(c_Impuesto.Item003))
                                    {
                                        if (cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Retenciones[numImpuesto].TasaOCuota >= 0 && cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Retenciones[numImpuesto].TasaOCuota <= 43.77M)
                                        {
                                            isTasaValida = true;
                                        }
                                        else
                                        {
                                            isTasaValida = false;
                                        }
                                    }
                                    else
                                    {
                                        if (((c_TipoFactor)ddlTipoFactorSel).Equals(c_TipoFactor.Tasa) && ((c_Impuesto)ddlImpuestoSel).Equals(c_Impuesto.Item001))
                                        {
                                            if (cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Retenciones[numImpuesto].TasaOCuota >= 0 && cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Retenciones[numImpuesto].TasaOCuota <= 0.350000M)
                                            {
                                                isTasaValida = true;
                                            }
                                            else
                                            {
                                                isTasaValida = false;
                                            }
                                        }
                                        else
                                        {
                                            isTasaValida = false;
                                        }
                                    }
                                }
                                break;
                        }
                    }
                }
                // Both lists end here, so a table mismatch in either one rejects with the same
                // code.
                if (!isTasaValida)
                {
                    _strResultado = "El concepto  numero " + numConceptoMasUno + " presenta en " + strTipoImpuesto.Substring(0, 9) + " numero " + numImpuestoMasUno + " los atributos Tipo de Factor  y/o impuesto no corresponden a el valor de catalogo c_TasaOCuota ";
                    _strRechazoId = "332900-1";
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                _strErrorCode = "330020";
                _strErrorMetodo = "ValidarImpuestoTasaOCuota";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                }
                return false;
            }
        }

        /// <summary>
        /// metodo que valida los limites superiores e inferiores del Impuesto por concepto del importe basado en la base la tasaOCuota
        /// </summary>
        /// <param name="numConcepto"></param>
        /// <param name="numImpuesto"></param>
        /// <param name="strTipoImpuesto"></param>
        /// <returns></returns>
        private bool ValidarImpuestoImporte(int numConcepto, int numImpuesto, string strTipoImpuesto)
        {
            // Checks that an entry's Importe lies within limits that f computes from Base,
            // TasaOCuota and the negated decimal counts of Importe and Base. Both limits are
            // inclusive.
            _strErrorCode = "333000";
            _strErrorMetodo = "ValidarImpuestoImporte";
            try
            {
                intMonto = 0;
                int numConceptoMasUno = numConcepto + 1;
                int numImpuestoMasUno = numImpuesto + 1;
                int decImpoTrasRet = 0;
                int decBase = 0;
                //obtener la cantidad de decimales del importe y de la base;
                if (strTipoImpuesto.Equals("traslados"))
                {
                    //por temas de cambio en atributo en version 3.3 en caso de que el valor de tasa sea 0 rl valor del importe en los impmuestos sean 0 no existirá
                    if (cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Traslados[numImpuesto].ImporteSpecified)
                    {
                        if (cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Traslados[numImpuesto].Importe.ToString().Contains("."))
                        {
                            decImpoTrasRet = cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Traslados[numImpuesto].Importe.ToString().Split('.')[1].Length;

                        }
                    }
                    // Base digits are counted only for a positive Base. Example: Base 1000.00
                    // gives decBase 2, and Importe 160.00 gives decImpoTrasRet 2.
                    if (cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Traslados[numImpuesto].Base > 0)
                    {
                        if (cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Traslados[numImpuesto].Base.ToString().Contains("."))
                        {
                            decBase = cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Traslados[numImpuesto].Base.ToString().Split('.')[1].Length;
                        }
                    }

                }
                else
                {
                    // For retentions, Importe digits are counted whether or not Importe is marked
                    // as specified.
                    if (cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Retenciones[numImpuesto].Importe.ToString().Contains("."))
                    {
                        decImpoTrasRet = cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Retenciones[numImpuesto].Importe.ToString().Split('.')[1].Length;
                    }
                    if (cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Retenciones[numImpuesto].Base > 0)
                    {
                        if (cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Retenciones[numImpuesto].Base.ToString().Contains("."))
                        {
                            decBase = cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Retenciones[numImpuesto].Base.ToString().Split('.')[1].Length;
                        }
                    }
                }
                //calcular limites superiores e inferiores;
                Decimal decLimiteInferior = f.getImpuestosLimiteInferior(strTipoImpuesto.Equals("traslados") ? cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Traslados[numImpuesto].Base : cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Retenciones[numImpuesto].Base, strTipoImpuesto.Equals("traslados") ? cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Traslados[numImpuesto].TasaOCuota : cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Retenciones[numImpuesto].TasaOCuota, -decImpoTrasRet, -decBase);
                // Each conditional picks Base and TasaOCuota from the list named by
                // strTipoImpuesto. For the example above, both limits are computed from 1000.00,
                // the entry's rate, -2 and -2.
                Decimal decLimiteSuperior = f.getImpuestosLimiteSuperior(strTipoImpuesto.Equals("traslados") ? cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Traslados[numImpuesto].Base : cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Retenciones[numImpuesto].Base, strTipoImpuesto.Equals("traslados") ? cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Traslados[numImpuesto].TasaOCuota : cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Retenciones[numImpuesto].TasaOCuota, -decImpoTrasRet, -decBase);
                //VALIDAR QUE EL IMPORTE SE ENCUETRE DENTRO DEL LIMITE INFERIOR SUPERIOR
                if (!((strTipoImpuesto.Equals("traslados") ? cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Traslados[numImpuesto].Importe : cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Retenciones[numImpuesto].Importe) >= decLimiteInferior))
                {

                    // The lower-limit message uses Substring(0, 9). The upper-limit message below
                    // uses Substring(0, 8), which gives traslado or retencio.
                    _strResultado = "El concepto " + numConceptoMasUno + " presenta en " + strTipoImpuesto.Substring(0, 9) + " numero " + numImpuestoMasUno + " el valor del importe no entra dentro del limite inferior permitido " + decLimiteInferior + "";
                    _strRechazoId = "333000-2";
                    return false;
                }

                if (!((strTipoImpuesto.Equals("traslados") ? cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Traslados[numImpuesto].Importe : cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Retenciones[numImpuesto].Importe) <= decLimiteSuperior))
                {

                    _strResultado = "El concepto " + numConceptoMasUno + " presenta en " + strTipoImpuesto.Substring(0, 8) + " numero " + numImpuestoMasUno + " el valor " + (strTipoImpuesto.Equals("traslados") ? cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Traslados[numImpuesto].Importe.ToString() : cfdi.comprobante33.Conceptos[numConcepto].Impuestos.Retenciones[numImpuesto].Importe.ToString()) + " del importe no entra dentro del limite superior permitido " + decLimiteSuperior + "";
                    _strRechazoId = "333000-3";
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                _strErrorCode = "330021";
                _strErrorMetodo = "ValidarImpuestoImporte";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                }
                return false;
            }
        }
        /// <summary>
        /// medoto que valida el elemento de informacion aduanera y su accesorio que es el numero de pedimento;
        /// </summary>
        /// <param name="numConcepto"></param>
        /// <param name="numAduana"></param>
        /// <returns></returns>
        private bool ValidarAduanasNumPedimento(int numConcepto, int numAduana)
        {
            // Checks one concepto InformacionAduanera entry. It is refused outright when the
            // ComercioExterior complement is present. Otherwise its NumeroPedimento is split on
            // double spaces, and the first three parts are checked against the current year and
            // two enum catalogs.
            _strErrorCode = "333100";
            _strErrorMetodo = "ValidarAduanasNumPedimento";
            try
            {
                int numConceptoMasUno = numConcepto + 1;
                int numAduanaMasUno = numAduana + 1;
                //validar que si el _cfdi tiene el complemento de comercio exterior no deberia de tener la information aduanera
                if (_boolComercio)
                {
                    _strResultado = "el comprobante no debe de registrar el elemento informacion aduanera en la seccion de conceptos  cuando el comprobante contenga el Complemento de Comercio exterior";
                    _strRechazoId = "333100-1";
                    return false;
                }
                // The separator is two spaces and empty pieces are dropped. A pedimento with fewer
                // than three parts makes the indexing below throw, and a non-numeric first part
                // makes int.Parse throw; both are reported as 330022.
                string[] strPedimento = cfdi.comprobante33.Conceptos[numConcepto].InformacionAduanera[numAduana].NumeroPedimento.Split(new string[] { "  " }, StringSplitOptions.RemoveEmptyEntries);
                //validar que los 2 primeros digitos sean los ultimos dos digitos del ejercicio en curso y hasta 10 años atrasados
                if (int.Parse(strPedimento[0]) > int.Parse(DateTime.Now.Year.ToString().Substring(2, 2)) || int.Parse(strPedimento[0]) < ((int.Parse(DateTime.Now.Year.ToString().Substring(2, 2)) - 10)))
                {
                    // The two-digit year comes from the last two digits of the current year.
                    // Example: in a year ending in 24, the first part must be between 14 and 24;
                    // in a year ending in 05 the bounds are -5 and 5.
                    _strResultado = "El concepto " + numConceptoMasUno + " presenta en la informacion Aduanera numero " + numAduanaMasUno + " el valor del NumeroPedimento no es correcto en cuanto a estructura los 2 primeros digitos no deben de ser mayores al año en curso y/o no deben ser anteriores a 10 años.";
                    _strRechazoId = "333100-2";
                    return false;
                }
                //validar posiciones 5 y 6 del numeroPedimento sean del catalogo c_Aduanas
                if (!Enum.GetNames(typeof(c_Aduana)).Contains("Item" + strPedimento[1]))
                {
                    // The part is prefixed with Item and looked up among the c_Aduana member
                    // names, case-sensitively. Example: part 07 must exist as Item07.
                    _strResultado = "El concepto " + numConceptoMasUno + " presenta en la informacion Aduanera numero " + numAduanaMasUno + " el valor del NumeroPedimento no es correcto en cuanto a estructura la posicion 5 y 6 no corresponden a una clave del catalogo c_Aduanas.";
                    _strRechazoId = "333100-3";
                    return false;
                }

                //validar posiciones 9 a la 12 del NumeroPedimento en el catalogo patenteAduanal;
                if (!Enum.GetNames(typeof(c_PatenteAduanal)).Contains("Item" + strPedimento[2]))
                {
                    // The same lookup against c_PatenteAduanal, for the third part.
                    _strResultado = "El concepto " + numConceptoMasUno + " presenta en la informacion Aduanera numero " + numAduanaMasUno + " el valor del NumeroPedimento no es correcto en cuanto a estructura la posicion 9 ala 12 no corresponden a una clave del catalogo c_PatenteAduanal.";
                    _strRechazoId = "333100-4";
                    return false;
                }


                return true;
            }
            catch (Exception ex)
            {
                _strErrorCode = "330022";
                _strErrorMetodo = "ValidarAduanasNumPedimento";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                }
                return false;
            }
        }
        /// <summary>
        /// metodo que valida el Elemento de partes aduanas numero pedimento
        /// </summary>
        /// <param name="numConcepto"></param>
        /// <param name="numParte"></param>
        /// <param name="numAduana"></param>
        /// <returns></returns>
        private bool ValidarParteAduanasNumPedimento(int numConcepto, int numParte, int numAduana)
        {
            // Same rules as ValidarAduanasNumPedimento, applied to an InformacionAduanera entry
            // inside a Parte. The messages also give the Parte number, counted from 1.
            _strErrorCode = "333200";
            _strErrorMetodo = "ValidarParteAduanasNumPedimento";
            try
            {
                int numConceptoMasUno = numConcepto + 1;
                int numAduanaMasUno = numAduana + 1;
                int numParteMasUno = numParte + 1;
                //validar que si el _cfdi tiene el complemento de comercio exterior no deberia de tener la information aduanera
                if (_boolComercio)
                {
                    _strResultado = "el comprobante no debe de registrar el elemento  informacion aduanera en la seccion de conceptos parte cuando el comprobante contenga el Complemento de Comercio exterior";
                    _strRechazoId = "333200-1";
                    return false;
                }
                // Splitting and parsing behave as in the concepto-level check; exceptions here are
                // reported as 330023.
                string[] strPedimento = cfdi.comprobante33.Conceptos[numConcepto].Parte[numParte].InformacionAduanera[numAduana].NumeroPedimento.Split(new string[] { "  " }, StringSplitOptions.RemoveEmptyEntries);
                //validar que los 2 primeros digitos sean los ultimos dos digitos del ejercicio en curso y hasta 10 años atrasados
                if (int.Parse(strPedimento[0]) > int.Parse(DateTime.Now.Year.ToString().Substring(2, 2)) || int.Parse(strPedimento[0]) < ((int.Parse(DateTime.Now.Year.ToString().Substring(2, 2)) - 10)))
                {
                    _strResultado = "El concepto " + numConceptoMasUno + " presenta en la seccion de parte numero " + numParteMasUno + " la informacion aduanera numero " + numAduanaMasUno + " el valor del NumeroPedimento no es correcto en cuanto a estructura los 2 primeros digitos no deben de ser mayores al año en curso y/o no deben ser anteriores a 10 años.";
                    _strRechazoId = "333200-2";
                    return false;
                }
                //validar posiciones 5 y 6 del numeroPedimento sean del catalogo c_Aduanas
                if (!Enum.GetNames(typeof(c_Aduana)).Contains("Item" + strPedimento[1]))
                {
                    _strResultado = "El concepto " + numConceptoMasUno + " presenta en la seccion de parte numero " + numParteMasUno + " la informacion aduanera numero " + numAduanaMasUno + " el valor del NumeroPedimento no es correcto en cuanto a estructura la posicion 5 y 6 no corresponden a una clave del catalogo c_Aduanas.";
                    _strRechazoId = "333200-3";
                    return false;
                }

                //validar posiciones 9 a la 12 del NumeroPedimento en el catalogo patenteAduanal;
                if (!Enum.GetNames(typeof(c_PatenteAduanal)).Contains("Item" + strPedimento[2]))
                {
                    _strResultado = "El concepto " + numConceptoMasUno + " presenta en la seccion de parte numero " + numParteMasUno + " la informacion aduanera numero " + numAduanaMasUno + " el valor del NumeroPedimento no es correcto en cuanto a estructura la posicion 9 ala 12 no corresponden a una clave del catalogo c_PatenteAduanal.";
                    _strRechazoId = "333100-4";
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                _strErrorCode = "330023";
                _strErrorMetodo = "ValidarParteAduanasNumPedimento";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                }
                return false;
            }
        }
        /// <summary>
        /// metodo que valida el valor unitario dentro de la seccion de parte;
        /// </summary>
        /// <param name="numConcepto"></param>
        /// <param name="numParte"></param>
        /// <returns></returns>
        private bool ValidarParteValorUnitario(int numConcepto, int numParte)
        {
            // When a Parte carries ValorUnitario it must be above zero, and 0 fails with 333300-1.
            // A Parte without ValorUnitario passes.
            _strErrorCode = "333300";
            _strErrorMetodo = "ValidarParteValorUnitario";
            try
            {
                int numConceptoMasUno = numConcepto + 1;
                int numParteMasUno = numParte + 1;
                intMonto = 0;
                //validar que el valor unitario si existe en la seccion de parte debe de ser mayor a 0;
                if (cfdi.comprobante33.Conceptos[numConcepto].Parte[numParte].ValorUnitarioSpecified)
                {
                    if (!(cfdi.comprobante33.Conceptos[numConcepto].Parte[numParte].ValorUnitario > 0))
                    {
                        _strResultado = "El concepto " + numConceptoMasUno + " presenta en la seccion de parte numero " + numParteMasUno + " el valor unitario no es correcto debe de ser mayo a 0.";
                        _strRechazoId = "333300-1";
                        return false;
                    }
                }
                return true;
            }
            catch (Exception ex)
            {
                _strErrorCode = "330024";
                _strErrorMetodo = "ValidarParteValorUnitario";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                }
                return false;
            }
        }
        /// <summary>
        /// metodo que valida el Importe dentro de la seccion Parte si existe;
        /// </summary>
        /// <param name="numConcepto"></param>
        /// <param name="numParte"></param>
        /// <returns></returns>
        private bool ValidarParteImporte(int numConcepto, int numParte)
        {
            // Applies the concepto Importe limits to a Parte, but only when the Parte's Importe is
            // specified. Digit counts for Cantidad and ValorUnitario are read before the try, and
            // a Parte without ValorUnitario contributes 0 price digits.
            _strErrorCode = "333400";
            _strErrorMetodo = "ValidarParteImporte";
            int decCant = 0;
            int decPrecio = 0;
            int decImpo = 0;
            //validar la presicion del importe en cuanto a la cantidad ;
            if (cfdi.comprobante33.Conceptos[numConcepto].Parte[numParte].Cantidad.ToString().Contains("."))
            {
                decCant = cfdi.comprobante33.Conceptos[numConcepto].Parte[numParte].Cantidad.ToString().Split('.')[1].Length;
            }
            //validar la precision del importe en cuanto a VALORUNITARIO;
            if (cfdi.comprobante33.Conceptos[numConcepto].Parte[numParte].ValorUnitarioSpecified)
            {
                if (cfdi.comprobante33.Conceptos[numConcepto].Parte[numParte].ValorUnitario.ToString().Contains("."))
                {
                    decPrecio = cfdi.comprobante33.Conceptos[numConcepto].Parte[numParte].ValorUnitario.ToString().Split('.')[1].Length;
                }
            }
            try
            {
                int numConceptoMasUno = numConcepto + 1;
                int numParteMasUno = numParte + 1;
                //validar que exita el atributo importe;
                if (cfdi.comprobante33.Conceptos[numConcepto].Parte[numParte].ImporteSpecified)
                {
                    //validar la presicion del importe en cuanto a importe;
                    if (cfdi.comprobante33.Conceptos[numConcepto].Parte[numParte].Importe.ToString().Contains("."))
                    {
                        // Importe digits are counted only inside the Specified branch, since an
                        // absent Importe skips the whole comparison.
                        decImpo = cfdi.comprobante33.Conceptos[numConcepto].Parte[numParte].Importe.ToString().Split('.')[1].Length;
                    }
                    // Limits use the Parte's own Cantidad and ValorUnitario with negated digit
                    // counts, as in ValidarImporte.
                    Decimal decLimiteInferior = f.getLimiteInferior(cfdi.comprobante33.Conceptos[numConcepto].Parte[numParte].Cantidad, cfdi.comprobante33.Conceptos[numConcepto].Parte[numParte].ValorUnitario, -decCant, -decPrecio, -decImpo);
                    Decimal decLimiteSuperior = f.getLimiteSuperior(cfdi.comprobante33.Conceptos[numConcepto].Parte[numParte].Cantidad, cfdi.comprobante33.Conceptos[numConcepto].Parte[numParte].ValorUnitario, -decCant, -decPrecio, -decImpo);
                    //VALIDAR QUE EL IMPORTE SEA MAYOR O IGUAL AL LIMITE INFERIOR
                    if (!(cfdi.comprobante33.Conceptos[numConcepto].Parte[numParte].Importe >= decLimiteInferior))
                    {
                        _strResultado = "EL importe " + cfdi.comprobante33.Conceptos[numConcepto].Importe + " del concepto numero " + numConcepto + " no entra dentro del limite inferior permitido " + decLimiteInferior + "";
                        _strRechazoId = "333400-1";
                        return false;
                    }
                    //VALIDAR QUE EL IMPORTE SEA menor O IGUAL AL LIMITE SUPERIOR
                    if (!(cfdi.comprobante33.Conceptos[numConcepto].Parte[numParte].Importe <= decLimiteSuperior))
                    {
                        _strResultado = "EL importe " + cfdi.comprobante33.Conceptos[numConcepto].Importe + " del concepto numero " + numConcepto + " no entra dentro del limite superior  permitido " + decLimiteSuperior + "";
                        _strRechazoId = "333400-2";
                        return false;
                    }
                }
                return true;
            }
            catch (Exception ex)
            {
                _strErrorCode = "330025";
                _strErrorMetodo = "ValidarParteImporte";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                }
                return false;
            }
        }

        /// <summary>
        /// metodo que valida la seccion Impuestos del comprobante
        /// </summary>
        /// <returns></returns>
        private bool ValidarImpuestos()
        {
            // Header tax checks. For T and P the Impuestos node must be absent, and nothing else
            // runs. For other types, when the node exists, its Traslados are checked and then its
            // Retenciones. A missing node passes.
            _strErrorCode = "333500";
            _strErrorMetodo = "ValidarImpuestos";
            bool impuestosRequeridos = true;

            try
            {
                intMonto = 0;

                //validar si el _cfdi es de tipo T o P el nodo impuestos no debe de exitir;
                if (cfdi.comprobante33.TipoDeComprobante.Equals(c_TipoDeComprobante.T) || cfdi.comprobante33.TipoDeComprobante.Equals(c_TipoDeComprobante.P))
                {
                    // ValidarTipoComprobante, which runs earlier, already rejected a node for T
                    // and P, so here the node is normally absent and the method returns true.
                    impuestosRequeridos = false;
                    if (cfdi.comprobante33.Impuestos != null)
                    {
                        _strResultado = "el elemento impuestos no debe de existir cuando el tipo de comprobante sea T o P.";
                        _strRechazoId = "333500-1";
                        return false;
                    }
                }
                // False only for T and P without a node, which then fall through to return true.
                if (impuestosRequeridos)
                {
                    if (cfdi.comprobante33.Impuestos != null)
                    {
                        // A node with neither list passes without further checks.
                        if (cfdi.comprobante33.Impuestos.Traslados != null)
                        {
                            //realizar validaciones en cuanto al registro de impuestos del tipo trasladados
                            //validacion de importes del impuesto trasladados;
                            if (!validarImpuestosTotales("trasladados"))
                            {
                                return false;
                            }
                            //Metodo que valida la combinacion de impuesto tipoFactor y tasaOCuota del nodo traslados
                            if (!validarImpuestosTrasladoImpuesto())
                            {
                                return false;
                            }
                            //metodo que valida la TasaOCuota de los impuestos trasladados;
                            //esta validación se omite cuando el RFC del proveedor de la certi es SAT970701NN3 Aduanas;
                            if (!_strRfcProvCertif.ToUpper().Equals("SAT970701NN3"))
                            {
                                // Skipped only when RfcProvCertif, upper-cased, equals the fixed
                                // RFC in the condition. If RfcProvCertif was never set, the stored
                                // value is empty and this check runs.
                                if (!validarImpuestosTrasladoTasaOCuota())
                                {
                                    return false;
                                }
                            }
                            //metodo que valida la sumarizacion al nivel conceptos de las trasladados;
                            if (!validarImpuestosTrasladoImporte())
                            {
                                return false;
                            }

                        }
                        // Retenciones are checked only after the Traslados pass, since a Traslados
                        // failure returns first.
                        if (cfdi.comprobante33.Impuestos.Retenciones != null)
                        {
                            //realizar validaciones en cuanto al registro de impuestos del tipo Retenidos
                            //validacion de importes del impuesto Retenidos;
                            if (!validarImpuestosTotales("retenidos"))
                            {
                                return false;
                            }
                            //validar que no se repitan los impuestos en el elemento retenciones
                            if (!validarImpuestosRetencionImpuesto())
                            {
                                return false;
                            }
                            //validar la sumarizacion al nivel conceptos de las retenciones;
                            if (!validarImpuestosRetencionImporte())
                            {
                                return false;
                            }

                        }
                    }
                }
                return true;
            }
            catch (Exception ex)
            {
                _strErrorCode = "330026";
                _strErrorMetodo = "ValidarImpuestos";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                }
                return false;
            }
        }
        /// <summary>
        /// metodo que valida los impuestos a nivel comprobante importe total impuestos en el caso de esta
        /// funcion debo de validar que exista el total a nivel comprobante si existen los elementos hijos sumarizar los importes y comparar contra el totalImpuestos trasladados o retenidos;
        /// </summary>
        /// <param name="impuesto"></param>
        /// <returns></returns>
        private bool validarImpuestosTotales(string impuesto)
        {

            // Given trasladados or retenidos, this requires the matching TotalImpuestos attribute
            // and checks its decimals against the currency. It then requires at least one child
            // entry and compares the total with the sum of the children's Importe. Any string
            // other than trasladados selects the retention side.
            _strErrorCode = "333600";
            _strErrorMetodo = "validarImpuestosTotales";
            try
            {
                decimal sumImporte = 0.0M;
                //obtener el valor del atributo total impuestos;
                decimal totalImpuestos = impuesto.Equals("trasladados") ? cfdi.comprobante33.Impuestos.TotalImpuestosTrasladados : cfdi.comprobante33.Impuestos.TotalImpuestosRetenidos;
                int numConceptos = 0;
                //verificar que el _cfdi tiene el atributo TotalImposto Trasladados o Retenciones;
                if (impuesto.Equals("trasladados") ? cfdi.comprobante33.Impuestos.TotalImpuestosTrasladadosSpecified : cfdi.comprobante33.Impuestos.TotalImpuestosRetenidosSpecified)
                {
                    //validar la cantidad de decimales con la moneda;
                    if (!getTotalDecimales(totalImpuestos, ref intMonto, ref intMoneda))
                    {
                        // intMoneda here is the currency's limit, stored by getTotalDecimales just
                        // before it returned false.
                        _strResultado = "El total impuestos " + impuesto + " no es correcto dado que la moneda " + cfdi.comprobante33.Moneda.ToString() + " soporta hasta  " + intMoneda + " decimales";
                        _strRechazoId = "333600-1";
                        return false;
                    }
                }
                else
                {
                    //en caso de no existir deberá de marcar error
                    _strResultado = "El total impuestos " + impuesto + " no es existe favor de revisar";
                    _strRechazoId = "333600-2";
                    return false;
                }
                //validar la existencia de elementos hijos para sumarizar
                numConceptos = impuesto.Equals("trasladados") ? cfdi.comprobante33.Impuestos.Traslados.Length : cfdi.comprobante33.Impuestos.Retenciones.Length;
                // The caller only calls this when the list is not null. An empty array fails with
                // 333600-3.
                if (!(numConceptos > 0))
                {

                    _strResultado = "No existen elementos hijos del elemento impuestos " + impuesto + " para sumarizar el atributo total impuestos " + impuesto;
                    _strRechazoId = "333600-3";
                    return false;
                }
                //sumarizar el importe :
                for (int i = 0; i < numConceptos; i++)
                {
                    // Example: two traslados with Importe 16.00 and 8.00 add up to 24.00.
                    sumImporte = sumImporte + (impuesto.Equals("trasladados") ? cfdi.comprobante33.Impuestos.Traslados[i].Importe : cfdi.comprobante33.Impuestos.Retenciones[i].Importe);
                }
                //validar que el total impuestos sea igual a la sumarizacion  de los impuestos;
                if (!(totalImpuestos == sumImporte))
                {
                    // A total of 24.00 matches the example directly. Otherwise the total may equal
                    // f.getRedondeo(sum, intMoneda), where intMoneda is whatever a decimal helper
                    // stored last.
                    if (!(totalImpuestos == f.getRedondeo(sumImporte, intMoneda)))
                    {
                        _strResultado = "El total impuestos " + impuesto + " " + totalImpuestos + " debe ser igual a la suma de los importes de los elementos hijos " + impuesto + " " + sumImporte;
                        _strRechazoId = "333600-4";
                        return false;
                    }
                }
                return true;
            }
            catch (Exception ex)
            {
                _strErrorCode = "330027";
                _strErrorMetodo = "validarImpuestosTotales";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                }
                return false;
            }
        }
        /// <summary>
        /// este metodo valida que en el elemento impuestos existan sola una ocurrencia por tipo de impuesto en las retenciones;
        /// </summary>
        /// <returns></returns>
        private bool validarImpuestosRetencionImpuesto()
        {
            //el enumerador contiene los tipos de impuestos c_impuestos
            _strErrorCode = "333700";
            // Counts header retentions per impuesto and fails when Item001, Item002 or Item003
            // appears more than once. Other impuesto values are not counted.
            _strErrorMetodo = "validarImpuestosRetencionImpuesto";
            int impuesto001 = 0;
            int impuesto002 = 0;
            int impuesto003 = 0;
            try
            {
                for (int i = 0; i < cfdi.comprobante33.Impuestos.Retenciones.Length; i++)
                {
                    switch (cfdi.comprobante33.Impuestos.Retenciones[i].Impuesto)
                    {
                        case c_Impuesto.Item001:
                            impuesto001++;
                            break;
                        case c_Impuesto.Item002:
                            impuesto002++;
                            break;
                        case c_Impuesto.Item003:
                            impuesto003++;
                            break;
                        default:
                            break;

                    }
                }
                //validar que el numero de ocurrencias sea mayor a 1 por tipo de impuesto retenciones;
                if (impuesto001 > 1 || impuesto002 > 1 || impuesto003 > 1)
                {
                    // Example: two Item002 entries make impuesto002 equal 2 and fail with
                    // 333700-1, while one entry each of Item001 and Item002 passes.
                    _strResultado = "debe de haber solo un registro por cada tipo de impuesto retenido";
                    _strRechazoId = "333700-1";

                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                _strErrorCode = "330028";
                _strErrorMetodo = "validarImpuestosRetencionImpuesto";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                }
                return false;
            }
        }
        /// <summary>
        /// este metodo debe de sumarizar la suma de los importes en las secciones de impuestos en Retenciones por tipo de impuesto agrupado
        /// </summary>
        /// <returns></returns>
        private bool validarImpuestosRetencionImporte()
        {
            // Checks that TotalImpuestosRetenidos is present and that no header retention's
            // Importe has more significant decimals than the currency allows. It then requires
            // each header retention to match the sum of the concepto retentions with the same
            // impuesto.
            _strErrorCode = "333800";
            _strErrorMetodo = "validarImporteRetencionImpuesto";
            // One accumulator per impuesto; concepto retentions with any other impuesto are not
            // summed.
            decimal sumaRetencion001 = 0.0M;
            decimal sumaRetencion002 = 0.0M;
            decimal sumaRetencion003 = 0.0M;
            try
            {
                if (!cfdi.comprobante33.Impuestos.TotalImpuestosRetenidosSpecified)
                {
                    _strResultado = "debe de exitir el atributo TotalImpuestosRetenidos";
                    _strRechazoId = "333800-1";
                    return false;
                }
                //validar el numero de decimales con el catalago de monedas, con los ceros que se le agregan al atributo;
                for (int i = 0; i < cfdi.comprobante33.Impuestos.Retenciones.Length; i++)
                {
                    // Reset for each entry because the helper writes intMonto through ref.
                    intMonto = 0;
                    int ctr = i + 1;
                    // Uses the helper that ignores trailing zeros. Example: Importe 10.500 counts
                    // as 1 decimal, so it passes for a two-decimal currency.
                    if (!getTotalDecimalesCerosNoSiginificativos(cfdi.comprobante33.Impuestos.Retenciones[i].Importe, ref intMonto, ref intMoneda))
                    {
                        _strResultado = "EL importe numero " + ctr + " de las retenciones no es correcto dado que la moneda " + cfdi.comprobante33.Moneda.ToString() + " soporta hasta  " + intMoneda + " decimales";
                        _strRechazoId = "333800-2";
                        return false;
                    }
                }
                //Sumarizar los importes de los conceptos;
                for (int i = 0; i < cfdi.comprobante33.Conceptos.Length; i++)
                {
                    // Conceptos without Impuestos or without Retenciones add nothing to the sums.
                    if (cfdi.comprobante33.Conceptos[i].Impuestos != null)
                    {
                        if (cfdi.comprobante33.Conceptos[i].Impuestos.Retenciones != null)
                        {
                            for (int x = 0; x < cfdi.comprobante33.Conceptos[i].Impuestos.Retenciones.Length; x++)
                            {
                                //obtener la enumeracion impuesto    
                                switch (cfdi.comprobante33.Conceptos[i].Impuestos.Retenciones[x].Impuesto)
                                {
                                    case c_Impuesto.Item001:

                                        sumaRetencion001 = sumaRetencion001 + cfdi.comprobante33.Conceptos[i].Impuestos.Retenciones[x].Importe;
                                        break;
                                    case c_Impuesto.Item002:
                                        sumaRetencion002 = sumaRetencion002 + cfdi.comprobante33.Conceptos[i].Impuestos.Retenciones[x].Importe;
                                        break;
                                    case c_Impuesto.Item003:
                                        sumaRetencion003 = sumaRetencion003 + cfdi.comprobante33.Conceptos[i].Impuestos.Retenciones[x].Importe;
                                        break;

                                }
                            }
                        }
                    }
                }
                //validar que la suma de cada impuesto en el detalle de conceptos sea igual al valor perteneciente al total de impuestos del mismo tipo;
                for (int i = 0; i < cfdi.comprobante33.Impuestos.Retenciones.Length; i++)
                {

                    // Each header retention is compared with its impuesto's concepto sum, first
                    // against f.getCorte(sum, intMoneda) and then against f.getRedondeo(sum,
                    // intMoneda); either match passes. Example: Item002 concepto retentions 10.67
                    // and 5.33 sum to 16.00.
                    switch (cfdi.comprobante33.Impuestos.Retenciones[i].Impuesto)
                    {
                        case c_Impuesto.Item001:
                            if (!(cfdi.comprobante33.Impuestos.Retenciones[i].Importe == f.getCorte(sumaRetencion001, intMoneda)))
                            {

                                if (!(cfdi.comprobante33.Impuestos.Retenciones[i].Importe == f.getRedondeo(sumaRetencion001, intMoneda)))
                                {

                                    _strResultado = "la suma de los importes de los impuestos retenidos con tipo de impuesto 001 registrados en los conceptos debe de ser igual al importe de la retencion del tipo de impuesto 001";
                                    _strRechazoId = "333800-3";
                                    return false;
                                }

                            }

                            break;
                        case c_Impuesto.Item002:
                            if (!(cfdi.comprobante33.Impuestos.Retenciones[i].Importe == f.getCorte(sumaRetencion002, intMoneda)))
                            {
                                if (!(cfdi.comprobante33.Impuestos.Retenciones[i].Importe == f.getRedondeo(sumaRetencion002, intMoneda)))
                                {
                                    _strResultado = "la suma de los importes de los impuestos retenidos con tipo de impuesto 002 registrados en los conceptos debe de ser igual al importe de la retencion del tipo de impuesto 002";
                                    _strRechazoId = "333800-4";
                                    return false;
                                }
                            }
                            break;
                        case c_Impuesto.Item003:

                            if (!(cfdi.comprobante33.Impuestos.Retenciones[i].Importe == f.getCorte(sumaRetencion003, intMoneda)))
                            {
                                if (!(cfdi.comprobante33.Impuestos.Retenciones[i].Importe == f.getRedondeo(sumaRetencion003, intMoneda)))
                                {
                                    _strResultado = "la suma de los importes de los impuestos retenidos con tipo de impuesto 003 registrados en los conceptos debe de ser igual al importe de la retencion del tipo de impuesto 003";
                                    _strRechazoId = "333800-5";
                                    return false;
                                }
                            }
                            break;

                    }

                }
                return true;
            }
            catch (Exception ex)
            {
                _strErrorCode = "330029";
                _strErrorMetodo = "validarImporteRetencionImpuesto";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                }
                return false;
            }
        }
        /// <summary>
        /// metodo que valida que no se repita la combinacion de impuesto, tipo factor y tasa en los impuestos trasladados;
        /// </summary>
        /// <returns></returns>
        private bool validarImpuestosTrasladoImpuesto()
        {
            _strErrorCode = "333800";
            // Rejects header traslados that repeat the same combination of Impuesto, TipoFactor
            // and TasaOCuota. It builds a comma-joined key for each entry and compares it with
            // every earlier key.
            _strErrorMetodo = "validarImpuestosTrasladoImpuesto";
            List<String> myList = new List<String>();
            try
            {
                //Funcion que valida que no existan los mismos valores en Impuesto, TipoFactor y TasaOCuota en el elemento traslados;
                for (int i = 0; i < cfdi.comprobante33.Impuestos.Traslados.Length; i++)
                {
                    //enviar la cadena de impuesto, tipo factor y tasa del impuesto a la lista de string;
                    String newItem = cfdi.comprobante33.Impuestos.Traslados[i].Impuesto.ToString() + "," + cfdi.comprobante33.Impuestos.Traslados[i].TipoFactor.ToString() + "," + cfdi.comprobante33.Impuestos.Traslados[i].TasaOCuota.ToString();

                    // Keys use the text forms, so TasaOCuota 0.16 and 0.160000 give different keys
                    // and are not duplicates. Example: two entries that both produce
                    // Item002,Tasa,0.160000 fail on the second.
                    if (myList.Count > 0)
                    {
                        for (int e = 0; e < myList.Count; e++)
                        {

                            if (myList[e].Equals(newItem))
                            {
                                _strResultado = "Debe de haber solo un registro con la misma combinacion de impuesto, factor y tasa por cada traslado.";
                                _strRechazoId = "333800-1";
                                return false;

                            }
                        }
                    }
                    // Added after the scan, so an entry is never compared with itself.
                    myList.Add(newItem);
                }
                return true;
            }
            catch (Exception ex)
            {
                _strErrorCode = "330029";
                _strErrorMetodo = "validarImpuestosTrasladoImpuesto";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                }
                return false;
            }

        }

        /// <summary>
        /// metodo que valida la combinacion de tipoFactor con Impuesto y TasaOCuota en los traslados a nivel comprobante;
        /// </summary>
        /// <returns></returns>
        private bool validarImpuestosTrasladoTasaOCuota()
        {
            _strErrorCode = "333900";
            // Header-level version of the traslado rate table in ValidarImpuestoTasaOCuota, with
            // no skip for exempt entries. Every case requires Tasa or Cuota, so a header traslado
            // with any other factor is rejected. The franja fronteriza follow-up checks only
            // LugarExpedicion here.
            _strErrorMetodo = "validarImpuestosTasaOCuota";
            bool isTasaValida = true;
            // Copy of the rate kept for the rejection message.
            decimal decTasaOCuota = 0.0M;
            try
            {
                //obtenr lis impuestos a nivel comprobante;
                if (cfdi.comprobante33.Impuestos != null)
                {
                    for (int i = 0; i < cfdi.comprobante33.Impuestos.Traslados.Length; i++)
                    {
                        Decimal ddlTasaSelTraslado = cfdi.comprobante33.Impuestos.Traslados[i].TasaOCuota;//tasaOCuota seleccionada
                        decTasaOCuota = ddlTasaSelTraslado;
                        c_TipoFactor ddlTipoFactorSelTraslado = cfdi.comprobante33.Impuestos.Traslados[i].TipoFactor;//Tipo Factor seleccionado
                        c_Impuesto ddlImpuestoSelTraslado = cfdi.comprobante33.Impuestos.Traslados[i].Impuesto;//impuesto seleccionado
                        //El TipoFactor es Tasa o Cuota; según ddlTasaOCuota y ddlImpuesto
                        switch (ddlTasaSelTraslado.ToString())
                        {
                            // Same text-based matching and same cases as the concepto traslado
                            // table. A rate whose text lacks six decimals reaches default.
                            case "0.000000":
                                if (((c_TipoFactor)ddlTipoFactorSelTraslado).Equals(c_TipoFactor.Tasa) || (((c_TipoFactor)ddlTipoFactorSelTraslado).Equals(c_TipoFactor.Cuota) && (((c_Impuesto)ddlImpuestoSelTraslado).Equals(c_Impuesto.Item002) || ((c_Impuesto)ddlImpuestoSelTraslado).Equals(c_Impuesto.Item003))))
                                {
                                    isTasaValida = true;
                                }
                                else
                                {
                                    isTasaValida = false;
                                }
                                break;
                            case "0.160000":
                                if (((c_TipoFactor)ddlTipoFactorSelTraslado).Equals(c_TipoFactor.Tasa) && ((c_Impuesto)ddlImpuestoSelTraslado).Equals(c_Impuesto.Item002))
                                {
                                    isTasaValida = true;
                                }
                                else
                                {
                                    isTasaValida = false;
                                }
                                break;
                            case "0.265000":
                                if (((c_TipoFactor)ddlTipoFactorSelTraslado).Equals(c_TipoFactor.Tasa) && ((c_Impuesto)ddlImpuestoSelTraslado).Equals(c_Impuesto.Item003))
                                {
                                    isTasaValida = true;
                                }
                                else
                                {
                                    isTasaValida = false;
                                }
                                break;
                            case "0.300000":
                                if (((c_TipoFactor)ddlTipoFactorSelTraslado).Equals(c_TipoFactor.Tasa) && ((c_Impuesto)ddlImpuestoSelTraslado).Equals(c_Impuesto.Item003))
                                {
                                    isTasaValida = true;
                                }
                                else
                                {
                                    isTasaValida = false;
                                }
                                break;
                            case "0.530000":
                                if (((c_TipoFactor)ddlTipoFactorSelTraslado).Equals(c_TipoFactor.Tasa) && ((c_Impuesto)ddlImpuestoSelTraslado).Equals(c_Impuesto.Item003))
                                {
                                    isTasaValida = true;
                                }
                                else
                                {
                                    isTasaValida = false;
                                }
                                break;
                            case "0.500000":
                                if (((c_TipoFactor)ddlTipoFactorSelTraslado).Equals(c_TipoFactor.Tasa) && ((c_Impuesto)ddlImpuestoSelTraslado).Equals(c_Impuesto.Item003))
                                {
                                    isTasaValida = true;
                                }
                                else
                                {
                                    isTasaValida = false;
                                }
                                break;
                            case "1.600000":
                                if (((c_TipoFactor)ddlTipoFactorSelTraslado).Equals(c_TipoFactor.Tasa) && ((c_Impuesto)ddlImpuestoSelTraslado).Equals(c_Impuesto.Item003))
                                {
                                    isTasaValida = true;
                                }
                                else
                                {
                                    isTasaValida = false;
                                }
                                break;
                            case "0.304000":
                                if (((c_TipoFactor)ddlTipoFactorSelTraslado).Equals(c_TipoFactor.Tasa) && ((c_Impuesto)ddlImpuestoSelTraslado).Equals(c_Impuesto.Item003))
                                {
                                    isTasaValida = true;
                                }
                                else
                                {
                                    isTasaValida = false;
                                }
                                break;
                            case "0.250000":
                                if (((c_TipoFactor)ddlTipoFactorSelTraslado).Equals(c_TipoFactor.Tasa) && ((c_Impuesto)ddlImpuestoSelTraslado).Equals(c_Impuesto.Item003))
                                {
                                    isTasaValida = true;
                                }
                                else
                                {
                                    isTasaValida = false;
                                }
                                break;
                            case "0.090000":
                                if (((c_TipoFactor)ddlTipoFactorSelTraslado).Equals(c_TipoFactor.Tasa) && ((c_Impuesto)ddlImpuestoSelTraslado).Equals(c_Impuesto.Item003))
                                {
                                    isTasaValida = true;
                                }
                                else
                                {
                                    isTasaValida = false;
                                }
                                break;
                            case "0.080000":
                                if (((c_TipoFactor)ddlTipoFactorSelTraslado).Equals(c_TipoFactor.Tasa) && (((c_Impuesto)ddlImpuestoSelTraslado).Equals(c_Impuesto.Item002) || ((c_Impuesto)ddlImpuestoSelTraslado).Equals(c_Impuesto.Item003)))
                                {
                                    isTasaValida = true;
                                }
                                else
                                {
                                    isTasaValida = false;
                                }
                                break;
                            case "0.070000":
                                if (((c_TipoFactor)ddlTipoFactorSelTraslado).Equals(c_TipoFactor.Tasa) && ((c_Impuesto)ddlImpuestoSelTraslado).Equals(c_Impuesto.Item003))
                                {
                                    isTasaValida = true;
                                }
                                else
                                {
                                    isTasaValida = false;
                                }
                                break;
                            case "0.060000":
                                if (((c_TipoFactor)ddlTipoFactorSelTraslado).Equals(c_TipoFactor.Tasa) && ((c_Impuesto)ddlImpuestoSelTraslado).Equals(c_Impuesto.Item003))
                                {
                                    isTasaValida = true;
                                }
                                else
                                {
                                    isTasaValida = false;
                                }
                                break;
                            case "0.030000":
                                if (((c_TipoFactor)ddlTipoFactorSelTraslado).Equals(c_TipoFactor.Tasa) && ((c_Impuesto)ddlImpuestoSelTraslado).Equals(c_Impuesto.Item003))
                                {
                                    isTasaValida = true;
                                }
                                else
                                {
                                    isTasaValida = false;
                                }
                                break;
                            default:
                                // Default accepts only a Cuota with Item003 from 0 to 43.77
                                // inclusive.
                                if (((c_TipoFactor)ddlTipoFactorSelTraslado).Equals(c_TipoFactor.Cuota) && ((c_Impuesto)ddlImpuestoSelTraslado).Equals(c_Impuesto.Item003))
                                {
                                    if (cfdi.comprobante33.Impuestos.Traslados[i].TasaOCuota >= 0 && cfdi.comprobante33.Impuestos.Traslados[i].TasaOCuota <= 43.77M)
                                    {
                                        isTasaValida = true;
                                    }
                                    else
                                    {
                                        isTasaValida = false;
                                    }
                                }
                                else
                                {
                                    isTasaValida = false;
                                }

                                break;
                        }
                        //En caso de que la tasaOCuota e Impuesto sea el de franja_fronteriza 

                        if (isTasaValida)
                        {

                            // Only valid 0.080000 Tasa Item002 entries need LugarExpedicion in the
                            // franja fronteriza postal catalog; ClaveProdServ is not checked at
                            // this level.
                            if (ddlTasaSelTraslado.ToString() == "0.080000" && ((c_TipoFactor)ddlTipoFactorSelTraslado).Equals(c_TipoFactor.Tasa) && ((c_Impuesto)ddlImpuestoSelTraslado).Equals(c_Impuesto.Item002))
                            {
                                Enumeraciones tEnum = new Enumeraciones();
                                CfdiEltavo.Clases.CatFranjaFronteriza.c_CodigoPostal CodigoPostalEnum;

                                if (!tEnum.GetEnum<CfdiEltavo.Clases.CatFranjaFronteriza.c_CodigoPostal>(cfdi.comprobante33.LugarExpedicion, "LugarExpedicion", out CodigoPostalEnum))
                                {
                                    _strResultado = "Etiqueta  LugarExpedicion | " + cfdi.comprobante33.LugarExpedicion + " no esta dentro del Estimulo Franja Fronteriza conforme a su catalogo c_CodigoPostal";
                                    _strRechazoId = "333900-2";
                                    return false;
                                }
                            }
                        }
                        if (!isTasaValida)
                        {
                            // The message strips the Item prefix from the enum names, so Item002
                            // is shown as 002.
                            _strResultado = " La combinacion de Tipo de Factor " + ((c_TipoFactor)ddlTipoFactorSelTraslado).ToString().Replace("Item", "") + "  e impuesto " + ((c_Impuesto)ddlImpuestoSelTraslado).ToString().Replace("Item", "") + " no corresponden con la tasa  " + decTasaOCuota.ToString() + " segun su catalogo c_TasaOCuota";
                            _strRechazoId = "333900-1";
                            return false;
                        }

                    }

                }
                return true;
            }
            catch (Exception ex)
            {
                _strErrorCode = "330030";
                _strErrorMetodo = "validarImpuestosTasaOCuota";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                }
                return false;
            }
        }
        /// <summary>
        /// metodo que validará los importes del impuesto trasladados en el nodo comprobante vs la suma de los importes de cada uno de los traslados agrupados por impuesto , tasaOCuota
        /// </summary>
        /// <returns></returns>
        private bool validarImpuestosTrasladoImporte()
        {
            // For each header traslado, checks the decimals of its Importe while ignoring trailing
            // zeros. It then sums the concepto traslados with the same impuesto and rate, and
            // requires the Importe to equal f.getCorte or f.getRedondeo of that sum at intMoneda
            // decimals.
            _strErrorCode = "334000";
            _strErrorMetodo = "validarImpuestosTrasladoImporte";
            decimal sumImporte = 0.0M;
            try
            {
                //obtenr lis impuestos a nivel comprobante;
                if (cfdi.comprobante33.Impuestos != null)
                {
                    // validarImpuestosTotales has already required TotalImpuestosTrasladados; this
                    // repeats the test with its own rechazo id.
                    if (!cfdi.comprobante33.Impuestos.TotalImpuestosTrasladadosSpecified)
                    {
                        _strResultado = "debe de exitir el atributo TotalImpuestosTrasladados";
                        _strRechazoId = "334000-1";
                        return false;
                    }
                    //validar la cantidad decimal del atributo importe del impuesto trasladado;
                    for (int i = 0; i < cfdi.comprobante33.Impuestos.Traslados.Length; i++)
                    {
                        // Example: MXN allows 2 decimals. Importe 16.000 becomes 16 after the
                        // conversion to double and passes, while 16.005 counts 3 decimals and
                        // fails with 334000-2.
                        if (!getTotalDecimalesCerosNoSiginificativos(cfdi.comprobante33.Impuestos.Traslados[i].Importe, ref intMonto, ref intMoneda))
                        {

                            _strResultado = "El atributo importe " + cfdi.comprobante33.Impuestos.Traslados[i].Importe + " en la seccion de impuestos no es correcto dado que la moneda " + cfdi.comprobante33.Moneda.ToString() + " soporta hasta  " + intMoneda + " decimales";
                            _strRechazoId = "334000-2";
                            return false;
                        }
                        //sumarizar los importes  en la seccion de traslados en la seccion de comprobante con la sumarizacion de los importes en la seccion de conceptos por tipo de impuesto tasaOCuota

                        if (getTotalImporteImpuestosTrasladosConceptos(cfdi.comprobante33.Impuestos.Traslados[i].Impuesto, cfdi.comprobante33.Impuestos.Traslados[i].TasaOCuota, out sumImporte))
                        {
                            // Both comparisons use the unrounded sum, and a match with either
                            // helper result is accepted.
                            if (!(f.getCorte(sumImporte, intMoneda) == cfdi.comprobante33.Impuestos.Traslados[i].Importe))
                            {
                                if (!(f.getRedondeo(sumImporte, intMoneda) == cfdi.comprobante33.Impuestos.Traslados[i].Importe))
                                {
                                    _strRechazoId = "334000-3";
                                    _strResultado = ("la suma de los importes de los impuestos trasladados registrados en los conceptos en donde el impuesto y tasaOcuota  sea igual a los expresados en la seccion de impuestos a nivel comprobante no son iguales." + "Monto sumarizado " + sumImporte.ToString() + " atributo importe " + cfdi.comprobante33.Impuestos.Traslados[i].Importe);
                                    return false;
                                }
                            }


                        }
                        else
                        {
                            // Reached only when the summing helper returned false, which happens
                            // only when an exception was thrown while summing.
                            _strRechazoId = "334000-4";
                            _strResultado = "la suma de los importes de los impuestos trasladados registrados en los conceptos en donde el impuesto y tasaOcuota  sea igual a los expresados en la seccion de impuestos a nivel comprobante no son iguales. no se pudo sumarizar los importes";
                            return false;
                        }

                    }

                }
                return true;
            }
            catch (Exception ex)
            {
                _strErrorCode = "330031";
                _strErrorMetodo = "validarImpuestosTrasladoImporte";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                }
                return false;
            }

        }
        /// <summary>
        /// metodo que al recibir el objeto en la seccion de impuestos trasladados de a nivel comprobante lo compara contra la seccion de trasladados a nivel conceptos para obtener la 
        /// sumarizacion del importe;
        /// </summary>
        /// <param name="Enumimpuesto"></param>
        /// <param name="decTasaOCuota"></param>
        /// <param name="decSumImporte"></param>
        /// <returns></returns>
        private bool getTotalImporteImpuestosTrasladosConceptos(c_Impuesto Enumimpuesto, decimal decTasaOCuota, out decimal decSumImporte)
        {
            // Sums Importe over every concepto traslado whose impuesto and TasaOCuota equal the
            // given ones. Decimal == compares values, so 0.16 matches 0.160000 here even though
            // the rate tables compare text. Returns false only on an exception, and the out value
            // then keeps what was summed before it.
            decSumImporte = 0.0M;
            try
            {
                for (int i = 0; i < cfdi.comprobante33.Conceptos.Length; i++)
                {

                    if (cfdi.comprobante33.Conceptos[i].Impuestos != null)
                    {

                        if (cfdi.comprobante33.Conceptos[i].Impuestos.Traslados != null)
                        {
                            for (int x = 0; x < cfdi.comprobante33.Conceptos[i].Impuestos.Traslados.Length; x++)
                            {
                                //si el impuesto a nivel comprobante es igual al impuesto a nivel concepto ambos objetos son de tipo c_Impuesto 
                                if (((cfdi.comprobante33.Conceptos[i].Impuestos.Traslados[x].Impuesto)) == Enumimpuesto & (cfdi.comprobante33.Conceptos[i].Impuestos.Traslados[x].TasaOCuota) == decTasaOCuota)
                                {
                                    // Null Impuestos nodes or Traslados lists are skipped and add
                                    // nothing.
                                    decSumImporte = (decSumImporte + cfdi.comprobante33.Conceptos[i].Impuestos.Traslados[x].Importe);
                                }

                            }
                        }
                    }
                }
                return true;
            }
            catch (Exception)
            {

                return false;
            }
        }
        /// <summary>
        /// metodo que valida el numero de decimales dependiedo de el countdecimales;
        /// </summary>
        /// <param name="importe"></param>
        /// <param name="decMonto"></param>
        /// <param name="decMoneda"></param>
        /// <returns></returns>
        private bool getTotalDecimales(decimal importe, ref int decMonto, ref int decMoneda)
        {
            //validar si el importe tiene decimales;

            if (importe.ToString().Contains("."))
            {
                // Counts the digits after the period in the decimal's text, trailing zeros
                // included, so 100.50 counts 2 and 100.500 counts 3. The period test relies on the
                // current culture formatting decimals with a period.
                decMonto = importe.ToString().Split('.')[1].Length;
            }
            else
            {
                // Whole amounts pass and leave decMonto and decMoneda unchanged.
                return true;
            }
            //validar numero de decimales;
            foreach (var pair in (Dictionary<string, int>)DictCatMonedas)
            {
                // Linear search of the currency table by code. An unlisted currency leaves
                // decMoneda unchanged, and the amount passes.
                if (pair.Key.Equals(cfdi.comprobante33.Moneda.ToString()))
                {
                    decMoneda = pair.Value;
                    // Example: JPY allows 0, so 5.5 with 1 digit fails, while BHD allows 3, so
                    // 1.250 passes.
                    if (decMonto > decMoneda)
                    {
                        return false;
                    }
                    break;
                }
            }
            return true;
        }
        /// <summary>
        /// metodo que valida que si el importe contiene ceros sin significancia la cantidad de decimales sea correcta;
        /// </summary>
        /// <param name="importe"></param>
        /// <param name="decMonto"></param>
        /// <param name="decMoneda"></param>
        /// <returns></returns>
        private bool getTotalDecimalesCerosNoSiginificativos(decimal importe, ref int decMonto, ref int decMoneda)
        {
            //validar si el importe tiene decimales;

            if (importe.ToString().Contains("."))
            {
                //castear typo importe decimal a double para eliminar los ceros sin siginificancia;
                double dblImporte = decimal.ToDouble(importe);
                // Converting to double drops trailing zeros. Example: 10.500 becomes 10.5 and
                // counts 1 digit, and 16.000 becomes 16, has no period and passes.
                if (dblImporte.ToString().Split('.').Length > 1)
                {
                    decMonto = dblImporte.ToString().Split('.')[1].Length;
                }
                else
                {
                    return true;
                }

            }
            else
            {
                return true;
            }
            //validar numero de decimales;
            foreach (var pair in (Dictionary<string, int>)DictCatMonedas)
            {
                if (pair.Key.Equals(cfdi.comprobante33.Moneda.ToString()))
                {
                    // Same table lookup and comparison as getTotalDecimales.
                    decMoneda = pair.Value;
                    if (decMonto > decMoneda)
                    {
                        return false;
                    }
                    break;
                }
            }
            return true;
        }
        /// <summary>
        /// metodo que carga el catalogo de Monedas
        /// </summary>
        /// <returns></returns>
        private bool CargaCatMonedas()
        {
            // Loads the table only when it is empty, so repeated ValidarCfd33 calls on one
            // instance build it once. Dictionary.Add throws on a repeated key, so each code may
            // appear only once. This method always returns true.
            if (DictCatMonedas.Count == 0)
            {
                //Implementacion del catalogo de monedas;
                DictCatMonedas = new Dictionary<string, int>();
                // Each entry maps a currency code to the decimal places allowed in amounts. The
                // codes must match the text of the c_Moneda values, because lookups compare
                // against Moneda.ToString().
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
                // Entries mapped to 0 reject any amount written with a period. Example: 100.0
                // counts 1 digit in getTotalDecimales and fails, although the trailing-zero helper
                // turns it into 100 and passes it.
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
                // CLF is the only entry allowing 4 decimals.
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
                // MXN allows 2 decimals, and ValidarMoneda requires this currency for type N
                // documents.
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
                // XXX allows 0 decimals, and ValidarMoneda exempts it from the TipoCambio
                // requirement.
                DictCatMonedas.Add("XXX", 0);
                DictCatMonedas.Add("YER", 2);
                DictCatMonedas.Add("ZAR", 2);
                DictCatMonedas.Add("ZMW", 2);
                DictCatMonedas.Add("ZWL", 2);
            }
            return true;
        }

        #region IDisposable Support
        /// <summary>
        /// Guards against disposing twice.
        /// </summary>
        private bool disposed = false;

        /// <summary>
        /// Public entry of the dispose pattern. It releases through Dispose(true) and tells the
        /// garbage collector not to finalize this object.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            // A second call returns immediately.
            if (disposed)
                return;

            if (disposing)
            {
                // Drops the reference to the validated document by putting a new empty CFDI in its
                // place. f and the currency table are kept.
                cfdi = new CFDI();
                
            }

            // Set whether or not disposing is true, so any later call is ignored.
            disposed = true;
        }
        #endregion
    }
}
