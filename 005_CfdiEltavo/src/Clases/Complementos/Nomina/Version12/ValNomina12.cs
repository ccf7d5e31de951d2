/*
 * Checks a payroll complement, given as XML text, against the CFDI 3.2 or 3.3 comprobante it
 * belongs to, and reports the first rule that fails. The caller sets Complemento and either Cfd32
 * or Cfd33, then calls ValidarNom12_32 or ValidarNom12_33. Each of these deserializes the XML into
 * _Nomina and runs a fixed chain of private checks, stopping at the first one that returns false.
 * The checks share four fields (message, error code, rejection id and method name), which the
 * read-only properties expose afterwards. Every check catches its own exceptions and turns them
 * into a false result with a 9000-series code.
 */
using System;
using System.IO;
using System.Xml;
using System.Xml.Serialization;
using System.Collections.Generic;
using System.Text;
using System.Text.RegularExpressions;
using CfdiEltavo.Clases.Comprobante33;
using CfdiEltavo.Clases.Comprobante32;
using System.Data.SqlClient;
using System.Data;
using System.Linq;

namespace CfdiEltavo.Clases.Complementos.Nomina.Version12
{
    /// <summary>
    /// Holds the input and outcome of one validation run. Set the inputs through the properties
    /// before validating. The result fields are written while checks run and are not cleared
    /// between runs, so a second run on the same instance can still show text from the first where
    /// nothing overwrote it.
    /// </summary>
    public class ValNomina12
    {
        /// <summary>
        /// Comprobante 3.3 read by ValidarNom12_33 and its 3.3-specific helpers. Until it is set,
        /// those checks read the empty instance created in the field initializer.
        /// </summary>
        public Comprobante33.Comprobante Cfd33
        {
            get { return cfd33; }
            set { cfd33 = value; }
        } /* end Cfd33 */

        /// <summary>
        /// Comprobante 3.2 read by ValidarNom12_32 and the 3.2-specific checks. Until it is set,
        /// those checks read the empty instance created in the field initializer.
        /// </summary>
        public Comprobante32.Comprobante Cfd32
        {
            get { return cfd32; }
            set { cfd32 = value; }
        } /* end Cfd32 */

        public string sqlConexion
        {
            get { return this._sqlConexion; }
        } /* end sqlConexion */

        /// <summary>
        /// Raw XML of the Nomina complement. Both validation methods encode it as UTF-8 and
        /// deserialize it, so it must be set before either is called. An empty or malformed value
        /// makes deserialization throw, and the entry method's catch reports that as
        /// Nomina100-9000.
        /// </summary>
        public string Complemento
        {
            get { return _complemento; }
            set { _complemento = value; }
        } /* end Complemento */

        /// <summary>
        /// Message for the rule that failed, joined with &lt;br&gt; separators for display. Failing
        /// checks and catch blocks write it, and so does the out argument of the DigitoControl call
        /// in validarCuentaBancaria. A passing run can therefore leave older text here.
        /// </summary>
        public string Resultado
        {
            get { return _strResultado; }
        }

        /// <summary>
        /// Holds the prefix of the last check entered, such as Nomina170, or that prefix with a
        /// 9000-series suffix when the check threw. Each shared and 3.3 check assigns it on entry,
        /// so after a passing run it only names the last check reached. Read it only after a false
        /// result. The 3.2-only checks never assign it, so their failures report Nomina100.
        /// </summary>
        public string ErrorCode
        {
            get { return _strErrorCode; }
        }

        /// <summary>
        /// Set to the error code plus a per-rule suffix, for example Nomina170-2, when most rules
        /// in the shared and 3.3 checks fail. The 3.2-only checks and every catch block leave it
        /// unchanged.
        /// </summary>
        public string RechazoId
        {
            get { return _strRechazoId; }
        }

        /// <summary>
        /// Name string recorded by the check that last assigned it. Like ErrorCode it is set on
        /// entry, so it describes the failing check only when validation returned false.
        /// </summary>
        public string ErrorMetodo
        {
            get { return _strErrorMetodo; }
        }

        /// <summary>
        /// Validates a complement attached to a CFDI 3.2 comprobante. It runs the 3.2 comprobante
        /// checks first, then the same Nomina checks used by ValidarNom12_33. Deserialization has
        /// to come first because several 3.2 checks compare comprobante amounts with _Nomina
        /// totals. Since each step returns at the first false, the order of steps decides which
        /// message is reported.
        /// </summary>
        public bool ValidarNom12_32()
        {
            // The 3.2-only checks that follow do not change these two fields, so their failures
            // are reported under Nomina100 and this method's name.
            _strErrorCode = "Nomina100";
            _strErrorMetodo = "ValidarNom12_32";
            try
            {
                // The XML is read from an in-memory UTF-8 copy of the string. Deserialization
                // replaces _Nomina entirely, so nothing from an earlier run survives in it.
                // XmlSerializer reports malformed input as an InvalidOperationException whose
                // inner exception holds the parser detail, which is why the catch also appends
                // InnerException.Message.
                MemoryStream memoryStream = new MemoryStream(Encoding.UTF8.GetBytes(_complemento));
                XmlTextReader reader = new XmlTextReader(memoryStream);
                XmlSerializer deserializer = new XmlSerializer(typeof(Nomina));
                _Nomina = (Nomina)deserializer.Deserialize(reader);
                // From here through ValidaConceptos the checks read cfd32. None of them sets
                // ErrorCode or RechazoId.
                if (!validarFecha())
                    return false;                  
                if (!validarNoCertificado())
                    return false;
                if (!validarAtributos())
                    return false;
                if (!ValidarSubTotal())
                    return false;
                if (!ValidarTotal())
                    return false;
                if (!ValidaTipoComprobante())
                    return false;
                if (!ValidaLugarExpedicion())
                    return false;
                if (!ValidaRfcEmisor())
                    return false;
                if (!ValidaNodosEmisor())
                    return false;
                if (!ValidaRegimen())
                    return false;
                if (!ValidaRfcReceptor())
                    return false;
                if (!ValidaDomicilio())
                    return false;
                if (!ValidaConceptos())
                    return false;
                // The remaining checks read only _Nomina and run in the same order as in the 3.3
                // path.
                if (!validarAtributosNomina())
                    return false;              
                if (!validarRegistroPatronal())
                    return false;
                if (!validarEntidadSNCF())
                    return false;                
                if (!validarAtributosReceptor())
                    return false;
                if (!validarPercepciones())
                    return false;
                if (!validarAtributosDeducciones())
                    return false;
                if (!validarAtributosOtrosPagos())
                    return false;                
                return true;
            }
            catch (Exception ex)
            {
                // Catch-all for anything the individual checks did not handle themselves, mainly
                // deserialization errors. Apostrophes and slashes are removed and line breaks
                // become spaces, so the text stays on one line. An inner exception message, if
                // present, is appended after a <br>.
                this._strErrorCode = "Nomina100-9000";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                return false;
            }
        } /* end ValidarNom12_32 */

        /// <summary>
        /// Formats cfd32.fecha as text and requires it to match a timestamp pattern. The pattern
        /// allows a year from 2010 to 2099, month 01 to 12, day 01 to 31, and a time whose hour is
        /// 00 to 23. The check is purely textual. A year outside that range, for example 2009,
        /// fails with the pattern message.
        /// </summary>
        private bool validarFecha()
        {
            try
            {
                Regex pattern = new Regex(@"(20[1-9][0-9])-(0[1-9]|1[0-2])-(0[1-9]|[12][0-9]|3[01])T(([01][0-9]|2[0-3]):[0-5][0-9]:[0-5][0-9])");
                Match match = null;
                match = pattern.Match(cfd32.fecha.ToString("yyyy-MM-ddThh:mm:ss"));
                if (!match.Success)
                {
                    _strResultado = "Modulo:Valida Fecha" + "<br><br><br>" +
                    "Descripcion:" + "<br>El atributo fecha no cumple con el patrón requerido";
                    return false;
                }
                return true;
            }
            catch (Exception error)
            {
                // Reached only if formatting or matching throws. The exception text is added after
                // the rule description.
                _strResultado = "Modulo:Valida Fecha" + "<br><br>" +
                "El atributo fecha no cumple con el patrón requerido" + "<br><br>" +
                "Descripcion:" + "<br>" + error.Message.ToString().Trim().Replace("'", " ").Replace("\"", "").Replace(Environment.NewLine, " ");
                return false;
            }
        }

        /// <summary>
        /// Requires 20 consecutive digits in noCertificado. Regex.Match searches the whole string
        /// rather than matching it exactly. If noCertificado is null, ToString throws and the catch
        /// reports it.
        /// </summary>
        private bool validarNoCertificado()
        {
            try
            {
                Regex pattern = new Regex(@"[0-9]{20}");
                Match match = null;
                match = pattern.Match(cfd32.noCertificado.ToString());
                if (!match.Success)
                {
                    _strResultado = "Modulo:Valida No Certificado" + "<br><br><br>" +
                    "Descripcion:" + "<br>El atributo noCertificado no cumple con el patron requerido";
                    return false;
                }
                return true;
            }
            catch (Exception error)
            {
                _strResultado = "Modulo:Valida No Certificado" + "<br><br>" +
                "El atributo noCertificado no cumple con el patron requerido" + "<br><br>" +
                "Descripcion:" + "<br>" + error.Message.ToString().Trim().Replace("'", " ").Replace("\"", "").Replace(Environment.NewLine, " ");
                return false;
            }
        }

        /// <summary>
        /// Each listed 3.2 attribute must be absent. Reference-type attributes are tested for null.
        /// The two value-type attributes are tested through their Specified flags, because an unset
        /// decimal or DateTime cannot be null. The first attribute found decides the message.
        /// </summary>
        private bool validarAtributos()
        {
            try
            {
                if (cfd32.motivoDescuento != null)
                {
                    _strResultado = "Modulo:Valida Motivo Descuento" + "<br><br><br>" +
                    "Descripcion:" + "<br>El atributo motivoDesuento no debe existir.";
                    return false;
                }

                if (cfd32.NumCtaPago != null)
                {
                    _strResultado = "Modulo:Valida Número de Cuenta" + "<br><br><br>" +
                    "Descripcion:" + "<br>El atributo NumCtaPago no debe existir.";
                    return false;
                }

                if (cfd32.condicionesDePago != null)
                {
                    _strResultado = "Modulo:Valida Condiciones de pago" + "<br><br><br>" +
                    "Descripcion:" + "<br>El atributo condicionesDePago no debe existir.";
                    return false;
                }

                if (cfd32.SerieFolioFiscalOrig != null)
                {
                    _strResultado = "Modulo:Valida Serie Folio Fiscal Original" + "<br><br><br>" +
                    "Descripcion:" + "<br>El atributo SerieFolioFiscalOrig no debe existir.";
                    return false;
                }

                if (cfd32.FechaFolioFiscalOrigSpecified)
                {
                    _strResultado = "Modulo:Valida Fecha Folio Fiscal Original" + "<br><br><br>" +
                    "Descripcion:" + "<br>El atributo FechaFolioFiscalOrig no debe existir";
                    return false;
                }

                if (cfd32.MontoFolioFiscalOrigSpecified)
                {
                    _strResultado = "Modulo:Valida Monto Folio Fiscal Original" + "<br><br><br>" +
                    "Descripcion:" + "<br>El atributo MontoFolioFiscalOrig no debe existir";
                    return false;
                }

                return true;
            }
            catch (Exception error)
            {
                _strResultado = "Modulo:Valida Atributos" + "<br><br><br>" +
                "Descripcion:" + "<br>" + error.Message.ToString().Trim().Replace("'", " ").Replace("\"", "").Replace(Environment.NewLine, " ");
                return false;
            }
        }

        /// <summary>
        /// The comprobante subTotal must equal TotalPercepciones plus TotalOtrosPagos exactly,
        /// compared as decimals with no rounding tolerance. Example: 10000.00 plus 500.00 requires
        /// subTotal 10500.00, and 10500.01 fails. An unspecified total has the decimal default of
        /// zero, so a complement with only percepciones is compared with that amount alone.
        /// </summary>
        private bool ValidarSubTotal()
        {
            try
            {
                if (cfd32.subTotal != (_Nomina.TotalPercepciones + _Nomina.TotalOtrosPagos))
                {
                    _strResultado = "Modulo: Valida SubTotal" + "<br><br><br>" + "El valor del atributo subTotal no coincide con la suma de Nomina12:TotalPercepciones más Nomina12:TotalOtrosPagos.";
                    return false;
                }
                return true;
            }
            catch (Exception error)
            {
                _strResultado = "Modulo: Valida SubTotal" + "<br><br>" + "El valor del atributo subTotal no coincide con la suma de Nomina12:TotalPercepciones más Nomina12:TotalOtrosPagos." + "<br><br>" +
                "Descripcion:" + "<br>" + error.Message.ToString().Trim().Replace("'", " ").Replace("\"", "").Replace(Environment.NewLine, " ");
                return false;
            }
        }

        private bool ValidarTotal()
        {
            try
            {
                Regex pattern = new Regex(@"[0-9]{1,18}(.[0-9]{1,2})?");
                Match match = null;
                match = pattern.Match(cfd32.total.ToString());
                if (!match.Success)
                {
                    _strResultado = "Modulo:Valida Total" + "<br><br><br>" +
                    "Descripcion:" + "<br>El atributo total, no cumple con el patron requerido";
                    return false;
                }

                // Requires total = percepciones + otros pagos - deducciones. Continuing the
                // subtotal example with TotalDeducciones 1500.00: 10000 + 500 - 1500 gives
                // 9000.00, which total must equal exactly.
                if (cfd32.total != (_Nomina.TotalPercepciones + _Nomina.TotalOtrosPagos) - _Nomina.TotalDeducciones)
                {
                    _strResultado = "Modulo: Valida Total" + "<br><br><br>" +
                        "Descripción:" + "<br>El valor del atributo total no coincide con la suma Nomina12:TotalPercepciones más Nomina12:TotalOtrosPagos.menos Nomina12:TotalDeducciones ";
                    return false;
                }
                return true;

            }
            catch (Exception error)
            {
                _strResultado = "Modulo:Valida Total" + "<br><br><br>" +
                "Descripcion:" + "<br>" + error.Message.ToString().Trim().Replace("'", " ").Replace("\"", "").Replace(Environment.NewLine, "");
                return false;
            }
        }

        /// <summary>
        /// Compares the enum member's name as text, so only a member whose ToString gives exactly
        /// the lowercase egreso passes. The comparison is case-sensitive.
        /// </summary>
        private bool ValidaTipoComprobante()
        {
            try
            {
                if (!cfd32.tipoDeComprobante.ToString().Equals("egreso"))
                {
                    _strResultado = "Modulo Valida Tipo de Comprobante" + "<br><br><br>" +
                    "Descripción:" + "<br>El atributo tipoDeComprobante no tiene el valor = “egreso”.";
                    return false;
                }
                return true;
            }
            catch (Exception error)
            {
                _strResultado = "Modulo Valida Tipo de Comprobante" + "<br><br><br>" + "El atributo tipoDeComprobante no tiene el valor = “egreso”. " + "<br>" +
                "Descripción:" + "<br>" + error.Message.ToString().Trim().Replace("'", " ").Replace("\"", "").Replace(Environment.NewLine, "");
                return false;
            }
        }

        /// <summary>
        /// Requires five consecutive digits somewhere in LugarExpedicion. If the value is null,
        /// ToString throws and the catch reports it.
        /// </summary>
        private bool ValidaLugarExpedicion()
        {
            try
            {
                Regex pattern = new Regex(@"[0-9]{5}");
                Match match = null;
                match = pattern.Match(cfd32.LugarExpedicion.ToString());
                if (!match.Success)
                {
                    _strResultado = "Modulo Valida Lugar de Expedición" + "<br><br>" +
                    "Descripción:" + "<br>El valor del atributo LugarExpedicion no cumple con un valor en c_CodigoPostal";
                    return false;
                }
                return true;
            }
            catch (Exception error)
            {
                _strResultado = "Modulo Valida Lugar de Expedición" + "<br><br>" + "El valor del atributo LugarExpedicion no cumple con un valor en c_CodigoPostal" + "<br>" +
                "Descripción:" + "<br>" + error.Message.ToString().Trim().Replace("'", " ").Replace("\"", "").Replace(Environment.NewLine, "");
                return false;
            }
        }

        /// <summary>
        /// Branches on the length of the emitter RFC. Twelve characters forbid a Nomina12 Emisor
        /// Curp, thirteen require one, and any other length is rejected. _Nomina.Emisor is read
        /// without a null test, so a complement with no Emisor node ends in the catch, which
        /// reports the exception text.
        /// </summary>
        private bool ValidaRfcEmisor()
        {
            try
            {
                if (cfd32.Emisor.rfc.Length == 12)
                {
                    if (_Nomina.Emisor.Curp != null)
                    {
                        _strResultado = "Modulo Valida RFC Emisor" + "<br><br>" +
                         "Descripción:" + "<br>El atributo Nomina12:Emisor:Curp. no aplica para persona moral";
                        return false;
                    }
                    return true;
                }
                else if (cfd32.Emisor.rfc.Length == 13)
                {
                    if (_Nomina.Emisor.Curp == null)
                    {
                        _strResultado = "Modulo Valida RFC Emisor" + "<br><br>" +
                         "Descripción:" + "<br>El atributo Nomina12:Emisor:Curp. Debe aplicar para persona fisica";
                        return false;
                    }
                    return true;
                }
                else
                {
                    _strResultado = "Modulo Valida RFC Emisor" + "<br><br>" +
                         "Descripción:" + "<br>El atributo  Comprobante.Emisor.rfc No es correcta segun la estructura definida por el SAT.";
                    return false;
                }
            }
            catch (Exception error)
            {
                _strResultado = "Modulo Valida RFC Emisor." + "<br><br>" +
                "Descripción:" + "<br>" + error.Message.ToString().Trim().Replace("'", " ").Replace("\"", "").Replace(Environment.NewLine, "");
                return false;
            }
        }

        /// <summary>
        /// The 3.2 emitter may carry neither DomicilioFiscal nor ExpedidoEn, and at most one
        /// RegimenFiscal. An empty RegimenFiscal array passes. A null one throws and the catch
        /// reports it.
        /// </summary>
        private bool ValidaNodosEmisor()
        {
            try
            {
                if (cfd32.Emisor.DomicilioFiscal != null)
                {
                    _strResultado = "Modulo Valida Domicilio Fiscal" + "<br><br>" +
                    "Descripción:" + "<brEl elemento DomicilioFiscal no debe existir.";
                    return false;
                }

                if (cfd32.Emisor.ExpedidoEn != null)
                {
                    _strResultado = "Modulo Valida Expedido En" + "<br><br>" +
                    "Descripción:" + "<br>" +
                    "Descripción:<brEl elemento ExpedidoEn no debe existir.";
                    return false;
                }

                if (cfd32.Emisor.RegimenFiscal.Length > 1)
                {
                    _strResultado = "Modulo Valida Regimen Fiscal" + "<br><br>" +
                    "Descripción:" + "<br>Solo debe existir un solo nodo RegimenFiscal.";
                    return false;
                }

                return true;
            }
            catch (Exception error)
            {
                _strResultado = "Modulo Valida Valida Nodos Emisor." + "<br><br>" +
                "Descripción:" + "<br>" + error.Message.ToString().Trim().Replace("'", " ").Replace("\"", "").Replace(Environment.NewLine, "");
                return false;
            }
        }

        private bool ValidaRegimen()
        {
            try
            {
                return true;
            }
            catch (Exception error)
            {
                _strResultado = "Modulo Valida Valida Regimen." + "<br><br>" +
                "Descripción:" + "<br>" + error.Message.ToString().Trim().Replace("'", " ").Replace("\"", "").Replace(Environment.NewLine, "");
                return false;
            }
        }

        /// <summary>
        /// Only a 13-character receptor RFC passes. Twelve characters, or any other length, fail. A
        /// null rfc throws and the catch reports it.
        /// </summary>
        private bool ValidaRfcReceptor()
        {
            try
            {
                if (!(cfd32.Receptor.rfc.Length == 13))
                {
                    _strResultado = "Modulo Valida Rfc Receptor" + "<br><br>" +
                    "Descripción:" + "<br>El atributo cfdi:Comprobante.Receptor.rfc debe ser persona física (13 caracteres).";
                    return false;
                }
                return true;
            }
            catch (Exception error)
            {
                _strResultado = "Modulo Valida Rfc Receptor.r" + "<br><br>" +
                "Descripción:" + "<br>" + error.Message.ToString().Trim().Replace("'", " ").Replace("\"", "").Replace(Environment.NewLine, "");
                return false;
            }
        }

        /// <summary>
        /// The receptor may not carry a Domicilio node. Any non-null node fails.
        /// </summary>
        private bool ValidaDomicilio()
        {
            try
            {
                if (cfd32.Receptor.Domicilio != null)
                {
                    _strResultado = "Modulo Valida Domicilio Receptor" + "<br><br>" +
                    "Descripción:" + "<br>El nodo Domicilio no debe existir";
                    return false;
                }
                return true;
            }
            catch (Exception error)
            {
                _strResultado = "Modulo Valida Domicilio Receptor." + "<br><br>" +
                "Descripción:" + "<br>" + error.Message.ToString().Trim().Replace("'", " ").Replace("\"", "").Replace(Environment.NewLine, "");
                return false;
            }
        }

        /// <summary>
        /// The comprobante must hold a single concept. More than one fails here. An empty array
        /// passes the count test but throws at Conceptos[0], and the catch reports that, so in
        /// effect exactly one is required. Its fields are then matched one by one against fixed
        /// values and against the Nomina totals.
        /// </summary>
        private bool ValidaConceptos()
        {
            try
            {
                if (cfd32.Conceptos.Length > 1)
                {
                    _strResultado = "Modulo Valida Conceptos" + "<br><br>" +
                    "Descripción:" + "<br>El nodo concepto solo debe existir uno, sin elementos hijo.";
                    return false;
                }

                if (cfd32.Conceptos[0].noIdentificacion != null)
                {
                    _strResultado = "Modulo Valida Conceptos" + "<br><br>" +
                     "Descripción:" + "<br>El atributo noIdentificacion no debe existir.";
                    return false;
                }

                // Decimal equality ignores scale, so cantidad 1, 1.0 and 1.000 all pass.
                if (!(cfd32.Conceptos[0].cantidad == 1))
                {
                    _strResultado = "Modulo Valida Conceptos" + "<br><br>" +
                     "Descripción:" + "<br>El atributo cfdi:Comprobante.Conceptos.Concepto.cantidad no tiene el valor =  “1”.";
                    return false;
                }

                // Equals is called on the attribute itself, so a missing unidad or descripcion
                // throws and the catch reports it. Both comparisons are exact: no trimming and
                // case-sensitive.
                if (!cfd32.Conceptos[0].unidad.Equals("ACT"))
                {
                    _strResultado = "Modulo Valida Conceptos" + "<br><br>" +
                     "Descripción:" + "<br>El atributo cfdi:Comprobante.Conceptos.Concepto.unidad no tiene el valor =  “ACT”.";
                    return false;
                }

                if (!cfd32.Conceptos[0].descripcion.Equals("Pago de nómina"))
                {
                    _strResultado = "Modulo Valida Conceptos" + "<br><br>" +
                     "Descripción:" + "<br>El atributo cfdi:Comprobante.Conceptos.Concepto.descripcion,  no tiene el valor “Pago de nómina”.";
                    return false;
                }

                // valorUnitario and importe must each equal TotalPercepciones + TotalOtrosPagos.
                // Example: 10000.00 + 500.00 requires 10500.00 for both.
                if (!(cfd32.Conceptos[0].valorUnitario == (_Nomina.TotalPercepciones + _Nomina.TotalOtrosPagos)))
                {
                    _strResultado = "Modulo Valida Conceptos" + "<br><br>" +
                    "Descripción:" + "<br>El valor del atributo.cfdi:Comprobante.Conceptos.Concepto.valorUnitario no coincide con la suma TotalPercepciones más TotalOtrosPagos.";
                    return false;
                }

                if (!(cfd32.Conceptos[0].importe == (_Nomina.TotalPercepciones + _Nomina.TotalOtrosPagos)))
                {
                    _strResultado = "Modulo Valida Conceptos" + "<br><br>" +
                    "Descripción:" + "<br>El valor del atributo.cfdi:Comprobante.Conceptos.Concepto.Importe no coincide con la suma TotalPercepciones más TotalOtrosPagos.";
                    return false;
                }
                return true;
            }
            catch (Exception error)
            {
                _strResultado = "Modulo Valida Conceptos." + "<br><br>" +
                "Descripción:" + "<br>" + error.Message.ToString().Trim().Replace("'", " ").Replace("\"", "").Replace(Environment.NewLine, "");
                return false;
            }
        }

        /// <summary>
        /// Validates a complement attached to a CFDI 3.3 comprobante. It deserializes the XML into
        /// _Nomina, runs four 3.3 comprobante checks, then runs the shared Nomina checks in the
        /// same order as ValidarNom12_32. Unlike the 3.2 checks, each 3.3 check sets its own
        /// ErrorCode, and most of its rules set RechazoId.
        /// </summary>
        public bool ValidarNom12_33()
        {
            _strErrorCode = "Nomina100";
            _strErrorMetodo = "ValidarNom12_33";
            try
            {
                MemoryStream memoryStream = new MemoryStream(Encoding.UTF8.GetBytes(_complemento));
                XmlTextReader reader = new XmlTextReader(memoryStream);
                XmlSerializer deserializer = new XmlSerializer(typeof(Nomina));
                _Nomina = (Nomina)deserializer.Deserialize(reader);
                if (!validarAtributosComprobante())
                    return false;
                if (!ValidarRfcEmisor33())
                    return false;
                if (!ValidarConceptos33())
                    return false;
                if (!ValidarImpuestos33())
                    return false;
                if (!validarAtributosNomina())
                    return false;                
                if (!validarRegistroPatronal())
                    return false;
                if (!validarEntidadSNCF())
                    return false;                
                if (!validarAtributosReceptor())
                    return false;
                if (!validarPercepciones())
                    return false;
                if (!validarAtributosDeducciones())
                    return false;
                if (!validarAtributosOtrosPagos())
                    return false;                
                return true;
            }
            catch (Exception ex)
            {
                this._strErrorCode = "Nomina100-9000";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                return false;
            }
        } /* end ValidarNom12_33 */

        /// <summary>
        /// Checks three fixed comprobante values, compared as enum members: currency MXN, payment
        /// form Item99 and receipt type N. The first two rules record RechazoId Nomina110-1 and
        /// Nomina110-2.
        /// </summary>
        private bool validarAtributosComprobante()
        {
            _strErrorCode = "Nomina110"; _strErrorMetodo = "validarAtributosComprobante";
            try
            {
                if (cfd33.Moneda != Comprobante33.c_Moneda.MXN)
                {
                    _strResultado = "El atributo CFDI:Moneda debe contener el valor MXN en el TipoDeComprobante N"; _strRechazoId = _strErrorCode + "-1";
                    return false;
                }

                if (cfd33.FormaPago != Comprobante33.c_FormaPago.Item99)
                {
                    _strResultado = "El atributo CFDI:FormaDePago debe ser 99 en el TipoDeComprobante N"; _strRechazoId = _strErrorCode + "-2";
                    return false;
                }

                if (cfd33.TipoDeComprobante != Comprobante33.c_TipoDeComprobante.N)
                {
                    _strErrorCode = "Nomina110-3";
                    _strResultado = "El atributo CFDI:tipoDeComprobante debe ser es N";
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                this._strErrorCode = "Nomina110-9001"; this._strErrorMetodo = "validarAtributosComprobante";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                return false;
            }
        } /* end validarAtributosComprobante */

        /// <summary>
        /// Branches on RFC length. Exactly 12 characters forbid a Curp, and every other length
        /// requires an Emisor with a Curp. A missing Emisor node counts as having no Curp, so it
        /// passes for 12 characters and fails otherwise. Unlike ValidaRfcEmisor, this check does
        /// not reject lengths other than 12 and 13.
        /// </summary>
        private bool ValidarRfcEmisor33()
        {
            _strErrorCode = "Nomina120"; _strErrorMetodo = "ValidaRfcEmisor33";
            try
            {
                if (cfd33.Emisor.Rfc.Length == 12)
                {
                    if (_Nomina.Emisor != null && _Nomina.Emisor.Curp != null)
                    {
                        _strResultado = "El atributo Nomina12:Emisor:Curp. no aplica para persona moral";  _strRechazoId = _strErrorCode + "-1";
                        return false;
                    }
                }
                else
                {
                    if (_Nomina.Emisor == null || _Nomina.Emisor.Curp == null)
                    {
                        _strResultado = "El atributo Nomina12:Emisor:Curp. Debe aplicar para persona fisica"; _strRechazoId = _strErrorCode + "-2";
                        return false;
                    }
                }
                return true;
            }
            catch (Exception ex)
            {
                this._strErrorCode = "Nomina120-9002"; this._strErrorMetodo = "ValidaRfcEmisor33";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                return false;
            }
        } /* end ValidarRfcEmisor33 */

        /// <summary>
        /// Checks the single payroll concept. After the count test, Conceptos[0] on an empty array
        /// throws and is reported as Nomina130-9003. The fixed-value rules come first, each with
        /// its own RechazoId from -2 to -7, followed by the three amount rules, -8 to -10.
        /// </summary>
        private bool ValidarConceptos33()
        {
            _strErrorCode = "Nomina130"; _strErrorMetodo = "ValidaConceptos33";
            try
            {
                if (cfd33.Conceptos.Length > 1)
                {
                    _strResultado = "Se debe registrar solo un nodo concepto sin elementos hijo."; _strRechazoId = _strErrorCode + "-1";
                    return false;
                }

                Comprobante33.ComprobanteConcepto concepto = cfd33.Conceptos[0];

                // Trim removes surrounding whitespace before the exact code comparison. A null
                // ClaveProdServ or Descripcion throws and the catch reports it.
                if (concepto.ClaveProdServ.Trim() != "84111505")
                {
                    _strResultado = "El atributo Concepto.ClaveProdServ debe tener registrado el valor 84111505"; _strRechazoId = _strErrorCode + "-2";
                    return false;
                }

                if (concepto.NoIdentificacion != null)
                {
                    _strResultado = "El atributo Concepto.NoIdentificacion no debe existir."; _strRechazoId = _strErrorCode + "-3";
                    return false;
                }

                if (concepto.Cantidad != 1)
                {
                    _strResultado = "El atributo Concepto.Cantidad se debe registrar el valor = 1"; _strRechazoId = _strErrorCode + "-4";
                    return false;
                }

                if (concepto.ClaveUnidad != Comprobante33.c_ClaveUnidad.ACT)
                {
                    _strResultado = "El atributo Concepto.ClaveUnidad se debe registrar el valor = ACT"; _strRechazoId = _strErrorCode + "-5";
                    return false;
                }

                if (concepto.Unidad != null)
                {
                    _strResultado = "El atributo  Concepto.Unidad no debe existir."; _strRechazoId = _strErrorCode + "-6";
                    return false;
                }

                if (concepto.Descripcion.Trim() != "Pago de nómina")
                {
                    _strResultado = "En el atributo Descripcion se debe registrar el valor “Pago de nómina”."; _strRechazoId = _strErrorCode + "-7";
                    return false;
                }

                // Example with TotalPercepciones 10000, TotalOtrosPagos 500 and TotalDeducciones
                // 1500: ValorUnitario and Importe must both be 10500, and Descuento must be 1500.
                // Amounts are compared as decimals, so 10500.00 equals 10500.
                if (concepto.ValorUnitario != (_Nomina.TotalPercepciones + _Nomina.TotalOtrosPagos))
                {
                    _strResultado = "El valor del atributo Concepto.ValorUnitario no coincide con la suma TotalPercepciones más TotalOtrosPagos."; _strRechazoId = _strErrorCode + "-8";
                    return false;
                }

                if (concepto.Importe != (_Nomina.TotalPercepciones + _Nomina.TotalOtrosPagos))
                {
                    _strResultado = "El valor del atributo Concepto.Importe no coincide con la suma TotalPercepciones más TotalOtrosPagos."; _strRechazoId = _strErrorCode + "-9";
                    return false;
                }

                if (concepto.Descuento != _Nomina.TotalDeducciones)
                {
                    _strResultado = "El valor del atributo Concepto.Descuento no coincide con Nomina12:TotalDeducciones."; _strRechazoId = _strErrorCode + "-10";
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                this._strErrorCode = "Nomina130-9003"; this._strErrorMetodo = "ValidaConceptos33";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                return false;
            }
        } /* end ValidarConceptos33 */

        /// <summary>
        /// The comprobante Impuestos node must be absent. Any non-null node fails with Nomina140-1.
        /// </summary>
        private bool ValidarImpuestos33()
        {
            _strErrorCode = "Nomina140"; _strErrorMetodo = "ValidaImpuestos33";
            try
            {
                if (cfd33.Impuestos != null)
                {
                    _strResultado = "El nodo impuestos no se debe de registrar en el TipoDeComprobante N"; _strRechazoId = _strErrorCode + "-1";
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                this._strErrorCode = "Nomina140-9004"; this._strErrorMetodo = "ValidaImpuestos33";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                return false;
            }
        } /* end ValidarImpuestos33 */

        /// <summary>
        /// Requires at least one of TotalPercepciones and TotalOtrosPagos, then runs the pay-date
        /// check and the three total checks. Each sub-check overwrites ErrorCode and ErrorMetodo on
        /// entry, so a failure inside one is reported under that sub-check's code, not Nomina150.
        /// </summary>
        private bool validarAtributosNomina()
        {
            _strErrorCode = "Nomina150"; _strErrorMetodo = "validarAtributosNomina";
            try
            {
                // Specified is the XmlSerializer flag that records whether an optional value-type
                // attribute appeared in the XML. An attribute written with the value 0 still
                // counts as present.
                if (!_Nomina.TotalPercepcionesSpecified && !_Nomina.TotalOtrosPagosSpecified)
                {
                    _strResultado = "Debe existir el atributo TotalPercepciones o TotalOtrosPagos, o ambos."; _strRechazoId = _strErrorCode + "-1";
                    return false;
                }

                if (!validarFechaPago())
                    return false;
                if (!validarTotalPercepciones())
                    return false;
                if (!validarTotalDeducciones())
                    return false;
                if (!validarTotalOtrosPagos())
                    return false;
                return true;
            }
            catch (Exception ex)
            {
                this._strErrorCode = "Nomina150-9005"; this._strErrorMetodo = "validarAtributosNomina";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                return false;
            }
        } /* end validarAtributosNomina */

        /// <summary>
        /// Requires FechaInicialPago to be on or before FechaFinalPago. Equal dates pass, so a
        /// one-day period is accepted.
        /// </summary>
        private bool validarFechaPago()
        {
            _strErrorCode = "Nomina160"; _strErrorMetodo = "validarFechaPago";
            try
            {

                if (!(_Nomina.FechaInicialPago <= _Nomina.FechaFinalPago))
                {
                    _strResultado = "El valor del atributo FechaInicialPago no es menor o igual al valor del atributo FechaFinalPago."; _strRechazoId = _strErrorCode + "-1";
                    return false;
                } /* end if */
                if (!(_Nomina.FechaFinalPago >= _Nomina.FechaInicialPago))
                {
                    _strResultado = "El valor del atributo FechaFinalPago no es mayor o igual al valor del atributo FechaInicialPago."; _strRechazoId = _strErrorCode + "-2";
                    return false;
                } /* end if */
                return true;
            }
            catch (Exception ex)
            {
                this._strErrorCode = "Nomina160-9006"; this._strErrorMetodo = "validarFechaPago";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                return false;
            }
        } /* end validarFechaPago */

        /// <summary>
        /// Cross-checks TotalPercepciones with the Percepciones node. Only the combination of a
        /// missing node and a present total is rejected under -1. When the total is present it must
        /// equal TotalSueldos + TotalSeparacionIndemnizacion + TotalJubilacionPensionRetiro from
        /// the node, for example 8000 + 2000 + 0 = 10000. validarPercepciones later checks the
        /// node's own subtotals against the individual percepciones.
        /// </summary>
        private bool validarTotalPercepciones()
        {
            _strErrorCode = "Nomina170"; _strErrorMetodo = "validarTotalPercepciones";
            try
            {
                if (_Nomina.Percepciones == null && _Nomina.TotalPercepcionesSpecified)
                {
                    _strResultado = "Si no existe el nodo Percepciones, el atributo TotalPercepciones no debe existir."; _strRechazoId = _strErrorCode + "-1";
                    return false;
                } /* end if */

                if (_Nomina.TotalPercepcionesSpecified)
                {
                    if (_Nomina.TotalPercepciones != (_Nomina.Percepciones.TotalSueldos + _Nomina.Percepciones.TotalSeparacionIndemnizacion + _Nomina.Percepciones.TotalJubilacionPensionRetiro))
                    {
                        _strResultado = "El valor del atributo TotalPercepciones no coincide con la suma TotalSueldos más TotalSeparacionIndemnizacion más TotalJubilacionPensionRetiro del nodo Percepciones."; _strRechazoId = _strErrorCode + "-2";
                        return false;
                    }
                } /* end if */
                return true;
            }
            catch (Exception ex)
            {
                this._strErrorCode = "Nomina170-9007"; this._strErrorMetodo = "validarTotalPercepciones";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                return false;
            }
        } /* end validarTotalPercepciones */

        /// <summary>
        /// Same pattern for deductions. A total without a Deducciones node fails. A present total
        /// must equal TotalOtrasDeducciones + TotalImpuestosRetenidos, for example 300 + 1200 =
        /// 1500.
        /// </summary>
        private bool validarTotalDeducciones()
        {
            _strErrorCode = "Nomina180"; _strErrorMetodo = "validarTotalDeducciones";
            try
            {
                if (_Nomina.Deducciones == null && _Nomina.TotalDeduccionesSpecified)
                {
                    _strResultado = "Si no existe el nodo Deducciones, el atributo TotalDeducciones no debe existir."; _strRechazoId = _strErrorCode + "-1";
                    return false;
                } /* end if */

                if (_Nomina.TotalDeduccionesSpecified)
                {
                    if (_Nomina.TotalDeducciones != (_Nomina.Deducciones.TotalOtrasDeducciones + _Nomina.Deducciones.TotalImpuestosRetenidos))
                    {
                        _strResultado = "El valor del atributo TotalDeducciones no coincide con la suma de los atributos TotalOtrasDeducciones más TotalImpuestosRetenidos del elemento Deducciones."; _strRechazoId = _strErrorCode + "-2";
                        return false;
                    }
                } /* end if */

                return true;
            }
            catch (Exception ex)
            {
                this._strErrorCode = "Nomina180-9008"; this._strErrorMetodo = "validarTotalDeducciones";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                return false;
            }
        } /* end validarTotalDeducciones */

        /// <summary>
        /// An OtrosPagos node requires the TotalOtrosPagos attribute. When the attribute is present
        /// it must equal the sum of every OtroPago Importe, for example 400 + 100 = 500. If the
        /// attribute is present but there is no OtrosPagos node, reading OtrosPagos.Length throws
        /// and the catch reports Nomina190-9009.
        /// </summary>
        private bool validarTotalOtrosPagos()
        {
            _strErrorCode = "Nomina190"; _strErrorMetodo = "validarTotalOtrosPagos";
            try
            {
                if ((_Nomina.OtrosPagos != null && !_Nomina.TotalOtrosPagosSpecified))
                {
                    _strResultado = "Si existe el nodo OtrosPagos, el atributo TotalOtrosPagos debe existir."; _strRechazoId = _strErrorCode + "-1";
                    return false;
                } /* end if */

                if (_Nomina.TotalOtrosPagosSpecified)
                {
                    decimal importeOtroPago = 0;
                    for (int i = 0; i < _Nomina.OtrosPagos.Length; i++)
                    {
                        importeOtroPago = importeOtroPago + _Nomina.OtrosPagos[i].Importe;
                    }

                    if (_Nomina.TotalOtrosPagos != importeOtroPago)
                    {
                        _strResultado = "El valor del atributo TotalOtrosPagos no coincide con la suma de los atributos Importe de los nodos nomina12:OtrosPagos:OtroPago."; _strRechazoId = _strErrorCode + "-2";
                        return false;
                    }
                } /* end if */
                return true;
            }
            catch (Exception ex)
            {
                this._strErrorCode = "Nomina190-9009"; this._strErrorMetodo = "validarTotalOtrosPagos";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                return false;
            }
        } /* end validarTotalOtrosPagos */

        /// <summary>
        /// Ties RegistroPatronal to the contract type. TipoContrato Item01 through Item08 require
        /// it, and every other value forbids it. When it is present, five receptor attributes
        /// become mandatory and are checked in order, with RechazoId -2 to -6. Receptor is read
        /// without a null test, so a missing Receptor node ends in the catch.
        /// </summary>
        private bool validarRegistroPatronal()
        {
            _strErrorCode = "Nomina200"; _strErrorMetodo = "validarRegistroPatronal";
            bool rPatronal = true;
            try
            {
                switch (_Nomina.Receptor.TipoContrato)
                {
                    case c_TipoContrato.Item01:
                    case c_TipoContrato.Item02:
                    case c_TipoContrato.Item03:
                    case c_TipoContrato.Item04:
                    case c_TipoContrato.Item05:
                    case c_TipoContrato.Item06:
                    case c_TipoContrato.Item07:
                    case c_TipoContrato.Item08:
                        if (_Nomina.Emisor == null || _Nomina.Emisor.RegistroPatronal == null)
                            rPatronal = false;
                        break;
                    default:
                        if (_Nomina.Emisor != null && _Nomina.Emisor.RegistroPatronal != null)
                            rPatronal = false;
                        break;
                } /* end switch */

                // rPatronal combines both switch branches into one outcome, so the required case
                // and the forbidden case share one message and RechazoId Nomina200-1.
                if (!rPatronal)
                {
                    _strResultado = "El atributo Nomina.Emisor.RegistroPatronal debe existir cuando el atributo TipoContrato sea del 01 al 08, de lo contrario se debe omitir."; _strRechazoId = _strErrorCode + "-1";
                    return false;
                } /* end if */

                // Presence is tested again here because the switch only checked that presence
                // agrees with the contract type. The follow-up attributes apply whatever the
                // contract type.
                if (_Nomina.Emisor != null && _Nomina.Emisor.RegistroPatronal != null)
                {
                    if (_Nomina.Receptor.NumSeguridadSocial == null)
                    {
                        _strResultado = "El atributo Nomina.Receptor.NumSeguridadSocial debe existir cuando el atributo RegistroPatronal existe"; _strRechazoId = _strErrorCode + "-2";
                        return false;
                    } /* end if */

                    if (!_Nomina.Receptor.FechaInicioRelLaboralSpecified)
                    {
                        _strResultado = "El atributo Nomina.Receptor.FechaInicioRelLaboral debe existir cuando el atributo RegistroPatronal existe"; _strRechazoId = _strErrorCode + "-3";
                        return false;
                    } /* end if */

                    if (_Nomina.Receptor.Antigüedad == null)
                    {
                        _strResultado = "El atributo Nomina.Receptor.Antigüedad debe existir cuando el atributo RegistroPatronal existe"; _strRechazoId = _strErrorCode + "-4";
                        return false;
                    } /* end if */

                    if (!_Nomina.Receptor.RiesgoPuestoSpecified)
                    {
                        _strResultado = "El atributo Nomina.Receptor.RiesgoPuesto debe existir cuando el atributo RegistroPatronal existe"; _strRechazoId = _strErrorCode + "-5";
                        return false;
                    } /* end if */

                    if (!_Nomina.Receptor.SalarioDiarioIntegradoSpecified)
                    {
                        _strResultado = "El atributo Nomina.Receptor.SalarioDiarioIntegrado debe existir cuando el atributo RegistroPatronal existe"; _strRechazoId = _strErrorCode + "-6";
                        return false;
                    }
                } /* end if */
                return true;
            }
            catch (Exception ex)
            {
                this._strErrorCode = "Nomina200-9010"; this._strErrorMetodo = "validarRegistroPatronal";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                return false;
            }
        } /* end validarRegistroPatronal */

        /// <summary>
        /// Applies only when Emisor has an EntidadSNCF node. OrigenRecurso IM requires
        /// MontoRecursoPropio, and every other origin forbids it. When MontoRecursoPropio is
        /// present it may not exceed TotalPercepciones + TotalOtrosPagos. Example: with 10000 +
        /// 500, an amount of 10500 passes and 10500.01 fails with -3.
        /// </summary>
        private bool validarEntidadSNCF()
        {
            _strErrorCode = "Nomina210"; _strErrorMetodo = "validarEntidadSNCF";
            try
            {
                if (_Nomina.Emisor != null && _Nomina.Emisor.EntidadSNCF != null)
                {
                    if (_Nomina.Emisor.EntidadSNCF.OrigenRecurso == catCFDI.c_OrigenRecurso.IM)
                    {
                        if (!_Nomina.Emisor.EntidadSNCF.MontoRecursoPropioSpecified)
                        {
                            _strResultado = "El atributo EntidadSNCF.MontoRecursoPropio debe existir cuando el atributo EntidadSNCF.OrigenRecurso es IM"; _strRechazoId = _strErrorCode + "-1";
                            return false;
                        }
                    }
                    else
                    {
                        if (_Nomina.Emisor.EntidadSNCF.MontoRecursoPropioSpecified)
                        {
                            _strResultado = "El atributo EntidadSNCF.MontoRecursoPropio no debe existir cuando el atributo EntidadSNCF.OrigenRecurso es diferente a IM"; _strRechazoId = _strErrorCode + "-2";
                            return false;
                        } /* end if */
                    }/* end if */

                    if (_Nomina.Emisor.EntidadSNCF.MontoRecursoPropioSpecified)
                    {
                        if (_Nomina.Emisor.EntidadSNCF.MontoRecursoPropio > (_Nomina.TotalPercepciones + _Nomina.TotalOtrosPagos))
                        {
                            _strResultado = "El valor del atributo EntidadSNCF.MontoRecursoPropio debe ser menor a la suma de los valores de los atributos TotalPercepciones y TotalOtrosPagos."; _strRechazoId = _strErrorCode + "-3";
                            return false;
                        }
                    } /* end if */
                } /* end if */
                return true;
            }
            catch (Exception ex)
            {
                this._strErrorCode = "Nomina210-9011"; this._strErrorMetodo = "validarEntidadSNCF";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                return false;
            }
        } /* end validarEntidadSNCF */

        /// <summary>
        /// When FechaInicioRelLaboral is specified it must fall on or before FechaFinalPago, and
        /// equal dates pass. After that the seniority, regime, bank account and subcontracting
        /// checks run in that order, and each replaces ErrorCode on entry.
        /// </summary>
        private bool validarAtributosReceptor()
        {
            _strErrorCode = "Nomina220"; _strErrorMetodo = "validarAtributosComprobante";
            try
            {
                if (_Nomina.Receptor.FechaInicioRelLaboralSpecified)
                {
                    if (!(_Nomina.Receptor.FechaInicioRelLaboral <= _Nomina.FechaFinalPago))
                    {
                        _strResultado = "El valor del atributo Receptor.FechaInicioRelLaboral debe ser menor o igual al atributo a Nomina.FechaFinalPago."; _strRechazoId = _strErrorCode + "-1";
                        return false;
                    } /* end if */
                } /* end if */

                if (!validarAntiguedad())
                    return false;
                if (!validarTipoRegimen())
                    return false;
                if (!validarCuentaBancaria())
                    return false;
                if (!validarSubContratacion())
                    return false;
                return true;
            }
            catch (Exception ex)
            {
                this._strErrorCode = "Nomina220-9012"; this._strErrorMetodo = "validarAtributosReceptor";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                return false;
            }
        } /* end validarAtributosReceptor */

        /// <summary>
        /// Runs only when an Antigüedad value is present. A value matching the weeks form, such as
        /// P10W, is compared with the elapsed time: days from FechaInicioRelLaboral to
        /// FechaFinalPago, plus one, integer-divided by 7. Example: dates 69 days apart give 70
        /// days, which is 10 weeks, so P10W passes and P11W fails with Nomina230-1. The value must
        /// then also match the broader pattern.
        /// </summary>
        private bool validarAntiguedad()
        {
            _strErrorCode = "Nomina230"; _strErrorMetodo = "validarAntiguedad";
            try
            {
                if (_Nomina.Receptor.Antigüedad != null)
                {
                    Regex pattern = new Regex(@"P[1-9][0-9]{0,3}W");
                    Match match = null;
                    match = pattern.Match(_Nomina.Receptor.Antigüedad);
                    if (match.Success)
                    {
                        // TimeSpan.Days drops any partial day, and the +1 counts the final day.
                        // The ToString and int.Parse round trip produces the same integer.
                        int diasTrabajados = int.Parse((_Nomina.FechaFinalPago - _Nomina.Receptor.FechaInicioRelLaboral).Days.ToString()) + 1;
                        int semanasTrabajadas = diasTrabajados / 7;
                        // Removing P and W leaves only the digits, so P10W becomes 10. Any other
                        // character left in the string makes int.Parse throw, which the catch
                        // reports as Nomina230-9013.
                        int semanas = int.Parse(_Nomina.Receptor.Antigüedad.Replace("P", "").Replace("W", ""));
                        if (semanas > semanasTrabajadas)
                        {
                            _strResultado = "El valor numerico del atributo Receptor.Antigüedad no es menor o igual al cociente de (la suma del número de días transcurridos entre la FechaInicioRelLaboral y la FechaFinalPago más uno) dividido entre siete"; _strRechazoId = _strErrorCode + "-1";
                            return false;
                        }
                    } /* end if */

                    // The second pattern accepts two forms. One is P, a week count (including 0)
                    // and W. The other is an optional year-and-month part followed by days from 0
                    // to 31 and D, such as P1Y2M3D or P15D. Match searches anywhere in the string.
                    pattern = new Regex(@"P(([1-9][0-9]{0,3})|[0])W|P(([1-9][0-9]?Y)?([1-9]|1[012])M)?([0]|[1-9]|[12][0-9]|3[01])D");
                    match = null;
                    match = pattern.Match(_Nomina.Receptor.Antigüedad);
                    if (!match.Success)
                    {
                        _strResultado = "El valor del atributo Receptor.Antigüedad no cumple con el número de años, meses y días transcurridos entre la FechaInicioRelLaboral y la FechaFinalPago."; _strRechazoId = _strErrorCode + "-2";
                        return false;
                    } /* end if */
                } /* end if */
                return true;
            }
            catch (Exception ex)
            {
                this._strErrorCode = "Nomina230-9013"; this._strErrorMetodo = "validarAntiguedad";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                return false;
            }
        } /* end validarAntiguedad */

        /// <summary>
        /// Splits on contract type the same way validarRegistroPatronal does. TipoContrato Item01
        /// to Item08 require TipoRegimen Item02, Item03 or Item04. Every other contract type must
        /// use a regime outside those three. Both directions end in the same message and RechazoId
        /// Nomina240-1.
        /// </summary>
        private bool validarTipoRegimen()
        {
            _strErrorCode = "Nomina240"; _strErrorMetodo = "validarTipoRegimen";
            bool tRegimen = true;
            try
            {
                switch (_Nomina.Receptor.TipoContrato)
                {
                    case c_TipoContrato.Item01:
                    case c_TipoContrato.Item02:
                    case c_TipoContrato.Item03:
                    case c_TipoContrato.Item04:
                    case c_TipoContrato.Item05:
                    case c_TipoContrato.Item06:
                    case c_TipoContrato.Item07:
                    case c_TipoContrato.Item08:
                        if (_Nomina.Receptor.TipoRegimen != c_TipoRegimen.Item02 && _Nomina.Receptor.TipoRegimen != c_TipoRegimen.Item03 && _Nomina.Receptor.TipoRegimen != c_TipoRegimen.Item04)
                        {
                            tRegimen = false;
                        } /* end if */
                        break;
                    default:
                        if (_Nomina.Receptor.TipoRegimen == c_TipoRegimen.Item02 || _Nomina.Receptor.TipoRegimen == c_TipoRegimen.Item03 || _Nomina.Receptor.TipoRegimen == c_TipoRegimen.Item04)
                        {
                            tRegimen = false;
                        } /* end if */
                        break;
                } /* end switch */

                if (!tRegimen)
                {
                    _strResultado = "Si el atributo TipoContrato tiene una clave entre los valores 01 y 08 del catálogo c_TipoContrato, entonces el atributo Receptor.TipoRegimen debe ser 02, 03 ó 04. Si el atributo TipoContrato tiene un valor 09 ó superior, entonces este atributo debe ser 05 hasta el 99"; _strRechazoId = _strErrorCode + "-1";
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                this._strErrorCode = "Nomina240-9014"; this._strErrorMetodo = "validarTipoRegimen";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                return false;
            }
        } /* end validarTipoRegimen */

        /// <summary>
        /// Checks CuentaBancaria only when it is present. Its length must be 10, 11, 16 or 18. An
        /// 18-character value must come without Banco and must pass the DigitoControl call. Every
        /// other accepted length requires Banco. Example: a 16-character value without Banco fails
        /// with -4. An 18-character value with Banco fails with -2 before the control call is made.
        /// </summary>
        private bool validarCuentaBancaria()
        {
            _strErrorCode = "Nomina250"; _strErrorMetodo = "validarCuentaBancaria";
            try
            {
                if (_Nomina.Receptor.CuentaBancaria != null)
                {
                    // The single & evaluates both sides without short-circuiting. With plain bool
                    // operands the result is the same as with &&.
                    if (_Nomina.Receptor.CuentaBancaria.Length != 10 & _Nomina.Receptor.CuentaBancaria.Length != 11 && _Nomina.Receptor.CuentaBancaria.Length != 16 && _Nomina.Receptor.CuentaBancaria.Length != 18)
                    {
                        _strResultado = "El atributo CuentaBancaria no cumple con la longitud de 10, 11, 16 ó 18 posiciones."; _strRechazoId = _strErrorCode + "-1";
                        return false;
                    }

                    if (_Nomina.Receptor.CuentaBancaria.Length == 18 && _Nomina.Receptor.BancoSpecified)
                    {
                        _strResultado = "Si se registra una cuenta CLABE (número con 18 posiciones), El nodo Banco no debe existir."; _strRechazoId = _strErrorCode + "-2";
                        return false;
                    }

                    if (_Nomina.Receptor.CuentaBancaria.Length == 18)
                    {
                        // The call receives the account text and, as an out parameter, must assign
                        // _strResultado whether it returns true or false. Only on false does this
                        // method set RechazoId -3 and stop. The message left in _strResultado then
                        // comes from the call.
                        if (!f.DigitoControl(_Nomina.Receptor.CuentaBancaria.ToString(), out _strResultado))
                        { _strRechazoId = _strErrorCode + "-3"; return false; }
                    }

                    if (_Nomina.Receptor.CuentaBancaria.Length != 18 && !_Nomina.Receptor.BancoSpecified)
                    {
                        _strResultado = "Si se registra una cuenta de tarjeta de débito a 16 posiciones o una cuenta bancaria a 11 posiciones o un número de teléfono celular a 10 posiciones, debe existir el banco."; _strRechazoId = _strErrorCode + "-4";
                        return false;
                    }
                } /* end if */
                return true;
            }
            catch (Exception ex)
            {
                this._strErrorCode = "Nomina250-9015"; this._strErrorMetodo = "validarCuentaBancaria";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                return false;
            }
        } /* end validarCuentaBancaria */

        /// <summary>
        /// When SubContratacion entries exist, their PorcentajeTiempo values must add up to exactly
        /// 100, compared as decimals. For example, 60 + 40 passes, while 60 + 30, or three entries
        /// of 33.33 (total 99.99), fail with Nomina260-1. With no entries, nothing about
        /// percentages is required.
        /// </summary>
        private bool validarSubContratacion()
        {
            _strErrorCode = "Nomina260"; _strErrorMetodo = "validarAtributosSubContratacion";
            try
            {
                if (_Nomina.Receptor.SubContratacion != null)
                {
                    decimal porcentaje = 0;
                    for (int i = 0; i < _Nomina.Receptor.SubContratacion.Length; i++)
                    {
                        porcentaje = porcentaje + _Nomina.Receptor.SubContratacion[i].PorcentajeTiempo;
                    }

                    if (porcentaje != 100)
                    {
                        _strResultado = "La suma de los valores PorcentajeTiempo registrados debe ser igual a 100."; _strRechazoId = _strErrorCode + "-1";
                        return false;
                    }
                } /* end if */
                return true;
            }
            catch (Exception ex)
            {
                this._strErrorCode = "Nomina260-9016"; this._strErrorMetodo = "validarAtributosSubContratacion";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                return false;
            }
        } /* end validarSubContratacion */

        /// <summary>
        /// Runs only when the Percepciones node exists. validarPercepcion walks every Percepcion,
        /// validating each one, and returns five recomputed sums through out parameters. The node's
        /// declared totals are then compared with those sums, each mismatch with its own RechazoId
        /// from -1 to -5. A failure inside validarPercepcion keeps that helper's codes.
        /// </summary>
        private bool validarPercepciones()
        {
            _strErrorCode = "Nomina270"; _strErrorMetodo = "validarTipoPercepcion";
            try
            {
                if (_Nomina.Percepciones != null) {
                    // These locals receive the recomputed sums. validarPercepcion sets all of them
                    // to zero before its try, so they are always assigned, but they are read only
                    // after it returns true.
                    decimal totalSueldos, TotalSeparacionIndemnizacion, TotalJubilacionPensionRetiro, totalGravado, totalExento;
                    if (!validarPercepcion(out totalGravado, out totalExento, out totalSueldos, out TotalSeparacionIndemnizacion, out TotalJubilacionPensionRetiro))
                        return false;

                    // Compared as decimals, so a declared 8000.00 matches a recomputed 8000.
                    if (_Nomina.Percepciones.TotalSueldos != totalSueldos)
                    {
                        _strResultado = "El atributo TotalSueldos debe ser igual a la suma de los atributos ImporteGravado e ImporteExento donde el atributo TipoPercepcion sea distinta de 022, 023, 025, 039 y 044"; _strRechazoId = _strErrorCode + "-1";
                        return false;
                    } /* end if */

                    if (_Nomina.Percepciones.TotalSeparacionIndemnizacion != TotalSeparacionIndemnizacion)
                    {
                        _strResultado = "El atributo TotalSeparacionIndemnizacion debe ser igual a la suma de los atributos ImporteGravado e ImporteExento donde atributo TipoPercepcion sea igual a 022, 023 ó 025"; _strRechazoId = _strErrorCode + "-2";
                        return false;
                    } /* end if */

                    if (_Nomina.Percepciones.TotalJubilacionPensionRetiro != TotalJubilacionPensionRetiro)
                    {
                        _strResultado = "El atributo TotalJubilacionPensionRetiro debe ser igual a la suma de los atributos ImporteGravado e ImporteExento donde atributo TipoPercepcion sea igual a 039 ó 044"; _strRechazoId = _strErrorCode + "-3";
                        return false;
                    } /* end if */

                    if (_Nomina.Percepciones.TotalGravado != totalGravado)
                    {
                        _strResultado = "El atributo TotalGravado debe ser igual a la suma de los atributos ImporteGravado en los nodos de Percepcion"; _strRechazoId = _strErrorCode + "-4";
                        return false;
                    } /* end if */

                    if (_Nomina.Percepciones.TotalExento != totalExento)
                    {
                        _strResultado = "Modulo Valida Total Exento" + "<br><br>" +
                        "Descripción:" + "<br>El atributo TotalExento debe ser igual a la suma de los atributos ImporteExento en los nodos de Percepcion"; _strRechazoId = _strErrorCode + "-5";
                        return false;
                    } /* end if */
                } /* end if */
                return true;
            }
            catch (Exception ex)
            {
                this._strErrorCode = "Nomina270-9017"; this._strErrorMetodo = "validarPercepciones";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                return false;
            }
        } /* end validarPercepciones */

        /// <summary>
        /// Sums ImporteGravado and ImporteExento over all percepciones. It also adds each
        /// percepcion's gravado plus exento to one of three groups by TipoPercepcion: 022, 023 and
        /// 025 go to separation, 039 and 044 to retirement, and every other type, 014 included, to
        /// sueldos. Example: 001 with 8000 + 0 and 022 with 1500 + 500 give totalSueldos 8000,
        /// totalSeparacionIndemnizacion 2000, totalGravado 9500 and totalExento 500.
        /// </summary>
        private bool validarPercepcion(out decimal totalGravado, out decimal totalExento, out decimal totalSueldos, out decimal totalSeparacionIndemnizacion, out decimal totalJubilacionPensionRetiro)
        {
            _strErrorCode = "Nomina271"; _strErrorMetodo = "validarTipoPercepcion";
            List<c_TipoPercepcion> tPercepcion = new List<c_TipoPercepcion>();
            // The outputs are set to zero before the try because out parameters must be assigned
            // on every return path, including the early returns and the catch.
            totalSueldos = 0; totalSeparacionIndemnizacion = 0; totalJubilacionPensionRetiro = 0;
            totalGravado = 0; totalExento = 0;
            try
            {
                for (int i = 0; i < _Nomina.Percepciones.Percepcion.Length; i++)
                {
                    NominaPercepcionesPercepcion percepcion = _Nomina.Percepciones.Percepcion[i];
                    totalGravado = totalGravado + percepcion.ImporteGravado;
                    totalExento = totalExento + percepcion.ImporteExento;
                    // Types are collected in order, with duplicates. validarSepIndJuPenRe uses the
                    // list only to see which groups occur.
                    tPercepcion.Add(percepcion.TipoPercepcion);
                    switch (percepcion.TipoPercepcion)
                    {
                        case c_TipoPercepcion.Item014:
                            totalSueldos = totalSueldos + (percepcion.ImporteExento + percepcion.ImporteGravado);

                            // Type 014 adds to sueldos like the default case, and its amount must
                            // also match the Incapacidades amounts.
                            if (!validarPercepcion014(percepcion))
                                return false;
                            break;
                        case c_TipoPercepcion.Item022:
                        case c_TipoPercepcion.Item023:
                        case c_TipoPercepcion.Item025:
                            totalSeparacionIndemnizacion = totalSeparacionIndemnizacion + (percepcion.ImporteExento + percepcion.ImporteGravado);
                            break;
                        case c_TipoPercepcion.Item039:
                        case c_TipoPercepcion.Item044:
                            totalJubilacionPensionRetiro = totalJubilacionPensionRetiro + (percepcion.ImporteExento + percepcion.ImporteGravado);
                            // Called once for each 039 or 044 percepcion. A complement with both
                            // types therefore checks the same JubilacionPensionRetiro node against
                            // both sets of rules, which contradict each other.
                            if (!validarJuPenRe(percepcion.TipoPercepcion))
                                return false;
                            break;
                        default:
                            totalSueldos = totalSueldos + (percepcion.ImporteExento + percepcion.ImporteGravado);
                            break;
                    } /* end switch */

                    // The overtime and shares checks run for every percepcion, whatever group it
                    // fell into. The loop stops at the first percepcion that fails.
                    if (!validarHorasExtra(percepcion))
                        return false;
                    if (!validarAccionesOTitulos(percepcion))
                        return false;
                } /* end for */

                // Group consistency is judged once, after all types are known, because one rule
                // depends on which groups appear together.
                if (!validarSepIndJuPenRe(tPercepcion))
                    return false;
                return true;
            }
            catch (Exception ex)
            {
                this._strErrorCode = "Nomina271-9011"; this._strErrorMetodo = "validarPercepcion";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                return false;
            }
        } /* end validarPercepcion */

        /// <summary>
        /// Requires the Incapacidades element, and requires its ImporteMonetario values to add up
        /// to this percepcion's gravado plus exento. Example: incapacidades of 300 and 200 total
        /// 500, which matches a 014 with ImporteGravado 400 and ImporteExento 100. The sum is
        /// recomputed for each 014 percepcion, so every 014 in the complement must carry that same
        /// amount.
        /// </summary>
        private bool validarPercepcion014(NominaPercepcionesPercepcion perc014)
        {
            _strErrorCode = "Nomina280"; _strErrorMetodo = "validarPercepcion014";
            try
            {
                decimal diasIncapacidad = 0;
                if (_Nomina.Incapacidades == null)
                {
                    _strResultado = "El elemento Incapacidades debe existir si el TipoPercepcion es 014"; _strRechazoId = _strErrorCode + "-1";
                    return false;
                }

                for (int i = 0; i < _Nomina.Incapacidades.Length; i++)
                {
                    diasIncapacidad = diasIncapacidad + _Nomina.Incapacidades[i].ImporteMonetario;
                }

                if (diasIncapacidad != (perc014.ImporteGravado + perc014.ImporteExento))
                {
                    _strResultado = "La suma de los campos ImporteMonetario debe ser igual a la suma de los valores ImporteGravado e ImporteExento de la percepción 014."; _strRechazoId = _strErrorCode + "-2";
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                this._strErrorCode = "Nomina280-9018"; this._strErrorMetodo = "validarPercepcion014";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                return false;
            }
        } /* end validarPercepcion014 */

        /// <summary>
        /// Applies rules to the JubilacionPensionRetiro node by percepcion type, only when the node
        /// exists. Type 039 requires TotalUnaExhibicion and forbids TotalParcialidad and
        /// MontoDiario. Type 044 forbids TotalUnaExhibicion and requires both of the others. A
        /// missing node is not rejected here; validarSepIndJuPenRe rejects that case later with
        /// Nomina320-3.
        /// </summary>
        private bool validarJuPenRe(c_TipoPercepcion TipoPercepcion)
        {
            _strErrorCode = "Nomina290"; _strErrorMetodo = "validarJuPenRe";
            try
            {
                if (_Nomina.Percepciones.JubilacionPensionRetiro != null)
                {
                    if (TipoPercepcion == c_TipoPercepcion.Item039)
                    {
                        if (!_Nomina.Percepciones.JubilacionPensionRetiro.TotalUnaExhibicionSpecified)
                        {
                            _strResultado = "El atributo TotalUnaExhibicion debe existir si el TipoPercepcion es 039"; _strRechazoId = _strErrorCode + "-1";
                            return false;
                        }

                        if (_Nomina.Percepciones.JubilacionPensionRetiro.TotalParcialidadSpecified || _Nomina.Percepciones.JubilacionPensionRetiro.MontoDiarioSpecified)
                        {
                            _strResultado = "Los atributos TotalParcialidad y MontoDiario no deben existir si el TipoPercepcion es 039"; _strRechazoId = _strErrorCode + "-2";
                            return false;
                        }
                    } /* end if */

                    if (TipoPercepcion == c_TipoPercepcion.Item044)
                    {
                        if (_Nomina.Percepciones.JubilacionPensionRetiro.TotalUnaExhibicionSpecified)
                        {
                            _strResultado = "El atributo TotalUnaExhibicion no debe existir si el TipoPercepcion es 044"; _strRechazoId = _strErrorCode + "-3";
                            return false;
                        } /* end if */

                        if (!_Nomina.Percepciones.JubilacionPensionRetiro.TotalParcialidadSpecified || !_Nomina.Percepciones.JubilacionPensionRetiro.MontoDiarioSpecified)
                        {
                            _strResultado = "Los atributos TotalParcialidad y MontoDiario deben existir si el TipoPercepcion es 044"; _strRechazoId = _strErrorCode + "-4";
                            return false;
                        } /* end if */
                    } /* end if */
                } /* end if */
                return true;
            }
            catch (Exception ex)
            {
                this._strErrorCode = "Nomina290-9019"; this._strErrorMetodo = "validarJuPenRe";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                return false;
            }
        } /* end validarJuPenRe */

        /// <summary>
        /// TipoPercepcion 019 requires the HorasExtra element, and every other type forbids it.
        /// Only its presence is tested, not its content.
        /// </summary>
        private bool validarHorasExtra(NominaPercepcionesPercepcion percepcion)
        {
            _strErrorCode = "Nomina300"; _strErrorMetodo = "validarHorasExtra";
            try
            {
                if (percepcion.TipoPercepcion == c_TipoPercepcion.Item019)
                {
                    if (percepcion.HorasExtra == null)
                    {
                        _strResultado = "El atributo HorasExtra debe existir si el TipoPercepcion es 019"; _strRechazoId = _strErrorCode + "-1";
                        return false;
                    }
                }
                else
                {
                    if (percepcion.HorasExtra != null)
                    {
                        _strResultado = "El atributo HorasExtra no debe existir si el TipoPercepcion es diferente a 019"; _strRechazoId = _strErrorCode + "-2";
                        return false;
                    } /* end if */
                } /* end if */
                return true;
            }
            catch (Exception ex)
            {
                this._strErrorCode = "Nomina300-9020"; this._strErrorMetodo = "validarHorasExtra";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                return false;
            }
        } /* end validarHorasExtra */

        /// <summary>
        /// Applies the same presence rule to AccionesOTitulos, tied to TipoPercepcion 045. Every
        /// other type must leave it null.
        /// </summary>
        private bool validarAccionesOTitulos(NominaPercepcionesPercepcion percepcion)
        {
            _strErrorCode = "Nomina310"; _strErrorMetodo = "validarAccionesOTitulos";
            try
            {
                if (percepcion.TipoPercepcion == c_TipoPercepcion.Item045)
                {
                    if (percepcion.AccionesOTitulos == null)
                    {
                        _strResultado = "El atributo HorasExtra debe existir si el TipoPercepcion es 045"; _strRechazoId = _strErrorCode + "-1";
                        return false;
                    }
                }
                else
                {
                    if (percepcion.AccionesOTitulos != null)
                    {
                        _strResultado = "El atributo AccionesOTitulos no debe existir si el TipoPercepcion es diferente a 045"; _strRechazoId = _strErrorCode + "-2";
                        return false;
                    } /* end if */
                } /* end if */
                return true;
            }
            catch (Exception ex)
            {
                this._strErrorCode = "Nomina310-9021"; this._strErrorMetodo = "validarAccionesOTitulos";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                return false;
            }
        } /* end validarAccionesOTitulos */

        /// <summary>
        /// Works out which of three groups occur: separation (022, 023, 025), retirement (039, 044)
        /// and sueldos (every other type). A separation group requires its total and element and
        /// cannot appear together with retirement. A retirement group requires both and must stand
        /// alone. TotalSueldos is required whenever a sueldos percepcion exists.
        /// </summary>
        private bool validarSepIndJuPenRe(List<c_TipoPercepcion> listPercepcion)
        {
            _strErrorCode = "Nomina320"; _strErrorMetodo = "validarSepIndJuPenRe";
            try
            {
                bool percepSepInd = false;
                bool percepJuPenRe = false;
                bool percepSueldos = false;
                for (int i = 0; i < listPercepcion.Count(); i++)
                {
                    switch (listPercepcion[i])
                    {
                        case c_TipoPercepcion.Item022:
                        case c_TipoPercepcion.Item023:
                        case c_TipoPercepcion.Item025:
                            percepSepInd = true;
                            break;
                        case c_TipoPercepcion.Item039:
                        case c_TipoPercepcion.Item044:
                            percepJuPenRe = true;
                            break;
                        default:
                            percepSueldos = true;
                            break;
                    } /* end switch */
                } /* end for */

                // The flags are also raised from the declared totals and detail elements. As a
                // result, a TotalSeparacionIndemnizacion or SeparacionIndemnizacion with no
                // matching percepcion must meet the same completeness rules as a real separation
                // percepcion. The same holds for retirement below.
                if (_Nomina.Percepciones.TotalSeparacionIndemnizacionSpecified || _Nomina.Percepciones.SeparacionIndemnizacion != null)
                {
                    percepSepInd = true;
                }

                if (_Nomina.Percepciones.TotalJubilacionPensionRetiroSpecified || _Nomina.Percepciones.JubilacionPensionRetiro != null)
                {
                    percepJuPenRe = true;
                }

                if (percepSepInd)
                {
                    if (!_Nomina.Percepciones.TotalSeparacionIndemnizacionSpecified || _Nomina.Percepciones.SeparacionIndemnizacion == null)
                    {
                        _strResultado = "El atributo TotalSeparacionIndemnizacion y el elemento SeparacionIndemnizacion deben existir si el TipoPercepcion es 022, 023 ó 025"; _strRechazoId = _strErrorCode + "-1";
                        return false;
                    } /* end if */

                    // Separation perceptions may not be mixed with retirement perceptions in the
                    // same receipt; ordinary salary perceptions may accompany them.
                    if (percepJuPenRe)
                    {
                        _strResultado = "En caso que el TipoPercepcion sea diferente a 022, 023 ó 025 el atributo TotalSeparacionIndemnizacion y el elemento SeparacionIndemnizacion no deben existir."; _strRechazoId = _strErrorCode + "-2";
                        return false;
                    } /* end if */
                } /* end if */

                if (percepJuPenRe)
                {
                    if (!_Nomina.Percepciones.TotalJubilacionPensionRetiroSpecified || _Nomina.Percepciones.JubilacionPensionRetiro == null)
                    {
                        _strResultado = "El atributo TotalJubilacionPensionRetiro y el elemento JubilacionPensionRetiro deben existir si el TipoPercepcion es 039 ó 044"; _strRechazoId = _strErrorCode + "-3";
                        return false;
                    } /* end if */

                    // Retirement perceptions may not be mixed with any other group.
                    if (percepSepInd || percepSueldos)
                    {
                        _strResultado = "En caso que el TipoPercepcion sea diferente a 039 ó 044 el atributo TotalJubilacionPensionRetiro y el elemento JubilacionPensionRetiro no deben existir."; _strRechazoId = _strErrorCode + "-4";
                        return false;
                    } /* end if */
                } /* end if */

                if (percepSueldos || _Nomina.Percepciones.TotalSueldosSpecified)
                {
                    if (!_Nomina.Percepciones.TotalSueldosSpecified)
                    {
                        _strResultado = "El atributo TotalSueldos deben existir si el TipoPercepcion es diferente a 022, 023, 025, 039 ó 044"; _strRechazoId = _strErrorCode + "-5";
                        return false;
                    } /* end if */

                    // Example: percepciones 001 and 022 with TotalSueldos set pass, because
                    // sueldos are present. 022 alone with TotalSueldos set fails with -6. So does
                    // 039 alone with TotalSueldos, while 039 together with 001 already fails
                    // earlier with -4.
                    if ((percepSepInd && !percepSueldos) || percepJuPenRe)
                    {
                        _strResultado = "En caso que el TipoPercepcion sea 022, 023, 025, 039 ó 044 el atributo TotalSueldos no deben existir."; _strRechazoId = _strErrorCode + "-6";
                        return false;
                    } /* end if */
                } /* end if */
                return true;
            }
            catch (Exception ex)
            {
                this._strErrorCode = "Nomina320-9022"; this._strErrorMetodo = "validarTipoPercepcion";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                return false;
            }
        } /* end validarSepIndJuPenRe */

        /// <summary>
        /// Every Deduccion Importe must be positive. TipoDeduccion 006 also requires Incapacidades,
        /// and their ImporteMonetario values must add up to that deduction's Importe.
        /// validarPercepcion014 compares the same sum with a 014 percepcion, so a complement with
        /// both must give them equal amounts. A Deducciones node with a null Deduccion array throws
        /// and the catch reports it.
        /// </summary>
        private bool validarAtributosDeducciones()
        {
            _strErrorCode = "Nomina330"; _strErrorMetodo = "validarAtributosDeducciones";
            try
            {
                if (_Nomina.Deducciones != null)
                {
                    for (int i = 0; i < _Nomina.Deducciones.Deduccion.Length; i++)
                    {
                        // Zero is rejected as well as negative amounts.
                        if (_Nomina.Deducciones.Deduccion[i].Importe <= 0)
                        {
                            _strResultado = "El atributo Importe debe ser mayor a cero"; _strRechazoId = _strErrorCode + "-1";
                            return false;
                        }

                        if (_Nomina.Deducciones.Deduccion[i].TipoDeduccion == c_TipoDeduccion.Item006)
                        {
                            if (_Nomina.Incapacidades == null)
                            {
                                _strResultado = "El elemento Incapacidades debe existir si el TipoDeduccion es 006"; _strRechazoId = _strErrorCode + "-2";
                                return false;
                            }

                            decimal diasIncapacidad = 0;
                            for (int j = 0; j < _Nomina.Incapacidades.Length; j++)
                            {
                                diasIncapacidad = diasIncapacidad + _Nomina.Incapacidades[j].ImporteMonetario;
                            } /* end for */

                            if (diasIncapacidad != _Nomina.Deducciones.Deduccion[i].Importe)
                            {
                                _strResultado = "La suma de los campos Deduccion.ImporteMonetario debe ser igual a Deduccion:Importe del TipoDeduccion 006.";_strRechazoId = _strErrorCode + "-3";
                                return false;
                            }
                        } /* end if */
                    } /* end for */
                } /* end if */
                return true;
            }
            catch (Exception ex)
            {
                this._strErrorCode = "Nomina330-9023"; this._strErrorMetodo = "validarAtributosDeducciones";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                return false;
            }
        } /* end validarAtributosDeducciones */

        /// <summary>
        /// Checks each OtroPago in order. Item002 requires SubsidioAlEmpleo. Whenever that node is
        /// present, SubsidioCausado must be at least the payment's Importe; for example, causado
        /// 400 allows an Importe up to 400. Item004 requires CompensacionSaldosAFavor, whose
        /// SaldoAFavor must be at least RemanenteSalFav. Both nodes are checked whenever present,
        /// even if the payment type does not require them.
        /// </summary>
        private bool validarAtributosOtrosPagos()
        {
            _strErrorCode = "Nomina340"; _strErrorMetodo = "validarAtributosOtrosPagos";
            try
            {

                if (_Nomina.OtrosPagos != null)
                {
                    for (int i = 0; i < _Nomina.OtrosPagos.Length; i++)
                    {
                        if (_Nomina.OtrosPagos[i].TipoOtroPago == c_TipoOtroPago.Item002)
                        {
                            if (_Nomina.OtrosPagos[i].SubsidioAlEmpleo == null)
                            {
                                _strResultado = "El nodo SubsidioAlEmpleo es obligatorio cuando el atributo TipoOtroPago es 004"; _strRechazoId = _strErrorCode + "-1";
                                return false;
                            } /* end if */
                        } /* end if */

                        if (_Nomina.OtrosPagos[i].SubsidioAlEmpleo != null)
                        {
                            if (!(_Nomina.OtrosPagos[i].SubsidioAlEmpleo.SubsidioCausado >= _Nomina.OtrosPagos[i].Importe))
                            {
                                _strResultado = "El atributo SubsidioAlEmpleo.SubsidioCausado debe ser mayor o igual que el valor del atributo Importe del nodo OtroPago"; _strRechazoId = _strErrorCode + "-2";
                                return false;
                            }
                        } /* end if */

                        if (_Nomina.OtrosPagos[i].TipoOtroPago == c_TipoOtroPago.Item004)
                        {
                            if (_Nomina.OtrosPagos[i].CompensacionSaldosAFavor == null)
                            {
                                _strResultado = "El nodo SubsidioAlEmpleo es obligatorio cuando el atributo TipoOtroPago es 004"; _strRechazoId = _strErrorCode + "-3";
                                return false;
                            } /* end if */
                        } /* end if */

                        if (_Nomina.OtrosPagos[i].CompensacionSaldosAFavor != null)
                        {
                            if (!(_Nomina.OtrosPagos[i].CompensacionSaldosAFavor.SaldoAFavor >= _Nomina.OtrosPagos[i].CompensacionSaldosAFavor.RemanenteSalFav))
                            {
                                _strResultado = "El atributo SaldoAFavor debe ser mayor o igual que el valor del atributo CompensacionSaldosAFavor:RemanenteSalFav"; _strRechazoId = _strErrorCode + "-4";
                                return false;
                            } /* end if */

                            // The current year is taken from the local system clock through
                            // DateTime.Today, formatted and parsed back. An Año equal to or later
                            // than the current year fails with -5.
                            if (!(_Nomina.OtrosPagos[i].CompensacionSaldosAFavor.Año < Int16.Parse(DateTime.Today.ToString("yyyy"))))
                            {
                                _strResultado = "El atributo Año debe ser menor que el año en curso."; _strRechazoId = _strErrorCode + "-5";
                                return false;
                            } /* end if */
                        } /* end if */
                    } /* end for */
                } /* end if */                
                return true;
            }
            catch (Exception ex)
            {
                this._strErrorCode = "Nomina340-9024"; this._strErrorMetodo = "validarAtributosOtrosPagos";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (ex.InnerException != null)
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                return false;
            }
        } /* end validarAtributosOtrosPagos */

        /// <summary>
        /// Backing field for Resultado, written by failing checks, by catch blocks and by the out
        /// argument of the DigitoControl call.
        /// </summary>
        private String _strResultado = String.Empty;
        private String _sqlConexion = String.Empty;

        /// <summary>
        /// Deserialized complement, replaced at the start of each validation. The initial empty
        /// instance only keeps the field non-null before the first run.
        /// </summary>
        private Nomina _Nomina = new Nomina();
        private string _complemento = String.Empty;

        /// <summary>
        /// Backing fields for ErrorCode and RechazoId. The error code is written on entry to most
        /// checks, and the rejection id only when a rule fails.
        /// </summary>
        string _strErrorCode = string.Empty;
        string _strRechazoId = string.Empty;

        string _strErrorMetodo = string.Empty;
        /// <summary>
        /// Used only for the DigitoControl call in validarCuentaBancaria.
        /// </summary>
        Funciones f = new Funciones();
        /// <summary>
        /// Default comprobante instances, replaced through Cfd32 and Cfd33. Only the one matching
        /// the validation method being called is read.
        /// </summary>
        Comprobante32.Comprobante cfd32 = new Comprobante32.Comprobante();
        Comprobante33.Comprobante cfd33 = new Comprobante33.Comprobante(); 
    }
}
