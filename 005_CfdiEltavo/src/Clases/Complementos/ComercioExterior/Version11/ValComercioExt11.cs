/*
 * Validates a foreign-trade complement, the ComercioExterior XML held in Complemento, against the
 * invoice that carries it, with one entry method for CFDI 3.3 comprobantes and another for CFDI
 * 3.2. Each entry method deserializes the complement and runs a fixed chain of Boolean checks,
 * stopping at the first one that returns false. On entry, each check records its name and code in
 * ErrorMetodo and ErrorCode. On a rejection or an exception it leaves a message, mostly
 * HTML-marked, in Resultado and an identifier in RechazoId for the caller to read. The 3.3 checks
 * take the comprobante as an argument and query catalogs through the Enumeracion object configured
 * with PathCatalogos, while most 3.2 checks read the Cfd32 property and query catalogs through
 * DataAccess using sqlConexion. The decimal field suma is scratch space that several checks reset
 * and reuse.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Xml.Serialization;
using System.Xml;
using System.Xml.Schema;
using System.Text.RegularExpressions;
using CfdiEltavo.Clases.Comprobante32;
using CfdiEltavo.Clases.Comprobante33;
using dllCatCCE;

using System.Data.SqlClient;
using sql;
using System.Data;

namespace CfdiEltavo.Clases.Complementos.ComercioExterior.Version11
    {
    using Comprobante32 = CfdiEltavo.Clases.Comprobante32.Comprobante;
    using Comprobante33 = CfdiEltavo.Clases.Comprobante33.Comprobante;

    /// <summary>
    /// One validation run keeps all of its inputs and outputs in instance fields. Two runs on the
    /// same instance at the same time would overwrite each other's Resultado, RechazoId and suma,
    /// so each concurrent validation needs its own instance.
    /// </summary>
    public class ValComercioExt11
        {

        #region"Variables"
        /// <summary>
        /// Holds the message from the last check that rejected or threw. Checks leave it untouched
        /// when they pass and the entry methods do not clear it, so it is only meaningful after a
        /// false result.
        /// </summary>
        private string _strResultado = string.Empty;                                                    // Variable el resultado del metodo
        private string _sqlConexion = string.Empty;
        /// <summary>
        /// Holds the identifier of the rejection, for example CCE240-3. Identifiers whose last part
        /// is a four-digit number starting with 9 come from catch blocks, not from a broken rule.
        /// </summary>
        private string _strRechazoId = string.Empty;
        /// <summary>
        /// Overwritten at the start of every check, so after a fully successful chain it holds the
        /// code of the last check that ran, not an error.
        /// </summary>
        private string _strErrorCode = string.Empty;                                                    // Variable el error del metodo
        /// <summary>
        /// Like the error code, this is set on entry to each check. After a false result it names
        /// the check that stopped the chain.
        /// </summary>
        private string _strErrorMetodo = string.Empty;                                                    // Variable el error del metodo
        /// <summary>
        /// The raw complement XML. Each entry method encodes it as UTF-8 and deserializes it, so it
        /// must be set before either one is called. An empty or malformed value makes Deserialize
        /// throw, which the entry method's catch reports.
        /// </summary>
        private string _strComplemento = string.Empty;                                                    // Variable el error del metodo
        private string _versionCfd = string.Empty;
        /// <summary>
        /// The source of data for the 3.2 checks, which read this field directly instead of taking
        /// a parameter. It is replaced through the Cfd32 property.
        /// </summary>
        Comprobante32                                       cfd32 = new Comprobante32();
        /// <summary>
        /// Exposed through Cfd33. The 3.3 entry method validates the comprobante passed to it as an
        /// argument.
        /// </summary>
        Comprobante33                                       cfd33 = new Comprobante33();
        Funciones                                           f = new Funciones();
        /// <summary>
        /// A running total shared by validaTotalUSD, validaMerciaAtributos, validaConecpto32 and
        /// validaTotal32. Each of them resets it before use, so its value between calls carries no
        /// meaning.
        /// </summary>
        decimal                                             suma = 0.0M;
        private c_Estado                                    EnumEstado;
        private c_Localidad                                 EnumLocalidad;
        /// <summary>
        /// The catalog checker used by the 3.3 address and tax-id checks. ValidarComExt11_33 copies
        /// PathCatalogos into it before any lookup, so calling those public checks directly relies
        /// on an earlier copy having been made.
        /// </summary>
        private dllCatCCE.Enumeracion                        dllCatCCE = new Enumeracion();
        /// <summary>
        /// The catalog location handed to dllCatCCE. Only the 3.3 path reads it.
        /// </summary>
        private string                                      _strPathCatalogos = string.Empty;

        #endregion


        #region "Elementos Cfdi 3.3"
        /// <summary>
        /// Exposed for callers. ValidarComExt11_33 does not read it; it takes its comprobante as a
        /// parameter.
        /// </summary>
        public Comprobante33 Cfd33
        {
            get { return cfd33; }
            set { cfd33 = value; }
        }
        #endregion
        #region "Elementos Cfdi 3.2"
        /// <summary>
        /// Must be assigned before ValidarComExt11_32, because most 3.2 checks read this
        /// comprobante through the cfd32 field rather than through a parameter.
        /// </summary>
        public Comprobante32 Cfd32
        {
            get { return cfd32; }
            set { cfd32 = value; }
        }
        #endregion

        #region "Propiedados"

        public String VersionCfd
        {
            get { return _versionCfd; }
            set { _versionCfd = value; }
        }

        /// <summary>
        /// After a false result, identifies which rule failed; see the note on its backing field
        /// about catch-generated identifiers.
        /// </summary>
        public String RechazoId
            {
            get { return _strRechazoId; }
            set { _strRechazoId = value; }
            }

        /// <summary>
        /// Set by every check on entry, so it reflects the last check run, whether or not that
        /// check failed.
        /// </summary>
        public String ErrorCode
            {
            get { return _strErrorCode; }
            set { _strErrorCode = value; }
            }
        /// <summary>
        /// Names the check that was running when the chain stopped. After a successful run it names
        /// the final check.
        /// </summary>
        public String ErrorMetodo
            {
            get { return _strErrorMetodo; }
            set { _strErrorMetodo = value; }
            }
        /// <summary>
        /// The human-readable reason for the last rejection. Most texts embed &lt;br&gt; breaks and
        /// character entities for display in a page.
        /// </summary>
        public String Resultado
            {
            get { return _strResultado; }
            set { _strResultado = value; }
            }
        /// <summary>
        /// Must hold the complement XML before either entry method is called, since both
        /// deserialize from it.
        /// </summary>
        public String Complemento
            {
            get { return _strComplemento; }
            set { _strComplemento = value; }
            }

        /// <summary>
        /// The connection string passed to every DataAccess lookup. Only the 3.2 address checks use
        /// it.
        /// </summary>
        public String sqlConexion
            {
            get { return _sqlConexion; }
            set { _sqlConexion = value; }
            }
        /// <summary>
        /// Copied into dllCatCCE at the start of ValidarComExt11_33. The 3.2 entry method does not
        /// copy it.
        /// </summary>
        public string PathCatalogos
            {
            get { return _strPathCatalogos; }
            set { _strPathCatalogos = value; }
            }
        #endregion


        /// <summary>
        /// Regresa true o false indicando el resultado del metodo
        /// <para></para>
        /// <para>Utilizar cuando XML es Comprobante SAT32</para>
        /// </summary>
        public bool ValidarComExt11_32()
            {
            // Exceptions raised outside the individual checks, such as a malformed complement at
            // Deserialize, land in this method's catch with RechazoId CCE32100-9000. The checks
            // catch their own exceptions and return false instead.
            try
                {
                // Leer el complemento
                MemoryStream ComexpSt = new MemoryStream(UTF8Encoding.UTF8.GetBytes(_strComplemento));
                // DtdProcessing.Prohibit makes the reader throw when it meets a DOCTYPE. A
                // complement that carries one therefore fails here and goes to the catch.
                XmlTextReader readerComexp = new XmlTextReader(ComexpSt);
                readerComexp.DtdProcessing = DtdProcessing.Prohibit;
                XmlSerializer serializerComexp = new XmlSerializer(typeof(ComercioExterior));
                // CCE11 is the only parsed form of the complement. It is passed to every check
                // that compares invoice data with the complement.
                ComercioExterior CCE11 = (ComercioExterior)serializerComexp.Deserialize(readerComexp);

                // The checks run in this fixed order and the first false return ends the run.
                // Resultado and RechazoId therefore describe only the earliest failing rule, and
                // reordering the calls changes which error an invoice with several faults reports.
                if (!validaVersion32())
                    {
                    return false;
                    }
                // Compares the sum of concept importe values with subTotal, and overwrites suma
                // along the way.
                if (!validaConecpto32())
                    {
                    return false;
                    }
                // Must come before validaTipoCambio32. After this check Moneda is known to be
                // non-null, which the exchange-rate check relies on when it compares Moneda with
                // MXN and XXX.
                if (!validaMoneda32())
                    {
                    return false;
                    }
                if (!validaTipoCambio32())
                    {
                    return false;
                    }
                // Uses both the invoice type and the complement's MotivoTraslado, which is why
                // CCE11 is passed in.
                if (!validaTipoDeComprobante32(CCE11))
                    {
                    return false;
                    }
                // Recomputes total from subTotal, descuento and the tax totals, and overwrites
                // suma again.
                if (!validaTotal32())
                    {
                    return false;
                    }
                if (!validaLugarExpedicion32())
                    {
                    return false;
                    }
                if (!validaEmisor32())
                    {
                    return false;
                    }
                // Queries the SQL catalogs through sqlConexion. This is the first step in the
                // chain that needs that connection string.
                if (!validaDomicilioFiscalYExpedidoEn32())
                    {
                    return false;
                    }
                if (!validaRegimen32())
                    {
                    return false;
                    }
                // The receptor rules depend on MotivoTraslado in the complement as well as on the
                // invoice type.
                if (!validaReceptor32(CCE11))
                    {
                    return false;
                    }
                if (!validaReceptorDomicilio32(CCE11))
                    {
                    return false;
                    }
                // The last step checks destination postal codes with the SQL catalog. A true
                // return from here is the only way this method returns true.
                if (!validaDesDomicilioCP32(CCE11))
                    {
                    return false;
                    }
                return true;
                }
            catch (Exception ex)
                {
                // Flattens the message for display: it removes single quotes and slashes and turns
                // newlines into spaces. An inner exception's message is appended after an HTML
                // line break.
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                if (ex.InnerException != null)
                    {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                    }
                // CCE32100-9000 marks a failure outside the individual checks, such as a
                // deserialization error.
                _strRechazoId = "CCE32100-9000";
                return false;
                }
            }

        /// <summary>
        /// Regresa true o false indicando el resultado del metodo
        /// <para></para>
        /// <para>Utilizar cuando XML es Comprobante SAT33</para>
        /// </summary>
        /// <param name="ComprobanteRead"></param>
        /// <returns></returns>
        public bool ValidarComExt11_33(Comprobante33 ComprobanteRead)
            {
            // As in the 3.2 entry method, exceptions outside the checks go to the catch below,
            // here with RechazoId CCE100-9000.
            try
                {
                // Sets the catalog path before any dllCatCCE lookup runs. Without it, the
                // catalog-based 3.3 checks would use whatever path the object already had.
                this.dllCatCCE.PathCatalogos = _strPathCatalogos;
                // Leer el complemento
                MemoryStream ComexpSt = new MemoryStream(UTF8Encoding.UTF8.GetBytes(_strComplemento));
                // Same reader setup as the 3.2 path: the bytes of Complemento, with DTDs
                // prohibited.
                XmlTextReader readerComexp = new XmlTextReader(ComexpSt);
                readerComexp.DtdProcessing = DtdProcessing.Prohibit;
                XmlSerializer serializerComexp = new XmlSerializer(typeof(ComercioExterior));
                ComercioExterior CCE11 = (ComercioExterior)serializerComexp.Deserialize(readerComexp);

                // The version is compared as the exact text 3.3. A null ComprobanteRead throws on
                // this property access and ends in CCE100-9000.
                if (!validaVersion(ComprobanteRead.Version))
                    {
                    return false;
                    }
                // Validar que TipoDeComprobante tenga el valor T cuando el --factura-- tenga el complemento Comercio Exterior v1.1
                if (!validaTipoComprobante(ComprobanteRead, CCE11))
                    {
                    return false;
                    }
                // Emisor and Receptor are dereferenced at the call site, outside the checks' own
                // try blocks. A missing node in the invoice therefore produces CCE100-9000, not a
                // check-specific identifier.
                if (!validaNombreEmisor(ComprobanteRead.Emisor.Nombre))
                    {
                    return false;
                    }
                if (!validaNombreReceptor(ComprobanteRead.Receptor.Nombre))
                    {
                    return false;
                    }
                // Settles which complement attributes may appear at all. The later checks assume
                // this structural rule has already passed.
                if (!validaTipoOperacion(CCE11))
                    {
                    return false;
                    }
                if (!validaCertificadoOrigen(CCE11))
                    {
                    return false;
                    }

                if (!validaNumExportadorConfiable(CCE11))
                    {
                    return false;
                    }

                // By this point validaTipoOperacion has ensured that Mercancias is null unless
                // TipoOperacion is Item2. validaTotalUSD therefore only does work for Item2
                // complements.
                if (!validaTotalUSD(CCE11))
                    {
                    return false;
                    }
                // The RFC comes from the invoice's Emisor, while the Curp being tested comes from
                // the complement's Emisor.
                if (!validaCURP(ComprobanteRead.Emisor.Rfc, CCE11))
                    {
                    return false;
                    }
                if (!validaDomicilioEmisor(CCE11))
                    {
                    return false;
                    }
                if (!validaPropietarioNumRegIdTrib(CCE11))
                    {
                    return false;
                    }
                if (!validaReceptorNumRegIdTrib(CCE11))
                    {
                    return false;
                    }
                if (!validaReceptorDomicilio(CCE11))
                    {
                    return false;
                    }
                // The invoice type is passed as the text of its enum member, and the check
                // compares that text with T.
                if (!validaDestinatario(ComprobanteRead.TipoDeComprobante.ToString(), CCE11))
                    {
                    return false;
                    }
                if (!validaDestinatarioNumRegIdTrib(CCE11))
                    {
                    return false;
                    }
                if (!validaDestinatarioDomicilio(CCE11))
                    {
                    return false;
                    }
                // Checks the link between Mercancias and the invoice concepts before
                // validaMerciaAtributos totals ValorDolares.
                if (!validaMercancia(ComprobanteRead, CCE11))
                    {
                    return false;
                    }
                if (!validaMerciaAtributos(ComprobanteRead, CCE11))
                    {
                    return false;
                    }
                // A private final step that validates each Mexican destination postal code against
                // the catalog.
                if (!validaDesDomicilioCP(CCE11))
                    {
                    return false;
                    }
                return true;
                }
            catch (Exception ex)
                {
                // Cleaned in the same way as in the 3.2 entry method, with any inner exception
                // message appended after <br>.
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                if (ex.InnerException != null)
                    {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                    }
                // CCE100-9000 marks a failure outside the 3.3 checks, such as a malformed
                // complement or a missing Emisor or Receptor node.
                _strRechazoId = "CCE100-9000";
                return false;
                }
            }

        #region "Validaciones CFDI 33 > CCE 11"

        #region "CFDI 33"

        /// <summary>
        /// Accepts only the exact text 3.3. A null value, 3.30 or a value with spaces around it all
        /// give CCE110-1.
        /// </summary>
        public Boolean validaVersion(String version)
            {
            // Every check begins with these two assignments, so ErrorMetodo and ErrorCode always
            // name the check currently running.
            _strErrorMetodo = "validaVersion";
            _strErrorCode = "CCE110";
            try
                {
                if (version == "3.3")
                    {
                    return true;
                    }
                else
                    {
                    _strResultado = "Modulo:Validar Version<br><br>Descripcion:<br>Version del Comprobante no corresponde a la Versi&#243;n 3.3";
                    _strRechazoId = "CCE110-1";
                    }
                return false;
                }
            catch (Exception ex)
                {
                // Each check turns its own exceptions into a false result with a 9xxx identifier,
                // so callers see a rejection instead of an exception. Here only single quotes are
                // stripped from the message.
                _strResultado = "Modulo:Valida Version<br><br>Descripcion:<br>" + ex.Message.Replace("'", "");
                _strRechazoId = "CCE110-9001";
                return false;
                }
            }

        /// <summary>
        /// Valida que en la factura el atributo TipoDeComprobante este registrado como "T" cuando la "factura" cuente con
        /// </summary>
        /// <param name="xml">La Propiedad Cfd -(Factura)- debe contener un valor</param>
        /// <param name="CCE11">La Propiedad ComercioExterior -(Complemento)-debe contener un valor</param>
        /// <returns></returns>
        public Boolean validaTipoComprobante(Comprobante33 xml, ComercioExterior CCE11)
            {
            // Only a type-T comprobante whose complement specifies MotivoTraslado as Item05 must
            // carry Propietario. Any other combination returns true, including type T with
            // MotivoTraslado absent.
            _strErrorMetodo = "validaTipoComprobante";
            _strErrorCode = "CCE120";
            try
                {
                // 1) Validar que TipoDeComprobante tengo el valor de traslado (T) cuando el atributo MotivoTraslado exista y el atrinbuto
                // propietario
                if (xml.TipoDeComprobante.ToString() == "T")
                    {
                    // Validar que 1:El complemento V1_1 tenga el atributo MotivoTraslado ó 
                    if (CCE11.MotivoTrasladoSpecified && CCE11.MotivoTraslado.Equals(c_MotivoTraslado.Item05))
                        {
                        // 2) Validar que exista el elemento Propietario
                        if (CCE11.Propietario == null)
                            {
                            // A type-T invoice with MotivoTraslado Item05 and no Propietario
                            // element ends here with CCE120-1.
                            _strResultado = "Modulo:Validar validaTipoComprobante<br><br>Descripcion:<br>El elemento Propietario debe de exisitri cuando el tipo de comprobante es T y el atributo traslado es igual a 05 ";
                            _strRechazoId = "CCE120-1";
                            return false;
                            }
                        }
                    }
                return true;
                }
            catch (Exception ex)
                {
                _strResultado = "Modulo:Valida TipoComprobante<br><br>Descripcion:<br>" + ex.Message.Replace("'", "");
                _strRechazoId = "CCE120-9002";
                return false;
                }
            }

        /// <summary>
        /// Valida que el nodo Emisor exista en el comprobante y tenga el atributo Nombre
        /// </summary>
        public Boolean validaNombreEmisor(String nombreEmisor)
            {
            // Fails with CCE130-1 when Nombre is null or empty. A name made only of spaces passes,
            // because IsNullOrEmpty does not trim.
            _strErrorMetodo = "validaNombreEmisor";
            _strErrorCode = "CCE130";
            try
                {
                if (string.IsNullOrEmpty(nombreEmisor))
                    {
                    _strResultado = "Modulo:Validar NombreEmisor<br><br>Descripcion:<br>En el Elemento Emisor se debe de registrarse el atributo Nombre";
                    _strRechazoId = "CCE130-1";
                    return false;
                    }
                }
            catch (Exception ex)
                {
                _strResultado = "Modulo:Valida NombreEmisor<br><br>Descripcion:<br>" + ex.Message.Replace("'", "");
                _strRechazoId = "CCE130-9003";
                return false;
                }
            return true;
            }

        /// <summary>
        /// Valida que el nodo Receptor exista en el comprobante y tenga el atributo Nombre
        /// </summary>
        public Boolean validaNombreReceptor(String nombreReceptor)
            {
            // Applies the same empty-name rule to the receptor. The identifiers are CCE140-1 for a
            // missing name and CCE140-9004 for an exception.
            _strErrorMetodo = "nombreReceptor";
            _strErrorCode = "CCE140";
            try
                {
                if (string.IsNullOrEmpty(nombreReceptor))
                    {
                    _strResultado = "Modulo:Validar NombreReceptor<br><br>Descripcion:<br>En el Elemento Receptor debe de registrarse el atributo Nombre";
                    _strRechazoId = "CCE140-1";
                    return false;
                    }
                }
            catch (Exception ex)
                {
                _strResultado = "Modulo:Valida NombreReceptor<br><br>Descripcion:<br>" + ex.Message.Replace("'", "");
                _strRechazoId = "CCE140-9004";
                return false;
                }
            return true;
            }

        #endregion

        #region "CCE 11"

        /// <summary>
        /// Valida que el comprobante contenga la totalidad de los atrubitos del complemento(CC11),
        /// Cuando el valor del atributo es 2
        /// </summary>
        /// <param name="CCE11"></param>
        public Boolean validaTipoOperacion(ComercioExterior CCE11)
            {
            // Applies a two-way rule keyed on TipoOperacion. Item2 requires every listed attribute
            // and the Mercancias element, and every other value forbids all of them. For example,
            // Item2 without TotalUSD gives CCE160-1, and any other value with Incoterm present
            // gives CCE160-2.
            _strErrorMetodo = "validaTipoOperacion";
            _strErrorCode = "CCE160";
            try
                {
                // The Specified flags are the companions XmlSerializer uses for optional
                // value-type attributes. They, not the values, show whether each attribute
                // appeared in the XML.
                if (CCE11.TipoOperacion.Equals(c_TipoOperacion.Item2))
                    {
                    if (!CCE11.ClaveDePedimentoSpecified ||
                        !CCE11.CertificadoOrigenSpecified ||
                        !CCE11.IncotermSpecified ||
                        !CCE11.SubdivisionSpecified ||
                        !CCE11.TipoCambioUSDSpecified ||
                        !CCE11.TotalUSDSpecified ||
                        CCE11.Mercancias == null)
                        {
                        _strResultado = "Modulo:Valida TipoOperacion>Descripcion:<br>Si TipoOperacion se registra como 2, deben existir los atributos ClaveDePedimento, CertificadoOrigen, Incoterm, Subdivision, TipoCambioUSD y TotalUSD, y el elemento Mercancias";
                        _strRechazoId = "CCE160-1";
                        return false;
                        }
                    }
                else
                    {
                    // NumeroExportadorConfiable and Mercancias are tested against null instead of
                    // a Specified flag. Both appear only in this forbidding branch and in the
                    // Item2 branch's Mercancias test.
                    if (CCE11.MotivoTrasladoSpecified ||
                         CCE11.ClaveDePedimentoSpecified ||
                         CCE11.CertificadoOrigenSpecified ||
                         CCE11.NumeroExportadorConfiable != null ||
                         CCE11.IncotermSpecified ||
                         CCE11.SubdivisionSpecified ||
                         CCE11.TipoCambioUSDSpecified ||
                         CCE11.TotalUSDSpecified ||
                         CCE11.Mercancias != null)
                        {
                        _strResultado = "Modulo:Valida TipoOperacion>Descripcion:<br>Si TipoOperacion se registra diferente 1 ó 2, no deben existir los atributos MotivoTraslado, ClaveDePedimento, CertificadoOrigen, NumCertificadoOrigen, NumExportadorConfiable, Incoterm, Subdivisión, TipoCambioUSD y TotalUSD, y el elemento Mercancias";
                        _strRechazoId = "CCE160-2";
                        return false;
                        }
                    }
                }
            catch (Exception ex)
                {
                _strResultado = "Modulo:Valida TipoOperacion<br><br>Descripcion:<br>" + ex.Message.Replace("'", "");
                _strRechazoId = "CCE160-9006";
                return false;
                }
            return true;
            }

        /// <summary>
        /// Rejects only the pairing of CertificadoOrigen equal to 0 with a NumCertificadoOrigen
        /// that is present. A value of 1, or 0 with no number, passes. The RechazoId set here is
        /// CCE160-1, the same text validaTipoOperacion uses, so ErrorMetodo tells the two apart.
        /// </summary>
        public Boolean validaCertificadoOrigen(ComercioExterior CCE11)
            {
            _strErrorMetodo = "validaCertificadoOrigen";
            _strErrorCode = "CCE170";
            try
                {
                if (CCE11.CertificadoOrigen == 0)
                    {
                    if (CCE11.NumCertificadoOrigen != null)
                        {
                        _strResultado = "Modulo:Valida NumCertificadoOrigne>Descripcion:<br>Si el atributo CertificadoOrgein se registra como 0, no deben existir el atributo NumCertificadoOrigen";
                        _strRechazoId = "CCE160-1";
                        return false;
                        }
                    }
                }
            catch (Exception ex)
                {
                _strResultado = "Modulo:Valida CertificadoOrigen<br><br>Descripcion:<br>" + ex.Message.Replace("'", "");
                _strRechazoId = "CCE170-9007";
                return false;
                }
            return true;
            }

        /// <summary>
        /// When NumeroExportadorConfiable is present, no receptor or destination address may have a
        /// country for which validaUnionEuropea returns true. The receptor is tested first
        /// (CCE180-1), then each destination address in order (CCE180-2). A missing Receptor,
        /// Domicilio or Destinatario is skipped, not rejected.
        /// </summary>
        public Boolean validaNumExportadorConfiable(ComercioExterior CCE11)
            {
            _strErrorMetodo = "validaNumExportadorConfiable";
            _strErrorCode = "CCE180";
            try
                {
                if (CCE11.NumeroExportadorConfiable != null)
                    {
                    /// Validar el Receptor
                    if (CCE11.Receptor != null)
                        {
                        if (CCE11.Receptor.Domicilio != null)
                            {
                            // The country is passed as the text of its enum member.
                            if (f.validaUnionEuropea(CCE11.Receptor.Domicilio.Pais.ToString()))
                                {
                                _strResultado = "Modulo:Valida validaNumExportadorConfiable>Descripcion:<br>Si el atributo Pais pertence a la Unión Europea, no deben existir el atributo NumeroExportadorConfiable";
                                _strRechazoId = "CCE180-1";
                                return false;
                                }
                            }
                        }
                    /// validar el Destinatario
                    if (CCE11.Destinatario != null)
                        {
                        // Destinations are scanned in array order, and the first address that
                        // makes validaUnionEuropea return true stops the check.
                        for (int i = 0; i <= (CCE11.Destinatario.Length - 1); i++)
                            {
                            if (CCE11.Destinatario[i].Domicilio != null)
                                {
                                // A destination may have several Domicilio entries, and every one
                                // of them is tested.
                                for (int x = 0; x <= (CCE11.Destinatario[i].Domicilio.Length - 1); x++)
                                    {
                                    if (f.validaUnionEuropea(CCE11.Destinatario[i].Domicilio[x].Pais.ToString()))
                                        {
                                        _strResultado = "Modulo:Valida validaNumExportadorConfiable>Descripcion:<br>Si el atributo Pais pertence a la Unión Europea, no deben existir el atributo NumeroExportadorConfiable";
                                        _strRechazoId = "CCE180-2";
                                        return false;
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            catch (Exception ex)
                {
                _strResultado = "Modulo:Valida NumExportadorConfiable<br><br>Descripcion:<br>" + ex.Message.Replace("'", "");
                _strRechazoId = "CCE180-9008";
                return false;
                }
            return true;
            }

        /// <summary>
        /// When Mercancias exists, TotalUSD must have exactly two decimals in its text and must
        /// equal the sum of every Mercancia's ValorDolares. Without Mercancias, nothing is checked.
        /// </summary>
        public Boolean validaTotalUSD(ComercioExterior CCE11)
            {
            _strErrorMetodo = "validaTotalUSD";
            _strErrorCode = "CCE190";
            // Counts the digits after the decimal point in the text of TotalUSD.
            int cTotalDecimales = 0;
            try
                {
                if (CCE11.Mercancias != null)
                    {
                    // Resets suma because the field is shared with other checks, which may have
                    // left a value in it.
                    suma = 0.0M;
                    // Adds the ValorDolares of every Mercancia in order.
                    for (int i = 0; i <= (CCE11.Mercancias.Length - 1); i++)
                        {
                        suma = suma + CCE11.Mercancias[i].ValorDolares;
                        }
                    // Validar que el numero de decimanles sean iguales
                    cTotalDecimales = CCE11.TotalUSD.ToString().Split('.')[1].Length;
                    // Decimal keeps its scale when formatted. So 100.50 gives "50" and passes,
                    // 100.5 gives one digit and fails with CCE190-1, and 100 has no period, so the
                    // [1] index throws and the result is CCE190-9009. ToString follows the current
                    // culture, so this step relies on a period being the decimal separator.
                    if (cTotalDecimales != 2)
                        {
                        _strResultado = "El valor deL atributo TotalUSD se debe registrar con 2 decimales";
                        _strRechazoId = "CCE190-1";
                        return false;
                        }
                    // Comparación del TotalUSD con la suma de los valores totales de mercancia
                    if (!CCE11.TotalUSD.Equals(suma))
                        {
                        // Decimal equality ignores scale. For example, ValorDolares 60.25 and
                        // 40.25 sum to 100.50 and match a TotalUSD of 100.50, while a one-cent
                        // difference reaches this message, which shows both values.
                        _strResultado = "La suma de los atributos ValorDolares " + suma + " no son igual al del atributo TotalUSD " + CCE11.TotalUSD + "";
                        _strRechazoId = "CCE190-2";
                        return false;
                        }
                    }
                }
            catch (Exception ex)
                {
                _strResultado = "Modulo:Valida TotalUSD<br><br>Descripcion:<br>" + ex.Message.Replace("'", "");
                _strRechazoId = "CCE190-9009";
                return false;
                }
            return true;
            }

        #endregion

        #region "Emisor"

        /// <summary>
        /// The length of the RFC decides the rule. Twelve characters forbids Curp (CCE200-1),
        /// thirteen requires it (CCE200-2), and any other length skips the rule. A null rfc, or a
        /// null complement Emisor with a 12- or 13-character RFC, throws and returns CCE200-9101.
        /// </summary>
        public Boolean validaCURP(String rfc, ComercioExterior CCE11)
            {
            _strErrorMetodo = "validaCURP";
            _strErrorCode = "CCE200";
            try
                {
                if (rfc.Length == 12)
                    {
                    if (CCE11.Emisor.Curp != null)
                        {
                        _strResultado = "Modulo:Validar CURP<br><br>Descripcion:<br>Si el atributo RFC del Emisor tiene una longitud de 12 caracteres, no debe de registrarse el atributo Curp";
                        _strRechazoId = "CCE200-1";
                        return false;
                        }
                    }
                else if (rfc.Length == 13)
                    {
                    if (CCE11.Emisor.Curp == null)
                        {
                        _strResultado = "Modulo:Validar CURP<br><br>Descripcion:<br>Si el atributo RFC del Emisor tiene una longitud de 13 caracteres, debe de registrarse el atributo Curp";
                        _strRechazoId = "CCE200-2";
                        return false;
                        }
                    }
                }
            catch (Exception ex)
                {
                _strResultado = "Modulo:Valida CURP<br><br>Descripcion:<br>" + ex.Message.Replace("'", "");
                _strRechazoId = "CCE200-9101";
                return false;
                }
            return true;
            }

        /// <summary>
        /// Runs only when the complement's Emisor has a Domicilio. The country must then be MEX,
        /// and each part that is present is checked against the catalog in the order Estado,
        /// Municipio, Localidad, Colonia, CodigoPostal. Each lookup takes the parent key it must
        /// agree with: Municipio and Localidad with Estado, Colonia with CodigoPostal. A null
        /// Emisor throws and yields CCE210-9102.
        /// </summary>
        public Boolean validaDomicilioEmisor(ComercioExterior CCE11)
            {
            _strErrorMetodo = "validaDomicilioEmisor";
            _strErrorCode = "CCE210";
            string strEstado = string.Empty;
            // Starts empty so that the postal-code lookup receives an empty localidad when
            // LocalidadSpecified is false.
            string strLocalidad = "";
            string strColonia = string.Empty;
            string strCp = string.Empty;

            try
                {
                if (CCE11.Emisor.Domicilio != null)
                    {
                    // Any country other than MEX is rejected at once with CCE210-1, before any
                    // catalog lookup.
                    if (!CCE11.Emisor.Domicilio.Pais.Equals(c_Pais.MEX))
                        {
                        _strResultado = "Modulo:Validar DomicilioEmisor<br><br>Descripcion:<br>Si el Elemento Domicilio en el nodo Emisor existe, el atribbuto pais debe tener la clave MEX";
                        _strRechazoId = "CCE210-1";
                        return false;
                        }
                    // The state must belong to the address's country in the catalog. Because the
                    // country was just forced to MEX, the pair tested is the state and MEX.
                    strEstado = CCE11.Emisor.Domicilio.Estado.ToString();
                    if (!string.IsNullOrEmpty(strEstado))
                        {
                        if (!dllCatCCE.c_Estado(strEstado, CCE11.Emisor.Domicilio.Pais.ToString()))
                            {
                            _strResultado = "Modulo:Validar DomicilioEmisor<br><br>Descripcion:<br>El Estado debe contener un valor de catalogo, donde pais tenga valor MEX";
                            _strRechazoId = "CCE210-2";
                            return false;
                            }
                        }
                    if (CCE11.Emisor.Domicilio.Municipio != null)
                        {
                        if (!string.IsNullOrEmpty(CCE11.Emisor.Domicilio.Municipio.ToString()))
                            {
                            // The municipality is looked up against the state's text. Both must
                            // match one catalog row, or the result is CCE210-4.
                            if (!dllCatCCE.c_Municipio(CCE11.Emisor.Domicilio.Municipio.ToString(), CCE11.Emisor.Domicilio.Estado.ToString()))
                                {
                                _strResultado = "Modulo:Validar DomicilioEmisor<br><br>Descripcion:<br>El Municipio debe contener un valor catalogo, donde estado debe ser igual a la clave registrada en el atributo estado";
                                _strRechazoId = "CCE210-4";
                                return false;
                                }
                            }
                        }
                    if (CCE11.Emisor.Domicilio.LocalidadSpecified)
                        {
                        // Localidad is only read when its Specified flag is set, so an unset value
                        // is never looked up.
                        strLocalidad = CCE11.Emisor.Domicilio.Localidad.ToString();
                        if (!string.IsNullOrEmpty(strLocalidad))
                            {
                            // Removes the Item text from the rendered value before the lookup. For
                            // example, a value rendered as Item05 is looked up as 05.
                            if (!dllCatCCE.c_Localidad(strLocalidad.Replace("Item", ""), CCE11.Emisor.Domicilio.Estado.ToString()))
                                {
                                _strResultado = "Modulo:Validar DomicilioEmisor<br><br>Descripcion:<br>Localidad debe contener un valor de catalogo, donde estado debe ser igual a la clave registrada en el atributo estado";
                                _strRechazoId = "CCE210-5";
                                return false;
                                }
                            }
                        }
                    if (CCE11.Emisor.Domicilio.Colonia != null)
                        {
                        strColonia = CCE11.Emisor.Domicilio.Colonia.ToString();
                        if (!string.IsNullOrEmpty(strColonia))
                            {
                            // The colony must exist within the address's own postal code. A valid
                            // colony paired with a different postal code still gives CCE210-7.
                            if (!dllCatCCE.c_Colonia(strColonia, CCE11.Emisor.Domicilio.CodigoPostal.ToString()))
                                {
                                _strResultado = "Modulo:Validar DomicilioEmisor<br><br>Descripcion:<br>Colonia debe contener un valor de catalogo, Codigo Postal debe ser igual a la clave registrada en el atributo CodigoPostal";
                                _strRechazoId = "CCE210-7";
                                return false;
                                }
                            }
                        }
                    if (CCE11.Emisor.Domicilio.CodigoPostal != null)
                        {
                        strCp = CCE11.Emisor.Domicilio.CodigoPostal.ToString();
                        if (!string.IsNullOrEmpty(strCp))
                            {
                            // The postal code is checked together with Estado, Municipio and the
                            // stripped Localidad. Municipio.ToString() is called directly here, so
                            // a postal code present without a Municipio throws and returns
                            // CCE210-9102.
                            if (!dllCatCCE.c_CodigoPostal(strCp, CCE11.Emisor.Domicilio.Estado.ToString(), CCE11.Emisor.Domicilio.Municipio.ToString(), strLocalidad.Replace("Item", "")))
                                {
                                _strResultado = "Modulo:Validar DomicilioEmisor<br><br>Descripcion:<br>Codigo Postal debe contener un valor de catalogo";
                                _strRechazoId = "CCE210-8";
                                return false;
                                }
                            }
                        }
                    }
                }
            catch (Exception ex)
                {
                _strResultado = "Modulo:Valida DomicilioEmisor<br><br>Descripcion:<br>" + ex.Message.Replace("'", "");
                _strRechazoId = "CCE210-9102";
                return false;
                }
            return true;
            }

        /// <summary>
        /// Every Propietario whose ResidenciaFiscal is not MEX must have a country found in the
        /// c_Pais catalog. Owners resident in MEX are skipped. The first owner that fails stops the
        /// loop.
        /// </summary>
        public Boolean validaPropietarioNumRegIdTrib(ComercioExterior CCE11)
            {
            _strErrorMetodo = "validaPropietarioNumRegIdTrib";
            _strErrorCode = "CCE220";
            string strDescripcion = string.Empty;
            string strFormato = string.Empty;
            string strVersion = string.Empty;
            try
                {
                if (CCE11.Propietario != null)
                    {
                    for (int i = 0; i <= (CCE11.Propietario.Length - 1); i++)
                        {
                        if (!CCE11.Propietario[i].ResidenciaFiscal.Equals(c_Pais.MEX))
                            {
                            // The lookup returns false for an unknown country (CCE220-1). Through
                            // strFormato it also returns the tax-id pattern for that country, if
                            // the catalog has one.
                            if (!dllCatCCE.c_Pais(CCE11.Propietario[i].ResidenciaFiscal.ToString(), ref strDescripcion, ref strFormato, ref strVersion))
                                {
                                _strResultado = "Modulo:Validar PropietarioNumRegIdTrib<br><br>Descripcion:<br>No se encontro el atributo ResidenciaFiscal dentro del catalogo (c_Pais)";
                                _strRechazoId = "CCE220-1";
                                return false;
                                }
                            // An empty pattern means the country has no format rule, so any
                            // NumRegIdTrib passes.
                            if (!String.IsNullOrEmpty(strFormato))
                                {
                                // Conprobar que cumple la expresion regular
                                Match MatFormato = null;
                                Regex RegFormato = new Regex(strFormato);
                                // Match searches anywhere in the value, so whether the whole
                                // NumRegIdTrib must conform depends on anchors inside the catalog
                                // pattern. A null NumRegIdTrib throws on ToString and gives
                                // CCE220-9103.
                                MatFormato = RegFormato.Match(CCE11.Propietario[i].NumRegIdTrib.ToString());
                                if (!MatFormato.Success)
                                    {
                                    _strResultado = "Modulo:Valida PropietarioNumRegIdTrib<br><br>Descripcion:<br>El atributo NumRegIdTrib no cuenta con el formato adecuado";
                                    _strRechazoId = "CCE220-2";
                                    return false;
                                    }
                                }
                            }
                        }
                    }
                }
            catch (Exception ex)
                {
                _strResultado = "Modulo:Valida PropietarioNumRegIdTrib<br><br>Descripcion:<br>" + ex.Message.Replace("'", "");
                _strRechazoId = "CCE220-9103";
                return false;
                }
            return true;
            }

        #endregion

        #region "Receptor"

        /// <summary>
        /// For 3.3 invoices the complement's Receptor must not carry NumRegIdTrib (CCE230-1). A
        /// missing Receptor passes this check.
        /// </summary>
        public Boolean validaReceptorNumRegIdTrib(ComercioExterior CCE11)
            {
            _strErrorMetodo = "validaReceptorNumRegIdTrib";
            _strErrorCode = "CCE230";
            try
                {
                if (CCE11.Receptor != null)
                    {
                    if (CCE11.Receptor.NumRegIdTrib != null)
                        {
                        _strResultado = "Modulo:Valida ReceptorNumRegIdTrib>Descripcion:<br>Si el comprobante es Versi&#243;n 3.3, no deben existir el atributo NumRegIdTrib del nodo Receptor";
                        _strRechazoId = "CCE230-1";
                        return false;
                        }
                    }
                }
            catch (Exception ex)
                {
                _strResultado = "Modulo:Valida ReceptorNumRegIdTrib<br><br>Descripcion:<br>" + ex.Message.Replace("'", "");
                _strRechazoId = "CCE230-9103";
                return false;
                }
            return true;
            }

        /// <summary>
        /// The receptor's address is mandatory: a missing Domicilio gives CCE240-1, and a missing
        /// Receptor throws on first access and gives CCE240-9104. Mexican addresses get colony,
        /// locality and municipality lookups, and every country except ZZZ gets a state lookup.
        /// </summary>
        public Boolean validaReceptorDomicilio(ComercioExterior CCE11)
            {
            _strErrorMetodo = "validaReceptorDomicilio";
            _strErrorCode = "CCE240";

            string strEstado = "";
            string strColonia = string.Empty;
            string strLocalidad = string.Empty;
            try
                {
                if (CCE11.Receptor.Domicilio == null)
                    {
                    _strResultado = "Modulo:Valida ReceptorDomicilio>Descripcion:<br>Si el comprobante es Versi&#243;n 3.3, deben existir el nodo Domicilio";
                    _strRechazoId = "CCE240-1";
                    return false;
                    }

                // The colony, locality and municipality catalogs are consulted only for Mexican
                // addresses.
                if (CCE11.Receptor.Domicilio.Pais.Equals(c_Pais.MEX))
                    {
                    // Colonia
                    if (CCE11.Receptor.Domicilio.Colonia != null)
                        {
                        int valor;
                        // Colonia is looked up only when its text parses as an integer and is
                        // exactly four characters long. For example, 0123 is checked, while Centro
                        // or 123 skip the lookup and pass.
                        if (int.TryParse(CCE11.Receptor.Domicilio.Colonia, out valor))
                            {
                            if (CCE11.Receptor.Domicilio.Colonia.Length == 4)
                                {
                                strColonia = CCE11.Receptor.Domicilio.Colonia.ToString();
                                if (!string.IsNullOrEmpty(strColonia))
                                    {
                                    if (!dllCatCCE.c_Colonia(strColonia, CCE11.Receptor.Domicilio.CodigoPostal.ToString()))
                                        {
                                        _strResultado = "Modulo:Validar ReceptorDomicilio<br><br>Descripcion:<br>Colonia debe contener un valor de catalogo, Codigo Postal debe ser igual a la clave registrada en el atributo CodigoPostal";
                                        _strRechazoId = "CCE240-2";
                                        return false;
                                        }
                                    }
                                }
                            }
                        }
                    // Localidad
                    if (CCE11.Receptor.Domicilio.Localidad != null)
                        {
                        strLocalidad = CCE11.Receptor.Domicilio.Localidad.ToString();
                        if (!string.IsNullOrEmpty(strLocalidad))
                            {
                            // Uses the same Item stripping as the emitter's locality before
                            // looking up against Estado.
                            if (!dllCatCCE.c_Localidad(strLocalidad.Replace("Item", ""), CCE11.Receptor.Domicilio.Estado.ToString()))
                                {
                                _strResultado = "Modulo:Validar ReceptorDomicilio<br><br>Descripcion:<br>Localidad debe contener un valor de catalogo, donde estado debe ser igual a la clave registrada en el atributo estado";
                                _strRechazoId = "CCE240-3";
                                return false;
                                }
                            }
                        }
                    // Municipio
                    if (CCE11.Receptor.Domicilio.Municipio != null)
                        {
                        // A municipality that is present but empty is skipped. Only non-empty text
                        // is looked up against the state.
                        if (!string.IsNullOrEmpty(CCE11.Receptor.Domicilio.Municipio.ToString()))
                            {
                            if (!dllCatCCE.c_Municipio(CCE11.Receptor.Domicilio.Municipio.ToString(), CCE11.Receptor.Domicilio.Estado.ToString()))
                                {
                                _strResultado = "Modulo:Validar ReceptorDomicilio<br><br>Descripcion:<br>El Municipio debe contener un valor catalogo, donde estado debe ser igual a la clave registrada en el atributo estado";
                                _strRechazoId = "CCE240-4";
                                return false;
                                }
                            }
                        }
                    }
                // The state check applies to every country other than ZZZ, MEX included, and tests
                // the state against the address's own country (CCE240-5).
                if (CCE11.Receptor.Domicilio.Pais.ToString() != "ZZZ")
                    {
                    strEstado = CCE11.Receptor.Domicilio.Estado.ToString();
                    if (!string.IsNullOrEmpty(strEstado))
                        {
                        if (!dllCatCCE.c_Estado(strEstado, CCE11.Receptor.Domicilio.Pais.ToString()))
                            {
                            _strResultado = "Modulo:Validar ReceptorDomicilio<br><br>Descripcion:<br>El Estado debe contener un valor de catalogo, donde la columna c_Pais sea igual a la del atributo pais";
                            _strRechazoId = "CCE240-5";
                            return false;
                            }
                        }
                    }
                }
            catch (Exception ex)
                {
                _strResultado = "Modulo:Valida ReceptorDomicilio<br><br>Descripcion:<br>" + ex.Message.Replace("'", "");
                _strRechazoId = "CCE240-9104";
                return false;
                }
            return true;
            }

        #endregion

        #region "Destinatario"

        /// <param name="tipoDeComprobante">El atributo TipoDeComprobante de la factura debe de contener un valor</param>
        public Boolean validaDestinatario(String tipoDeComprobante, ComercioExterior CCE11)
            {
            // For a type-T comprobante the complement must hold exactly one Destinatario. Two give
            // CCE250-1, and a null array throws on Length and gives CCE250-9105. Other comprobante
            // types are not checked.
            _strErrorMetodo = "validaDestinatario";
            _strErrorCode = "CCE250";
            try
                {
                if (tipoDeComprobante == "T")
                    {
                    // Only the element count is compared. The contents of the single destination
                    // are checked by the later destination methods.
                    if (CCE11.Destinatario.Length != 1)
                        {
                        _strResultado = "Modulo:Valida Destinatario>Descripcion:<br>Cuando el atributo TipoDeComprobante tiene el valor T, solo se puede registrar 1 elemento Destinatario";
                        _strRechazoId = "CCE250-1";
                        return false;
                        }
                    }
                }
            catch (Exception ex)
                {
                _strResultado = "Modulo:Valida Destinatario<br><br>Descripcion:<br>" + ex.Message.Replace("'", "");
                _strRechazoId = "CCE250-9105";
                return false;
                }
            return true;
            }

        /// <summary>
        /// For each Destinatario that carries NumRegIdTrib, every one of its addresses must have a
        /// country in the catalog, and the tax id must match that country's pattern when the
        /// catalog supplies one. A Destinatario with NumRegIdTrib but a null Domicilio throws and
        /// gives CCE260-9106.
        /// </summary>
        public Boolean validaDestinatarioNumRegIdTrib(ComercioExterior CCE11)
            {
            _strErrorMetodo = "validaDestinatarioNumRegIdTrib";
            _strErrorCode = "CCE260";
            String strDescripcion = string.Empty;
            String strFormato = string.Empty;
            String strVersion = string.Empty;
            try
                {
                if (CCE11.Destinatario != null)
                    {
                    for (int i = 0; i <= (CCE11.Destinatario.Length - 1); i++)
                        {
                        if (CCE11.Destinatario[i].NumRegIdTrib != null)
                            {
                            // The tax id is tested once per address. A destination with addresses
                            // in two countries must satisfy both countries' patterns.
                            for (int x = 0; x <= (CCE11.Destinatario[i].Domicilio.Length - 1); x++)
                                {
                                // An unknown country gives CCE260-1. Otherwise strFormato now
                                // holds the pattern for this address's country.
                                if (!dllCatCCE.c_Pais(CCE11.Destinatario[i].Domicilio[x].Pais.ToString(), ref strDescripcion, ref strFormato, ref strVersion))
                                    {
                                    _strResultado = "Modulo:Validar DestinatarioNumRegIdTrib<br><br>Descripcion:<br>No se encontro el atributo Pais dentro del catalogo (c_Pais)";
                                    _strRechazoId = "CCE260-1";
                                    return false;
                                    }
                                if (!String.IsNullOrEmpty(strFormato))
                                    {
                                    // Conprobar que cumple la expresion regular
                                    Match MatFormato = null;
                                    Regex RegFormato = new Regex(strFormato);
                                    // Match searches anywhere in the tax id text, so anchors in
                                    // the catalog pattern decide whether the whole value must
                                    // conform. A failure gives CCE260-2.
                                    MatFormato = RegFormato.Match(CCE11.Destinatario[i].NumRegIdTrib.ToString());
                                    if (!MatFormato.Success)
                                        {
                                        _strResultado = "Modulo:Valida DestinatarioNumRegIdTrib<br><br>Descripcion:<br>El atributo NumRegIdTrib no cuenta con el formato adecuado";
                                        _strRechazoId = "CCE260-2";
                                        return false;
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            catch (Exception ex)
                {
                _strResultado = "Modulo:Valida Destinatario<br><br>Descripcion:<br>" + ex.Message.Replace("'", "");
                _strRechazoId = "CCE260-9106";
                return false;
                }
            return true;
            }

        /// <summary>
        /// Applies the same catalog rules as validaReceptorDomicilio to every address of every
        /// Destinatario. CCE270-1 to CCE270-4 mark colony, locality, municipality and state
        /// failures. A missing Destinatario passes, and a Destinatario with a null Domicilio throws
        /// into the catch.
        /// </summary>
        public Boolean validaDestinatarioDomicilio(ComercioExterior CCE11)
            {
            _strErrorMetodo = "validaDestinatarioDomicilio";
            _strErrorCode = "CCE270";
            string strEstado = string.Empty;
            string strLocalidad = "";
            string strColonia = string.Empty;
            try
                {
                if (CCE11.Destinatario != null)
                    {
                    // valor only receives the TryParse output; what matters is whether Colonia is
                    // numeric.
                    int valor;
                    for (int i = 0; i <= (CCE11.Destinatario.Length - 1); i++)
                        {
                        for (int x = 0; x <= (CCE11.Destinatario[i].Domicilio.Length - 1); x++)
                            {
                            if (CCE11.Destinatario[i].Domicilio[x].Pais.Equals(c_Pais.MEX))
                                {
                                // Colonia
                                if (int.TryParse(CCE11.Destinatario[i].Domicilio[x].Colonia, out valor))
                                    {
                                    // TryParse returns false for a null Colonia, so a missing
                                    // colony skips the lookup instead of throwing. As for the
                                    // receptor, only four-character numeric colonies are looked
                                    // up.
                                    if (CCE11.Destinatario[i].Domicilio[x].Colonia.Length == 4)
                                        {
                                        strColonia = CCE11.Destinatario[i].Domicilio[x].Colonia.ToString();
                                        if (!string.IsNullOrEmpty(strColonia))
                                            {
                                            if (!dllCatCCE.c_Colonia(strColonia, CCE11.Destinatario[i].Domicilio[x].CodigoPostal.ToString()))
                                                {
                                                _strResultado = "Modulo:Validar DestinatarioDomicilio<br><br>Descripcion:<br>Colonia debe contener un valor de catalogo, Codigo Postal debe ser igual a la clave registrada en el atributo CodigoPostal";
                                                _strRechazoId = "CCE270-1";
                                                return false;
                                                }
                                            }
                                        }
                                    }
                                // Localidad
                                if (CCE11.Destinatario[i].Domicilio[x].Localidad != null)
                                    {
                                    strLocalidad = CCE11.Destinatario[i].Domicilio[x].Localidad.ToString();
                                    if (!string.IsNullOrEmpty(strLocalidad))
                                        {
                                        // The locality text has Item removed and is looked up
                                        // against the state of the same address.
                                        if (!dllCatCCE.c_Localidad(strLocalidad.Replace("Item", ""), CCE11.Destinatario[i].Domicilio[x].Estado.ToString()))
                                            {
                                            _strResultado = "Modulo:Validar DestinatarioDomicilio<br><br>Descripcion:<br>Localidad debe contener un valor de catalogo, donde estado debe ser igual a la clave registrada en el atributo estado";
                                            _strRechazoId = "CCE270-2";
                                            return false;
                                            }
                                        }
                                    }
                                // Municipio
                                if (CCE11.Destinatario[i].Domicilio[x].Municipio != null)
                                    {
                                    // A municipality that is present goes straight to the lookup
                                    // here. There is no empty-text test as in the receptor check.
                                    if (!dllCatCCE.c_Municipio(CCE11.Destinatario[i].Domicilio[x].Municipio.ToString(), CCE11.Destinatario[i].Domicilio[x].Estado.ToString()))
                                        {
                                        _strResultado = "Modulo:Validar DestinatarioDomicilio<br><br>Descripcion:<br>El Municipio debe contener un valor catalogo, donde estado debe ser igual a la clave registrada en el atributo estado";
                                        _strRechazoId = "CCE270-3";
                                        return false;
                                        }
                                    }
                                }
                            // Every country other than ZZZ, MEX included, gets the
                            // state-against-country lookup (CCE270-4).
                            if (CCE11.Destinatario[i].Domicilio[x].Pais.ToString() != "ZZZ")
                                {
                                strEstado = CCE11.Destinatario[i].Domicilio[x].Estado.ToString();
                                if (!string.IsNullOrEmpty(strEstado))
                                    {
                                    if (!dllCatCCE.c_Estado(strEstado, CCE11.Destinatario[i].Domicilio[x].Pais.ToString()))
                                        {
                                        _strResultado = "Modulo:Validar DestinatarioDomicilio<br><br>Descripcion:<br>El Estado debe contener un valor de catalogo, donde la columna c_Pais sea igual a la del atributo pais";
                                        _strRechazoId = "CCE270-4";
                                        return false;
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            catch (Exception ex)
                {
                _strResultado = "Modulo:Valida DestinatarioDomicilio<br><br>Descripcion:<br>" + ex.Message.Replace("'", "");
                _strRechazoId = "CCE270-9107";
                return false;
                }
            return true;
            }

        #endregion

        #region "Mercancia"

        /// <summary>
        /// Cross-checks Mercancias against the invoice Conceptos. Every Concepto needs
        /// NoIdentificacion (CCE280-1), each Mercancia's NoIdentificacion must match a concept
        /// (CCE280-2), and no two Mercancia may share both NoIdentificacion and FraccionArancelaria
        /// (CCE280-3). When a Mercancia lacks CantidadAduana, the concepts' quantities and unit
        /// values are checked as well.
        /// </summary>
        public Boolean validaMercancia(Comprobante33 xml, ComercioExterior CCE11)
            {
            _strErrorMetodo = "validaMercancia";
            _strErrorCode = "CCE280";
            try
                {
                // Keys maps each concept's NoIdentificacion to its index. Add throws on a repeated
                // NoIdentificacion, so two concepts sharing one end in the catch with CCE280-9108.
                // A null Conceptos array also ends there.
                Dictionary<String, Int32> Keys = new Dictionary<String, Int32>();
                // Crear el arreglo con la lista de Concepto.NoIdentificacion
                for (int i = 0; i <= (xml.Conceptos.Length - 1); i++)
                    {
                    // Validar la existencia del atribuo NoIdentificacion para cada concepto
                    if (xml.Conceptos[i].NoIdentificacion == null)
                        {
                        _strResultado = "Modulo:Valida NoIdentificacion<br><br>Descripcion:<br>El atributo NoIdentificacion debe de existir para cada concepto en el elemento Concepto";
                        _strRechazoId = "CCE280-1";
                        return false;
                        }

                    // The index stored as the value is not needed for the lookups below; only the
                    // key set matters.
                    Keys.Add(xml.Conceptos[i].NoIdentificacion, i);
                    }
                if (CCE11.Mercancias != null)
                    {
                    // The concept checks above run even when Mercancias is null. Only the steps
                    // from here on depend on Mercancias existing.
                    for (int i = 0; i <= (CCE11.Mercancias.Length - 1); i++)
                        {
                        // Validar la existencia del nodo
                        if (!Keys.ContainsKey(CCE11.Mercancias[i].NoIdentificacion))
                            {
                            // The message includes the unmatched NoIdentificacion so the user can
                            // find the offending Mercancia. A null NoIdentificacion makes
                            // ContainsKey throw and gives CCE280-9108.
                            _strResultado = "Modulo:Valida MercanciaYConcepto<br><br>Descripcion:<br>El atributo NoIdentificacion " + CCE11.Mercancias[i].NoIdentificacion + " del elemento Mercancia, no exisite existe en el nodo Concepto";
                            _strRechazoId = "CCE280-2";
                            return false;
                            }
                        // Validar que no se repitan Mercancia con el mismo NoIdentificacion y FraccionArancelaria
                        if (CCE11.Mercancias.Take(i).Any(m => m.NoIdentificacion == CCE11.Mercancias[i].NoIdentificacion && m.FraccionArancelaria == CCE11.Mercancias[i].FraccionArancelaria))
                            {
                            // Take(i) compares each entry only with the ones before it, so a
                            // duplicate is reported at its second occurrence. For example, two
                            // entries with NoIdentificacion A and fraction F1 fail, while A with
                            // F1 and A with F2 pass.
                            _strResultado = "Modulo:Valida NoIdentificacionYFraccionArancelaria<br><br>Descripcion:<br>No se deben repetir elementos Mercancia donde el atributo NoIdentificacion y FranccionArancelaria sean iguales";
                            _strRechazoId = "CCE280-3";
                            return false;
                            }
                        // This rule covers every Concept, not just the one matching this
                        // Mercancia. It is repeated for each Mercancia that lacks CantidadAduana.
                        if (!CCE11.Mercancias[i].CantidadAduanaSpecified)
                            {
                            // Validar que el Concepto.Cantidad cumpla con las condiciones cuando el atributo Mercancia.CantidadAduana no exista
                            for (int x = 0; x <= xml.Conceptos.Length - 1; x++)
                                {
                                // Validar el Cantidad a nivel concepto, debe de tener como valor minimo 0.001 y cumplir con su patron
                                if (xml.Conceptos[x].Cantidad >= 0.001M)
                                    {
                                    // A Cantidad below 0.001, such as 0.0005 or 0, takes the else
                                    // branch with CCE220-4. Otherwise the decimal's text is
                                    // matched against the pattern, and a failed match gives
                                    // CCE220-5.
                                    Match MatFormato = null;
                                    Regex RegFormato = new Regex(@"[0-9]{1,14}(.([0-9]{1,3}))?");
                                    // Match searches for the pattern anywhere in the text of the
                                    // quantity; there is no full-string requirement.
                                    MatFormato = RegFormato.Match(xml.Conceptos[x].Cantidad.ToString());
                                    if (!MatFormato.Success)
                                        {
                                        _strResultado = "Modulo:Valida CantidadAduana<br><br>Descripcion:<br>El atributo Cantidad a nivel concepto, debe de tener como valor minimo 0.001 y cumplir con su patron, cuando el atributo CantidadAduana no exista";
                                        _strRechazoId = "CCE220-5";
                                        return false;
                                        }
                                    }
                                else
                                    {
                                    _strResultado = "Modulo:Valida CantidadAduana<br><br>Descripcion:<br>El atributo Cantidad a nivel concepto, debe de tener como valor minimo 0.001 y cumplir con su patron, cuando el atributo CantidadAduana no exista";
                                    // This branch is reached for quantities under the 0.001 floor,
                                    // before any pattern test.
                                    _strRechazoId = "CCE220-4";
                                    return false;
                                    }
                                // Validar la ValorUnitario a nivel concepto, debe de tener como valor minimo 0.0000 y cumplir con su patron                                
                                if (xml.Conceptos[x].ValorUnitario >= 0.0000M)
                                    {
                                    // ValorUnitario must be zero or more, so a negative value
                                    // gives CCE220-6. Values at or above zero have their text
                                    // matched against a pattern allowing up to four decimals, and
                                    // a failure gives CCE220-7.
                                    Match MatFormato = null;
                                    Regex RegFormato = new Regex(@"[0-9]{1,16}(.([0-9]{1,4}))?");
                                    MatFormato = RegFormato.Match(xml.Conceptos[x].ValorUnitario.ToString());
                                    if (!MatFormato.Success)
                                        {
                                        _strResultado = "Modulo:Valida ValorUnitario<br><br>Descripcion:<br>El atributo ValorUnitario a nivel concepto, debe de tener como valor minimo 0.0000 y cumplir con su patron, cuando el atributo CantidadAduana no exista";
                                        _strRechazoId = "CCE220-7";
                                        return false;
                                        }
                                    }
                                else
                                    {
                                    _strResultado = "Modulo:Valida ValorUnitario<br><br>Descripcion:<br>El atributo ValorUnitario a nivel concepto, debe de tener como valor minimo 0.0000 y cumplir con su patron, cuando el atributo CantidadAduana no exista";
                                    // Only a negative unit value reaches this branch, since zero
                                    // passes the >= test above.
                                    _strRechazoId = "CCE220-6";
                                    return false;
                                    }
                                }
                            }
                        }
                    }
                }
            catch (Exception ex)
                {
                _strResultado = "Modulo:Valida Mercancia<br><br>Descripcion:<br>" + ex.Message.Replace("'", "");
                _strRechazoId = "CCE280-9108";
                return false;
                }
            return true;
            }

        /// <summary>
        /// Suma los atributos Mercancia.ValorDolares por NoIdentificacion
        /// </summary>
        /// <param name="xml"></param>
        /// <param name="CCE11"></param>
        /// <returns></returns>
        public Boolean validaMerciaAtributos(Comprobante33 xml, ComercioExterior CCE11)
            {
            // Accumulates ValorDolares per NoIdentificacion in the local Keys dictionary. For
            // example, two Mercancia with NoIdentificacion A worth 10.00 and 5.50 leave Keys[A] at
            // 15.50. The method returns false only when an exception occurs, such as a null
            // NoIdentificacion key, which gives CCE290-9109.
            _strErrorMetodo = "validaMerciaAtributos";
            _strErrorCode = "CCE290";
            Dictionary<String, Decimal> Keys = new Dictionary<String, Decimal>();
            try
                {
                if (CCE11.Mercancias != null)
                    {
                    for (int i = 0; i <= (CCE11.Mercancias.Length - 1); i++)
                        {
                        if (CCE11.Mercancias[i].ValorDolares != 0 || CCE11.Mercancias[i].ValorDolares != 1)
                            {
                            // suma is shared with other checks. Here it is reset and then holds
                            // only the first ValorDolares seen for a new key.
                            suma = 0.0M;
                            // Sumar los Mercancia.ValorDolares por concepto
                            if (!Keys.ContainsKey(CCE11.Mercancias[i].NoIdentificacion))
                                {
                                suma = suma + CCE11.Mercancias[i].ValorDolares;
                                // The first occurrence of a NoIdentificacion creates its entry
                                // with that Mercancia's value.
                                Keys.Add(CCE11.Mercancias[i].NoIdentificacion, suma);
                                }
                                else
                                {
                                // Later occurrences of the same NoIdentificacion add their value
                                // to the stored total.
                                Keys[CCE11.Mercancias[i].NoIdentificacion] = Keys[CCE11.Mercancias[i].NoIdentificacion] + CCE11.Mercancias[i].ValorDolares;
                                }
                            }
                        }
                    }
                }
            catch (Exception ex)
                {
                _strResultado = "Modulo:Valida MercanciaAtributos<br><br>Descripcion:<br>" + ex.Message.Replace("'", "");
                _strRechazoId = "CCE290-9109";
                return false;
                }
            return true;
            }


        /// <summary>
        /// The private final step of the 3.3 chain. For each destination address whose Pais is MEX,
        /// the CodigoPostal must be in the catalog together with the address's Estado, Municipio
        /// and Localidad (CCE300-1). Non-Mexican addresses, a missing Destinatario and a
        /// Destinatario without Domicilio are skipped.
        /// </summary>
        private Boolean validaDesDomicilioCP(ComercioExterior CCE11)
            {
            _strErrorMetodo = "validaDesDomicilioCP";
            _strErrorCode = "CCE300";
            /// Validar Codigo Postal Destinatario/Domicilio
            string strLocalidad = string.Empty;
            // strMunicipio holds the CodigoPostal text of the current address.
            string strMunicipio = string.Empty;

            try
                {
                if (CCE11.Destinatario != null)
                    {
                    for (int i = 0; i <= (CCE11.Destinatario.Length - 1); i++)
                        {
                        if (CCE11.Destinatario[i].Domicilio != null)
                            {
                            for (int x = 0; x <= (CCE11.Destinatario[i].Domicilio.Length - 1); x++)
                                {
                                if (CCE11.Destinatario[i].Domicilio[x].Pais == c_Pais.MEX)
                                    {
                                    // Localidad is read only when present. Item is stripped from
                                    // it at the lookup, as in the other locality checks.
                                    if (CCE11.Destinatario[i].Domicilio[x].Localidad != null)
                                        strLocalidad = CCE11.Destinatario[i].Domicilio[x].Localidad.ToString();
                                    strMunicipio = CCE11.Destinatario[i].Domicilio[x].CodigoPostal.ToString();
                                    if (!string.IsNullOrEmpty(strMunicipio))
                                        {
                                        // Estado and Municipio are rendered with ToString
                                        // unconditionally, so a Mexican address with a postal code
                                        // but no Municipio throws and yields CCE300-9110.
                                        if (!dllCatCCE.c_CodigoPostal(strMunicipio, CCE11.Destinatario[i].Domicilio[x].Estado.ToString(), CCE11.Destinatario[i].Domicilio[x].Municipio.ToString(), strLocalidad.Replace("Item", "")))
                                            {
                                            _strResultado = "Modulo:Validar DestinatarioDom<br><br>Descripcion:<br>Codigo Postal debe contener un valor de catalogo";
                                            _strRechazoId = "CCE300-1";
                                            return false;
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            catch (Exception ex)
                {
                // This catch uses a different cleanup: it trims the message, turns single quotes
                // into spaces and removes double quotes.
                _strResultado = "Modulo:Valida ReceptorDomicilio<br><br>Descripcion:<br>" + ex.Message.ToString().Trim().Replace("'", " ").Replace("\"", "").Replace(System.Environment.NewLine, " ");
                _strRechazoId = "CCE300-9110";
                return false;
                }
            return true;
            }


        #endregion

        #endregion


        #region "Validaciones CFDI 3.2 > CCE 11"

        #region "CFDI 32"

        /// <summary>
        /// Reads version from the cfd32 field, so Cfd32 must be set first. Only the exact text 3.2
        /// passes, and anything else gives CCE32-110-001.
        /// </summary>
        Boolean validaVersion32()
            {
            _strErrorMetodo = "validaVersion32";
            _strErrorCode = "CCE32-110";
            try
                {
                // A null cfd32 is impossible with the default field value, but a caller assigning
                // null to Cfd32 makes this throw and return CCE32-110-9001.
                if (cfd32.version != "3.2")
                    {
                    _strResultado = "Modulo:Validar Version<br><br>Descripcion:<br>La Versi&#243;n del Comprobante no corresponde a la Versi&#243;n 3.2";
                    _strRechazoId = "CCE32-110-001";
                    return false;
                    }
                return true;
                }
            catch (Exception ex)
                {
                _strResultado = "Modulo:Valida Versi&#243;n<br><br>Descripcion:<br>" + ex.Message.ToString().Trim().Replace("'", " ").Replace("\"", "").Replace(System.Environment.NewLine, " ");
                _strRechazoId = "CCE32-110-9001";
                return false;
                }
            }

        /// <summary>
        /// subTotal must equal the exact decimal sum of every concept importe. For example, 100.00
        /// and 50.50 require a subTotal of 150.50, and a one-cent rounding gap gives CCE32-120-001.
        /// A null Conceptos array throws and gives CCE32-120-9102.
        /// </summary>
        Boolean validaConecpto32()
            {
            _strErrorMetodo = "validaConecpto32";
            _strErrorCode = "CCE32-120";
            try
                {
                // Resets the shared suma before adding the importe values.
                suma = 0.0M;
                for (int i = 0; i <= (cfd32.Conceptos.Length - 1); i++)
                    {
                    suma = suma + cfd32.Conceptos[i].importe;
                    }
                // Decimal comparison ignores scale, so a subTotal of 150.5 equals a sum of 150.50.
                if (cfd32.subTotal != suma)
                    {
                    _strResultado = "Modulo:Validar Concepto<br><br>Descripcion:<br>El valor del atrubuto SubTotal no coincide con la suma de los importes";
                    _strRechazoId = "CCE32-120-001";
                    return false;
                    }
                }
            catch (Exception ex)
                {
                _strResultado = "Modulo:Valida Versi&#243;n<br><br>Descripcion:<br>" + ex.Message.ToString().Trim().Replace("'", " ").Replace("\"", "").Replace(System.Environment.NewLine, " ");
                _strRechazoId = "CCE32-120-9102";
                return false;
                }
            return true;
            }

        /// <summary>
        /// Moneda is required, and a missing one gives CCE32-130-001. With XXX, TipoCambio must be
        /// absent. With MXN, a TipoCambio that is present must render as exactly 1, so 1.00 is
        /// rejected while an absent value passes. Other currencies are handled by
        /// validaTipoCambio32.
        /// </summary>
        Boolean validaMoneda32()
            {
            // Moneda es requerido
            _strErrorMetodo = "validaMoneda32";
            _strErrorCode = "CCE32-130";
            try
                {
                if (cfd32.Moneda == null)
                    {
                    _strResultado = "Modulo:Validar Concepto<br><br>Descripcion:<br>El atributo SubTotal es requerido para el complemento CC11 para la versi&#243;n 3.2";
                    _strRechazoId = "CCE32-130-001";
                    return false;
                    }
                // Currency codes are compared case-sensitively, so xxx or mxn fall through to the
                // exchange-rate check as foreign currencies.
                if (cfd32.Moneda == "XXX")
                    {
                    if (cfd32.TipoCambio != null)
                        {
                        _strResultado = "Modulo:Validar Concepto<br><br>Descripcion:<br>Si el atributo Moneda  se registra como XXX, no debe existir el atributo TipoCambio";
                        _strRechazoId = "CCE32-130-002";
                        return false;
                        }
                    }
                if (cfd32.Moneda == "MXN")
                    {
                    if (cfd32.TipoCambio != null)
                        {
                        // The comparison is on text. The value must render as the single character
                        // 1, so 1.0 or 1.000000 fail.
                        if (cfd32.TipoCambio.ToString() != "1")
                            {
                            _strResultado = "Modulo:Validar Concepto<br><br>Descripcion:<br>Si el atributo Moneda se registra como MXN, el atributo de TipoCambio se debe de registrar como 1";
                            _strRechazoId = "CCE32-130-002";
                            return false;
                            }
                        }
                    }
                }
            catch (Exception ex)
                {
                _strResultado = "Modulo:Valida Versi&#243;n<br><br>Descripcion:<br>" + ex.Message.ToString().Trim().Replace("'", " ").Replace("\"", "").Replace(System.Environment.NewLine, " ");
                _strRechazoId = "CCE32-130-9103";
                return false;
                }
            return true;
            }

        /// <summary>
        /// For any currency other than MXN and XXX, TipoCambio must exist (CCE32-140-001) and its
        /// text must match a numeric pattern with up to six decimals (CCE32-140-002). Because
        /// validaMoneda32 runs first in the chain, Moneda is non-null here.
        /// </summary>
        Boolean validaTipoCambio32()
            {
            _strErrorMetodo = "validaTipoCambio32";
            _strErrorCode = "CCE32-140";
            try
                {
                if (cfd32.Moneda != "MXN" & cfd32.Moneda != "XXX")
                    {
                    if (cfd32.TipoCambio == null)
                        {
                        _strResultado = "Modulo:Validar TipoCambio<br><br>Descripcion:<br>Si el atributo Moneda es diferente de MXN y XXX, debe de existir el atributo TipoCambio";
                        _strRechazoId = "CCE32-140-001";
                        return false;
                        }
                    // Validar que el tipo de cambio cumpla el patron
                    Match MatFormato = null;
                    Regex RegFormato = new Regex(@"[0-9]{1,14}(.([0-9]{1,6}))?");
                    // Match searches for the pattern anywhere in the text of TipoCambio.
                    MatFormato = RegFormato.Match(cfd32.TipoCambio.ToString());
                    if (!MatFormato.Success)
                        {
                        _strResultado = "Modulo:Valida TipoCambio<br><br>Descripcion:<br>El atributo TipoCambio no cuenta con el formato adecuado";
                        _strRechazoId = "CCE32-140-002";
                        return false;
                        }
                    }
                }
            catch (Exception ex)
                {
                _strResultado = "Modulo:Valida TipoCambio<br><br>Descripcion:<br>" + ex.Message.ToString().Trim().Replace("'", " ").Replace("\"", "").Replace(System.Environment.NewLine, " ");
                _strRechazoId = "CCE32-140-9104";
                return false;
                }
            return true;
            }

        /// <summary>
        /// Stricter than the 3.3 counterpart: a traslado must specify MotivoTraslado
        /// (CCE32-150-001), and when MotivoTraslado is Item05, Propietario must exist
        /// (CCE32-150-002). Comprobantes that are not a traslado pass untouched.
        /// </summary>
        Boolean validaTipoDeComprobante32(ComercioExterior CCE11)
            {
            /// Validar: Si el TipoDeComprobante tiene un valor traslado y CCE11.MotivoTraslado sea 05 debe de registrarse el nodo Propietario
            _strErrorMetodo = "validaTipoDeComprobante32";
            _strErrorCode = "CCE32-150";
            try
                {
                if (cfd32.tipoDeComprobante.Equals(CfdiEltavo.Clases.Comprobante32.ComprobanteTipoDeComprobante.traslado))
                    {
                    // Validar que exista el atributo MotivoTraslado
                    if (!CCE11.MotivoTrasladoSpecified)
                        {
                        _strResultado = "Modulo:Validar TipoDeComprobante<br><br>Descripcion:<br>Si el atributo TipoDeComprobante se registra como traslado, debe de existir el atributo MotivoTraslado";
                        _strRechazoId = "CCE32-150-001";
                        return false;
                        }

                    // Reached only after MotivoTraslado is known to be specified, so its value
                    // here comes from the XML.
                    if (CCE11.MotivoTraslado.Equals(c_MotivoTraslado.Item05))
                        {
                        // Validar que se registra el nodo Propietario
                        if (CCE11.Propietario == null)
                            {
                            _strResultado = "Modulo:Validar TipoDeComprobante<br><br>Descripcion:<br>Si el atributo tipoDeComprobante se registra como traslado y MotivoTraslado se registra como 05, se debe de registrar el nodo Propietario";
                            _strRechazoId = "CCE32-150-002";
                            return false;
                            }
                        }
                    }
                }
            catch (Exception ex)
                {
                _strResultado = "Modulo:Valida TipoDeComprobante<br><br>Descripcion:<br>" + ex.Message.ToString().Trim().Replace("'", " ").Replace("\"", "").Replace(System.Environment.NewLine, " ");
                _strRechazoId = "CCE32-150-9105";
                return false;
                }
            return true;
            }

        /// <summary>
        /// The total must equal subTotal minus descuento plus transferred taxes minus withheld
        /// taxes. Optional amounts take part only when their Specified flag is set. For example, a
        /// subTotal of 1000.00, a descuento of 100.00, transferred taxes of 144.00 and no
        /// withholdings require a total of 1044.00. A null Impuestos node throws and gives
        /// CCE32-160-9106.
        /// </summary>
        Boolean validaTotal32()
            {
            _strErrorMetodo = "validaTotal32";
            _strErrorCode = "CCE32-160";
            try
                {
                suma = 0.0M;
                // The reset just above is immediately overwritten; suma starts from subTotal.
                suma = cfd32.subTotal;
                if (cfd32.descuentoSpecified)
                    {
                    suma = suma - cfd32.descuento;
                    }
                if (cfd32.Impuestos.totalImpuestosTrasladadosSpecified)
                    {
                    suma = suma + cfd32.Impuestos.totalImpuestosTrasladados;
                    }
                if (cfd32.Impuestos.totalImpuestosRetenidosSpecified)
                    {
                    suma = suma - cfd32.Impuestos.totalImpuestosRetenidos;
                    }
                // An exact decimal comparison: any rounding difference, even one cent, gives
                // CCE32-160-001.
                if (cfd32.total != suma)
                    {
                    _strResultado = "Modulo:Validar total<br><br>Descripcion:<br>>El valor del atrubuto total no coincide con la suma de subTotal - descuento + totalImpuestosTrasladados - totalImpuestosRetenidos";
                    _strRechazoId = "CCE32-160-001";
                    return false;
                    }
                }
            catch (Exception ex)
                {
                _strResultado = "Modulo:Valida total<br><br>Descripcion:<br>" + ex.Message.ToString().Trim().Replace("'", " ").Replace("\"", "").Replace(System.Environment.NewLine, " ");
                _strRechazoId = "CCE32-160-9106";
                return false;
                }
            return true;
            }

        /// <summary>
        /// A null LugarExpedicion skips the check. Otherwise its text must contain five consecutive
        /// digits somewhere, so 1234 fails with CCE32-170-001.
        /// </summary>
        Boolean validaLugarExpedicion32()
            {
            _strErrorMetodo = "validaLugarExpedicion32";
            _strErrorCode = "CCE32-170";
            try
                {
                // Validar que CP cumpla el formato
                if (cfd32.LugarExpedicion != null)
                    {
                    Match MatFormato = null;
                    Regex RegFormato = new Regex(@"[0-9]{5}");
                    MatFormato = RegFormato.Match(cfd32.LugarExpedicion.ToString());
                    if (!MatFormato.Success)
                        {
                        _strResultado = "Modulo:Valida TipoCambio<br><br>Descripcion:<br>El atributo LugarExpedicion no cuenta con el formato adecuado";
                        _strRechazoId = "CCE32-170-001";
                        return false;
                        }
                    }
                }
            catch (Exception ex)
                {
                _strResultado = "Modulo:Valida LugarExpedicion<br><br>Descripcion:<br>" + ex.Message.ToString().Trim().Replace("'", " ").Replace("\"", "").Replace(System.Environment.NewLine, " ");
                _strRechazoId = "CCE32-170-9107";
                return false;
                }
            return true;
            }

        /// <summary>
        /// Only a null nombre fails (CCE32-170-1); unlike validaNombreEmisor, an empty string
        /// passes. It shares ErrorCode CCE32-170 with validaLugarExpedicion32.
        /// </summary>
        Boolean validaEmisor32()
            {
            _strErrorMetodo = "validaEmisor32";
            _strErrorCode = "CCE32-170";
            try
                {
                if (cfd32.Emisor.nombre == null)
                    {
                    _strResultado = "Modulo:Validar NombreEmisor<br><br>Descripcion:<br>En el Elemento Emisor se debe de registrarse el atributo nombre";
                    _strRechazoId = "CCE32-170-1";
                    return false;
                    }
                }
            catch (Exception ex)
                {
                _strResultado = "Modulo:Valida Emisor<br><br>Descripcion:<br>" + ex.Message.ToString().Trim().Replace("'", " ").Replace("\"", "").Replace(System.Environment.NewLine, " ");
                _strRechazoId = "CCE32-170-9107";
                return false;
                }
            return true;
            }

        /// <summary>
        /// Checks DomicilioFiscal and then ExpedidoEn, each only when present with pais exactly
        /// MEX. DataAccess is queried through sqlConexion in the order estado, municipio,
        /// localidad, colonia, codigoPostal. Identifiers 1 to 5 belong to DomicilioFiscal and 6 to
        /// 10 to ExpedidoEn.
        /// </summary>
        Boolean validaDomicilioFiscalYExpedidoEn32()
            {
            _strErrorMetodo = "validaDomicilioFiscalYExpedidoEn";
            _strErrorCode = "CCE32-180";
            // The same DataTable is passed by reference to every lookup in this method.
            DataTable dt = new DataTable();
            DataAccess Dda = new DataAccess();
            try
                {
                if (cfd32.Emisor.DomicilioFiscal != null)
                    {
                    // Address parts are rendered with ToString before the empty test, so a null
                    // part throws and ends in CCE32-180-9108.
                    if (cfd32.Emisor.DomicilioFiscal.pais == "MEX")
                        {
                        // Validar contra el catalogo del SAT -- pais estado
                        if (Dda.getEstado(_sqlConexion, cfd32.Emisor.DomicilioFiscal.estado.ToString(), cfd32.Emisor.DomicilioFiscal.pais.ToString(), ref dt))
                            {
                            // A lookup rejects only when the call returns true and leaves dt with
                            // no rows. A false return from the call skips the row test.
                            if (dt.Rows.Count <= 0)
                                {
                                _strResultado = "Modulo:Validar DomicilioFiscal<br><br>Descripcion:<br>El Estado debe contener un valor de catalogo, donde pais tenga valor MEX";
                                _strRechazoId = "CCE32-180-1";
                                return false;
                                }
                            }
                        // Validar contra el catalogo del SAT -- municipio
                        if (!string.IsNullOrEmpty(cfd32.Emisor.DomicilioFiscal.municipio.ToString()))
                            {
                            if (Dda.getMunicipio(_sqlConexion, cfd32.Emisor.DomicilioFiscal.municipio.ToString(), cfd32.Emisor.DomicilioFiscal.estado.ToString(), ref dt))
                                {
                                if (dt.Rows.Count <= 0)
                                    {
                                    _strResultado = "Modulo:Validar DomicilioFiscal<br><br>Descripcion:<br>El Municipio debe contener un valor catalogo, donde estado debe ser igual a la clave registrada en el atributo estado";
                                    _strRechazoId = "CCE32-180-2";
                                    return false;
                                    }
                                }
                            }
                        // Validar contra el catalogo del SAT -- localidad
                        if (!string.IsNullOrEmpty(cfd32.Emisor.DomicilioFiscal.localidad.ToString()))
                            {
                            if (Dda.getLocalidad(_sqlConexion, cfd32.Emisor.DomicilioFiscal.localidad.ToString(), cfd32.Emisor.DomicilioFiscal.estado.ToString(), ref dt))
                                {
                                if (dt.Rows.Count <= 0)
                                    {

                                    _strResultado = "Modulo:Validar DomicilioFiscal<br><br>Descripcion:<br>Localidad debe contener un valor de catalogo, donde estado debe ser igual a la clave registrada en el atributo estado";
                                    _strRechazoId = "CCE32-180-3";
                                    return false;
                                    }
                                }
                            }
                        // Validar contra el catalogo del SAT -- colonia
                        if (!string.IsNullOrEmpty(cfd32.Emisor.DomicilioFiscal.colonia.ToString()))
                            {
                            if (Dda.getColonia(_sqlConexion, cfd32.Emisor.DomicilioFiscal.colonia.ToString(), cfd32.Emisor.DomicilioFiscal.codigoPostal.ToString(), ref dt))
                                {
                                if (dt.Rows.Count <= 0)
                                    {
                                    _strResultado = "Modulo:Validar DomicilioFiscal<br><br>Descripcion:<br>Colonia debe contener un valor de catalogo, Codigo Postal debe ser igual a la clave registrada en el atributo CodigoPostal";
                                    _strRechazoId = "CCE32-180-4";
                                    return false;
                                    }
                                }
                            }
                        // Validar contra el catalogo del SAT -- codigopostal
                        if (!string.IsNullOrEmpty(cfd32.Emisor.DomicilioFiscal.codigoPostal))
                            {
                            // The postal code is queried together with the estado, municipio and
                            // localidad of the same address, so all four must match one catalog
                            // row.
                            if (Dda.getCp(_sqlConexion, cfd32.Emisor.DomicilioFiscal.codigoPostal.ToString(), cfd32.Emisor.DomicilioFiscal.estado.ToString(), cfd32.Emisor.DomicilioFiscal.municipio.ToString(), cfd32.Emisor.DomicilioFiscal.localidad.ToString(), ref dt))
                                {
                                if (dt.Rows.Count <= 0)
                                    {
                                    _strResultado = "Modulo:Validar DomicilioFiscal<br><br>Descripcion:<br>Codigo Postal debe contener un valor de catalogo";
                                    _strRechazoId = "CCE32-180-5";
                                    return false;
                                    }
                                }
                            }
                        }
                    }

                // ExpedidoEn is checked whether DomicilioFiscal was absent or passed, since a
                // DomicilioFiscal failure has already returned.
                if (cfd32.Emisor.ExpedidoEn != null)
                    {
                    // Same sequence of lookups as for DomicilioFiscal, with identifiers
                    // CCE32-180-6 to CCE32-180-10.
                    if (cfd32.Emisor.ExpedidoEn.pais == "MEX")
                        {
                        // Validar contra el catalogo del SAT -- pais estado
                        if (Dda.getEstado(_sqlConexion, cfd32.Emisor.ExpedidoEn.estado.ToString(), cfd32.Emisor.ExpedidoEn.pais.ToString(), ref dt))
                            {
                            if (dt.Rows.Count <= 0)
                                {
                                _strResultado = "Modulo:Validar ExpedidoEn<br><br>Descripcion:<br>El Estado debe contener un valor de catalogo, donde pais tenga valor MEX";
                                _strRechazoId = "CCE32-180-6";
                                return false;
                                }
                            }
                        // Validar contra el catalogo del SAT -- municipio
                        if (!string.IsNullOrEmpty(cfd32.Emisor.ExpedidoEn.municipio.ToString()))
                            {
                            if (Dda.getMunicipio(_sqlConexion, cfd32.Emisor.ExpedidoEn.municipio.ToString(), cfd32.Emisor.ExpedidoEn.estado.ToString(), ref dt))
                                {
                                if (dt.Rows.Count <= 0)
                                    {
                                    _strResultado = "Modulo:Validar ExpedidoEn<br><br>Descripcion:<br>El Municipio debe contener un valor catalogo, donde estado debe ser igual a la clave registrada en el atributo estado";
                                    _strRechazoId = "CCE32-180-7";
                                    return false;
                                    }
                                }
                            }
                        // Validar contra el catalogo del SAT -- localidad
                        if (!string.IsNullOrEmpty(cfd32.Emisor.ExpedidoEn.localidad.ToString()))
                            {
                            if (Dda.getLocalidad(_sqlConexion, cfd32.Emisor.ExpedidoEn.localidad.ToString(), cfd32.Emisor.ExpedidoEn.estado.ToString(), ref dt))
                                {
                                if (dt.Rows.Count <= 0)
                                    {
                                    _strResultado = "Modulo:Validar ExpedidoEn<br><br>Descripcion:<br>Localidad debe contener un valor de catalogo, donde estado debe ser igual a la clave registrada en el atributo estado";
                                    _strRechazoId = "CCE32-180-8";
                                    return false;
                                    }
                                }
                            }
                        // Validar contra el catalogo del SAT -- colonia
                        if (!string.IsNullOrEmpty(cfd32.Emisor.ExpedidoEn.colonia.ToString()))
                            {
                            if (Dda.getColonia(_sqlConexion, cfd32.Emisor.ExpedidoEn.colonia.ToString(), cfd32.Emisor.ExpedidoEn.codigoPostal.ToString(), ref dt))
                                {
                                if (dt.Rows.Count <= 0)
                                    {
                                    _strResultado = "Modulo:Validar ExpedidoEn<br><br>Descripcion:<br>Colonia debe contener un valor de catalogo, Codigo Postal debe ser igual a la clave registrada en el atributo CodigoPostal";
                                    _strRechazoId = "CCE32-180-9";
                                    return false;
                                    }
                                }
                            }

                        // Validar contra el catalogo del SAT -- codigopostal
                        if (!string.IsNullOrEmpty(cfd32.Emisor.ExpedidoEn.codigoPostal))
                            {
                            if (Dda.getCp(_sqlConexion, cfd32.Emisor.ExpedidoEn.codigoPostal.ToString(), cfd32.Emisor.ExpedidoEn.estado.ToString(), cfd32.Emisor.ExpedidoEn.municipio.ToString(), cfd32.Emisor.ExpedidoEn.localidad.ToString(), ref dt))
                                {
                                if (dt.Rows.Count <= 0)
                                    {
                                    _strResultado = "Modulo:Validar ExpedidoEn<br><br>Descripcion:<br>Codigo Postal debe contener un valor de catalogo";
                                    _strRechazoId = "CCE32-180-10";
                                    return false;
                                    }
                                }
                            }
                        }
                    }
                }
            catch (Exception ex)
                {
                _strResultado = "Modulo:Valida DomicilioFiscalYExpedidoEn<br><br>Descripcion:<br>" + ex.Message.ToString().Trim().Replace("'", " ").Replace("\"", "").Replace(System.Environment.NewLine, " ");
                _strRechazoId = "CCE32-180-9108";
                return false;
                }
            return true;
            }

        /// <summary>
        /// Exactly one RegimenFiscal is allowed (CCE32-190-1). An RFC of 12 characters must have a
        /// Regimen whose text equals a member name of Catalogos.c_PersonasMorales (CCE32-190-2).
        /// Any other length uses c_PersonasFisicas (CCE32-190-3).
        /// </summary>
        Boolean validaRegimen32()
            {
            /// Validar si el emisor es personal moral o personal fisica
            _strErrorMetodo = "validaRegimen32";
            _strErrorCode = "CCE32-190";
            // Set once a matching catalog member is found. The count check allows a single regime,
            // so the loop body runs once and the flag needs no reset between iterations.
            Boolean val = false;
            try
                {
                // A null RegimenFiscal array throws on Length and gives CCE32-190-9109.
                if (cfd32.Emisor.RegimenFiscal.Length != 1)
                    {
                    _strResultado = "Modulo:Validar RegimenFiscal<br><br>Descripcion:<br>Solo se debe de registrar un elemento Hijo Regimen";
                    _strRechazoId = "CCE32-190-1";
                    return false;
                    }

                for (int i = 0; i <= (cfd32.Emisor.RegimenFiscal.Length - 1); i++)
                    {
                    Object value;
                    // A 12-character RFC selects the legal-person catalog; 13 characters and every
                    // other length select the natural-person catalog.
                    if (cfd32.Emisor.rfc.Length == 12)
                        {
                        // Validar si el ragimfiscal corresponde a personal moral
                        foreach (var enumValue in Enum.GetValues(typeof(Catalogos.c_PersonasMorales)))
                            {
                            value = enumValue;
                            // string.Equals is ordinal and case-sensitive, so the Regimen text
                            // must match a member name exactly.
                            if (value.ToString().Equals(cfd32.Emisor.RegimenFiscal[i].Regimen.ToString()))
                                {
                                val = true;
                                break;
                                }
                            }
                        if (!val)
                            {
                            _strResultado = "el regimen fiscal no corresponde al tipo de persona moral";
                            _strRechazoId = "CCE32-190-2";
                            return false;
                            }
                        }
                    else
                        {
                        // Validar si el ragimfiscal corresponde a personal fisica
                        foreach (var enumValue in Enum.GetValues(typeof(Catalogos.c_PersonasFisicas)))
                            {
                            value = enumValue;
                            if (value.ToString().Equals(cfd32.Emisor.RegimenFiscal[i].Regimen.ToString()))
                                {
                                val = true;
                                break;
                                }
                            }
                        if (!val)
                            {
                            _strResultado = "el regimen fiscal no corresponde al tipo de persona fisica";
                            _strRechazoId = "CCE32-190-3";
                            return false;
                            }
                        }
                    }
                }
            catch (Exception ex)
                {
                _strResultado = "Modulo:Valida Regimen<br><br>Descripcion:<br>" + ex.Message.ToString().Trim().Replace("'", " ").Replace("\"", "").Replace(System.Environment.NewLine, " ");
                _strRechazoId = "CCE32-190-9109";
                return false;
                }
            return true;
            }

        #endregion

        #region "Receptor"

        /// <summary>
        /// When the comprobante is not a traslado and MotivoTraslado is not Item02, the receptor
        /// rfc must be the fixed value XEXX010101000 (CCE32-200-1). A traslado, or MotivoTraslado
        /// Item02, skips that rule. In every case the receptor nombre must not be null
        /// (CCE32-200-2).
        /// </summary>
        Boolean validaReceptor32(ComercioExterior CCE11)
            {
            /// Si el tipoDeComprobante es diferente a Traslado y CCE11.MotivoTraslado es diferente de 02; entonces
            _strErrorMetodo = "validaReceptor32";
            _strErrorCode = "CCE32-200";
            try
                {
                // The non-short-circuit & evaluates both comparisons; both operands are plain enum
                // comparisons.
                if (cfd32.tipoDeComprobante != CfdiEltavo.Clases.Comprobante32.ComprobanteTipoDeComprobante.traslado & CCE11.MotivoTraslado != c_MotivoTraslado.Item02)
                    {
                    if (cfd32.Receptor.rfc.ToString() != "XEXX010101000")
                        {
                        _strResultado = "Modulo:Validar Receptor<br><br>Descripcion:<br>Cuando el valor del atributo tipoComprobante tiene un valor diferente a traslado y el atributo MotivoTraslado sea diferente a 02, el atributo rfc del nodo receptor debe de ser XEXX010101000";
                        _strRechazoId = "CCE32-200-1";
                        return false;
                        }
                    }

                // Unlike the rfc rule, this applies to every comprobante type.
                if (cfd32.Receptor.nombre == null)
                    {
                    _strResultado = "Modulo:Validar Receptor<br><br>Descripcion:<br>En el Elemento Receptor se debe de registrarse el atributo nombre";
                    _strRechazoId = "CCE32-200-2";
                    return false;
                    }
                }
            catch (Exception ex)
                {
                _strResultado = "Modulo:Valida Receptor<br><br>Descripcion:<br>" + ex.Message.ToString().Trim().Replace("'", " ").Replace("\"", "").Replace(System.Environment.NewLine, " ");
                _strRechazoId = "CCE32-200-9201";
                return false;
                }
            return true;
            }

        /// <summary>
        /// Every 3.2 receptor needs a Domicilio (CCE32-210-1). The SQL catalog lookups run only for
        /// a traslado with MotivoTraslado Item02 whose pais is MEX, in the same order as the
        /// emitter's address checks, with identifiers CCE32-210-2 to CCE32-210-6.
        /// </summary>
        Boolean validaReceptorDomicilio32(ComercioExterior CCE11)
            {
            _strErrorMetodo = "validaReceptorDomicilio32";
            _strErrorCode = "CCE32-210";
            DataTable dt = new DataTable();
            DataAccess Dda = new DataAccess();
            try
                {
                if (cfd32.Receptor.Domicilio == null)
                    {
                    _strResultado = "Modulo:Valida ReceptorDomicilio>Descripcion:<br>Si el comprobante es Versi&#243;n 3.2, deben existir el nodo Domicilio";
                    _strRechazoId = "CCE32-210-1";
                    return false;
                    }
                // Both conditions must hold. A traslado with any other MotivoTraslado gets no
                // catalog checks on the receptor's address.
                if (cfd32.tipoDeComprobante == CfdiEltavo.Clases.Comprobante32.ComprobanteTipoDeComprobante.traslado & CCE11.MotivoTraslado == c_MotivoTraslado.Item02)
                    {
                    if (cfd32.Receptor.Domicilio.pais == "MEX")
                        {
                        // Validar contra el catalogo del SAT -- pais estado
                        if (Dda.getEstado(_sqlConexion, cfd32.Receptor.Domicilio.estado.ToString(), cfd32.Receptor.Domicilio.pais.ToString(), ref dt))
                            {
                            if (dt.Rows.Count <= 0)
                                {
                                _strResultado = "Modulo:Validar ReceptorDomicilio<br><br>Descripcion:<br>El Estado debe contener un valor de catalogo, donde pais tenga valor MEX";
                                _strRechazoId = "CCE32-210-2";
                                return false;
                                }
                            }

                        // Validar contra el catalogo del SAT -- municipio
                        if (!string.IsNullOrEmpty(cfd32.Receptor.Domicilio.municipio.ToString()))
                            {
                            if (Dda.getMunicipio(_sqlConexion, cfd32.Receptor.Domicilio.municipio.ToString(), cfd32.Receptor.Domicilio.estado.ToString(), ref dt))
                                {
                                if (dt.Rows.Count <= 0)
                                    {
                                    _strResultado = "Modulo:Validar ReceptorDomicilio<br><br>Descripcion:<br>El Municipio debe contener un valor catalogo, donde estado debe ser igual a la clave registrada en el atributo estado";
                                    _strRechazoId = "CCE32-210-3";
                                    return false;
                                    }
                                }
                            }

                        // Validar contra el catalogo del SAT -- localidad
                        if (!string.IsNullOrEmpty(cfd32.Receptor.Domicilio.localidad.ToString()))
                            {
                            if (Dda.getLocalidad(_sqlConexion, cfd32.Receptor.Domicilio.localidad.ToString(), cfd32.Receptor.Domicilio.estado.ToString(), ref dt))
                                {
                                if (dt.Rows.Count <= 0)
                                    {
                                    _strResultado = "Modulo:Validar ReceptorDomicilio<br><br>Descripcion:<br>Localidad debe contener un valor de catalogo, donde estado debe ser igual a la clave registrada en el atributo estado";
                                    _strRechazoId = "CCE32-210-4";
                                    return false;
                                    }
                                }
                            }

                        // Validar contra el catalogo del SAT -- colonia
                        if (!string.IsNullOrEmpty(cfd32.Receptor.Domicilio.colonia.ToString()))
                            {
                            if (Dda.getColonia(_sqlConexion, cfd32.Receptor.Domicilio.colonia.ToString(), cfd32.Receptor.Domicilio.codigoPostal.ToString(), ref dt))
                                {
                                if (dt.Rows.Count <= 0)
                                    {
                                    _strResultado = "Modulo:Validar ReceptorDomicilio<br><br>Descripcion:<br>Colonia debe contener un valor de catalogo, Codigo Postal debe ser igual a la clave registrada en el atributo CodigoPostal";
                                    _strRechazoId = "CCE32-210-5";
                                    return false;
                                    }
                                }
                            }

                        // Validar contra el catalogo del SAT -- codigopostal
                        if (!string.IsNullOrEmpty(cfd32.Receptor.Domicilio.codigoPostal))
                            {
                            // The postal code must agree with the estado, municipio and localidad
                            // of the same receptor address.
                            if (Dda.getCp(_sqlConexion, cfd32.Receptor.Domicilio.codigoPostal.ToString(), cfd32.Receptor.Domicilio.estado.ToString(), cfd32.Receptor.Domicilio.municipio.ToString(), cfd32.Receptor.Domicilio.localidad.ToString(), ref dt))
                                {
                                if (dt.Rows.Count <= 0)
                                    {
                                    _strResultado = "Modulo:Validar ReceptorDomicilio<br><br>Descripcion:<br>Codigo Postal debe contener un valor de catalogo";
                                    _strRechazoId = "CCE32-210-6";
                                    return false;
                                    }
                                }
                            }
                        if (cfd32.Receptor.Domicilio.pais.ToString() != "ZZZ")
                            {
                            if (Dda.getEstado(_sqlConexion, cfd32.Receptor.Domicilio.estado.ToString(), cfd32.Receptor.Domicilio.pais.ToString(), ref dt))
                                {
                                if (dt.Rows.Count <= 0)
                                    {
                                    _strResultado = "Modulo:Validar ReceptorDomicilio<br><br>Descripcion:<br>El Estado debe contener un valor de catalogo, donde la columna c_Pais sea igual a la del atributo pais";
                                    _strRechazoId = "CCE32-210-6";
                                    return false;
                                    }
                                }
                            }
                        }
                    }
                }
            catch (Exception ex)
                {
                _strResultado = "Modulo:Valida ReceptorDomicilio<br><br>Descripcion:<br>" + ex.Message.ToString().Trim().Replace("'", " ").Replace("\"", "").Replace(System.Environment.NewLine, " ");
                _strRechazoId = "CCE32-210-9201";
                return false;
                }
            return true;
            }

        #endregion

        #region "Destinatario"

        /// <summary>
        /// Valida el codigo postal de los domicilios de los destinatarios cuando el pais es MEX
        /// </summary>
        /// <param name="CCE11"></param>
        /// <returns></returns>
        private bool validaDesDomicilioCP32(ComercioExterior CCE11)
            {
            // For each destination address with Pais MEX, queries getCp with the address's
            // CodigoPostal, Estado, Municipio and Localidad as they are, without ToString. It
            // rejects when the result has no rows (CCE32-220-1).
            _strErrorMetodo = "validaDesDomicilioCP";
            _strErrorCode = "CCE32-220";
            DataTable dt = new DataTable();
            DataAccess Dda = new DataAccess();
            try
                {
                // The null test on Destinatario sits in the loop condition, so a missing array
                // simply ends the loop. A Destinatario with a null Domicilio throws and gives
                // CCE32-220-9202.
                for (int i = 0; CCE11.Destinatario != null && i <= (CCE11.Destinatario.Length - 1); i++)
                    {
                    for (int x = 0; x <= (CCE11.Destinatario[i].Domicilio.Length - 1); x++)
                        {
                        if (CCE11.Destinatario[i].Domicilio[x].Pais == c_Pais.MEX)
                            {
                            // Validar contra el catalogo del SAT -- codigopostal
                            if (Dda.getCp(_sqlConexion, CCE11.Destinatario[i].Domicilio[x].CodigoPostal, CCE11.Destinatario[i].Domicilio[x].Estado, CCE11.Destinatario[i].Domicilio[x].Municipio, CCE11.Destinatario[i].Domicilio[x].Localidad, ref dt))
                                {
                                // The same row-count rule as the other DataAccess checks: a false
                                // return from getCp skips the test.
                                if (dt.Rows.Count <= 0)
                                    {
                                    _strResultado = "Modulo:Validar DestinatarioDom<br><br>Descripcion:<br>Codigo Postal debe contener un valor de catalogo";
                                    _strRechazoId = "CCE32-220-1";
                                    return false;
                                    }
                                }
                            }
                        }
                    }
                }
            catch (Exception ex)
                {
                // Although the message mentions ReceptorDomicilio, ErrorMetodo and RechazoId
                // CCE32-220-9202 identify this destination check.
                _strResultado = "Modulo:Valida ReceptorDomicilio<br><br>Descripcion:<br>" + ex.Message.ToString().Trim().Replace("'", " ").Replace("\"", "").Replace(System.Environment.NewLine, " ");
                _strRechazoId = "CCE32-220-9202";
                return false;
                }
            return true;
            }

        #endregion

        #endregion
        }
    }
