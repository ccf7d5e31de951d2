/*
 * Validates a CFDI 3.2 comprobante together with its foreign-trade complement. ValidarComExt
 * deserializes the complement XML, runs a fixed sequence of check methods and stops at the first
 * one that returns false. Each check first records its method label and base code in ErrorMetodo
 * and ErrorCode. On failure it also writes an HTML-formatted message to Resultado and a specific
 * rejection code to RechazoId, so callers read those properties after a false result. Catalog
 * checks query a database through DataAccess using the connection string in sqlConexion, which
 * must be set before validating. Most checks catch their own exceptions and turn them into a
 * 9000-series rejection code.
 */
using System;
using System.Text;
using System.Collections.Generic;
using System.Xml.Serialization;
using System.Xml;
using System.Text.RegularExpressions;
using System.IO;
using CatCCE;
using System.Data;

namespace CfdiEltavo.Clases.Complementos.ComercioExterior.Version10
{
/// <summary>
/// Keeps the outcome of the most recent check in its fields, so one instance reports on one
/// validation at a time. Values are not cleared between calls to ValidarComExt, and a later run
/// overwrites only what its own checks set.
/// </summary>
public class ValComercioExt10
    {
      #region Miembros Privados

        /// <summary>
        /// Message for the caller. It is 'Complemento Valido' after a full pass; otherwise it is
        /// HTML text with &lt;br&gt; breaks describing the failing check or the caught exception.
        /// </summary>
        private string _strResultado = string.Empty;
        /// <summary>
        /// Connection string handed to every DataAccess catalog lookup. It stays empty until the
        /// caller assigns sqlConexion.
        /// </summary>
        private string _sqlConexion = string.Empty;
        /// <summary>
        /// Specific rejection code of the last failure, mostly the base code, a hyphen and a
        /// number. Numbers from 9000 up come from a caught exception rather than a rule failure.
        /// </summary>
        private string _strRechazoId = string.Empty;
        /// <summary>
        /// Base code of the check that ran last. It is set at the start of each check, whether or
        /// not that check fails.
        /// </summary>
        private string _strErrorCode = string.Empty;
        /// <summary>
        /// Label of the check that ran last, as that check writes it, set together with ErrorCode.
        /// </summary>
        private string _strErrorMetodo = string.Empty;

        #endregion

        #region Miembros Públicos

        /// <summary>
        /// Read this after a false result from ValidarComExt or from a single check to get the
        /// detailed rejection code. An exception caught at the top of ValidarComExt leaves it
        /// unchanged.
        /// </summary>
        public string RechazoId
        {
            get
            {
                return this._strRechazoId;
            }
            set
            {
                this._strRechazoId = value;
            }
        }

        /// <summary>
        /// After ValidarComExt returns true, this holds CCE280, because validaConceptosYComplemento
        /// is the last check in the chain.
        /// </summary>
        public string ErrorCode
        {
            get
            {
                return this._strErrorCode;
            }
            set
            {
                this._strErrorCode = value;
            }
        }

        /// <summary>
        /// Pairs with ErrorCode; together they identify the step where the chain stopped.
        /// </summary>
        public string ErrorMetodo
        {
            get
            {
                return this._strErrorMetodo;
            }
            set
            {
                this._strErrorMetodo = value;
            }
        }

        /// <summary>
        /// Must be assigned before any catalog check runs, because each of those checks creates its
        /// own DataAccess and passes this string on every lookup.
        /// </summary>
        public string sqlConexion
        {
            get
            {
                return this._sqlConexion;
            }
            set
            {
                this._sqlConexion = value;
            }
        }

        /// <summary>
        /// The only result text the caller receives; the checks themselves return just a boolean.
        /// </summary>
        public string Resultado
        {
            get
            {
                return this._strResultado;
            }
            set
            {
                this._strResultado = value;
            }
        }

        #endregion

        #region Métodos Públicos

        /// <summary>
        /// Deserializes the complement into ComercioExterior and runs the checks in a fixed order,
        /// returning false as soon as one fails. The comprobante arrives already deserialized.
        /// Order matters for reporting: only the first failing check leaves its message and codes,
        /// because the later checks never run.
        /// </summary>
        public bool ValidarComExt(CfdiEltavo.Clases.Comprobante32.Comprobante ComprobanteRead, string complemento)
        {
          try
          {
            // The complement string is converted to UTF-8 bytes so the XML reader can consume it
            // from an in-memory stream.
            MemoryStream stream = new MemoryStream(System.Text.Encoding.UTF8.GetBytes(complemento));
            XmlTextReader reader = new XmlTextReader(stream);
            // With no resolver, DTDs or external entities referenced from the complement are not
            // fetched while reading.
            reader.XmlResolver = null;
            
            XmlSerializer serializer = new XmlSerializer(typeof(CfdiEltavo.Clases.Complementos.ComercioExterior.Version10.ComercioExterior));
            
            CfdiEltavo.Clases.Complementos.ComercioExterior.Version10.ComercioExterior xmlcc11;
            // A complement that does not match the ComercioExterior shape throws here, and the
            // catch below reports it.
            xmlcc11 = (CfdiEltavo.Clases.Complementos.ComercioExterior.Version10.ComercioExterior)serializer.Deserialize(reader);
    
            // Comprobante-level checks come first (version, amounts, exchange rate, addresses,
            // receptor). Complement checks follow, and the cross-check between concepts and
            // merchandise runs last.
            if (!validaVersion(ComprobanteRead.version))
            {
              return false;
            }
            if (!validaSubTotal(ComprobanteRead))
            {
              return false;
            }
            if (!validaTipoCambio(ComprobanteRead.TipoCambio))
            {
              return false;
            }
            if (!validaTipoComprobante(ComprobanteRead.tipoDeComprobante.ToString(), xmlcc11.TipoOperacion))
            {
              return false;
            }
            if (!validaTotal(ComprobanteRead))
            {
              return false;
            }
            if (!validaDomFiscal(ComprobanteRead))
            {
              return false;
            }
            if (!validaExpedidoEn(ComprobanteRead))
            {
              return false;
            }
            // Receptor, Emisor, Destinatario and their properties are dereferenced at the call
            // sites before each check runs. If any of them is null, the exception is handled by
            // this method's catch, not by the check.
            if (!validaRfcReceptor(ComprobanteRead.Receptor.rfc))
            {
              return false;
            }
            if (!validaNombreReceptor(ComprobanteRead.Receptor.nombre))
            {
              return false;
            }
            if (!validaRecDomFiscal(ComprobanteRead))
            {
              return false;
            }
            // From here on the checks read the complement. Its TipoOperacion was already used
            // above to tie 'A' and '2' to ingreso.
            if (!validaTipoOperacion(xmlcc11))
            {
              return false;
            }
            if (!validaCertificadoOrigen(xmlcc11))
            {
              return false;
            }
            if (!validaEmisorCurp(ComprobanteRead.Emisor.rfc,xmlcc11))
            {
              return false;
            }
            if (!validaDestinatario(xmlcc11.Destinatario.NumRegIdTrib, xmlcc11.Destinatario.Rfc))
            {
              return false;
            }
            if (!validaDestinatarioRfc(xmlcc11.Destinatario.Rfc))
            {
              return false;
            }
            if (!validaDesDom(xmlcc11))
            {
              return false;
            }
            if (!validaConceptosYComplemento(ComprobanteRead,xmlcc11))
            {
              return false;
            }

            // Reached only when every check returned true. ErrorCode and ErrorMetodo keep the
            // values set by the last check run.
            _strResultado = "Complemento Valido";
            return true;
          }
          catch (Exception ex)
          {
            // Exceptions land here from deserialization, from argument evaluation at the call
            // sites, and from checks that have no handler of their own. RechazoId is left as it
            // was, and apostrophes are stripped from the message.
            _strResultado = "Modulo:Valida Comercio Exterior<br><br>Descripcion:<br>" + ex.Message.Replace("'","");
            return false;
          }
        }

        /// <summary>
        /// Accepts dates from July 2016 on. Example: '2016-06-30' gives year 2016 and month 6, so
        /// the second condition holds and CCE100-1 is set. '2016-07-01' passes, and any 2015 date
        /// fails on the year test. Text that Convert.ToDateTime cannot parse gets CCE100-9000.
        /// </summary>
        public bool validaFecha(string fecha)
        {
          String StrPos0 = string.Empty;
          String StrPos1 = string.Empty;

          this._strErrorMetodo = "validaFecha";
          this._strErrorCode = "CCE100";

          try
          {
            // The date is parsed with the current culture; the year and month are written back as
            // text and parsed to integers for the comparison.
            StrPos0 = Convert.ToDateTime(fecha).ToString("yyyy");
            StrPos1 = Convert.ToDateTime(fecha).ToString("MM");
                
            if ((int.Parse(StrPos0) < 2016) | ((int.Parse(StrPos1) < 7) & (int.Parse(StrPos0) == 2016))) 
            {
              this._strResultado = "Modulo:Validar Fecha<br><br>Descripcion:<br>Fecha del Comprobante no corresponde a la Vigencia del Comprobante<br><br>La vigencia del comprobante es apartir de Julio 2016";
              this._strRechazoId = "CCE100-1";
              return false;
            }
            return true;
          }
          catch (System.Exception err)
          {
            this._strResultado = "Modulo:Valida Fecha<br><br>Descripcion:<br>" + err.Message.Replace("'","");
            this._strRechazoId  = "CCE100-9000";
            return false;
          }
        }

        /// <summary>
        /// Only the exact string '3.2' passes. Null, '3.3' or a padded '3.2 ' all fail with
        /// CCE110-1.
        /// </summary>
        public bool validaVersion(string version)
        {
          this._strErrorMetodo = "validaVersion";
          this._strErrorCode = "CCE110";

          try
          {
            if (version == "3.2")
            {
              return true;
            }
            else
            {
              this._strResultado = "Modulo:Validar Version<br><br>Descripcion:<br>Version del Comprobante no corresponde a la Versi&#243;n 3.2";
              this._strRechazoId  = "CCE110-1";
              return false;
            }
          }
          catch (System.Exception err)
          {
            this._strResultado = "Modulo:Valida Version<br><br>Descripcion:<br>" + err.Message.Replace("'","");
            this._strRechazoId  = "CCE110-9001";
            return false;
          }
        }

        /// <summary>
        /// Sums every concept's importe and compares the sum with subTotal after rounding both to
        /// two places. Math.Round on decimal rounds halves to even, so importes 100.005 and 50 sum
        /// to 150.005, which rounds to 150.00 and matches a subTotal of 150.00. An empty Conceptos
        /// array sums to 0; a null one throws and yields CCE120-9002.
        /// </summary>
        public bool validaSubTotal(CfdiEltavo.Clases.Comprobante32.Comprobante xml)
        {
          this._strErrorMetodo = "validaSubTotal";
          this._strErrorCode = "CCE120";

          try
          {
            decimal stsuma = 0;
              for (var index = 0; index <= xml.Conceptos.Length - 1; index++)
              {
                  stsuma = stsuma + xml.Conceptos[index].importe;
              }

              if (Math.Round(xml.subTotal, 2) == Math.Round(stsuma, 2))
              {
                  return true;
              }
              else
              {
                  this._strResultado = "Modulo:Validar Subtotal<br><br>Descripcion:<br>El SubTotal del Comprobante no corresponde a la suma de los Importes de los Conceptos";
                  this._strRechazoId  = "CCE120-1";
                  return false;
              }
          }
          catch (System.Exception err)
          {
            this._strResultado = "Modulo:Valida Subtotal<br><br>Descripcion:<br>" + err.Message.Replace("'","");
            this._strRechazoId  = "CCE120-9002";
            return false;
          }
        }

        /// <summary>
        /// Checks presence only: any non-null TipoCambio passes, whatever its content. Its numeric
        /// value is parsed later, in validaConceptosYComplemento.
        /// </summary>
        public bool validaTipoCambio(string tipocambio)
        {
            this._strErrorMetodo = "validaTipoCambio";
            this._strErrorCode = "CCE130";
            try
            {
              if (tipocambio == null)
              {
                this._strResultado = "Modulo:Validar TipoCambio<br><br>Descripcion:<br>El atributo TipoCambio es requerido";
                this._strRechazoId  = "CCE130-1";
                return false;
              }
            }
            catch (System.Exception err)
            {
              this._strResultado = "Modulo:Valida TipoCambio<br><br>Descripcion:<br>" + err.Message.Replace("'","");
              this._strRechazoId  = "CCE130-9003";
              return false;
            }
            return true;
        }

        /// <summary>
        /// Compares the enum name of the comprobante type, as produced by ToString, with 'ingreso'.
        /// Only TipoOperacion 'A' or '2' imposes the rule; '1', any other value and null all pass.
        /// </summary>
        public bool validaTipoComprobante(string tipocomprobante, string tipooperacion)
        {
          this._strErrorMetodo = "validaTipoComprobante";
          this._strErrorCode = "CCE140";

          try
          {
            if ((tipooperacion == "A") | (tipooperacion == "2"))
            {
              if (tipocomprobante == "ingreso")
              {
                return true;
              }
              else
              {
                this._strResultado = "Modulo:Validar TipoComprobante<br><br>Descripcion:<br>Cuando el tipo de Operacion es A o 2, el tipo de comprobante debe ser ingreso";
                this._strRechazoId  = "CCE140-1";
                return false;
              }
            }
            return true;
          }
          catch (System.Exception err)
          {
            this._strResultado = "Modulo:Valida TipoComprobante<br><br>Descripcion:<br>" + err.Message.Replace("'","");
            this._strRechazoId  = "CCE140-9004";
            return false;
          }
        }

        /// <summary>
        /// Recomputes the total as subTotal minus descuento plus transferred taxes minus withheld
        /// taxes, and rounds both sides to two places. Example: 1000 - 50 + 152 - 0 = 1102, so
        /// total must round to 1102.00. A null Impuestos node throws and yields CCE150-9005.
        /// </summary>
        public bool validaTotal(CfdiEltavo.Clases.Comprobante32.Comprobante xml)
        {
          this._strErrorMetodo = "validaTotal";
          this._strErrorCode = "CCE150";
          try{
            decimal sttotal = 0;
            sttotal = xml.subTotal - xml.descuento + xml.Impuestos.totalImpuestosTrasladados - xml.Impuestos.totalImpuestosRetenidos;

            if (Math.Round(xml.total, 2) == Math.Round(sttotal, 2))
            {
              return true;
            }
            else
            {
              this._strResultado = "Modulo:Validar Total<br><br>Descripcion:<br>El Total del Comprobante no corresponde a la suma de los Importes";
              this._strRechazoId  = "CCE150";
              return false;
            }
          }
          catch (System.Exception err)
          {
            this._strResultado = "Modulo:Valida Total<br><br>Descripcion:<br>" + err.Message.Replace("'","");
            this._strRechazoId  = "CCE150-9005";
            return false;
          }
        }

        /// <summary>
        /// Checks the issuer's fiscal address. The country must be exactly 'MEX'; then state,
        /// municipality, locality, colonia and postal code are looked up in catalogs in that order.
        /// A lookup counts as a failure only when the DataAccess call returns true with no rows.
        /// When the call itself returns false, that step is skipped and the next one runs.
        /// </summary>
        public bool validaDomFiscal(CfdiEltavo.Clases.Comprobante32.Comprobante xml)
        {
          // One result table is passed by reference to every lookup in turn, and each step
          // inspects it right after its own call.
          DataTable DtRes = new DataTable();
          DataAccess BdConexion = new DataAccess();

          this._strErrorMetodo = "validaDomFiscal";
          this._strErrorCode = "CCE160";

          try
          {
            if (!(xml.Emisor.DomicilioFiscal.pais == "MEX"))
            {
              this._strResultado = "Modulo:Validar DomFiscal<br><br>Descripcion:<br>El pais del Emisor debe ser Mexico";
              this._strRechazoId  = "CCE160-1";
              return false;
            }
            // getEstado is keyed by both state and country, so the state must belong to 'MEX'.
            if (BdConexion.getEstado(this._sqlConexion, xml.Emisor.DomicilioFiscal.estado, xml.Emisor.DomicilioFiscal.pais, ref DtRes))
            {
              if (!(DtRes.Rows.Count > 0))
              {
                this._strResultado = "Modulo:Validar DomFiscal<br><br>Descripcion:<br>El Estado debe contener un valor de catalogo, donde pais tenga valor MEX";
                this._strRechazoId  = "CCE160-2";
                return false;
              }
            }
            if (BdConexion.getMunicipio(this._sqlConexion, xml.Emisor.DomicilioFiscal.municipio, xml.Emisor.DomicilioFiscal.estado, ref DtRes))
            {
              if (!(DtRes.Rows.Count > 0))
              {
                this._strResultado = "Modulo:Validar DomFiscal<br><br>Descripcion:<br>El Municipio debe contener un valor catalogo, donde estado debe ser igual a la clave registrada en el atributo estado";
                this._strRechazoId  = "CCE160-3";
                return false;
              }
            }
            if (BdConexion.getLocalidad(this._sqlConexion, xml.Emisor.DomicilioFiscal.localidad, xml.Emisor.DomicilioFiscal.estado, ref DtRes))
            {
              if (!(DtRes.Rows.Count > 0))
              {
                this._strResultado = "Modulo:Validar DomFiscal<br><br>Descripcion:<br>Localidad debe contener un valor de catalogo, donde estado debe ser igual a la clave registrada en el atributo estado";
                this._strRechazoId  = "CCE160-4";
                return false;
              }
            }
            if (BdConexion.getColonia(this._sqlConexion, xml.Emisor.DomicilioFiscal.colonia, xml.Emisor.DomicilioFiscal.codigoPostal, ref DtRes))
            {
              if (!(DtRes.Rows.Count > 0))
              {
                this._strResultado = "Modulo:Validar DomFiscal<br><br>Descripcion:<br>Colonia debe contener un valor de catalogo, Codigo Postal debe ser igual a la clave registrada en el atributo CodigoPostal";
                this._strRechazoId  = "CCE160-5";
                return false;
              }
            }
            // The postal code lookup uses the state, municipality and locality that the earlier
            // steps already looked up.
            if (BdConexion.getCp(this._sqlConexion, xml.Emisor.DomicilioFiscal.codigoPostal, xml.Emisor.DomicilioFiscal.estado, xml.Emisor.DomicilioFiscal.municipio, xml.Emisor.DomicilioFiscal.localidad, ref DtRes))
            {
              if (!(DtRes.Rows.Count > 0))
              {
                this._strResultado = "Modulo:Validar DomFiscal<br><br>Descripcion:<br>Codigo Postal debe contener un valor de catalogo";
                this._strRechazoId  = "CCE160-6";
                return false;
              }
            }

            return true;
          }
          catch (System.Exception err)
          {
            this._strResultado = "Modulo:Valida DomFiscal<br><br>Descripcion:<br>" + err.Message.Replace("'","");
            this._strRechazoId  = "CCE160-9006";
            return false;
          }
        }

        /// <summary>
        /// Follows the same sequence and rules as validaDomFiscal, applied to the ExpedidoEn
        /// address with CCE170 codes. A null ExpedidoEn throws on the first access and yields
        /// CCE170-9007.
        /// </summary>
        public bool validaExpedidoEn(CfdiEltavo.Clases.Comprobante32.Comprobante xml)
        {
          DataTable DtRes = new DataTable();
          DataAccess BdConexion = new DataAccess();

          this._strErrorMetodo = "validaExpedidoEn";
          this._strErrorCode = "CCE170";

          try
          {
            if (!(xml.Emisor.ExpedidoEn.pais == "MEX"))
            {
              this._strResultado = "Modulo:Validar ExpedidoEn<br><br>Descripcion:<br>El pais del Emisor debe ser Mexico";
              this._strRechazoId  = "CCE170-1";
              return false;
            }
            if (BdConexion.getEstado(this._sqlConexion, xml.Emisor.ExpedidoEn.estado, xml.Emisor.ExpedidoEn.pais, ref DtRes))
            {
              if (!(DtRes.Rows.Count > 0))
              {
                this._strResultado = "Modulo:Validar ExpedidoEn<br><br>Descripcion:<br>El Estado debe contener un valor de catalogo, donde pais tenga valor MEX";
                this._strRechazoId  = "CCE170-2";
                return false;
              }
            }
            if (BdConexion.getMunicipio(this._sqlConexion, xml.Emisor.ExpedidoEn.municipio, xml.Emisor.ExpedidoEn.estado, ref DtRes))
            {
              if (!(DtRes.Rows.Count > 0))
              {
                this._strResultado = "Modulo:Validar ExpedidoEn<br><br>Descripcion:<br>El Municipio debe contener un valor catalogo, donde estado debe ser igual a la clave registrada en el atributo estado";
                this._strRechazoId  = "CCE170-3";
                return false;
              }
            }
            if (BdConexion.getLocalidad(this._sqlConexion, xml.Emisor.ExpedidoEn.localidad, xml.Emisor.ExpedidoEn.estado, ref DtRes))
            {
              if (!(DtRes.Rows.Count > 0))
              {
                this._strResultado = "Modulo:Validar ExpedidoEn<br><br>Descripcion:<br>Localidad debe contener un valor de catalogo, donde estado debe ser igual a la clave registrada en el atributo estado";
                this._strRechazoId  = "CCE170-4";
                return false;
              }
            }
            if (BdConexion.getColonia(this._sqlConexion, xml.Emisor.ExpedidoEn.colonia, xml.Emisor.ExpedidoEn.codigoPostal, ref DtRes))
            {
              if (!(DtRes.Rows.Count > 0))
              {
                this._strResultado = "Modulo:Validar ExpedidoEn<br><br>Descripcion:<br>Colonia debe contener un valor de catalogo, Codigo Postal debe ser igual a la clave registrada en el atributo CodigoPostal";
                this._strRechazoId  = "CCE170-5";
                return false;
              }
            }
            if (BdConexion.getCp(this._sqlConexion, xml.Emisor.ExpedidoEn.codigoPostal, xml.Emisor.ExpedidoEn.estado, xml.Emisor.ExpedidoEn.municipio, xml.Emisor.ExpedidoEn.localidad, ref DtRes))
            {
              if (!(DtRes.Rows.Count > 0))
              {
                this._strResultado = "Modulo:Validar ExpedidoEn<br><br>Descripcion:<br>Codigo Postal debe contener un valor de catalogo";
                this._strRechazoId = "CCE170-6";
                return false;
              }
            }
            return true;
          }
          catch (System.Exception err)
          {
            this._strResultado = "Modulo:Valida ExpedidoEn<br><br>Descripcion:<br>" + err.Message.Replace("'","");
            this._strRechazoId  = "CCE170-9007";
            return false;
          }
        }

        /// <summary>
        /// Passes only for the exact value 'XEXX010101000'. Any other value, including lower case
        /// or null, gets CCE180-1.
        /// </summary>
        public bool validaRfcReceptor(string rfc)
        {
          this._strErrorMetodo = "validaRfcReceptor";
          this._strErrorCode = "CCE180";

          try
          {
            if (rfc == "XEXX010101000")
            {
              return true;
            }
            else
            {
              this._strResultado = "Modulo:Validar Rfc Receptor<br><br>Descripcion:<br>Version del Comprobante no corresponde a la Versi&#243;n 3.2";
              this._strRechazoId = "CCE180-1";
              return false;
            }
          }
          catch (System.Exception err)
          {
            this._strResultado = "Modulo:Valida Rfc Receptor<br><br>Descripcion:<br>" + err.Message.Replace("'","");
            this._strRechazoId = "CCE180-9008";
            return false;
          }
        }

        /// <summary>
        /// Fails only when nombre is null; any present value passes without further checks.
        /// </summary>
        public bool validaNombreReceptor(string nombre)
        {
          this._strErrorMetodo = "validaRfcReceptor";
          this._strErrorCode = "CCE190";
          try
          {
            if (nombre == null)
            {
              this._strResultado = "Modulo:Validar Nombre Receptor<br><br>Descripcion:<br>Version del Comprobante no corresponde a la Versi&#243;n 3.2";
              this._strRechazoId = "CCE190-1";
              return false;
            }
          }
          catch (System.Exception err)
          {
            this._strResultado = "Modulo:Valida Nombre Receptor<br><br>Descripcion:<br>" + err.Message.Replace("'", "");
            this._strRechazoId = "CCE190-9009";
            return false;
          }
          return true;
        }

        /// <summary>
        /// Checks the receptor's address, which must not be Mexican. Country 'ZZZ' skips the
        /// catalog check entirely. For other countries, a state missing from the catalog is
        /// rejected only if getEstadoPais finds states listed for that country, so a country
        /// without catalog states accepts any estado. Example: pais 'USA' with an estado absent
        /// from the catalog fails with CCE200-2 when the catalog lists states for 'USA'.
        /// </summary>
        public bool validaRecDomFiscal(CfdiEltavo.Clases.Comprobante32.Comprobante xml)
        {
          DataTable DtRes = new DataTable();
          // Separate table for the country-wide state lookup, kept apart from the
          // state-and-country result.
          DataTable DtRes1 = new DataTable();
          DataAccess BdConexion = new DataAccess();

          this._strErrorMetodo = "validaRecDomFiscal";
          this._strErrorCode = "CCE200";

          try
          {
              // A null Domicilio throws here and is reported as CCE200-9010. A null pais is
              // neither 'MEX' nor 'ZZZ', so it goes on to the catalog lookup.
              if (xml.Receptor.Domicilio.pais == "MEX")
                {
                this._strResultado = "Modulo:Validar RecDomFiscal<br><br>Descripcion:<br>El Pais es obligatorio y debe ser diferente de MEX";
                this._strRechazoId  = "CCE200-1";
                return false;
                }
            if (xml.Receptor.Domicilio.pais != "ZZZ")
            {
                if (BdConexion.getEstado(this._sqlConexion, xml.Receptor.Domicilio.estado, xml.Receptor.Domicilio.pais, ref DtRes))
            {
              if (!(DtRes.Rows.Count > 0))
              {
                if (BdConexion.getEstadoPais(this._sqlConexion, xml.Receptor.Domicilio.pais, ref DtRes1))
                {
                  if (DtRes1.Rows.Count > 0)
                  {
                    this._strResultado = "Modulo:Validar RecDomFiscal<br><br>Descripcion:<br>El Estado debe contener un valor de catalogo ";
                    this._strRechazoId  = "CCE200-2";
                    return false;
                  }
                }
              }
                }
            }
            return true;
          }
          catch (System.Exception err)
          {
            this._strResultado = "Modulo:Valida RecDomFiscal<br><br>Descripcion:<br>" + err.Message.Replace("'","");
            this._strRechazoId  = "CCE200-9010";
            return false;
          }
        }

        /// <summary>
        /// Enforces attribute presence according to TipoOperacion. For 'A', ClaveDePedimento,
        /// CertificadoOrigen, NumCertificadoOrigen, NumeroExportadorConfiable, Incoterm,
        /// Subdivision and TipoCambioUSD must all be absent. For '1' or '2', ClaveDePedimento,
        /// Incoterm and TipoCambioUSD must be present. Any other value passes unchecked.
        /// </summary>
        public bool validaTipoOperacion(ComercioExterior xml)
        {
          this._strErrorMetodo = "validaTipoOperacion";      
          this._strErrorCode = "CCE210";

          try
          {
            if (xml.TipoOperacion == "A")
            {
              if (xml.ClaveDePedimento != null)
              {
                this._strResultado = "Modulo:Valida TipoOperacion<br><br>Descripcion:<br>Sila clave registra es A, no debe existir el atributo ClaveDePedimento";
                this._strRechazoId  = "CCE210-1";
                return false;
              }
              // Value-type attributes are tested through their Specified flags, which
              // XmlSerializer sets when the attribute appears. Reference-type attributes are
              // tested for null.
              if (xml.CertificadoOrigenSpecified == true)
              {
                this._strResultado = "Modulo:Valida TipoOperacion<br><br>Descripcion:<br>Sila clave registra es A, no debe existir el atributo CertificadoOrigen";
                this._strRechazoId  = "CCE210-2";
                return false;
              }
              if (xml.NumCertificadoOrigen != null)
              {
                this._strResultado = "Modulo:Valida TipoOperacion<br><br>Descripcion:<br>Sila clave registra es A, no debe existir el atributo NumCertificadoOrigen";
                this._strRechazoId  = "CCE210-3";
                return false;
              }
              if (xml.NumeroExportadorConfiable != null)
              {
                this._strResultado = "Modulo:Valida TipoOperacion<br><br>Descripcion:<br>Sila clave registra es A, no debe existir el atributo NumeroExportadorConfiable";
                this._strRechazoId  = "CCE210-4";
                return false;
              }
              if (xml.Incoterm != null)
              {
                this._strResultado = "Modulo:Valida TipoOperacion<br><br>Descripcion:<br>Sila clave registra es A, no debe existir el atributo Incoterm";
                this._strRechazoId  = "CCE210-5";
                return false;
              }
              if (xml.SubdivisionSpecified == true)
              {
                this._strResultado = "Modulo:Valida TipoOperacion<br><br>Descripcion:<br>Sila clave registra es A, no debe existir el atributo Subdivision";
                this._strRechazoId  = "CCE210-6";
                return false;
              }
              if (xml.TipoCambioUSDSpecified == true)
              {
                this._strResultado = "Modulo:Valida TipoOperacion<br><br>Descripcion:<br>Sila clave registra es A, no debe existir el atributo TipoCambioUSD";
                this._strRechazoId  = "CCE210-7";
                return false;
              }
            }
            if ((xml.TipoOperacion == "1") | (xml.TipoOperacion == "2"))
            {
              if (xml.ClaveDePedimento == null)
              {
                this._strResultado = "Modulo:Valida TipoOperacion<br><br>Descripcion:<br>Sila clave registra es 1 o 2, debe existir el atributo ClaveDePedimento";
                this._strRechazoId  = "CCE210-7";
                return false;
              }
              // For CertificadoOrigen and Subdivision, an absent attribute fails only when its
              // value is nonzero; an absent attribute holding 0 passes.
              if (xml.CertificadoOrigenSpecified == false)
              {
                if (xml.CertificadoOrigen != 0)
                {
                  this._strResultado = "Modulo:Valida TipoOperacion<br><br>Descripcion:<br>Sila clave registra es 1 o 2, debe existir el atributo CertificadoOrigen";
                  this._strRechazoId  = "CCE210-8";
                  return false;
                }
              }
              if (xml.Incoterm == null)
              {
                this._strResultado = "Modulo:Valida TipoOperacion<br><br>Descripcion:<br>Sila clave registra es 1 o 2, debe existir el atributo Incoterm";
                this._strRechazoId  = "CCE210-9";
                return false;
              }
              if (xml.SubdivisionSpecified == false)
              {
                if (xml.Subdivision != 0)
                {
                  this._strResultado = "Modulo:Valida TipoOperacion<br><br>Descripcion:<br>Sila clave registra es 1 o 2, debe existir el atributo Subdivision";
                  this._strRechazoId  = "CCE210-10";
                  return false;
                }
              }
              if (xml.TipoCambioUSDSpecified == false)
              {
                this._strResultado = "Modulo:Valida TipoOperacion<br><br>Descripcion:<br>Sila clave registra es 1 o 2, debe existir el atributo TipoCambioUSD";
                this._strRechazoId  = "CCE210-11";
                return false;
              }
            }
            return true;
          }
          catch (System.Exception err)
          {
            this._strResultado = "Modulo:Valida TipoOperacion<br><br>Descripcion:<br>" + err.Message.Replace("'","");
            this._strRechazoId  = "CCE210-9011";
            return false;
          }
        }

        /// <summary>
        /// When CertificadoOrigen equals 0, NumCertificadoOrigen must be absent; any other value
        /// passes. int.Parse("0") simply yields 0. This method has no handler, so an exception
        /// reaches ValidarComExt's catch.
        /// </summary>
        public bool validaCertificadoOrigen(ComercioExterior xml)
        {
          this._strErrorMetodo = "validaCertificadoOrigen";
          this._strErrorCode = "CCE220";
          if (xml.CertificadoOrigen == int.Parse("0"))
          {
            if (xml.NumCertificadoOrigen != null)
            {
              this._strResultado = "Modulo:Valida Certificado Origenr<br><br>Descripcion:<br>Si el valor del atributo CertificadoOrigen tiene valor cero no debe registrarse el atributo NumCertificadoOrigen";
              this._strRechazoId  = "CCE220-1";
              return false;
            }
          }
          return true;
        }

        /// <summary>
        /// Rejects a complement Emisor that carries a Curp when the comprobante issuer's RFC has 12
        /// characters. A missing complement Emisor passes. A null rfc throws, and the exception
        /// reaches ValidarComExt's catch because this method has no handler.
        /// </summary>
        public bool validaEmisorCurp(string rfc, ComercioExterior xml)
        {
          this._strErrorMetodo = "validaEmisorCurp";
          this._strErrorCode = "CCE230";
          if (rfc.Length == 12)
          {
            if (xml.Emisor != null)
            {
              if (xml.Emisor.Curp != null)
              {
                this._strResultado = "Modulo:Valida Emisor Curp<br><br>Descripcion:<br>Si el atributo Rfc es de longitud 12, no debe existir el atributo curp";
                this._strRechazoId  = "CCE230-1";
                return false;
              }
            }
          }
          return true;
        }

        /// <summary>
        /// Passes when at least one of NumRegIdTrib and Rfc is non-null; any non-null value counts,
        /// whatever its content.
        /// </summary>
        public bool validaDestinatario(string numregidtrib,string rfc)
        {
          this._strErrorMetodo = "validaDestinatario";
          this._strErrorCode = "CCE240";
          Boolean blnBand = false;
          if (numregidtrib != null)
          {
            blnBand = true;
          }
          if (rfc != null)
          {
            blnBand = true;
          }
          if (blnBand == false)
          {
            this._strResultado = "Modulo:Valida Destinatario<br><br>Descripcion:<br>Debe existir al menos uno de los atributos NumRegIdTrib o Rfc en Destinatario";
            this._strRechazoId  = "CCE240-1";
            return false;
          }
          return true;
        }

        /// <summary>
        /// Rejects the two exact generic RFC values. A null RFC passes here, and validaDestinatario
        /// runs just before this check to cover absence.
        /// </summary>
        public bool validaDestinatarioRfc(string rfc)
        {
          this._strErrorMetodo = "validaDestinatarioRfc";
          this._strErrorCode = "CCE250";
          if ((rfc == "XAXX010101000") | (rfc == "XEXX010101000"))
          {
            this._strResultado = "Modulo:Valida Destinatario Rfc<br><br>Descripcion:<br> Si el atributo Destinatario.rfc es registrado, no debe ser un rfc generico";
            this._strRechazoId  = "CCE250-1";
            return false;
          }
          return true;
        }

        /// <summary>
        /// Catalog checks for the recipient address run only when its country is exactly 'MEX'; any
        /// other country passes. Lookups run in the order colonia, locality, municipality, state,
        /// postal code, and as in validaDomFiscal, a lookup call that returns false is skipped. A
        /// null Destinatario or Domicilio throws and reaches ValidarComExt's catch.
        /// </summary>
        public bool validaDesDom(ComercioExterior xml)
        {
          DataTable DtRes = new DataTable();
          DataAccess BdConexion = new DataAccess();

          this._strErrorMetodo = "validaDesDom";
          this._strErrorCode = "CCE260";

          if (xml.Destinatario.Domicilio.Pais == "MEX")
          {
            if (BdConexion.getColonia(this._sqlConexion, xml.Destinatario.Domicilio.Colonia, xml.Destinatario.Domicilio.CodigoPostal, ref DtRes))
            {
              if (!(DtRes.Rows.Count > 0))
              {
                this._strResultado = "Modulo:Validar DestinatarioDom<br><br>Descripcion:<br>El Estado debe contener un valor de catalogo";
                this._strRechazoId  = "CCE260-1";
                return false;
              }
            }
            if (BdConexion.getLocalidad(this._sqlConexion, xml.Destinatario.Domicilio.Localidad, xml.Destinatario.Domicilio.Estado, ref DtRes))
            {
              if (!(DtRes.Rows.Count > 0))
              {
                this._strResultado = "Modulo:Validar DestinatarioDom<br><br>Descripcion:<br>Localidad debe contener un valor de catalogo, donde estado debe ser igual a la clave registrada en el atributo estado";
                this._strRechazoId  = "CCE260-2";
                return false;
              }
            }
            if (BdConexion.getMunicipio(this._sqlConexion, xml.Destinatario.Domicilio.Municipio, xml.Destinatario.Domicilio.Estado, ref DtRes))
            {
              if (!(DtRes.Rows.Count > 0))
              {
                this._strResultado = "Modulo:Validar DestinatarioDom<br><br>Descripcion:<br>El Municipio debe contener un valor catalogo, donde estado debe ser igual a la clave registrada en el atributo estado";
                this._strRechazoId  = "CCE260-3";
                return false;
              }
            }
            if (BdConexion.getEstado(this._sqlConexion, xml.Destinatario.Domicilio.Estado, xml.Destinatario.Domicilio.Pais, ref DtRes))
            {
              if (!(DtRes.Rows.Count > 0))
              {
                this._strResultado = "Modulo:Validar DestinatarioDom<br><br>Descripcion:<br>El Estado debe contener un valor de catalogo, donde pais tenga valor MEX";
                this._strRechazoId  = "CCE260-4";
                return false;
              }
            }
            if (BdConexion.getCp(this._sqlConexion, xml.Destinatario.Domicilio.CodigoPostal, xml.Destinatario.Domicilio.Estado, xml.Destinatario.Domicilio.Municipio, xml.Destinatario.Domicilio.Localidad, ref DtRes))
            {
              if (!(DtRes.Rows.Count > 0))
              {
                this._strResultado = "Modulo:Validar DestinatarioDom<br><br>Descripcion:<br>Codigo Postal debe contener un valor de catalogo";
                this._strRechazoId  = "CCE260-5";
                return false;
              }
            }
          }
          return true;
        }

        /// <summary>
        /// Cross-checks each concept against the complement's merchandise by NoIdentificacion. A
        /// duplicate identifier, or a badly formatted cantidad or valorUnitario when CantidadAduana
        /// is absent, returns false at once. Other rule failures only clear blnSwitch and record a
        /// message, so checking continues to the end of that concept. Example: a concept with no
        /// matching merchandise leaves the flag false, and an empty Conceptos array also returns
        /// false.
        /// </summary>
        public bool validaConceptosYComplemento(CfdiEltavo.Clases.Comprobante32.Comprobante xml, ComercioExterior xmlcom)
        {
          this._strErrorMetodo = "validaConceptosYComplemento";
          this._strErrorCode = "CCE280";
          try
          {
            Boolean blnSwitch = false;
            DataTable DtRes = new DataTable();
            DataAccess BdConexion = new DataAccess();
            // Maps each noIdentificacion seen so far to its concept index; only the keys are used,
            // to detect repeats. A null noIdentificacion throws in ContainsKey and yields
            // CCE280-9012.
            Dictionary<string, int> lista = new Dictionary<string, int>();

            for (var index = 0; index <= xml.Conceptos.Length - 1; index++)
            {
              // A concept that left the flag cleared stops the loop before the flag is reset for
              // the next one. Resultado keeps the last failure message written.
              if ((index > 0) && (blnSwitch == false))
              {
                return false;
              }
              blnSwitch = false;
                if (lista.ContainsKey(xml.Conceptos[index].noIdentificacion )){
                    this._strResultado = "Modulo:Valida ConceptosYComplemento<br><br>Descripcion:<br>El valor del Atributo NoIdentificacion, no se debe repetir";
                    this._strRechazoId  = "CCE280-1";
                    return false;
                }
                else
                {
                    lista.Add(xml.Conceptos[index].noIdentificacion, index );
                }

                // Every merchandise entry is scanned, so several entries sharing this identifier
                // are each checked against the same concept.
                for (var index1 = 0; index1 <= xmlcom.Mercancias.Length - 1; index1++)
              {
                if (xml.Conceptos[index].noIdentificacion == xmlcom.Mercancias[index1].NoIdentificacion)
                {
                  blnSwitch = true;
                  if (xmlcom.Mercancias[index1].CantidadAduanaSpecified == false)
                  {
                    // decimal.ToString keeps the stored scale, so 5.000 becomes '5.000' and still
                    // fits the three-digit limit, while 1.2345 fails the cantidad pattern.
                    string stCantidad = xml.Conceptos[index].cantidad.ToString();
                    // These patterns must match the whole text.
                    // The dot matches any character, not just a decimal point.
                    string cantidad = @"^[0-9]+(.[0-9]{1,3})?$";

                    string stValorUnitario = xml.Conceptos[index].valorUnitario.ToString();
                    // valorUnitario allows up to four fractional digits: 12.3456 passes and
                    // 12.34567 fails.
                    string valorunitario = @"^[0-9]+(.[0-9]{1,4})?$";

                    Match match;
                    match = Regex.Match(stCantidad, cantidad);

                    if (!match.Success)
                    {
                        this._strResultado = "Modulo:Valida ConceptosYComplemento<br><br>Descripcion:<br>El atributo cantidad no cuenta con el formato adecuado";
                        this._strRechazoId  = "CCE280-2";
                        return false;
                    }

                    match = Regex.Match(stValorUnitario, valorunitario);

                    if (!match.Success)
                    {
                        this._strResultado = "Modulo:Valida ConceptosYComplemento<br><br>Descripcion:<br>El atributo valorUnitario no cuenta con el formato adecuado";
                        this._strRechazoId  = "CCE280-3";
                        return false;
                    }
                  }
                  // The unit lookup runs for each matching merchandise. A lookup with no rows
                  // clears the flag, but the remaining checks still run.
                  if (BdConexion.getUnidadMedida( this._sqlConexion, xml.Conceptos[index].unidad, ref DtRes))
                  {
                    if (!(DtRes.Rows.Count > 0))
                    {
                      this._strResultado = "Modulo:Validar ConceptosYComplemento<br><br>Descripcion:<br>El atributo Unidad debe contener un valor de catalogo";
                      this._strRechazoId  = "CCE280-4";
                      blnSwitch = false;
                    }
                  }
                }
                // From here to the end of the inner loop, the checks run only for the merchandise
                // matching this concept.
                if (xml.Conceptos[index].noIdentificacion != xmlcom.Mercancias[index1].NoIdentificacion)
                {
                  continue;
                }
                // Unit '99' on the concept forbids FraccionArancelaria on the matched merchandise.
                if (xml.Conceptos[index].unidad == "99")
                {
                  if (xmlcom.Mercancias[index1].FraccionArancelaria != null)
                  {
                    this._strResultado = "Modulo:Validar ConceptosYComplemento<br><br>Descripcion:<br>Si el atributo Unidad tiene valor 99, no debe existir Fraccion Arancelaria";
                    this._strRechazoId  = "CCE280-5";
                    blnSwitch = false;
                  }
                }
                // When UnidadAduana is '99', ValorUnitarioAduana must be greater than zero.
                if (xmlcom.Mercancias[index1].UnidadAduana == "99")
                {
                  if (xmlcom.Mercancias[index1].ValorUnitarioAduana <= 0)
                  {
                    this._strResultado = "Modulo:Validar ConceptosYComplemento<br><br>Descripcion:<br>Si el atributo Unidad Aduana tiene valor 99, no debe existir Fraccion Arancelaria";
                    this._strRechazoId  = "CCE280-6";
                    blnSwitch = false;
                  }
                }
                // With CantidadAduana present, ValorDolares must equal CantidadAduana times
                // ValorUnitarioAduana exactly, with no rounding: 3 x 10.50 requires exactly 31.50.
                if (xmlcom.Mercancias[index1].CantidadAduanaSpecified == true)
                {
                  if (!(xmlcom.Mercancias[index1].ValorDolares == xmlcom.Mercancias[index1].CantidadAduana * xmlcom.Mercancias[index1].ValorUnitarioAduana))
                  {
                    this._strResultado = "Modulo:Validar ConceptosYComplemento<br><br>Descripcion:<br>El Atributo ValorDolares debe ser igual a CantidadAduana por el ValorUnitarioAduana";
                    this._strRechazoId  = "CCE280-7";
                    blnSwitch = false;
                  }
                }
                else
                {
                  // Without CantidadAduana, the concept amount is converted. cantidad x
                  // valorUnitario x TipoCambio is rounded to two places, divided by TipoCambioUSD
                  // rounded to two places, and the quotient is rounded again. Example: 2 x 150 x
                  // 18.50 = 5550.00, and 5550.00 / 18.50 = 300.00, so ValorDolares must round to
                  // 300.00. TipoCambio is parsed with the current culture. Text that fails to
                  // parse, or a TipoCambioUSD that rounds to 0, throws and yields CCE280-9012.
                  if (!(Math.Round(xmlcom.Mercancias[index1].ValorDolares, 2) == Math.Round(Math.Round(xml.Conceptos[index].cantidad * xml.Conceptos[index].valorUnitario * decimal.Parse(xml.TipoCambio), 2) / Math.Round(xmlcom.TipoCambioUSD, 2), 2)))
                  {
                    this._strResultado = "Modulo:Validar ConceptosYComplemento<br><br>Descripcion:<br>El Atributo ValorDolares debe ser igual a Cantidad por el ValorUnitario por el tipo de cambio entre tipo de cambio usd";
                    this._strRechazoId  = "CCE280-8";
                    blnSwitch = false;
                  }
                }
              }
              // Runs for every concept, matched or not, after the merchandise scan: importe must
              // equal cantidad x valorUnitario at two places. Example: 3 x 33.335 = 100.005, which
              // rounds half-to-even to 100.00, so an importe of 100.00 passes.
              if (!(Math.Round(xml.Conceptos[index].importe, 2) == Math.Round(xml.Conceptos[index].cantidad * xml.Conceptos[index].valorUnitario, 2)))
              {
                this._strResultado = "Modulo:Validar ConceptosYComplemento<br><br>Descripcion:<br>El atributo Importe debe ser igual a cantidad por el valor unitario";
                this._strRechazoId  = "CCE280-9";
                blnSwitch = false;
              }
            }
            // Reflects only the last concept, because earlier concepts were judged at the top of
            // the loop.
            return blnSwitch;

          }
          catch (System.Exception err)
          {
            // Null Conceptos or Mercancias arrays, a null identifier, parse errors and division by
            // zero all land here.
            this._strResultado = "Modulo:Valida ConceptosYComplemento<br><br>Descripcion:<br>" + err.Message.Replace("'","");
            this._strRechazoId  = "CCE280-9012";
            return false;
          }
        }

        #endregion
    }
}
