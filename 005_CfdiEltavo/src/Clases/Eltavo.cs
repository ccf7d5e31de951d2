/***************************************************************************************
Eltavo es el proyecto principal que vota un resultado de la validacion de un comprobante
fiscal 
*****************************************************************************************/

using System;
using System.Threading;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Data;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Collections.Generic;
using System.Xml;
using System.Xml.Schema;
using System.Xml.XPath;
using System.Xml.Xsl;
using System.Xml.Serialization;
using CfdiEltavo.Clases.Comprobante33;

namespace CfdiEltavo.Clases
{
    /// <summary>
    /// Validates one fiscal voucher held as an XmlDocument. Comprobante_Validar reads the version
    /// attribute, deserializes the document into the matching Comprobante type and copies header
    /// and timbre values into private fields. ValidarCFDI then runs the enabled checks in a fixed
    /// order and returns at the first failure. Every check reports through the same fields:
    /// _strResultado carries the message, _strRechazoId a code-n id, _strErrorCode and
    /// _strErrorMetodo the check last entered, and row 2 of _strArrValidacion a pass or fail cell.
    /// Compiled schemas and XSLT transforms are kept in static dictionaries that all instances
    /// share.
    /// </summary>
    public class Eltavo : IDisposable
    {
        #region Variables Privadas

        /// <summary>
        /// Holds the deserialized voucher. Comprobante_Validar fills only the member that matches
        /// the version it read (comprobante20, comprobante22, comprobante30, comprobante32 or
        /// comprobante33), so every later step branches on _strversion before it touches one of
        /// them. Reset replaces it with a new CFDI.
        /// </summary>
        private CFDI cfdi = new CFDI();
        private Funciones f = new Funciones();
        /// <summary>
        /// Runs the version 3.3 rules near the end of ValidarCFDI. It is handed cfdi and the
        /// certifying provider RFC just before ValidarCfd33, and on failure its result, codes and
        /// method are copied back into this class's output fields. Reset disposes it.
        /// </summary>
        private Clases.Comprobante33.ValidacionesCfdi33 cfd33 = new Clases.Comprobante33.ValidacionesCfdi33();

        #region Variables Reader
        /// <summary>
        /// Created in Comprobante_Validar over the UTF-8 copy of the document and consumed by the
        /// XmlSerializer held in Reader, which is rebuilt for the version found; Reset drops both
        /// references.
        /// </summary>
        private XmlTextReader xmlReader;
        private XmlSerializer Reader;
        /// <summary>
        /// Replaced by Comprobante_Validar with a stream over the document's UTF-8 bytes; Reset
        /// disposes whichever stream the field holds at that point.
        /// </summary>
        System.IO.MemoryStream ms = new System.IO.MemoryStream();
        #endregion

        #region Variables Generales de Entrada
        /// <summary>
        /// Input document. Its root element must carry a version or Version attribute before
        /// Comprobante_Validar runs. Reset sets the field to null, so a later call on the same
        /// instance needs Xml assigned again first.
        /// </summary>
        private XmlDocument _xml = new XmlDocument();
        /// <summary>
        /// Compiled schema sets keyed by version string ("2.0", "2.2", "3.0", "3.2", "3.3"). The
        /// field is static, so an entry serves every instance for the life of the process. The
        /// first set loaded for a version stays in use, so changing PathEsquema afterwards does not
        /// reload it. Writers take a lock on this dictionary.
        /// </summary>
        private static Dictionary<string, XmlSchemaSet> dicXsd = new Dictionary<string, XmlSchemaSet>();
        /// <summary>
        /// Compiled transforms that produce the cadena original, keyed by version like dicXsd and
        /// filled by generaCo and generaCadenaOriginal. The stylesheet path is read only the first
        /// time a version is needed. Writers to this dictionary take the lock on dicXsd.
        /// </summary>
        private static Dictionary<string, XslCompiledTransform> dicXslt = new Dictionary<string, XslCompiledTransform>();
        /// <summary>
        /// Appended to the success text in Resultado and exposed through VersionDll.
        /// </summary>
        private String _strVersionDll = "V1.2019.02.28";
        private String _strLicencia = String.Empty;
        private String _strAppId = String.Empty;
        /// <summary>
        /// Comma-separated list read by validaEmisor. An empty string turns that filter off, so any
        /// emitter RFC passes.
        /// </summary>
        private String _strFiltroRfcE = String.Empty;
        /// <summary>
        /// Same format, read by validaReceptor. Entries are trimmed and compared case-insensitively
        /// with the receptor RFC, and an empty string lets any receptor pass.
        /// </summary>
        private String _strFiltroRfcR = String.Empty;
        /// <summary>
        /// Both folder paths must exist for ValidaRutaArchivos. Each is joined directly to a
        /// relative file name such as 2017\cfdv33.xsd, so it must end with a directory separator.
        /// </summary>
        private string _strPathEsquema = String.Empty;
        private string _strPathEstilos = String.Empty;
        #endregion

        #region Variables Generales de Salida
        /// <summary>
        /// Message returned by Resultado. Each check overwrites it as it runs, so after a failure
        /// it holds the message of the failing check. Several messages contain HTML line breaks.
        /// </summary>
        private String _strResultado = String.Empty;
        /// <summary>
        /// "1" after a full pass and "2" when ValidarCFDI fails. It stays empty when reading the
        /// document throws or the version is not recognised.
        /// </summary>
        private String _strEstatusId = String.Empty;
        private String _strRechazoId = String.Empty;
        private String _strCO = String.Empty;
        private String _strversion = String.Empty;
        private String _strQr = String.Empty;
        /// <summary>
        /// Table of 3 rows by 14 columns built by ArregloValidaciones. Row 0 numbers the steps, row
        /// 1 names them, and row 2 holds "-1" for not run, "0" for failed and "1" for passed.
        /// </summary>
        private String[,] _strArrValidacion;

        #endregion

        #region Variables Datos XML
        /// <summary>
        /// Connection string and timeout are passed unchanged to every DataAccess call: the
        /// duplicate search, folios, certificates and the payment method catalogue.
        /// </summary>
        private String _strSqlConexion = String.Empty;
        private String _strSqlTimeout = String.Empty;
        private String _strRfcE = String.Empty;
        private String _strRfcR = String.Empty;
        private String _strSerie = String.Empty;
        private String _strFolio = String.Empty;
        /// <summary>
        /// Voucher date read by validaFecha, the certificate validity window, the complement date
        /// rules in AgregaNS, the payment method cutoff and the hash choice in validaSello.
        /// </summary>
        private DateTime _dtimeFecha;
        private string _strMetodoPago = String.Empty;
        private String _strFormaPago = String.Empty;
        private String _strCertificado = String.Empty;
        private String _strSello = String.Empty;
        private String _strTotal = string.Empty;
        /// <summary>
        /// Approval number and year are filled only for versions 2.0 and 2.2. validaFolios, which
        /// runs only for those versions, matches them against the folio rows.
        /// </summary>
        private String _strNoAp = String.Empty;
        private String _strAnioAp = String.Empty;
        private String _strNoCer = String.Empty;
        private String _strDbError = String.Empty;
        private String _strErrorCode = String.Empty;
        private String _strErrorMetodo = String.Empty;
        /// <summary>
        /// Set by validaSello to the name of the hash used to verify Sello: SHA256, SHA1 or MD5.
        /// </summary>
        private String _strTipoEncriptacion = string.Empty;
        private string _strTipoCambio = string.Empty;
        private string _strMoneda = string.Empty;
        private string _strSubTotal = string.Empty;
        private string _strNombreE = string.Empty;
        private string _strNombreR = string.Empty;
        private string _strTipoComprobante = string.Empty;
        private string _strXmlAddenda = string.Empty;
        private string _strUuid = string.Empty;
        private string _strSelloCfd = string.Empty;
        private string _strNoCerSat = string.Empty;
        private string _strSelloSat = string.Empty;
        private string _strVersionTFD = string.Empty;
        private string _strLeyenda = string.Empty;
        private string _strRfcProvCertif = string.Empty;
        private DateTime _dtimeFechaTimbrado;
        /// <summary>
        /// Collects the concept, subtotal and total mismatch lines that ValidacionAritmetica32
        /// writes for 3.2 vouchers. It stays empty when every figure matched.
        /// </summary>
        private string _strErrorValAritmetica = string.Empty;
        private string _strRfcGenerico = string.Empty;
        /// <summary>
        /// RFC sent to the licence and credit services. validaLicencia picks it from TCredito, so
        /// validaCreditos and ActualizaCreditos rely on that call having run first.
        /// </summary>
        private string _strRfcWS = string.Empty;
        private string _strTotalImpTraslados = string.Empty;
        private string _strTotalImpRetenidos = string.Empty;
        private string _strXmlConceptos = string.Empty;
        private string _strXmlImpuestos = string.Empty;
        private string _strDescuento = string.Empty;
        private string _strComplemento = string.Empty;
        private string _strPathCatalogos = string.Empty;
        private string[] _strIndiceNomina33;
        private string _strVersionNomina = String.Empty;
        private string _strVersionEcc = String.Empty;
        private string _strVersionCCE = String.Empty;
        private string _strVersionConsumoCombustibles = String.Empty;
        private string _strVersionINE = String.Empty;
        private string _strVersionCRP = String.Empty;
        private string _strCURP = String.Empty;
        /// <summary>
        /// Each non-empty entry in these arrays is read as two comma-separated numbers: a position
        /// in comprobante33.Complemento and a position in that element's Any array. For example,
        /// "1,0" selects Complemento[1].Any[0]. ValidaNomina uses only the first number and finds
        /// the Nomina node by local name.
        /// </summary>
        private string[] _strIndiceCCE33;
        private string[] _strIndicePagos33;
        private string[] _strIndiceEcc33;
        private string[] _strIndiceINE33;
        /// <summary>
        /// Set to "No consultado" when validaListaNegra starts and replaced by the service's status
        /// once the service answers. It stays empty if the blacklist check is switched off.
        /// </summary>
        private string _strEstatusListasNegras = String.Empty;
        private ListasNegras _registroListasNegras;
        /// <summary>
        /// Static token for the blacklist service and the time it was obtained, shared by every
        /// instance. validaListaNegra reuses the token until TiempoToken minutes have passed since
        /// that time.
        /// </summary>
        private static string _strTokenListasNegras = String.Empty;
        private static DateTime _dtimeTokenListasNegras = DateTime.MinValue;


        #endregion

        #region Variables de Validacion
        /// <summary>
        /// Caller switches for the optional checks, all true by default. ValidarCFDI skips a check
        /// whose switch is false and leaves its status cell at -1.
        /// </summary>
        private bool _boolValidaDuplicados = true;
        private bool _boolValidaReceptor = true;
        private bool _boolValidaEmisor = true;
        private bool _boolValidaFolios = true;
        private bool _boolValidaCertificados = true;
        /// <summary>
        /// Also rewritten by validaWsSat. A vigente or cancelado answer sets it to false, and an
        /// exception sets it to true. ValidarCFDI reads it again right after that call to choose
        /// which certificate check runs.
        /// </summary>
        private bool _boolValidaWsSat = true;
        private bool _boolValidaListaNegraSat = true;
        /// <summary>
        /// True for versions 3.0, 3.2 and 3.3. It switches the duplicate search to the UUID, makes
        /// validarXsd require exactly one timbre, and makes removeNameSpace declare the cfdi
        /// namespace on the root.
        /// </summary>
        private bool _boolCfdi = false;
        /// <summary>
        /// Set when the certificate subject has no OU entry and the voucher date is not before the
        /// FIEL cutoff. When set, validaCertificado and the OU test in validaSello are skipped.
        /// </summary>
        private bool _boolFiel = false;
        /// <summary>
        /// Set by validaIntegridadCertificado when the certificate RFC field or the emitter RFC is
        /// the SAT RFC literal. Together with _boolPCECFDI, it skips the certificate database
        /// lookup and the comparison of noCertificado with noCertificadoSAT.
        /// </summary>
        private bool _boolRFCEmisorSAT = false;
        /// <summary>
        /// Set only for 3.3, when the certificate RFC field does not contain the emitter RFC but
        /// does contain a name from Catalogos.c_PCECFDI.
        /// </summary>
        private bool _boolPCECFDI = false;
        /// <summary>
        /// Set by validaWsSat and validaVigenciaSat. When the web service check is off or has
        /// answered vigente, ValidarCFDI runs validaIntegridadCertificado only if this flag is
        /// true.
        /// </summary>
        private bool _boolVigente = false;
        private bool _boolMetodoPago = true;
        /// <summary>
        /// The validation reader, its settings and the error buffer are fields because
        /// validationCallback reads the reader's position and appends to xsdSbRes while validarXsd
        /// is looping. Reset clears all three.
        /// </summary>
        private XmlReader readerXsd = null;
        private XmlReaderSettings settings = null;
        private StringBuilder xsdSbRes;
        private string xsdElement = String.Empty;
        /// <summary>
        /// Element name last seen at each depth. While the reader sits at depth d, entries 0 to d-1
        /// name the current node's ancestors, and validationCallback joins them into the path it
        /// reports for each error.
        /// </summary>
        private string[] xsdLevel = new string[10];
        /// <summary>
        /// validarXsd requires this value to be exactly 1 for versions 3.x; a value above or below
        /// 1 rejects the voucher with 1801-1.
        /// </summary>
        private int _intContadorTFD = 0;
        /// <summary>
        /// Positions in comprobante32.Complemento.Any for ComercioExterior and Nomina, read by the
        /// 3.2 branches of the complement validators.
        /// </summary>
        private int _intIndiceCCE = 0;
        private int _intIndiceNomina = 0;
        #endregion

        #region Variables Creditos
        /// <summary>
        /// Tolerance that ValidacionAritmetica32 applies on both sides. With 0.50, a concept
        /// computed as 21.00 accepts any importe from 20.50 to 21.50. It starts at 0, so by default
        /// only exact figures match.
        /// </summary>
        private Decimal _intRangoValArit = 0;
        /// <summary>
        /// Filled by validaCreditos from the strings the service returns. A value that does not
        /// parse stays 0, and CreditoDisponible is computed only when the final and current values
        /// are both above 0.
        /// </summary>
        private int _intCreditoActual = 0;
        private int _intCreditoInicio = 0;
        private int _intCreditoFinal = 0;
        private int _intCreditoDisponible = 0;
        #endregion


        /// <summary>
        /// Defaults to R, so unless the caller sets it, the licence and credit calls use the
        /// receptor RFC.
        /// </summary>
        private Catalogos.c_TipoCredito _strTipoCredito = Catalogos.c_TipoCredito.R;

        #region Variables de complementos
        /// <summary>
        /// AgregaNS sets one of these flags for each complement name it finds, and removeNameSpace
        /// reads them to decide which namespace declarations go on the root element. Reset does not
        /// clear them.
        /// </summary>
        Boolean _boolComplementoTfd= false;
        Boolean _boolComplementoEcc= false;
        Boolean _boolComplementoEcc11= false;
        Boolean _boolComplementoEcc12 = false;
        Boolean _boolComplementoDonat= false;
        Boolean _boolComplementoDivisas= false;
        Boolean _boolComplementoImplocal= false;
        Boolean _boolComplementoLeyendas= false;
        Boolean _boolComplementoPfic= false;
        Boolean _boolComplementoTuristaPE= false;
        Boolean _boolComplementoSpei= false;
        Boolean _boolComplementoDetallista= false;
        Boolean _boolComplementoRegFiscal= false;
        Boolean _boolComplementoNomina = false;
        Boolean _boolComplementoNomina12 = false;
        Boolean _boolComplementoPagoEspecie = false;
        Boolean _boolComplementoValesDespensa  =false;
        Boolean _boolComplementoConsumoCombustibles=false;
        Boolean _boolComplementoConsumoCombustibles11 = false;
        Boolean _boolComplementoAerolineas= false;
        Boolean _boolComplementoNotarios  =false;
        Boolean _boolComplementoVehiculoUsado=false;
        Boolean _boolComplementoservicioparcialconstruccion = false;
        Boolean _boolComplementocertificadodestruccion = false;
        Boolean _boolComplementorenovacionysustitucionvehiculos = false;
        Boolean _boolComplementoTerceros=false;
        Boolean _boolComplementoVehiculos= false;
        Boolean _boolComplementoIedu= false;
        Boolean _boolComplementoAieps= false;
        Boolean _boolComplementoINE = false;
        Boolean _boolComplementoCCE = false;
        Boolean _boolComplementoCCE11 = false;
        Boolean _boolComplementoObras = false;
        Boolean _boolComplementoRecPagos = false;
        #endregion

        #endregion

        #region Properties
        /// <summary>
        /// Propiedad pública para poder establecer el XMLDocument (Entrada de datos)
        /// </summary>
        public XmlDocument Xml
        {
            get { return _xml; }
            // Assign before calling Comprobante_Validar. That call ends by disposing the instance,
            // which sets this field back to null.
            set { _xml = value; }
        }

        /// <summary>
        /// Propiedad pública para poder establecer bit de licenciamiento (Entrada de datos)
        /// </summary>
        public String Licencia
        {
            get { return _strLicencia; }
            // Sent to the licence service, and again to the credit update.
            set { _strLicencia = value; }
        }

        /// <summary>
        /// Propiedad pública para poder establecer la clave de la aplicacion (Entrada de datos)
        /// </summary>
        public String AppId
        {
            get { return _strAppId; }
            // Sent with the licence and credit calls. An AppId whose "Item"-prefixed form names a
            // member of Catalogos.c_AppConsumoLibre skips both credit checks.
            set { _strAppId = value; }
        }

        /// <summary>
        /// Propiedad pública para poder establecer los Rfc que se pueden manejar (Entrada de datos)
        /// </summary>
        public String FiltrorfcEmisor
        {
            get { return _strFiltroRfcE; }
            set { _strFiltroRfcE = value; }
        }

        /// <summary>
        /// Propiedad pública para poder establecer los Rfc que se pueden manejar (Entrada de datos)
        /// </summary>
        public String FiltrorfcReceptor
        {
            get { return _strFiltroRfcR; }
            set { _strFiltroRfcR = value; }
        }

        /// <summary>
        /// Propiedad pública para poder establecer el metodo de validación: Validar Duplicados (Entrada de datos)
        /// </summary>
        public bool ValidaDuplicados
        {
            get { return _boolValidaDuplicados; }
            set { _boolValidaDuplicados = value; }
        }

        /// <summary>
        /// Propiedad pública para poder establecer el metodo de validación:  validar Receptor (Entrada de datos)
        /// </summary>
        public bool ValidaReceptor
        {
            get { return _boolValidaReceptor; }
            set { _boolValidaReceptor = value; }
        }

        /// <summary>
        /// Propiedad pública para poder establecer el metodo de validación:  validar Emisor (Entrada de datos)
        /// </summary>
        public bool ValidaEmisor
        {
            get { return _boolValidaEmisor; }
            set { _boolValidaEmisor = value; }
        }

        /// <summary>
        ///  Propiedad pública para poder establecer el metodo de validación: Validacion Folios (Entrada de datos)
        /// </summary>
        public bool ValidaFolios
        {
            get { return _boolValidaFolios; }
            set { _boolValidaFolios = value; }
        }

        /// <summary>
        /// Propiedad pública para poder establecer el metodo de validación: Validacion del Certificado (Entrada de datos)
        /// </summary>
        public bool ValidaCertificados
        {
            get { return _boolValidaCertificados; }
            set { _boolValidaCertificados = value; }
        }

        /// <summary>
        /// Propiedad pública para poder establecer el metodo de validación: Validacion Web Services SAT (Entrada de datos)
        /// </summary>
        public bool ValidaWsSat
        {
            get { return _boolValidaWsSat; }
            set { _boolValidaWsSat = value; }
        }

        /// <summary>
        /// Propiedad pública para poder establecer el metodo de validación: validación de las listas negras del SAT (Entrada de datos)
        /// </summary>
        public bool ValidaListaNegraSat
        {
            get { return _boolValidaListaNegraSat; }
            set { _boolValidaListaNegraSat = value; }
        }

        /// <summary>
        /// Propiedad pública para poder establecer el metodo de validación: Validacion del Metodo de Pago (Entrada de datos)
        /// </summary>
        public bool ValidaMetodoPago
        {
            get { return _boolMetodoPago; }
            set { _boolMetodoPago = value; }
        }

        /// <summary>
        /// Propiedad pública para poder establecer el path del esquema (Entrada de datos)
        /// </summary>
        public String PathEsquema
        {
            get { return _strPathEsquema; }
            // Must exist and end with a separator. Schema files are loaded only the first time
            // each version is validated in the process.
            set { _strPathEsquema = value; }
        }

        /// <summary>
        /// Propiedad pública para poder establecer el path de los estilos (Entrada de datos)
        /// </summary>
        public String PathEstilos
        {
            get { return _strPathEstilos; }
            // Same rules apply to the XSLT folder read by generaCo. A transform already cached for
            // a version is not reloaded from a new path.
            set { _strPathEstilos = value; }
        }

        /// <summary>
        /// Propiedad pública para poder establecer el Connection string sql de la base de datos que lee los folios y certificados(Entrada de datos)
        /// </summary>
        public String SqlConexion
        {
            get { return _strSqlConexion; }
            set { _strSqlConexion = value; }
        }

        /// <summary>
        /// Propiedad pública para poder establecer el timeout de la conexion sql (Entrada de datos)
        /// </summary>
        public String SqlTimeout
        {
            get { return _strSqlTimeout; }
            set { _strSqlTimeout = value; }
        }

        /// <summary>
        /// Propiedad pública para poder establecer el rango de validación Dbl Factura default 1 (Entrada de datos)
        /// </summary>
        public Decimal RangoValidacion
        {
            get { return _intRangoValArit; }
            // Width of the window that ValidacionAritmetica32 allows on concept and subtotal
            // figures; the total is still compared exactly.
            set { _intRangoValArit = value; }
        }

        /// <summary>
        /// Propiedad pública para poder establecer el tipo de de credito para WS (Entrada de datos)
        /// </summary>
        public Catalogos.c_TipoCredito TCredito
        {
            get { return _strTipoCredito; }
            // E uses the emitter RFC, R the receptor RFC, and G requires RfcGenerico.
            // validaLicencia applies the choice.
            set { _strTipoCredito = value; }
        }

        /// <summary>
        /// Propiedad pública para poder establecer el path de los catalogos (Entrada de datos)
        /// </summary>
        public String PathCatalogos
        {
            get { return _strPathCatalogos; }
            // The Comercio Exterior validators overwrite this value with the Catalogos folder
            // under the application base directory before using it.
            set { _strPathCatalogos = value; }
        }
        #endregion

        #region Properties de Salida
        /// <summary>
        /// Propiedad pública para poder Obtener el error Code y no Rechazado (Salida de datos)
        /// </summary>
        public String ErrorMetodo
        {
            // Cleared together with ErrorCode after a full pass; otherwise it names the last check
            // entered.
            get { return _strErrorMetodo; }
        }

        /// <summary>
        /// Propiedad pública para poder Obtener la Cadena Original (Salida de datos)
        /// </summary>
        public String CadenaOriginal
        {
            get { return _strCO; }
        }

        /// <summary>
        /// Propiedad pública para poder Obtener el Resultado del CODE Resultado (Salida de datos)
        /// </summary>
        public String Resultado
        {
            // May contain HTML line breaks. On success it starts with "Comprobante Valido"
            // followed by the library version.
            get { return _strResultado; }
        }

        /// <summary>
        ///  Propiedad pública para poder Obtener la versión del Comprobante
        /// </summary>
        public String Version
        {
            get { return _strversion; }
            // Comprobante_Validar overwrites this with the document's version attribute, so a
            // value set before the call has no effect.
            set { _strversion = value; }
        }

        /// <summary>
        /// Propiedad pública para poder Obtener el valor del CODE-BIDIMENCIONAL-QR (salida de Datos)
        /// </summary>
        public String QR
        {
            // Built on success and also when ValidarCFDI fails. validaWsSat builds it too, before
            // querying the SAT service.
            get { return _strQr; }
        }

        /// <summary>
        /// Propiedad pública para poder Obtener el valor de la versión de la dll (salida de Datos)
        /// </summary>
        public String VersionDll
        {
            get { return _strVersionDll; }
        }
        
        /// <summary>
        /// Propiedad pública para poder Obtener el valor del EstatusId (Estatus Id) (salida de datos)
        /// </summary>
        public String EstatusId
        {
            get { return _strEstatusId; }
        }

        /// <summary>
        /// Propiedad pública para poder Obtener el valor del RechazoId (RechazoId) (salida de datos)
        /// </summary>
        public String RechazoId
        {
            // "0" after a full pass; otherwise the last code-n id that any check set.
            get { return _strRechazoId; }
        }

        /// <summary>
        /// Propiedad pública para poder Obtener el valor de fecha (Fecha) (salida de datos)
        /// </summary>
        public DateTime Fecha
        {
            get { return _dtimeFecha; }
        }
        
        /// <summary>
        /// Propiedad pública para poder Obtener el valor del tipo de encriptacion (TipoEncriptacion) (salida de datos)
        /// </summary>
        public String TipoEncriptacion
        {
            // Empty unless validaSello has run.
            get { return _strTipoEncriptacion; }
        }

        /// <summary>
        /// Propiedad pública para poder Obtener el valor del Sello (Sello) (salida de datos)
        /// </summary>
        public String Sello
        {
            get { return _strSello; }
        }
        
        /// <summary>
        /// Propiedad pública para poder Obtener el valor del Rfc Emisor(RfcEmisor) (salida de datos)
        /// </summary>
        public String RfcEmisor
        {
            get { return _strRfcE; }
        }
        
        /// <summary>
        /// Propiedad pública para poder Obtener el valor del Rfc Receptor(RfcReceptor) (salida de datos)
        /// </summary>
        public String RfcReceptor
        {
            get { return _strRfcR; }
        }
        
        /// <summary>
        /// Propiedad pública para poder Obtener el valor del Serie (Serie) (salida de datos)
        /// </summary>
        public String Serie
        {
            get { return _strSerie; }
        }
        
        /// <summary>
        /// Propiedad pública para poder Obtener el valor del Folio (Folio) (salida de datos)
        /// </summary>
        public String Folio
        {
            get { return _strFolio; }
        }
        
        /// <summary>
        /// Propiedad pública para poder Obtener el valor del Metodo de Pago (MetodoPago) (salida de datos)
        /// </summary>
        public String MetodoPago
        {
            get { return _strMetodoPago; }
        }

        /// <summary>
        /// Propiedad pública para poder Obtener el valor del Numero de Certificado (NoCertificado) (salida de datos)
        /// </summary>
        public String NoCertificado
        {
            get { return _strNoCer; }
        }

        /// <summary>
        /// Propiedad pública para poder Obtener el valor del Tipo de Cambio (TipoCambio) (salida de datos)
        /// </summary>
        public String TipoCambio
        {
            get { return _strTipoCambio; }
        }
    
        /// <summary>
        /// Propiedad pública para poder Obtener el valor del Moneda (Moneda) (salida de datos)
        /// </summary>
        public String Moneda
        {
            get { return _strMoneda; }
        }
 
        /// <summary>
        /// Propiedad pública para poder Obtener el valor del Total (Total) (salida de datos)
        /// </summary>
        public String Total
        {
            get { return _strTotal; }
        }
        
        /// <summary>
        /// Propiedad pública para poder Obtener el valor del SubTotal (SubTotal) (salida de datos)
        /// </summary>
        public String SubTotal
        {
            get { return _strSubTotal; }
        }
        
        /// <summary>
        /// Propiedad pública para poder Obtener el valor del Nombre del Emisor (NombreEmisor) (salida de datos)
        /// </summary>
        public String NombreEmisor
        {
            get { return _strNombreE; }
        }
        
        /// <summary>
        /// Propiedad pública para poder Obtener el valor del Nombre  del Receptor (NombreReceptor) (salida de datos)
        /// </summary>
        public String NombreReceptor
        {
            get { return _strNombreR; }
        }
        
        /// <summary>
        /// Propiedad pública para poder Obtener el valor del Tipo de Comprobante (TipoComprobante) (salida de datos)
        /// </summary>
        public String TipoComprobante
        {
            get { return _strTipoComprobante; }
        }
        
        /// <summary>
        /// Propiedad pública para poder Obtener el valor del Xml de Addenda (XmlAddenda) (salida de datos)
        /// </summary>
        public String XmlAddenda
        {
            get { return _strXmlAddenda; }
        }
 
        /// <summary>
        /// Propiedad pública para poder Obtener el valor del Error Code (ErrorCode) (salida de datos)
        /// </summary>
        public String ErrorCode
        {
            // Set to a check's own code when that check starts, and to a code in the 9000 range
            // when it throws. Cleared after a full pass.
            get { return _strErrorCode; }
        }
       
        /// <summary>
        /// Propiedad pública para poder obtener el valor del error al validar el importe contra los conceptos (ErrorValAritmetica)(salida de datos)
        /// </summary>
        public string ErrorValAritmetica
        {
            // Filled only for 3.2 vouchers.
            get { return _strErrorValAritmetica; }
        }

        /// <summary>
        /// Propiedad pública para el rfc generico (RfcGenerico)(entrada de datos)
        /// </summary>
        public String RfcGenerico
        {
            get { return _strRfcGenerico; }
            // Required when TCredito is G. If it is empty, validaLicencia fails with 401-1 before
            // calling the licence service.
            set { _strRfcGenerico = value; }
        }
     

        public string TotalImpTraslados
        {
            get { return _strTotalImpTraslados; }
        }


        public string TotalImpRetenidos
        {
            get { return _strTotalImpRetenidos; }
        }

        public string Descuento
        {
            get { return _strDescuento; }
        }

        public string Certificado
        {
            get { return _strCertificado; }
        }

        public string Complemento
        {
            get { return _strComplemento; }
        }

        #region CFD 3.3

        /// <summary>
        /// Propiedad de clase para obtner el valor del UUID del nodo tfd
        /// </summary>
        public String Uuid
        {
            // Empty for versions 2.0 and 2.2, which carry no timbre.
            get { return _strUuid; }
        }

        /// <summary>
        /// Propiedad de clase para obtner el valor de la Fecha de Timbrado, del nodo tfd
        /// </summary>
        public DateTime FechaTimbrado
        {
            get { return _dtimeFechaTimbrado; }
            // For 3.2 and 3.3, keeps its default value when the timbre returns no FechaTimbrado.
            set { _dtimeFechaTimbrado = value; }
        }

        /// <summary>
        /// Propiedad de clase para obtner el valor del SELLO del CFD del nodo tfd
        /// </summary>
        public String SelloCfd
        {
            get { return _strSelloCfd; }
            set { _strSelloCfd = value; }
        }

        /// <summary>
        /// Propiedad de clase para obtner el valor del No Certificado del SAT, del nodo tfd
        /// </summary>
        public String NoCertificadoSat
        {
            get { return _strNoCerSat; }
            set { _strNoCerSat = value; }
        }

        /// <summary>
        /// Propiedad de clase para obtner el valor del SELLO del TFD del nodo tfd
        /// </summary>
        public String SelloSat
        {
            get { return _strSelloSat; }
            set { _strSelloSat = value; }
        }

        /// <summary>
        /// Propiedad de clase para obtner el valor del VERSION del TFD del nodo tfd
        /// </summary>
        public String VersionTFD
        {
            get { return _strVersionTFD; }
        }

        /// <summary>
        /// Propiedad de clase para obtner el valor del RFCPROVCert del nodo tfd
        /// </summary>
        public String RfcProvCertif
        {
            get { return _strRfcProvCertif; }
        }
        /// <summary>
        /// Propiedad pública para poder Obtener el valor de la Leyenda del Sello Digital del SAT (salida de Datos)
        /// </summary>
        public String Leyenda
        {
            get { return _strLeyenda; }
        }


        #endregion

        public string XmlConceptos
        {
            get { return _strXmlConceptos; }
        }

        public string XmlImpuestos
        {
            get { return _strXmlImpuestos; }
        }
        #endregion

        public String[,] ArrValidacion
        {
            // Null until Comprobante_Validar has called ArregloValidaciones.
            get { return _strArrValidacion; }
        }

        public int CreditoActual
        {
            get { return _intCreditoActual; }
        }

        public int CreditoInicio
        {
            get { return _intCreditoInicio; }
        }

        public int CreditoFinal
        {
            get { return _intCreditoFinal; }
        }


        public int CreditoDisponible
        {
            // Final credits minus current credits, computed only when both are above 0; otherwise
            // it keeps its previous value, which is 0 on a new instance.
            get { return _intCreditoDisponible; }
        }

        public string FormaPago
        {
            get { return _strFormaPago; }
        }

        /// <summary>
        /// Propiedad pública para poder Obtener el estatus del contribuyente en las listas negras del SAT (Salida de datos)
        /// </summary>
        public string EstatusListasNegras
        {
            // Empty when the blacklist check is switched off, "No consultado" when the service
            // could not be queried, and the service's status otherwise.
            get { return _strEstatusListasNegras; }
        }

        /// <summary>
        /// Propiedad pública para poder Obtener el registro del contribuyente en las listas negras del SAT; null si no aparece (Salida de datos)
        /// </summary>
        public ListasNegras RegistroListasNegras
        {
            get { return _registroListasNegras; }
        }
        #region Metodos


        #region Metodos Principales para Validar
        /// <summary>
        /// Runs the whole validation. It sets the thread culture, reads the version, fills the
        /// output fields from the deserialized voucher, runs ValidarCFDI, then sets EstatusId,
        /// RechazoId and QR. It returns true only when every enabled check passes. Any exception
        /// while reading ends in the outer catch with ErrorCode 9001. The finally block always
        /// calls Dispose, so the document and readers are released after success as well, while the
        /// output properties stay readable.
        /// </summary>
        [System.Reflection.ObfuscationAttribute(Exclude = false)]
        public Boolean Comprobante_Validar()
        {
            // The culture is set on the calling thread and is not restored afterwards. Under
            // es-MX, the day-first date strings in the checks parse as day/month. The separators
            // set below fix decimal text such as 1234.50 for both ToString and Parse.
            Thread.CurrentThread.CurrentCulture = new CultureInfo("es-MX");
            Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyDecimalSeparator = ".";
            Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyGroupSeparator = ",";
            Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator = ".";
            Thread.CurrentThread.CurrentCulture.NumberFormat.NumberGroupSeparator = ",";
            // Becomes false on an unknown version, a failed ValidarCFDI or an exception, and is
            // the method's return value.
            Boolean boolFlag = true;
            try
            {
                #region Catch de los Datos del Xml
                // Every method writes its own code and name here on entry, so if an exception
                // escapes later the caller can still see which step was running. Code 101 covers
                // reading the document.
                _strErrorCode = "101";
                _strErrorMetodo = "Comprobante_Validar";

                // Versions before 3.3 spell the attribute in lower case and 3.3 capitalises it. If
                // neither is present, GetNamedItem returns null, .Value throws, and the catch
                // reports 9001.
                if (_xml.DocumentElement.Attributes.GetNamedItem("version") != null)
                {
                    _strversion = _xml.DocumentElement.Attributes.GetNamedItem("version").Value;
                }
                else
                {
                    _strversion = _xml.DocumentElement.Attributes.GetNamedItem("Version").Value;
                }

                // The status table is built before deserialization, so ArrValidacion exists even
                // when reading fails. All of its status cells start at -1.
                ArregloValidaciones();

                // The serializer reads from a fresh UTF-8 copy of the document's InnerXml, not
                // from _xml itself, so the loaded document is left untouched.
                ms = new System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(_xml.InnerXml));
                xmlReader = new XmlTextReader(ms);
                // With no resolver, the reader does not fetch any external DTD or entity the
                // document refers to.
                xmlReader.XmlResolver = null;

                // These prefixes are used only by the SelectSingleNode calls below: cfdi for the
                // version 3 namespace and ns for the version 2 namespace. XPath matches by
                // namespace URI, so the prefixes the document itself uses do not matter.
                XmlNamespaceManager namespaces = new XmlNamespaceManager(_xml.NameTable);
                namespaces.AddNamespace("cfdi", "http://www.sat.gob.mx/cfd/3");
                namespaces.AddNamespace("ns", "http://www.sat.gob.mx/cfd/2");

                #region Lee el Xml de Acuerdo a su version
                // Each case deserializes into its own Comprobante type and copies the same kinds
                // of values into the output fields. An unrecognised version falls to default,
                // which fails with 101-1 without running ValidarCFDI.
                switch (_strversion)
                {
                    case "2.0":
                        Reader = new XmlSerializer(typeof(CfdiEltavo.Clases.Comprobante20.Comprobante));
                        // In the 2.0, 2.2, 3.0 and 3.2 branches, Impuestos is dereferenced without
                        // a null check, so a voucher without that element throws here and ends in
                        // the 9001 catch.
                        cfdi.comprobante20 = (CfdiEltavo.Clases.Comprobante20.Comprobante)Reader.Deserialize(xmlReader);

                        _strRfcE = cfdi.comprobante20.Emisor.rfc;
                        _strRfcR = cfdi.comprobante20.Receptor.rfc;
                        _strNombreE = cfdi.comprobante20.Emisor.nombre;
                        _strNombreR = cfdi.comprobante20.Receptor.nombre;
                        _strSerie = cfdi.comprobante20.serie;
                        _strFolio = cfdi.comprobante20.folio;
                        _dtimeFecha = cfdi.comprobante20.fecha;
                        _strMetodoPago = cfdi.comprobante20.metodoDePago;
                        _strNoCer = cfdi.comprobante20.noCertificado;
                        _strCertificado = cfdi.comprobante20.certificado;
                        _strSello = cfdi.comprobante20.sello;
                        _strSubTotal = cfdi.comprobante20.subTotal.ToString();
                        _strTotal = cfdi.comprobante20.total.ToString();
                        _strNoAp = cfdi.comprobante20.noAprobacion;
                        _strAnioAp = cfdi.comprobante20.anoAprobacion;
                        _strTotalImpRetenidos = cfdi.comprobante20.Impuestos.totalImpuestosRetenidos.ToString();
                        _strTotalImpTraslados = cfdi.comprobante20.Impuestos.totalImpuestosTrasladados.ToString();
                        // For Conceptos, Addenda and Impuestos, only the OuterXml of the selected
                        // node is kept. It is returned through XmlConceptos, XmlAddenda and
                        // XmlImpuestos.
                        if (cfdi.comprobante20.Conceptos.Length > 0)
                        {
                            _strXmlConceptos = _xml.DocumentElement.SelectSingleNode("/ns:Comprobante/ns:Conceptos", namespaces).OuterXml;
                        }

                        if (cfdi.comprobante20.Addenda != null)
                        {
                            _strXmlAddenda = _xml.DocumentElement.SelectSingleNode("/ns:Comprobante/ns:Addenda", namespaces).OuterXml;
                        }

                        if (cfdi.comprobante20.Impuestos != null)
                        {
                            _strXmlImpuestos = _xml.DocumentElement.SelectSingleNode("/ns:Comprobante/ns:Impuestos", namespaces).OuterXml;
                        }

                        _strTipoComprobante = cfdi.comprobante20.tipoDeComprobante.ToString();
                        break;

                    case "2.2":
                        Reader = new XmlSerializer(typeof(CfdiEltavo.Clases.Comprobante22.Comprobante));
                        cfdi.comprobante22 = (CfdiEltavo.Clases.Comprobante22.Comprobante)Reader.Deserialize(xmlReader);

                        _strRfcE = cfdi.comprobante22.Emisor.rfc;
                        _strRfcR = cfdi.comprobante22.Receptor.rfc;
                        _strNombreE = cfdi.comprobante22.Emisor.nombre;
                        _strNombreR = cfdi.comprobante22.Receptor.nombre;
                        _strSerie = cfdi.comprobante22.serie;
                        _strFolio = cfdi.comprobante22.folio;
                        _dtimeFecha = cfdi.comprobante22.fecha;
                        _strMetodoPago = cfdi.comprobante22.metodoDePago;
                        _strNoCer = cfdi.comprobante22.noCertificado;
                        _strCertificado = cfdi.comprobante22.certificado;
                        _strSello = cfdi.comprobante22.sello;
                        _strSubTotal = cfdi.comprobante22.subTotal.ToString();
                        _strTotal = cfdi.comprobante22.total.ToString();
                        _strNoAp = cfdi.comprobante22.noAprobacion;
                        _strAnioAp = cfdi.comprobante22.anoAprobacion;
                        _strMoneda = cfdi.comprobante22.Moneda;
                        _strTipoCambio = cfdi.comprobante22.TipoCambio;
                        _strTipoComprobante = cfdi.comprobante22.tipoDeComprobante.ToString();
                        _strTotalImpRetenidos = cfdi.comprobante22.Impuestos.totalImpuestosRetenidos.ToString();
                        _strTotalImpTraslados = cfdi.comprobante22.Impuestos.totalImpuestosTrasladados.ToString();
                        
                        if (cfdi.comprobante22.Conceptos.Length > 0)
                        {
                            _strXmlConceptos = _xml.DocumentElement.SelectSingleNode("/ns:Comprobante/ns:Conceptos", namespaces).OuterXml;
                        }

                        if (cfdi.comprobante22.Addenda != null)
                        {
                            _strXmlAddenda = _xml.DocumentElement.SelectSingleNode("/ns:Comprobante/ns:Addenda", namespaces).OuterXml;
                        }
                        if (cfdi.comprobante22.Impuestos != null)
                        {
                            _strXmlImpuestos = _xml.DocumentElement.SelectSingleNode("/ns:Comprobante/ns:Impuestos", namespaces).OuterXml;
                        }
                        break;

                    case "3.0":
                        Reader = new XmlSerializer(typeof(CfdiEltavo.Clases.Comprobante30.Comprobante));
                        cfdi.comprobante30 = (CfdiEltavo.Clases.Comprobante30.Comprobante)Reader.Deserialize(xmlReader);

                        // Marks a CFDI, which changes the duplicate search, the timbre count rule
                        // and the root namespace used by later steps.
                        _boolCfdi = true;
                        _strRfcE = cfdi.comprobante30.Emisor.rfc;
                        _strRfcR = cfdi.comprobante30.Receptor.rfc;
                        _strNombreE = cfdi.comprobante30.Emisor.nombre;
                        _strNombreR = cfdi.comprobante30.Receptor.nombre;
                        _strSerie = cfdi.comprobante30.serie;
                        _strFolio = cfdi.comprobante30.folio;
                        _dtimeFecha = cfdi.comprobante30.fecha;
                        _strMetodoPago = cfdi.comprobante30.metodoDePago;
                        _strNoCer = cfdi.comprobante30.noCertificado;
                        _strCertificado = cfdi.comprobante30.certificado;
                        _strSello = cfdi.comprobante30.sello;
                        _strTotal = cfdi.comprobante30.total.ToString();
                        _strMoneda = cfdi.comprobante30.Moneda;
                        _strTipoCambio = cfdi.comprobante30.TipoCambio;
                        _strTipoComprobante = cfdi.comprobante30.tipoDeComprobante.ToString();
                        _strTotalImpRetenidos = cfdi.comprobante30.Impuestos.totalImpuestosRetenidos.ToString();
                        _strTotalImpTraslados = cfdi.comprobante30.Impuestos.totalImpuestosTrasladados.ToString();

                        // validarXsd later requires this value to be exactly 1.
                        _intContadorTFD = f.getTFD(cfdi);

                        if (cfdi.comprobante30.Conceptos.Length > 0)
                        {
                            _strXmlConceptos = _xml.DocumentElement.SelectSingleNode("/cfdi:Comprobante/cfdi:Conceptos", namespaces).OuterXml;
                        }

                        if (cfdi.comprobante30.Addenda != null)
                        {
                            _strXmlAddenda = _xml.DocumentElement.SelectSingleNode("/cfdi:Comprobante/cfdi:Addenda", namespaces).OuterXml;
                        }

                        if (cfdi.comprobante30.Impuestos != null)
                        {
                            _strXmlImpuestos = _xml.DocumentElement.SelectSingleNode("/cfdi:Comprobante/cfdi:Impuestos", namespaces).OuterXml;
                        }

                        // The 3.0 branch parses FechaTimbrado without the empty check used for 3.2
                        // and 3.3, so an empty or unparseable value throws into the 9001 catch.
                        _strUuid = f.getTFD(cfdi, "UUID");
                        _dtimeFechaTimbrado = DateTime.Parse(f.getTFD(cfdi, "FechaTimbrado"));//FechaTimbrado
                        _strSelloCfd = f.getTFD(cfdi, "selloCFD");//SELLO del CFD
                        _strNoCerSat = f.getTFD(cfdi, "noCertificadoSAT");//CertificadoSAT
                        _strSelloSat = f.getTFD(cfdi, "selloSAT");//Sello TFD
                        break;

                    case "3.2":
                        Reader = new XmlSerializer(typeof(CfdiEltavo.Clases.Comprobante32.Comprobante));
                        cfdi.comprobante32 = (CfdiEltavo.Clases.Comprobante32.Comprobante)Reader.Deserialize(xmlReader);

                        _boolCfdi = true;
                        _strRfcE = cfdi.comprobante32.Emisor.rfc;
                        _strRfcR = cfdi.comprobante32.Receptor.rfc;
                        _strNombreE = cfdi.comprobante32.Emisor.nombre;
                        _strNombreR = cfdi.comprobante32.Receptor.nombre;
                        _strSerie = cfdi.comprobante32.serie;
                        _strFolio = cfdi.comprobante32.folio;
                        _dtimeFecha = cfdi.comprobante32.fecha;
                        _strMetodoPago = cfdi.comprobante32.metodoDePago;
                        _strFormaPago = cfdi.comprobante32.formaDePago;
                        _strNoCer = cfdi.comprobante32.noCertificado;
                        _strCertificado = cfdi.comprobante32.certificado;
                        _strSello = cfdi.comprobante32.sello;
                        _strSubTotal = cfdi.comprobante32.subTotal.ToString();
                        _strTotal = cfdi.comprobante32.total.ToString();
                        _strMoneda = cfdi.comprobante32.Moneda;
                        _strTipoCambio = cfdi.comprobante32.TipoCambio;
                        _strTipoComprobante = cfdi.comprobante32.tipoDeComprobante.ToString();
                        _strTotalImpRetenidos = cfdi.comprobante32.Impuestos.totalImpuestosRetenidos.ToString();
                        _strTotalImpTraslados = cfdi.comprobante32.Impuestos.totalImpuestosTrasladados.ToString();
                        _strDescuento = cfdi.comprobante32.descuento.ToString();
                        // These positions are used as indexes into comprobante32.Complemento.Any
                        // by validaComercioExt10, validaComercioExt11 and ValidaNomina.
                        _intIndiceCCE = f.getComplemento32(cfdi, "ComercioExterior");
                        _intIndiceNomina = f.getComplemento32(cfdi,"Nomina");

                        _intContadorTFD = f.getTFD(cfdi);

                        if (cfdi.comprobante32.Conceptos.Length > 0)
                        {
                            _strXmlConceptos= _xml.DocumentElement.SelectSingleNode("/cfdi:Comprobante/cfdi:Conceptos", namespaces).OuterXml;
                        }

                        if (cfdi.comprobante32.Addenda != null)
                        {
                            _strXmlAddenda = _xml.DocumentElement.SelectSingleNode("/cfdi:Comprobante/cfdi:Addenda", namespaces).OuterXml;
                        }

                        if (cfdi.comprobante32.Impuestos != null)
                        {
                            _strXmlImpuestos = _xml.DocumentElement.SelectSingleNode("/cfdi:Comprobante/cfdi:Impuestos", namespaces).OuterXml;
                        }

                        // The Complemento XML is kept only when that element exists in the
                        // voucher.
                        if (cfdi.comprobante32.Complemento != null)
                        {
                            _strComplemento = _xml.DocumentElement.SelectSingleNode("/cfdi:Comprobante/cfdi:Complemento", namespaces).OuterXml;
                        }

                        //TFD
                        _strUuid = f.getTFD(cfdi, "UUID");
                        // FechaTimbrado is parsed only when a value came back. A 3.2 voucher
                        // without a timbre therefore keeps the default date and is rejected later
                        // in validarXsd rather than here.
                        if (!String.IsNullOrEmpty(f.getTFD(cfdi, "FechaTimbrado")))
                        {
                            _dtimeFechaTimbrado = DateTime.Parse(f.getTFD(cfdi, "FechaTimbrado"));//FechaTimbrado
                        }
                        _strSelloCfd = f.getTFD(cfdi, "selloCFD");//SELLO del CFD
                        _strNoCerSat = f.getTFD(cfdi, "noCertificadoSAT");//CertificadoSAT
                        _strSelloSat = f.getTFD(cfdi, "selloSAT");//Sello TFD

                        // These version strings decide which complement validators ValidarCFDI
                        // runs and which date rules AgregaNS applies. ConsumoDeCombustibles is
                        // looked up with a lower-case "version" attribute name.
                        _strVersionNomina = f.getComplementoValorCFD32(cfdi, "Nomina", "Version");
                        _strVersionCCE = f.getComplementoValorCFD32(cfdi, "ComercioExterior", "Version");
                        _strVersionEcc =f.getComplementoValorCFD32(cfdi, "EstadoDeCuentaCombustible", "Version");
                        _strVersionConsumoCombustibles = f.getComplementoValorCFD32(cfdi, "ConsumoDeCombustibles", "version");
                        _strVersionINE = f.getComplementoValorCFD32(cfdi, "INE", "Version");
                        // Runs only for 3.2, while the document is being read. Its outcome is
                        // exposed through ErrorValAritmetica and the 2501-n RechazoId, and reading
                        // continues whatever it returns.
                        ValidacionAritmetica32();
                        break;

                    case "3.3":
                        Reader = new XmlSerializer(typeof(CfdiEltavo.Clases.Comprobante33.Comprobante));
                        cfdi.comprobante33 = (CfdiEltavo.Clases.Comprobante33.Comprobante)Reader.Deserialize(xmlReader);

                        _boolCfdi = true;
                        _strRfcE = cfdi.comprobante33.Emisor.Rfc;
                        _strRfcR = cfdi.comprobante33.Receptor.Rfc;
                        _strNombreE = cfdi.comprobante33.Emisor.Nombre;
                        _strNombreR = cfdi.comprobante33.Receptor.Nombre;
                        _strSerie = cfdi.comprobante33.Serie;
                        _strFolio = cfdi.comprobante33.Folio;
                        _dtimeFecha = cfdi.comprobante33.Fecha;
                        // MetodoPago and the other 3.3 catalogue values are enum members converted
                        // with ToString.
                        _strMetodoPago = cfdi.comprobante33.MetodoPago.ToString();
                        // Enum member names that carry an "Item" prefix lose it here, so a member
                        // named Item03 is reported as 03.
                        _strFormaPago = cfdi.comprobante33.FormaPago.ToString().Replace("Item", "");
                        _strNoCer = cfdi.comprobante33.NoCertificado;
                        _strCertificado = cfdi.comprobante33.Certificado;
                        _strSello = cfdi.comprobante33.Sello;
                        _strSubTotal = cfdi.comprobante33.SubTotal.ToString();
                        _strTotal = cfdi.comprobante33.Total.ToString();
                        _strMoneda = cfdi.comprobante33.Moneda.ToString();
                        _strTipoCambio =cfdi.comprobante33.TipoCambio.ToString();
                        _strTipoComprobante = cfdi.comprobante33.TipoDeComprobante.ToString();
                        _strDescuento = cfdi.comprobante33.Descuento.ToString();

                        // 3.3 checks Impuestos for null, so a voucher without that node leaves
                        // both tax totals empty instead of throwing.
                        if (cfdi.comprobante33.Impuestos != null)
                        {
                            _strTotalImpRetenidos = cfdi.comprobante33.Impuestos.TotalImpuestosRetenidos.ToString();
                            _strTotalImpTraslados = cfdi.comprobante33.Impuestos.TotalImpuestosTrasladados.ToString();
                        }

                        //CCE
                        _strIndiceCCE33 = f.getComplemento33(cfdi, "ComercioExterior");

                        //Mexico
                        _strIndiceEcc33 = f.getComplemento33(cfdi,"EstadoDeCuentaCombustible");

                        //Pagos10
                        _strIndicePagos33 = f.getComplemento33(cfdi, "Pagos");

                        // Each of these arrays is read later as complement positions by the
                        // matching validator (see the note on the index fields).
                        _strIndiceNomina33 = f.getComplemento33(cfdi, "Nomina");
                        _strIndiceINE33 = f.getComplemento33(cfdi, "INE");
                        _strCURP =f.getComplementoValorCFD33(cfdi, "Nomina", "Emisor", "Curp");

                        // validarXsd later requires this value to be exactly 1.
                        _intContadorTFD = f.getTFD33(cfdi);
                        if (cfdi.comprobante33.Conceptos.Length > 0)
                        {
                            _strXmlConceptos= _xml.DocumentElement.SelectSingleNode("/cfdi:Comprobante/cfdi:Conceptos", namespaces).OuterXml;
                        }

                        if (cfdi.comprobante33.Addenda != null)
                        {
                            _strXmlAddenda = _xml.DocumentElement.SelectSingleNode("/cfdi:Comprobante/cfdi:Addenda", namespaces).OuterXml;
                        }

                        if (cfdi.comprobante33.Impuestos != null)
                        {
                            _strXmlImpuestos = _xml.DocumentElement.SelectSingleNode("/cfdi:Comprobante/cfdi:Impuestos", namespaces).OuterXml;
                        }

                        // Complemento is an array in 3.3, so both null and empty are tested before
                        // the node is selected.
                        if (cfdi.comprobante33.Complemento != null && cfdi.comprobante33.Complemento.Length > 0)
                        {
                            _strComplemento = _xml.DocumentElement.SelectSingleNode("/cfdi:Comprobante/cfdi:Complemento", namespaces).OuterXml;
                        }

                        //TFD
                        _strUuid = f.getTFD33(cfdi, "UUID");
                        if (!String.IsNullOrEmpty(f.getTFD33(cfdi, "FechaTimbrado")))
                        {
                            _dtimeFechaTimbrado = DateTime.Parse(f.getTFD33(cfdi, "FechaTimbrado"));//FechaTimbrado
                        }
                        _strSelloCfd = f.getTFD33(cfdi, "SelloCFD");//SELLO del CFD
                        _strNoCerSat = f.getTFD33(cfdi, "NoCertificadoSAT");//CertificadoSAT
                        _strSelloSat = f.getTFD33(cfdi, "SelloSAT");//Sello TFD
                        _strVersionTFD = f.getTFD33(cfdi, "Version");//Version TFD
                        _strLeyenda = f.getTFD33(cfdi, "Leyenda");//Leyenda
                        // RfcProvCertif is passed to cfd33 just before ValidarCfd33 runs.
                        _strRfcProvCertif = f.getTFD33(cfdi, "RfcProvCertif");//RFCProvCert


                        _strVersionNomina = f.getComplementoValorCFD33(cfdi, "Nomina", "Version");
                        _strVersionCCE = f.getComplementoValorCFD33(cfdi,"ComercioExterior", "Version");
                        _strVersionEcc = f.getComplementoValorCFD33(cfdi, "EstadoDeCuentaCombustible", "Version");
                        _strVersionConsumoCombustibles = f.getComplementoValorCFD33(cfdi, "ConsumoDeCombustibles", "version");
                        _strVersionINE = f.getComplementoValorCFD33(cfdi, "INE", "Version");
                        // The version read from the Pagos complement is what triggers ValidaCRP10
                        // when it equals "1.0".
                        _strVersionCRP = f.getComplementoValorCFD33(cfdi, "Pagos", "Version");
                        break;

                    default:
                        // An unknown version leaves EstatusId empty and every status cell except
                        // nothing else set; the column 1 cell stays at -1.
                        _strResultado = "No se encontro el valor de la version y/o no esta dentro de las definidas por el SAT";
                        _strRechazoId = "101-1";
                        boolFlag = false;
                        break;
                }
                #endregion
                
                #endregion

                if (boolFlag)
                {
                    // On failure, the QR string is still built from the values read, so the caller
                    // gets QR and EstatusId "2" together with the RechazoId set by the failing
                    // check.
                    if (!ValidarCFDI())
                    {
                        _strQr = f.generaQr(_strRfcE, _strRfcR, _strTotal, _strUuid);
                        _strEstatusId = "2"; 
                        boolFlag = false;
                    }
                }

                if (boolFlag)
                {
                    // A full pass overwrites anything earlier checks left in the output fields,
                    // such as the "vigente" text from validaWsSat, and clears both error fields.
                    _strResultado = "Comprobante Valido<br><br>" + _strVersionDll + "<br><br>";
                    _strEstatusId = "1";
                    _strRechazoId = "0";
                    _strErrorCode = String.Empty;
                    _strErrorMetodo = String.Empty;
                    _strQr = f.generaQr(_strRfcE, _strRfcR, _strTotal, _strUuid);
                }
            }
            catch (Exception ex)
            {
                _strErrorCode = "9001";
                _strErrorMetodo = "Comprobante_Validar";
                _strResultado = "Error al leer el Comprobante <br> XML con estructura incorrecta. Favor de validar  ";

                // XmlSerializer reports malformed input as an exception whose InnerException
                // carries the parser's message, so that message is appended to the generic text.
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                }

                boolFlag = false;
            }
            finally
            {
                // Runs on every path. It releases the document and readers, so the instance cannot
                // validate again without a new Xml.
                Dispose();
            }
            return boolFlag;
        }

        /// <summary>
        /// Método para validar CFDI
        /// </summary>
        /// <seealso cref="CfdiEltavo.Clases.Eltavo.validaLicencia"/>
        /// <returns>Boleano para indicar si es o no valido el Comprobante</returns>
        private Boolean ValidarCFDI()
        {
            // Runs the checks in a fixed order and returns at the first failure. The failing
            // check's cell in row 2 of _strArrValidacion becomes "0" and later cells keep "-1".
            // The order matters in three places: validaLicencia chooses _strRfcWS for the credit
            // calls, validaWsSat changes _boolValidaWsSat and _boolVigente, which route the
            // certificate check, and generaCo must run before validaSello, which hashes _strCO.
            Boolean boolResultado = true;
            try
            {
                #region CatchLocal
                _strErrorCode = "201";
                _strErrorMetodo = "ValidarCFDI";
                #endregion

                // Folder checks come first, so a missing schema or style folder fails before any
                // web service or database call is made.
                if (!ValidaRutaArchivos())
                {
                    return false;
                }

                #region Fase0-Licenciamiento

                // A licence refusal stops the run before any credit is checked or consumed.
                if (!validaLicencia())
                {
                    _strArrValidacion[2, 0] = "0";
                    return false;
                }

                //Verifica si la appid es gratis y no se le toma en cuenta los creditos
                if (!Enumerable.Contains(Enum.GetNames(typeof(Catalogos.c_AppConsumoLibre)), "Item" + _strAppId))
                {
                    // Applications listed in Catalogos.c_AppConsumoLibre skip the credit calls.
                    // The enum names carry an "Item" prefix, so an AppId of 7 is looked up as
                    // Item7.
                    if (!validaCreditos())
                    {
                        _strArrValidacion[2, 0] = "0";
                        return false;
                    }

                    // Credits are updated right after the balance check and before the voucher
                    // itself is validated, so a voucher that fails a later check still consumes a
                    // credit.
                    if (!ActualizaCreditos())
                    {
                        _strArrValidacion[2, 0] = "0";
                        return false;
                    }
                    _strArrValidacion[2, 0] = "1";
                }

                // Column 0 ends at "1" both for free applications and for those that passed the
                // credit calls.
                _strArrValidacion[2, 0] = "1";

                #endregion Fase0-Licenciamiento

                #region Fase1-Duplicidad

                // Reaching this point means deserialization succeeded, so the XML-read column is
                // marked passed without a separate check.
                _strArrValidacion[2, 1] = "1";

                if (_boolValidaDuplicados)
                {
                    // A failed lookup, or a voucher already stored, both stop the run with a 701-n
                    // id.
                    if (!BuscarComprobante())
                    {
                        _strArrValidacion[2, 2] = "0";
                        return false;
                    }
                    _strArrValidacion[2, 2] = "1";
                }

                #endregion Fase1-Duplicidad

                #region Fase2-Listas Negras y validaciones grales
                if (_boolValidaListaNegraSat)
                {
                    // If the service cannot be reached or its token cannot be obtained,
                    // validaListaNegra returns true with status "No consultado". Column 12 then
                    // stays at -1 rather than becoming 1.
                    if (!validaListaNegra(_strRfcE))
                    {
                        _strArrValidacion[2, 12] = "0";
                        return false;
                    }
                    if (!_strEstatusListasNegras.Equals("No consultado"))
                    {
                        _strArrValidacion[2, 12] = "1";
                    }
                }

                // validaFecha also rejects a version it does not know, but the reading step has
                // already filtered those out.
                if (!validaFecha())
                {
                    _strArrValidacion[2, 3] = "0";
                    return false;
                }
                _strArrValidacion[2, 3] = "1";

                if (_boolValidaReceptor)
                {
                    if (!validaReceptor())
                    {
                        _strArrValidacion[2, 4] = "0";
                        return false;
                    }
                    _strArrValidacion[2, 4] = "1";
                }

                if (_boolValidaEmisor)
                {
                    if (!validaEmisor())
                    {
                        _strArrValidacion[2, 5] = "0";
                        return false;
                    }
                    _strArrValidacion[2, 5] = "1";
                }

                // Folio ranges apply only to versions 2.0 and 2.2.
                if (_boolValidaFolios  && (_strversion.Equals("2.0") || _strversion.Equals("2.2")))
                {
                    if (!validaFolios())
                    {
                        _strArrValidacion[2, 6] = "0";
                        return false;
                    }
                    _strArrValidacion[2, 6] = "1";
                }

                //Se valida si hay fiel
                if (_strRfcE.Length == 13)
                {
                    // Only 13-character emitter RFCs get the FIEL check. A pass sets _boolFiel
                    // when the certificate subject has no OU entry, and that flag later skips
                    // validaCertificado and the OU test in validaSello.
                    if (!validaCerFiel())
                    {
                        _strArrValidacion[2, 7] = "0";
                        return false;
                    }
                    _strArrValidacion[2, 7] = "1";
                }
    
                // validaWsSat returns false only when the service answers "cancelado". A vigente
                // answer, any other state, an exception, or a 2.x voucher all continue.
                if (_boolValidaWsSat)
                {
                    if (!validaWsSat())
                    {
                        return false;
                    }
                }

                // Worked routing. A vigente answer sets _boolValidaWsSat to false, so the else
                // branch runs validaIntegridadCertificado. Another state, an exception, or version
                // 2.x leaves the flag true, so validaCertificado runs unless the certificate is a
                // FIEL or ValidaCertificados is off. If the caller turned ValidaWsSat off,
                // _boolVigente stays false and no certificate check runs here.
                if (_boolValidaWsSat)
                {
                    if (!_boolFiel)
                    {
                        if (_boolValidaCertificados)
                        {
                            if (!validaCertificado())
                            {
                                _strArrValidacion[2, 7] = "0";
                                return false;
                            }
                            _strArrValidacion[2, 7] = "1";
                        }
                    }
                }
                else
                {
                    // Reached when the web service was switched off by the caller or answered
                    // vigente.
                    if (_boolVigente)
                    {
                        if (!validaIntegridadCertificado())
                        {
                            _strArrValidacion[2, 7] = "0";
                            return false;
                        }
                        _strArrValidacion[2, 7] = "1";
                    }
                }

                // Only 3.2 vouchers get the payment method catalogue check.
                if (_strversion.Equals("3.2") & _boolMetodoPago)
                {
                    if (!validaMetodoPago())
                    {
                        _strArrValidacion[2, 8] = "0";
                        return false;
                    }
                    _strArrValidacion[2, 8] = "1";
                }

                // Every complement validator and the schema check share column 8, so that cell
                // shows only the outcome of the last one that ran.
                if (_strVersionCCE.Equals("1.0"))
                {
                    if (!validaComercioExt10()) 
                    {
                        _strArrValidacion[2, 8] = "0";
                        return false; 
                    }
                    _strArrValidacion[2, 8] = "1";
                }

                if (_strVersionCCE.Equals("1.1")){
                    if (!validaComercioExt11()) { _strArrValidacion[2, 8] = "0"; return false; }
                    _strArrValidacion[2, 8] = "1";
                }

                if (_strVersionNomina.Equals("1.2")) 
                {
                    if (!ValidaNomina())
                    { _strArrValidacion[2, 8] = "0"; return false; }
                    _strArrValidacion[2, 8] = "1";
                }

                if (_strVersionINE.Equals("1.1"))
                {
                    if (!ValidaINE11())
                    {
                        _strArrValidacion[2, 8] = "0";
                        return false;
                    }
                    _strArrValidacion[2, 8] = "1";
                }

                if (_strVersionEcc.Equals("1.2"))
                {
                    if (!ValidaECC12())
                    {
                        _strArrValidacion[2, 8] = "0";
                        return false;
                    }
                    _strArrValidacion[2, 8] = "1";
                }

                if (_strVersionCRP.Equals("1.0"))
                {
                    if (!ValidaCRP10()) 
                    {
                        _strArrValidacion[2, 8] = "0";
                        return false;

                    }
                    _strArrValidacion[2, 8] = "1";
                }

                // Schema validation also rejects vouchers whose timbre count is not exactly one,
                // and complements used outside their date range.
                if (!validarXsd())
                {
                    _strArrValidacion[2, 8] = "0";
                    return false;
                }
                _strArrValidacion[2, 8] = "1";
                // The 3.3 rules run only after the schema passes. On failure, every output field
                // is copied from cfd33.
                if (_strversion.Equals("3.3"))
                {
                    cfd33.CFDI = cfdi;
                    cfd33.RfcProvCertif = _strRfcProvCertif;
                    if (!cfd33.ValidarCfd33())
                    {
                        _strResultado = cfd33.Resultado;
                        _strErrorCode = cfd33.ErrorCode;
                        _strErrorMetodo = cfd33.ErrorMetodo;
                        _strRechazoId = cfd33.RechazoId;
                        _strArrValidacion[2, 8] = "0";
                        return false;
                    }                
                }

                // The cadena original must be built before validaSello, which hashes it.
                if (!generaCo())
                {
                    _strArrValidacion[2, 9] = "0";
                    return false;
                }
                _strArrValidacion[2, 9] = "1";
                if (!validaSello())
                {
                    _strArrValidacion[2, 10] = "0";
                    return false;
                }
                _strArrValidacion[2, 10] = "1";

                #endregion Fase2-Listas Negras y validaciones grales

            }
            catch (Exception ex)
            {
                // Any exception not caught inside a check ends here with 9002, and the text of the
                // exception replaces Resultado.
                _strErrorCode = "9002";
                _strErrorMetodo = "ValidarCFDI";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                }
                boolResultado = false;
                return boolResultado;
            }
            return boolResultado;
        }

        public Boolean ArregloValidaciones()
        {
            // A new table is created on every call, discarding any previous result.
            _strArrValidacion = new String[3, 14];
           
            // Row 0 holds the step numbers as strings, from "1" to "14".
            _strArrValidacion[0, 0] = "1";
            _strArrValidacion[0, 1] = "2";
            _strArrValidacion[0, 2] = "3";
            _strArrValidacion[0, 3] = "4";
            _strArrValidacion[0, 4] = "5";
            _strArrValidacion[0, 5] = "6";
            _strArrValidacion[0, 6] = "7";
            _strArrValidacion[0, 7] = "8";
            _strArrValidacion[0, 8] = "9";
            _strArrValidacion[0, 9] = "10";
            _strArrValidacion[0, 10] = "11";
            _strArrValidacion[0, 11] = "12";
            _strArrValidacion[0, 12] = "13";
            _strArrValidacion[0, 13] = "14";

            // Row 1 labels the columns that ValidarCFDI writes: 0 licence, 2 duplicate, 3 date, 4
            // receptor, 5 emitter, 6 folios, 7 certificate, 8 structure, 9 cadena original, 10
            // sello, 11 SAT web service, 12 blacklists.
            _strArrValidacion[1, 0] = "Valida Licencia";
            _strArrValidacion[1, 1] = "XML Valido";
            _strArrValidacion[1, 2] = "Comprobante Nuevo";
            _strArrValidacion[1, 3] = "Fecha Valida";
            _strArrValidacion[1, 4] = "Receptor Valido";
            _strArrValidacion[1, 5] = "Emisor Valido";
            _strArrValidacion[1, 6] = "Folios Validos";
            _strArrValidacion[1, 7] = "Certificado Valido";
            _strArrValidacion[1, 8] = "Estructura XML Valida";
            _strArrValidacion[1, 9] = "Cadena Original Valida";
            _strArrValidacion[1, 10] = "Sello Valido";
            _strArrValidacion[1, 11] = "Web Service Sat";
            _strArrValidacion[1, 12] = "Listas Negras Sat";
            _strArrValidacion[1,13] = "Validacion Comercial";

            // Row 2 starts every status at "-1". Column 13 is not written anywhere else in this
            // class, so it always stays at "-1".
            _strArrValidacion[2, 0] = "-1";
            _strArrValidacion[2, 1] = "-1";
            _strArrValidacion[2, 2] = "-1";
            _strArrValidacion[2, 3] = "-1";
            _strArrValidacion[2, 4] = "-1";
            _strArrValidacion[2, 5] = "-1";
            _strArrValidacion[2, 6] = "-1";
            _strArrValidacion[2, 7] = "-1";
            _strArrValidacion[2, 8] = "-1";
            _strArrValidacion[2, 9] = "-1";
            _strArrValidacion[2, 10] = "-1";
            _strArrValidacion[2, 11] = "-1";
            _strArrValidacion[2, 12] = "-1";
            _strArrValidacion[2, 13] = "-1";

            

            return true;
        }
        #endregion

        #region Metodos Secundarios
        /// <summary>
        /// Metodo privado para validar la Licencia de Acceso
        /// </summary>
        /// <returns>Boleano para indicar si es o no valido el Acceso</returns>
        private Boolean validaLicencia()
        {
            try
            {
                // The same pattern appears in every check: an own code on entry, a code-n
                // RechazoId on each refusal, a 9000-range code in the catch, and apostrophes,
                // slashes and newlines removed from messages copied into Resultado.
                _strErrorCode = "401";
                _strErrorMetodo = "validaLicencia";

                #region Obtiene RFC WebService de acuerdo al _strTipoCredito
                // Chooses the RFC sent to the licence service and reused by the credit calls. The
                // field default R selects the receptor RFC.
                switch (_strTipoCredito)
                {
                    case Clases.Catalogos.c_TipoCredito.E: //Emisor
                        _strRfcWS = _strRfcE;
                        break;
                    case Clases.Catalogos.c_TipoCredito.R://Receptor
                        _strRfcWS = _strRfcR;
                        break;
                    case Clases.Catalogos.c_TipoCredito.G://Generico
                        // A generic credit with no RfcGenerico fails here, before any service
                        // call.
                        if (String.IsNullOrEmpty(_strRfcGenerico))
                        {
                            _strResultado = "El rfc generico no debe de estar vacio. cuando el tipo de Credito sea G";
                            _strRechazoId = "401-1";
                            return false;
                        }
                        _strRfcWS = _strRfcGenerico;
                        break;
                }
                #endregion
                CfdiEltavo.WSLicenciamiento.Service1SoapClient objwsL = new WSLicenciamiento.Service1SoapClient();
                // The licence is checked for the RFC chosen above together with AppId and
                // Licencia; the reply's validate flag decides the result and its error text
                // becomes Resultado.
                CfdiEltavo.WSLicenciamiento.resLicencias objL = objwsL.validarLicencia(_strRfcWS, _strAppId, _strLicencia);

                if (!objL.validate)
                {
                    _strResultado = objL.error.Replace("'", "");
                    _strRechazoId = "401-2";
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                _strErrorCode = "9004";
                _strErrorMetodo = "validaLicencia";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                }
                return false;
            }
        }


        private Boolean validaCreditos()
        {
            try
            {
                _strErrorCode = "501";
                _strErrorMetodo = "validaCreditos";
                CfdiEltavo.WSLicenciamiento.Service1SoapClient objwsL = new CfdiEltavo.WSLicenciamiento.Service1SoapClient();
                CfdiEltavo.WSLicenciamiento.resCreditos objCre = objwsL.validarCreditos(_strRfcWS, _strAppId);

                // TryParse leaves 0 for values that cannot be parsed, so the credit properties
                // read 0 rather than the call failing.
                Int32.TryParse(objCre.creditoInicio, out _intCreditoInicio);
                Int32.TryParse(objCre.creditoFin, out _intCreditoFinal);
                Int32.TryParse(objCre.creditoActual, out _intCreditoActual);

                // For example, creditoFin 1000 and creditoActual 250 give 750 available. If either
                // is 0 or unparseable, CreditoDisponible keeps its earlier value.
                if (_intCreditoFinal > 0 && _intCreditoActual > 0)
                {
                    _intCreditoDisponible = _intCreditoFinal - _intCreditoActual;
                }

                // The figures above are stored before validate is checked, so CreditoInicio,
                // CreditoFinal and CreditoActual are available even when the credits are refused.
                if (!objCre.validate)
                {
                    _strResultado = "creditos no activos o agotados. " + objCre.error.ToString().Trim().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, "");
                    _strRechazoId = "501-1";
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                _strErrorCode = "9005";
                _strErrorMetodo = "validaCreditos";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                }
                return false;
            }
        }

        /// <summary>
        /// Método para la actualización de los créditos
        /// </summary>
        /// <returns></returns>
        private Boolean ActualizaCreditos()
        {
            try
            {
                _strErrorCode = "601";
                _strErrorMetodo = "ActualizaCreditos";
                CfdiEltavo.WSLicenciamiento.Service1SoapClient objwsL = new CfdiEltavo.WSLicenciamiento.Service1SoapClient();
                // The update sends the licence, application, version, both RFCs, serie, folio and
                // UUID; for 2.x vouchers the UUID is empty.
                CfdiEltavo.WSLicenciamiento.resCreditosActualizar objCre = objwsL.updateCreditos(_strLicencia, _strAppId, _strversion, _strRfcWS, _strRfcE, _strSerie, _strFolio, _strUuid);
                if (!objCre.validate)
                {
                    _strResultado = objCre.mensaje.ToString().Replace("'", "") + " " + objCre.error.ToString().Replace("'", "");
                    _strRechazoId = "601-1";
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                _strErrorCode = "9006";
                _strErrorMetodo = "ActualizaCreditos";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                }
                return false;
            }
        }

        private Boolean BuscarComprobante()
        {
            // The database lookup fails the check both when the query itself fails (701-1, 701-2)
            // and when it finds a row (701-3, 701-4).
            _strErrorCode = "701";
            _strErrorMetodo = "BuscarComprobante";
            DataAccess objDA = new DataAccess();
            try
            {
                _strDbError = String.Empty;
                DataTable objDT = new DataTable();

                // CFDIs are searched by UUID, while 2.x vouchers are searched by serie, folio and
                // emitter RFC.
                if (_boolCfdi)
                {
                    // A CFDI with no UUID skips the search. The table stays empty, so the check
                    // passes.
                    if (!string.IsNullOrEmpty(_strUuid))
                    {
                        if (!objDA.buscarCfdi(_strUuid, _strSqlConexion, _strSqlTimeout, out objDT))
                        {
                            _strResultado = "Descripcion:<br>" + objDA.Error.Replace("'", "");
                            _strRechazoId = "701-1";
                            return false;
                        }
                    }
                }
                else
                {
                    if (!objDA.buscarCfd(_strSerie, _strFolio, _strRfcE, _strSqlConexion, _strSqlTimeout, out objDT))
                    {
                        _strResultado = "Descripcion:<br>" + objDA.Error.Replace("'", "");
                        _strRechazoId = "701-2";
                        return false;
                    }
                }

                // Any returned row counts as a duplicate, regardless of its contents.
                if (objDT.Rows.Count > 0)
                {
                    if (_boolCfdi)
                    {
                        _strResultado = "Descripcion:<br>El documento ya existe<br>Rfc: " + _strRfcE + "<br>Uuid: " + _strUuid;
                        _strRechazoId = "701-3";
                    }
                    else
                    {
                        _strResultado = "Descripcion:<br>El documento ya existe<br>Rfc: " + _strRfcE + "<br>Serie: " + _strSerie + "<br>Folio: " + _strFolio;
                        _strRechazoId = "701-4";
                    }
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                _strErrorCode = "9007";
                _strErrorMetodo = "BuscarComprobante";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                }
                return false;
            }
        }

        private Boolean validaFecha()
        {
            _strErrorCode = "801";
            _strErrorMetodo = "validaFecha";

            try
            {
                // An empty version is rejected with 801-1 before the per-version date rules.
                if (_strversion.Trim().Length <= 0)
                {
                    _strResultado = "No se pudo validar la fecha del comprobante. El atributo version se encuentra vacio";
                    _strRechazoId = "801-1";
                    return false;
                }

                #region validacion de fecha por version
                // Each version has its own window. 2.0 and 3.0 fail from their cutoff onward, 2.2
                // fails before its first year, 3.2 must fall within an inclusive year range, and
                // 3.3 fails before its start date.
                switch (_strversion)
                {
                    case "2.0":
                        // These literals are parsed with the current culture, which
                        // Comprobante_Validar set to es-MX, so they are read day first.
                        if (_dtimeFecha >= DateTime.Parse("01/07/2012"))
                        {
                            _strRechazoId = "801-2";
                            _strResultado = "Los comprobantes version 2.0 no son validos despues del 30 de junio de 2012";
                            return false;
                        }
                        break;
                    case "2.2":
                        if (_dtimeFecha.Year < 2012)
                        {
                            _strRechazoId = "801-3";
                            _strResultado = "Los comprobantes version 2.2 son validos a partir del 01 de enero de 2012";
                            return false;
                        }
                        break;
                    case "3.0":
                        if (_dtimeFecha >= DateTime.Parse("01/07/2012"))
                        {
                            _strRechazoId = "801-4";
                            _strResultado = "Los comprobantes version 3.0 no son validos despues del 30 de junio de 2012";
                            return false;
                        }
                        break;
                    case "3.2":
                        // Both year bounds are inclusive. A year one below the lower bound, or one
                        // above the upper bound, fails with 801-5.
                        if (_dtimeFecha.Year < 2012 | _dtimeFecha.Year > 2017)
                        {
                            _strRechazoId = "801-5";
                            _strResultado = "Los comprobantes version 3.2 son validos a partir del 01 de enero de 2012 hasta el 31 de diciembre del 2017";
                            return false;
                        }
                        break;
                    case "3.3":
                        if (_dtimeFecha < DateTime.Parse("01/07/2017"))
                        {
                            _strRechazoId = "801-6";
                            _strResultado = "Los comprobantes version 3.3 son validos a partir del 01 de julio de 2017";
                            return false;
                        }
                        break;
                    // Versions without a rule are rejected with 801-7.
                    default:
                        _strRechazoId = "801-7";
                        _strResultado = "No se pudo validar la fecha del comprobante. El atributo version no corresponde a los esquemas utilizados por el SAT";
                        return false;
                }
                #endregion
            }
            catch (Exception ex)
            {
                _strErrorCode = "9008";
                _strErrorMetodo = "validaFecha";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                }
                return false;
            }
            return true;
        }

        private Boolean validaReceptor()
        {
            _strErrorCode = "901";
            _strErrorMetodo = "validaReceptor";
            StringBuilder objSb = new StringBuilder();
            Boolean boolResultado = false;
            try
            {
                // An empty filter skips the check entirely.
                if (!_strFiltroRfcR.Equals(String.Empty))
                {
                    String[] arrFiltroRfcR = _strFiltroRfcR.Split(',');
                    
                    // Each filter entry is trimmed and upper-cased before comparison, so a filter
                    // of " abc , DEF" accepts the receptor "def".
                    for (int i = 0; i <= arrFiltroRfcR.Length - 1; i++)
                    {
                        if (arrFiltroRfcR[i].Trim().ToUpper().Equals(_strRfcR.Trim().ToUpper()))
                        {
                            boolResultado = true;
                            break;
                        }
                    }

                    // No entry matched, so the message lists both the rejected RFC and the whole
                    // filter.
                    if (boolResultado == false)
                    {
                        objSb.Append("El usuario no esta permitido para cargar facturas relacionadas a este RFC Receptor " + _strRfcR);
                        objSb.Append("Rfc Receptores permitidos a este usuario  " + _strFiltroRfcR);
                        _strRechazoId = "901-1";
                        _strResultado = objSb.ToString();
                        return false;
                    }
                }
            }
            catch (Exception ex)
            {
                _strErrorCode = "9009";
                _strErrorMetodo = "validaReceptor";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                }
                return false;
            }
            return true;
        }

        private Boolean validaEmisor()
        {
            _strErrorCode = "1001";
            _strErrorMetodo = "validaEmisor";
            StringBuilder objSb = new StringBuilder();
            Boolean boolResultado = false;
            try
            {
                // Same matching as validaReceptor, applied to the emitter RFC. An empty filter
                // accepts every emitter.
                if (!_strFiltroRfcE.Equals(String.Empty))
                {
                    String[] arrFiltroRfcE = _strFiltroRfcE.Split(',');
                    for (int i = 0; i <= arrFiltroRfcE.Length - 1; i++)
                    {
                        if (arrFiltroRfcE[i].Trim().ToUpper().Equals(_strRfcE.Trim().ToUpper()))
                        {
                            boolResultado = true;
                            break;
                        }
                    }
                    if (boolResultado == false)
                    {
                        objSb.Append("El usuario no esta permitido para cargar facturas relacionadas a este RFC Emisor " + _strRfcE);
                        objSb.Append("Rfc Emisores permitidos a este usuario  " + _strFiltroRfcE);
                        _strResultado = objSb.ToString();
                        return false;
                    }
                }
            }
            catch (Exception ex)
            {
                _strErrorCode = "9010";
                _strErrorMetodo = "validaEmisor";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                }
                return false;
            }
            return true;
        }

        private Boolean validaFolios()
        {
            _strErrorCode = "1101";
            _strErrorMetodo = "validaFolios";
            String strResultado = String.Empty;
            DataAccess objDA = new DataAccess();
            StringBuilder objSb = new StringBuilder();
            DataTable objDt = new DataTable();
            Boolean boolEncntro = false;

            try
            {
                // A false return means the query failed, and DataAccess.Error becomes the message
                // with id 1101-4.
                if (objDA.Folios(_strRfcE, _strSqlConexion, _strSqlTimeout, out objDt))
                {
                    if (objDt.Rows.Count > 0)
                    {
                        foreach (DataRow dr in objDt.Rows)
                        {
                            // Only the first row whose serie, noAprobacion and anoAprobacion all
                            // match is used. These columns are compared trimmed, while _strSerie
                            // is compared as read.
                            if (dr["103serie"].ToString().Trim().Equals(_strSerie) && dr["103noAprobacion"].ToString().Trim().Equals(_strNoAp) && dr["103anoAprobacion"].ToString().Trim().Equals(_strAnioAp))
                            {
                                boolEncntro = true;

                                // The range is inclusive. With folioInicial 1 and folioFinal 500,
                                // folio 500 passes and 501 fails with 1101-1. A non-numeric folio
                                // makes Int32.Parse throw, which reports 9011.
                                if (Int32.Parse(_strFolio) < Int32.Parse(dr["103folioInicial"].ToString().Trim()) || Int32.Parse(_strFolio) > Int32.Parse(dr["103folioFinal"].ToString().Trim()))
                                {
                                    objSb.Append("Descripcion:<br>Folio fuera de rango<br>");
                                    objSb.Append("El Folio CFD no han sido autorizado por el SAT<br><br>");
                                    objSb.Append("Visite el siguiente sitio para verificar la informacion<br>");
                                    objSb.Append("ftp://ftp2.sat.gob.mx/agti_servicio_ftp/verifica_comprobante_ftp/FoliosCFD.txt");
                                    _strResultado = objSb.ToString();
                                    _strRechazoId = "1101-1";
                                    return false;
                                }
                                // Once the matching row passes, no further rows are examined.
                                break;
                            }
                        }
                    }
                    else
                    {
                        // No rows at all for this RFC fails with 1101-2. Rows present but none
                        // matching fails with 1101-3 below.
                        objSb.Append("Descripcion:<br>No se Encuentra el RFC en SAT<br>");
                        objSb.Append("El Folio CFD no han sido autorizado por el SAT<br><br>");
                        objSb.Append("Visite el siguiente sitio para verificar la informacion<br>");
                        objSb.Append("ftp://ftp2.sat.gob.mx/agti_servicio_ftp/verifica_comprobante_ftp/FoliosCFD.txt");
                        _strResultado = objSb.ToString();
                        _strRechazoId = "1101-2";
                        return false;
                    }

                    if (!boolEncntro)
                    {
                        objSb.Append("Descripcion:<br>La Serie, No Aprobacion y Anio Aprobacion no encontrados<br>");
                        objSb.Append("La Serie CFD no han sido autorizado por el SAT<br><br>");
                        objSb.Append("Visite el siguiente sitio para verificar la informacion<br>");
                        objSb.Append("ftp://ftp2.sat.gob.mx/agti_servicio_ftp/verifica_comprobante_ftp/FoliosCFD.txt");
                        _strResultado = objSb.ToString();
                        _strRechazoId = "1101-3";
                        return false;
                    }
                }
                else
                {
                    _strResultado = "Descripcion:<br>" + objDA.Error.Replace("'", "");
                    _strRechazoId = "1101-4";
                    return false;
                }

                return true;
            }
            catch (Exception ex)
            {
                _strErrorCode = "9011";
                _strErrorMetodo = "validaFolios";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                }
                return false;
            }
        }

        private Boolean validaCertificado()
        {
            _strErrorCode = "1401";
            _strErrorMetodo = "validaCertificado";
            String strResultado = String.Empty;
            StringBuilder objSb = new StringBuilder();
            DataTable objDt = new DataTable();
            DataAccess objData = new DataAccess();

            try
            {
                // Integrity checks run first and may set _boolRFCEmisorSAT or _boolPCECFDI, which
                // decide whether the database lookup below is needed.
                if (!validaIntegridadCertificado())
                {
                    return false;
                }

                // Certificates that belong to the SAT, or that matched a c_PCECFDI name, skip the
                // database lookup.
                if (!_boolRFCEmisorSAT && !_boolPCECFDI)
                {
                    if (objData.Certificados(_strRfcE, _strNoCer, _strSqlConexion, _strSqlTimeout, out objDt))
                    {
                        if (objDt.Rows.Count > 0)
                        {
                            foreach (DataRow dr in objDt.Rows)
                            {
                                if (dr["rfc"].ToString().Trim().Equals(_strRfcE) && dr["no_Serie"].ToString().Trim().Equals(_strNoCer))
                                {
                                    // The voucher date must fall within the certificate row's
                                    // start and end dates, both inclusive. The dates are parsed
                                    // from the row's text with the current es-MX culture.
                                    if (!(_dtimeFecha >= DateTime.Parse(dr["fec_inicial_cert"].ToString().Trim()) && _dtimeFecha <= DateTime.Parse(dr["fec_final_cert"].ToString().Trim())))
                                    {
                                        objSb.Append("Descripcion:<br>Fecha del certificado fuera de rango<br>");
                                        objSb.Append("El Certificado CFD no han sido autorizado por el SAT<br><br>");
                                        objSb.Append("Visite el siguiente sitio para verificar la informacion<br>");
                                        objSb.Append("ftp://ftp2.sat.gob.mx/agti_servicio_ftp/verifica_comprobante_ftp/CSD.txt");
                                        _strResultado = objSb.ToString();
                                        _strRechazoId = "1401-1";
                                        return false;
                                    }
                                    // Only the first row matching both RFC and serial number is
                                    // checked. If no row matches, the method still returns true.
                                    break;
                                }
                            }
                        }
                        else
                        {
                            objSb.Append("Descripcion:<br>No se Encuentra el RFC o Certificado en SAT<br>");
                            objSb.Append("El Certificado CFD no han sido autorizado por el SAT<br><br>");
                            objSb.Append("Visite el siguiente sitio para verificar la informacion<br>");
                            objSb.Append("ftp://ftp2.sat.gob.mx/agti_servicio_ftp/verifica_comprobante_ftp/CSD.txt");
                            _strResultado = objSb.ToString();
                            _strRechazoId = "1401-2";
                            return false;
                        }
                    }
                    else
                    {
                        _strResultado = "Descripcion:<br>" + objData.Error.Replace("'", "");
                        _strRechazoId = "1401-3";
                        return false;
                    }
                }
            }
            catch (Exception ex)
            {
                _strErrorCode = "9014";
                _strErrorMetodo = "validaCertificado";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                }
                return false;
            }
            return true;
        }

        private Boolean validaCerFiel()
        {
            try
            {
                _strErrorCode = "1301";
                _strErrorMetodo = "validaCerFiel";
                // An empty certificate attribute fails with 1301-1 before any decoding.
                if (_strCertificado.Trim().Length <= 0)
                {
                    _strResultado = "Modulo:Valida Fiel<br><br>Descripcion:<br>No se pudo obtener el valor del certificado del comprobante<br>Verifique que el atributo Certificado exista o no se encuentre vacío";
                    _strRechazoId = "1301-1";
                    return false;
                }
                X509Certificate2 objCert2;
                try
                {
                    // The attribute is Base64 DER. A decoding or loading failure is reported with
                    // code 2013 and leaves RechazoId unchanged.
                    objCert2 = new X509Certificate2(Convert.FromBase64String(_strCertificado));
                }
                catch (Exception ex)
                {
                    _strResultado = "Modulo:Valida Fiel<br><br>Descripcion:<br>No se pudo cargar el certificado de la factura<br>" + ex.Message;
                    _strErrorCode = "2013";
                    return false;
                }

                // A certificate subject without an OU entry is treated as a FIEL. Such a
                // certificate must not predate the FIEL cutoff, and passing sets _boolFiel.
                if (!(objCert2.Subject.IndexOf("OU=") > -1))
                {
                    // The cutoff is parsed with an explicit es-MX culture, so it is read day first
                    // whatever the thread culture is.
                    if (!(_dtimeFecha >= DateTime.Parse("23/12/2013", System.Globalization.CultureInfo.GetCultureInfo("es-MX"), System.Globalization.DateTimeStyles.None)))
                    {
                        _strResultado = "Modulo:Valida Fiel<br><br>Descripcion:<br>La fecha del comprobante  no v&aacute;lida para la emisi&oacute;n con la Firma Electr&oacute;nica Avanzada" + "<br>";
                        _strRechazoId = "1301-2";
                        return false;
                    }
                    _boolFiel = true;
                }
            }
            catch (Exception ex)
            {
                _strErrorCode = "9013";
                _strErrorMetodo = "validaCerFiel";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                }
                return false;
            }
            return true;
        }

        private Boolean validaIntegridadCertificado()
        {
            // Checks the certificate against the voucher: its validity window, the RFC in its
            // subject, the serial number against noCertificado, the Sello against the timbre's
            // SelloCFD, and for 3.3 that the SAT issued it. Along the way it may set _boolFiel,
            // _boolRFCEmisorSAT and _boolPCECFDI.
            _strErrorCode = "1501";
            _strErrorMetodo = "validaIntegridadCertificado";
            X509Certificate2 x509;
            try
            {
                // If the certificate cannot be decoded or loaded, the check fails with 1501-1
                // before any other test. An empty attribute also ends here, because an empty byte
                // array cannot be loaded.
                x509 = new X509Certificate2(Convert.FromBase64String(_strCertificado));
            }
            catch (Exception ex)
            {
                _strResultado = "El valor del atributo certificado no es correcto. no se pudo cargar el certificado " + "\r\n" + ex.Message;
                _strRechazoId = "1501-1";
                return false;
            }
            // Resets the thread culture to es-MX, which makes the day-first TryParse below
            // succeed.
            Thread.CurrentThread.CurrentCulture = new CultureInfo("es-MX");
            String strCerNumId = String.Empty;
            String strCerRfc = String.Empty;
            String strCerRazonSocial = String.Empty;
            String strSerialNumber = String.Empty;
            Dictionary<String, String> dicSubject = new Dictionary<String, String>();
            Dictionary<String, String> dicIssuer = new Dictionary<String, String>();
            StringBuilder objSbError = new StringBuilder();
            try
            {
                if (_strCertificado.Trim().Length <= 0)
                {
                    _strResultado = "No se pudo obtener el valor del certificado" + "\r\n" + "Verifique que el atributo Certificado exista o no este vacio.";
                    _strRechazoId = "1501-1";
                    return false;
                }

                DateTime dtFechaCert;

                // Same FIEL rule as validaCerFiel, applied again here so that callers reaching
                // this method without validaCerFiel also get _boolFiel set.
                if (!(x509.Subject.IndexOf("OU=") > -1))
                {
                    if (DateTime.TryParse("23/12/2013", out dtFechaCert))
                    {
                        if (!(_dtimeFecha >= dtFechaCert))
                        {
                            _strResultado = "Descripcion:<br>La fecha del comprobante  no válida para la emisi&oacute;n con la Firma Electrónica Avanzada" + "<br>";
                            _strRechazoId = "1501-2";
                            return false;
                        }
                        _boolFiel = true;
                    }
                }

                // The voucher date must lie between NotBefore and NotAfter inclusive; too early
                // fails with 1501-3 and too late with 1501-4.
                if (_dtimeFecha < x509.NotBefore)
                {
                    _strResultado = "El certificado aun no esta activo" + "\r\n" + "Fecha Comprobante " + _dtimeFecha.ToString("yyyy-MM-ddTHH:mm:ss") + "\r\n" + "Fecha Inicio Certificado " + x509.NotBefore.ToString("yyyy-MM-ddTHH:mm:ss");
                    _strRechazoId = "1501-3";
                    return false;
                }
                if (_dtimeFecha > x509.NotAfter)
                {
                    _strResultado = "El certificado ha caducado" + "\r\n" + "Fecha Comprobante " + _dtimeFecha.ToString("yyyy-MM-ddTHH:mm:ss") + "\r\n" + "Fecha Fin Certificado " + x509.NotAfter.ToString("yyyy-MM-ddTHH:mm:ss");
                    _strRechazoId = "1501-4";
                    return false;
                }

                String strSubject = x509.Subject;

                // Splits the subject into key/value pairs on commas and then on '='. For example,
                // "CN=Name, O=Org" gives the keys CN and O. A value containing a comma or '=' is
                // cut at that character, and a key appearing twice makes Add throw into the 9015
                // catch.
                foreach (String subString in strSubject.Split(','))
                {
                    if (subString.Contains("="))
                    {
                        dicSubject.Add(subString.Split('=')[0].Trim(' ', '"'), subString.Split('=')[1].Trim(' ', '"'));
                    }
                }

                // The value under OID.2.5.4.45 is taken as the certificate's RFC field. O and
                // SERIALNUMBER are read as well.
                foreach (KeyValuePair<String, String> pair in dicSubject)
                {
                    switch (pair.Key)
                    {
                        case "OID.2.5.4.45":
                            strCerRfc = pair.Value.ToString();
                            break;

                        case "O":
                            strCerRazonSocial = pair.Value.ToString();
                            break;

                        case "SERIALNUMBER":
                            strCerNumId = pair.Value.ToString();
                            break;
                    }
                }

                // The test uses Contains, so the emitter RFC only has to appear somewhere inside
                // the certificate's RFC field.
                if (!strCerRfc.Contains(_strRfcE))
                {
                    // A certificate carrying the SAT RFC literal is accepted for 3.3 only when the
                    // voucher has a CFDIRegistroFiscal complement. For other versions it is
                    // accepted with _boolRFCEmisorSAT set.
                    if (strCerRfc.Contains("SAT970701NN3"))
                    {
                        _boolRFCEmisorSAT = true;
                        if (_strversion.Equals("3.3"))
                        {
                            Boolean boolRegFiscal = false;
                            // Any entry in the returned array counts as the complement being
                            // present.
                            foreach (var item in f.getComplemento33(cfdi, "CFDIRegistroFiscal"))
                            {
                                if (!item.Equals(null)) 
                                { 
                                    boolRegFiscal = true; 
                                }
                            }
                            if (!boolRegFiscal) { _strResultado = "El certificado contiene el rfc del SAT SAT970701NN3 lo cual es incorrecto dado que no se tiene el Complemento de Registro Fiscal"; _strRechazoId = "1501-5"; return false; }
                        }
                    }
                    else
                    {
                        // For 3.3, a mismatched RFC is accepted only when the field contains a
                        // name from c_PCECFDI. For other versions a mismatch is not rejected here.
                        if (_strversion.Equals("3.3"))
                        {
                            foreach (object strpcecfdi in Enum.GetValues(typeof(Clases.Catalogos.c_PCECFDI)))
                            {
                                if (strCerRfc.Contains(strpcecfdi.ToString())) { _boolPCECFDI = true; break; }
                            }

                            if (!_boolPCECFDI)
                            {
                                objSbError.Append("Descripcion: El rfcEmisor: " + _strRfcE + " es incorrecto, al compararlo con el rfcEmisor extraido del atributo certificado: " + strCerRfc);
                                _strResultado = objSbError.ToString();
                                _strRechazoId = "1501-6";
                                return false;
                            }
                        }
                    }
                }
                else 
                { 
                    // The emitter being the SAT itself also sets _boolRFCEmisorSAT, which skips
                    // the next comparison and the database lookup.
                    if (_strRfcE.Equals("SAT970701NN3")) 
                    { 
                        _boolRFCEmisorSAT = true; 
                    } 
                }

                // For ordinary emitters, the voucher's certificate number must differ from the SAT
                // certificate number in the timbre.
                if (!(_boolRFCEmisorSAT || _boolPCECFDI))
                {
                    if (String.Equals(_strNoCer, _strNoCerSat))
                    {
                        objSbError.Append("Descripcion:<br>El noCertificado: " + _strNoCer + " no debe ser igual al noCertificadoSAT: " + _strNoCerSat);
                        _strResultado = objSbError.ToString(); 
                        _strRechazoId = "1501-9";
                        return false;
                    }
                }

                if (!Equals(Convert.ToDouble(_strversion), 2.0) && !Equals(Convert.ToDouble(_strversion), 2.2))
                {
                    if (!String.Equals(_strSello, _strSelloCfd))
                    {
                        objSbError.Append("Descripcion:<br>El sello es incorrecto, al compararlo con el atributo selloCFD del Complemento.");
                        _strResultado = objSbError.ToString();
                        _strRechazoId = "1501-10";
                        return false;
                    }
                }

                strSerialNumber = x509.SerialNumber; //Obtengo el serial de los numeros de certificado 
                if (_strversion.Equals("3.3"))
                {
                    // Keeps the second character of each pair in the hex serial. For example,
                    // "A1B2C3D4" loses indexes 0, 1, 2 and 3 of the shrinking string in turn and
                    // becomes "1234", which must equal noCertificado. This runs only for 3.3.
                    for (int i = 0; i < x509.SerialNumber.Length / 2; i++)
                    {
                        strSerialNumber = strSerialNumber.Remove(i, 1);//debido a que viene en hexadecimal se eliminan caracteres
                    }
                    if (!(_strNoCer.Equals(strSerialNumber)))
                    {
                        _strResultado = "El numero de certificado " + strSerialNumber+ " del CSD no es igual al del atributo noCertificado " + _strNoCer;
                        _strRechazoId = "1501-11";
                        return false;
                    }

                    // For 3.3, the issuer's OID.2.5.4.45 value must contain the SAT RFC literal.
                    // An issuer without that key is not rejected.
                    String strISR = x509.Issuer;
                    foreach (String subString in strISR.Split(','))
                    {
                        if (subString.Contains("="))
                        {
                            dicIssuer.Add(subString.Split('=')[0].Trim(' ', '"'), subString.Split('=')[1].Trim(' ', '"'));
                        }
                    }
                    foreach (KeyValuePair<String, String> pair in dicIssuer)
                    {
                        if (pair.Key.Equals("OID.2.5.4.45"))
                        {
                            strCerRfc = pair.Value.ToString();
                            if (!strCerRfc.Contains("SAT970701NN3")) { _strResultado = "El Certificado no fue emitido por el SAT." + "El emisor es  " + strCerRfc; _strRechazoId = "1501-12"; return false; }
                        }
                    }

                }

            }
            catch (Exception ex)
            {
                _strErrorMetodo = "validaIntegridadCertificado";
                _strErrorCode = "9015";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                }
                return false;
            }
            return true;
        }

        private Boolean validaMetodoPago()
        {
            try
            {
                // Runs only for 3.2, and only for vouchers dated on or after the cutoff below;
                // earlier vouchers pass untouched.
                _strErrorCode = "1601";
                _strErrorMetodo = "validaMetodoPago";
                Thread.CurrentThread.CurrentCulture = new CultureInfo("es-MX");
                if (_dtimeFecha >= DateTime.Parse("15/07/2016"))
                {
                    // Only purely numeric keys of 1 to 9 digits are looked up in the catalogue.
                    // Free-text entries such as "Efectivo" are skipped rather than rejected.
                    Regex regexCantidad = new Regex("^[0-9]{1,9}$");

                    // A comma list is checked entry by entry. For example, "01,Efectivo,99" looks
                    // up 01 and 99 and stops at the first key missing from the catalogue. The
                    // entries are not trimmed, so " 02" fails the pattern and is skipped.
                    if (_strMetodoPago.Split(',').Length > 1)
                    {
                        for (int i = 0; i <= _strMetodoPago.Split(',').Length - 1; i++)
                        {
                            if (regexCantidad.Match(_strMetodoPago.Split(',')[i]).Success)
                            {
                                if (!validaClaveMetodoPago(_strMetodoPago.Split(',')[i]))
                                {
                                    return false;
                                }
                            }
                        }
                    }
                    else
                    {
                        // A single value follows the same rule: it is looked up only when it is
                        // entirely numeric.
                        if (regexCantidad.Match(_strMetodoPago).Success)
                        {
                            if (!validaClaveMetodoPago(_strMetodoPago))
                            {
                                return false;
                            }
                        }

                    }
                    return true;
                }
                return true;
            }
            catch (Exception ex)
            {
                _strErrorCode = "9016";
                _strErrorMetodo = "validaMetodoPago";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                }
                return false;
            }
        }

        private Boolean validaClaveMetodoPago(String clave)
        {
            Boolean boolExiste = false;
            try
            {
                _strErrorCode = "1701";
                _strErrorMetodo = "validaClaveMetodoPago";
                DataTable objDT = new DataTable();
                DataAccess objDA = new DataAccess();
                // The catalogue is read from the database again for each key checked.
                if (objDA.getMetodoPago(_strSqlConexion, ref objDT))
                {
                    if (objDT.Rows.Count > 0)
                    {
                        foreach (DataRow row in objDT.Rows)
                        {
                            // The comparison ignores case. The first match ends the search.
                            if (row["clave"].ToString().ToUpper().Equals(clave.ToUpper()))
                            {
                                boolExiste = true;
                                break;
                            }
                        }

                        if (boolExiste == false)
                        {
                            _strResultado = "Metodo de pago no valido. <br> La clave " + clave + " no pertenece al catalogo. <br>Favor de revisar el siguiente catalogo <br>http://www.sat.gob.mx/informacion_fiscal/factura_electronica/Documents/Catalogo_FormasdePago.pdf";
                            _strRechazoId = "1701-1";
                        }
                        return boolExiste;
                    }
                    else
                    {
                        // An empty catalogue fails with 1701-2, and a failed query fails with
                        // 1701-3 using DataAccess.Error.
                        _strResultado = "no se encontro catalogo de metodo de pago. en la Base de datos";
                        _strRechazoId = "1701-2";
                        return boolExiste;
                    }
                }
                else
                {
                    boolExiste = false;
                    _strResultado = objDA.Error.Replace("'", "");
                    _strRechazoId = "1701-3";
                    return boolExiste;
                }

            }
            catch (Exception ex)
            {
                _strErrorCode = "9017";
                _strErrorMetodo = "validaClaveMetodoPago";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                }
                return boolExiste;
            }
        }

        private Boolean ValidacionAritmetica32()
        {
            // Recomputes the 3.2 figures. It collects every mismatch instead of stopping at the
            // first, and returns false if any was found.
            _strErrorMetodo = "ValidacionAritmetica32";
            _strErrorCode = "2501";
            try
            {
                StringBuilder s = new StringBuilder();
                Decimal dblImpTrasladados = 0;
                Decimal dblImpRetenidos = 0;
                Decimal dblTotal = 0;
                Boolean flag = true;
                // A voucher without concepts skips every check and returns true with an empty
                // ErrorValAritmetica.
                if (cfdi.comprobante32.Conceptos.Length > 0)
                {
                    for (Int32 i = 0; i < cfdi.comprobante32.Conceptos.Length; i++)
                    {
                        // Example: cantidad 2 times valorUnitario 10.50 gives 21.00. With
                        // RangoValidacion 0.50, an importe of 21.40 passes and 21.60 is reported.
                        Decimal dblCalculado = cfdi.comprobante32.Conceptos[i].cantidad * cfdi.comprobante32.Conceptos[i].valorUnitario;

                        if (cfdi.comprobante32.Conceptos[i].importe >= (dblCalculado - _intRangoValArit) && cfdi.comprobante32.Conceptos[i].importe <= (dblCalculado + _intRangoValArit))
                        {
                            dblTotal = dblTotal + dblCalculado;
                        }
                        else
                        {
                            _strRechazoId = "2501-1";     
                            flag = false;
                            // The computed amount is added even for a failing concept, so the
                            // subtotal check below compares against computed values, not declared
                            // ones.
                            dblTotal = dblTotal + dblCalculado;
                            s.Append("Importe incorrecto en el concepto numero " + i + "<br> importe del comprobante: " + cfdi.comprobante32.Conceptos[i].importe + " importe Calculado:" + dblCalculado + "<br>");
                        }
                    }

                    // The subtotal is compared with the sum of the computed concept amounts, using
                    // the same window.
                    if (!(cfdi.comprobante32.subTotal >= (dblTotal - _intRangoValArit) && cfdi.comprobante32.subTotal <= (dblTotal + _intRangoValArit)))
                    {
                        _strRechazoId = "2501-2";
                        flag = false;
                        s.Append("Subtotal incorrecto <br> subtotal del comprobante " + cfdi.comprobante32.subTotal + " Subtotal Calculado:" + dblTotal + "<br>");
                    }

                    #region Seccion de Totales
                    // When the voucher states no transferred tax total, the individual Traslados
                    // entries are summed instead.
                    if (!cfdi.comprobante32.Impuestos.totalImpuestosTrasladadosSpecified)
                    {
                        for (int i = 0; i < cfdi.comprobante32.Impuestos.Traslados.Length; i++)
                        {
                            dblImpTrasladados = dblImpTrasladados + cfdi.comprobante32.Impuestos.Traslados[i].importe;
                        }
                    }
                    else
                    {
                        dblImpTrasladados = cfdi.comprobante32.Impuestos.totalImpuestosTrasladados;
                    }

                    // Retained taxes follow the same rule, using the Retenciones entries.
                    if (!cfdi.comprobante32.Impuestos.totalImpuestosRetenidosSpecified)
                    {
                        for (int i = 0; i < cfdi.comprobante32.Impuestos.Retenciones.Length; i++)
                        {
                            dblImpRetenidos = dblImpRetenidos + cfdi.comprobante32.Impuestos.Retenciones[i].importe;
                        }
                    }
                    else
                    {
                        dblImpRetenidos = cfdi.comprobante32.Impuestos.totalImpuestosRetenidos;
                    }

                    // Example: concepts summing to 100.00, transferred 16.00, retained 0 and
                    // descuento 5.00 give 111.00.
                    Decimal dblCalculadoTotal = dblTotal + (dblImpTrasladados - dblImpRetenidos) - cfdi.comprobante32.descuento;
                    // The total is compared exactly, with no RangoValidacion window.
                    if (!(cfdi.comprobante32.total == dblCalculadoTotal))
                    {
                        _strRechazoId = "2501-3";
                        flag = false;
                        s.Append("Total incorrecto <br> Total del comprobante " + cfdi.comprobante32.total + " Total Calculado:" + dblCalculadoTotal + "<br>");
                    }
                    #endregion
                }

                _strErrorValAritmetica = s.ToString();
                return flag;
            }
            catch (Exception ex)
            {
                _strErrorMetodo = "ValidacionAritmetica32";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                }
                _strErrorCode = "9025";
                return false;
            }
        }

        public Boolean ValidaNomina()
        {
            try
            {
                Clases.Complementos.Nomina.Version12.ValNomina12 objNom12 = new Clases.Complementos.Nomina.Version12.ValNomina12();
                // Only 3.2 and 3.3 are validated; any other version returns true.
                switch (_strversion)
                {

                    case "3.2":
                        // 3.2 validates the single Nomina node at the position stored while
                        // reading.
                        objNom12.Complemento = cfdi.comprobante32.Complemento.Any[_intIndiceNomina].OuterXml;
                        objNom12.Cfd32 = cfdi.comprobante32;
                        if (!objNom12.ValidarNom12_32())
                        {
                            _strResultado = objNom12.Resultado;
                            _strRechazoId = objNom12.RechazoId;
                            _strErrorCode = objNom12.ErrorCode;
                            _strErrorMetodo = objNom12.ErrorMetodo;
                            return false;
                        }
                        break;
                    case "3.3":
                        objNom12.Cfd33 = cfdi.comprobante33;
                        // 3.3 validates every Nomina node under each listed Complemento element
                        // and stops at the first failure, copying the validator's result, codes
                        // and method.
                        for (int i = 0; i < _strIndiceNomina33.Length; i++)
                        {
                            if (!string.IsNullOrEmpty(_strIndiceNomina33[i].ToString()))
                            {
                                int intIndiceAux1 = int.Parse(_strIndiceNomina33[i].Split(',')[0]);
                                // Only the first number of each entry is used. The Any array is
                                // scanned by local name, so several Nomina nodes under one
                                // Complemento are all validated.
                                for (int j= 0; j<cfdi.comprobante33.Complemento[intIndiceAux1].Any.Length;j++)
                                {
                                    if (cfdi.comprobante33.Complemento[intIndiceAux1].Any[j].LocalName.Equals("Nomina"))
                                    {
                                        objNom12.Complemento = cfdi.comprobante33.Complemento[intIndiceAux1].Any[j].OuterXml;
                                        if (!objNom12.ValidarNom12_33())
                                        {
                                            _strResultado = objNom12.Resultado;
                                            _strRechazoId = objNom12.RechazoId;
                                            _strErrorCode = objNom12.ErrorCode;
                                            _strErrorMetodo = objNom12.ErrorMetodo;
                                            return false;
                                        }     
                                    }
                                }
                            }
                        }
                        break;
                }
                return true;
            }
            catch (Exception ex)
            {
                _strErrorMetodo = "ValidaNomina";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                }
                _strErrorCode = "9027";
                return false;
            }
        }

        private Boolean validaComercioExt10()
        {
            
            // Validates Comercio Exterior 1.0 on 3.2 vouchers, using the node at the 3.2
            // complement position and the SQL connection for its catalogues.
            CfdiEltavo.Clases.Complementos.ComercioExterior.Version10.ValComercioExt10 objCE10= new Complementos.ComercioExterior.Version10.ValComercioExt10();
            
            objCE10.sqlConexion = this._strSqlConexion;

            try
            {
                // Overwrites any PathCatalogos the caller set with the Catalogos folder under the
                // application base directory.
                PathCatalogos = System.AppDomain.CurrentDomain.BaseDirectory + "\\Catalogos\\";
                // On failure, the validator's result, codes and method replace this class's output
                // fields.
                if (!objCE10.ValidarComExt(cfdi.comprobante32, cfdi.comprobante32.Complemento.Any[_intIndiceCCE].OuterXml))
                {
                    _strResultado = objCE10.Resultado.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                    _strErrorCode = objCE10.ErrorCode;
                    _strRechazoId = objCE10.RechazoId;
                    _strErrorMetodo = objCE10.ErrorMetodo;
                    return false;
                }

            }
            catch (Exception ex)
            {
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                }
                _strErrorCode = "9028";
                _strErrorMetodo = "validaComercioExt10";
                return false;
            }
            return true;
        }

        private Boolean validaComercioExt11()
        {
            try
            {
                // Overwrites PathCatalogos as in version 1.0. The 3.3 branch then passes this
                // value to the validator.
                PathCatalogos = System.AppDomain.CurrentDomain.BaseDirectory + "\\Catalogos\\";
                Clases.Complementos.ComercioExterior.Version11.ValComercioExt11 oCE11 = new Complementos.ComercioExterior.Version11.ValComercioExt11();
                // Only 3.2 and 3.3 are handled; any other version returns true.
                switch (_strversion)
                {
                    case "3.2":
                        oCE11.Cfd32 = cfdi.comprobante32;
                        oCE11.sqlConexion = this._strSqlConexion;
                        oCE11.Complemento = cfdi.comprobante32.Complemento.Any[_intIndiceCCE].OuterXml;
                        if (!oCE11.ValidarComExt11_32())
                        {
                            _strResultado = oCE11.Resultado.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                            _strErrorCode = oCE11.ErrorCode;
                            _strErrorMetodo = oCE11.ErrorMetodo;
                            _strRechazoId = oCE11.RechazoId;
                            return false;
                        }
                        break;
                    case "3.3":
                        oCE11.Cfd33 = this.cfdi.comprobante33;
                        oCE11.sqlConexion = this._strSqlConexion;
                        oCE11.PathCatalogos = _strPathCatalogos;
                        // 3.3 validates every listed ComercioExterior node and stops at the first
                        // failure. For example, an entry "0,2" selects Complemento[0].Any[2].
                        for (int i = 0; i < _strIndiceCCE33.Length; i++)
                        {
                            if (!string.IsNullOrEmpty(_strIndiceCCE33[i].ToString()))
                            {
                                int intIndiceAux1 = int.Parse(_strIndiceCCE33[i].Split(',')[0]);
                                int intIndiceAux2 = int.Parse(_strIndiceCCE33[i].Split(',')[1]);

                                oCE11.Complemento = cfdi.comprobante33.Complemento[intIndiceAux1].Any[intIndiceAux2].OuterXml;
                                if (!oCE11.ValidarComExt11_33(cfdi.comprobante33))
                                {
                                    _strResultado = oCE11.Resultado.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                                    _strErrorCode = oCE11.ErrorCode;
                                    _strErrorMetodo = oCE11.ErrorMetodo;
                                    _strRechazoId = oCE11.RechazoId;
                                    return false;
                                }
                            }
                        }
                        break;
                }

                return true;
            }
            catch (Exception ex)
            {
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                }
                _strErrorCode = "9029";
                _strErrorMetodo = "validaComercioExt11";
                return false;
            }
        }

        public Boolean ValidaINE11()
        {
            try
            {
                // Reads comprobante33 whatever the version. ValidarCFDI calls this when the INE
                // version read is 1.1.
                Clases.Complementos.INE.Version11.ValINE11 INE11 = new Clases.Complementos.INE.Version11.ValINE11();
                INE11.Cfd33 = cfdi.comprobante33;
                // Each non-empty entry selects one INE node, and the first failure stops the loop
                // with the validator's codes copied out.
                for (int i = 0; i < _strIndiceINE33.Length; i++)
                {
                    if (!string.IsNullOrEmpty(_strIndiceINE33[i].ToString()))
                    {
                        int intIndiceAux1 = int.Parse(_strIndiceINE33[i].Split(',')[0]);
                        int intIndiceAux2 = int.Parse(_strIndiceINE33[i].Split(',')[1]);

                        INE11.Complemento = cfdi.comprobante33.Complemento[intIndiceAux1].Any[intIndiceAux2].OuterXml;
                        if (!INE11.ValidarINE11())
                        {
                            _strResultado = INE11.Resultado.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                            _strErrorCode = INE11.ErrorCode;
                            _strErrorMetodo = INE11.ErrorMetodo;
                            _strRechazoId = INE11.RechazoId;
                            return false;
                        }
                    }
                }

                return true;
            }
            catch (Exception ex)
            {
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                }
                _strErrorCode = "9031";
                _strErrorMetodo = "ValidaINE11";
                return false;
            }
        }

        public Boolean ValidaCRP10()
        {
            try
            {
                // Same entry format and stop-at-first-failure loop as ValidaINE11, applied to the
                // Pagos nodes.
                Clases.Complementos.Pagos.Version10.ValPagos10 Pagos10 = new Clases.Complementos.Pagos.Version10.ValPagos10();
                Pagos10.Cfd33 = cfdi.comprobante33;
                for (int i = 0; i< _strIndicePagos33.Length; i++)
                {
                    if (!string.IsNullOrEmpty(_strIndicePagos33[i].ToString()))
                    {
                        int intIndiceAux1 = int.Parse(_strIndicePagos33[i].Split(',')[0]);
                        int intIndiceAux2 = int.Parse(_strIndicePagos33[i].Split(',')[1]);

                        Pagos10.Complemento = cfdi.comprobante33.Complemento[intIndiceAux1].Any[intIndiceAux2].OuterXml;
                        if (!Pagos10.ValidarPagos10())
                        {
                            _strResultado = Pagos10.Resultado.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                            _strErrorCode = Pagos10.ErrorCode;
                            _strErrorMetodo = Pagos10.ErrorMetodo;
                            _strRechazoId = Pagos10.RechazoId;
                            return false;
                        }
                    }
                }

                return true;
            }
            catch (Exception ex)
            {
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                }
                _strErrorCode = "9032";
                _strErrorMetodo = "ValidaCRP10";
                return false;
            }
        }

        public Boolean ValidaECC12()
        {
            try
            {
                // Same loop for the EstadoDeCuentaCombustible 1.2 nodes. This validator receives
                // the whole comprobante33 as an argument as well as through Cfd33.
                Clases.Complementos.ECC.Version12.ValEcc12 ECC12 = new Clases.Complementos.ECC.Version12.ValEcc12();
                ECC12.Cfd33 = cfdi.comprobante33;
                for (int i = 0; i < _strIndiceEcc33.Length; i++)
                {
                    if (!string.IsNullOrEmpty(_strIndiceEcc33[i].ToString()))
                    {
                        int intIndiceAux1 = int.Parse(_strIndiceEcc33[i].Split(',')[0]);
                        int intIndiceAux2 = int.Parse(_strIndiceEcc33[i].Split(',')[1]);

                        ECC12.Complemento = cfdi.comprobante33.Complemento[intIndiceAux1].Any[intIndiceAux2].OuterXml;
                        if (!ECC12.ValidarECc12(cfdi.comprobante33))
                        {
                            _strResultado = ECC12.Resultado;
                            _strRechazoId = ECC12.RechazoId;
                            _strErrorCode = ECC12.ErrorCode;
                            _strErrorMetodo = ECC12.ErrorMetodo;
                            return false;
                        }
                    }
                }
                return true;
            }
            catch (Exception ex)
            {
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                }
                _strErrorCode = "9033";
                _strErrorMetodo = "ValidaECC12";
                return false;
            }
        }


        private Boolean validarXsd()
        {
            // Checks the timbre count, rewrites the XML with only known namespaces declared, then
            // validates it against the cached schema for the version. Every schema error is
            // collected into one message rather than stopping at the first.
            _strErrorCode = "1801";
            _strErrorMetodo = "validarXsd";

            try
            {
                String strPathEsquema = String.Empty;
                String strPathEstilos = String.Empty;
                String strCadenaXml = String.Empty;

                Funciones objFuncion = new Funciones();

                // A CFDI must carry exactly one timbre; both none and several fail with 1801-1.
                if (_boolCfdi)
                {
                    if (_intContadorTFD > 1)
                    {
                        _strRechazoId = "1801-1";
                        _strResultado = "El comprobante contiene mas de un Timbre Fiscal Digital";
                        return false; 
                    }

                    if (_intContadorTFD < 1)
                    {
                        _strRechazoId = "1801-1";
                        _strResultado = "El comprobante no contiene ningun Timbre Fiscal Digital";
                        return false; 
                    }
                }
                // The cleaned copy, with the Addenda removed on the next line, is what gets
                // validated; _xml is not changed.
                strCadenaXml = objFuncion.limpiarXml(_xml.InnerXml);

                //elimino Addenda
                strCadenaXml = objFuncion.removeAddenda(strCadenaXml);

                // AgregaEsquemaXSD must run before removeNameSpace, because it sets the complement
                // flags that decide which namespaces removeNameSpace declares. It can also reject
                // complements used outside their dates.
                if (!AgregaEsquemaXSD())
                {
                    return false;
                }

                // removeNameSpace drops the document's own namespace declarations and adds back
                // only those flagged. A prefix used in the voucher that is not among them makes
                // the rewritten text unparsable, and Read below throws into the 9018 catch.
                strCadenaXml = removeNameSpace(strCadenaXml, cfdi, _strversion);

                #region AgragarXSD
                // A new set is built on each call but stored only when the version is not cached
                // yet. Otherwise it is discarded and the cached set is used.
                XmlSchemaSet objXSDCfd = new XmlSchemaSet();

                switch (_strversion)
                {
                    case "2.0":
                        if (!dicXsd.ContainsKey("2.0"))
                        {
                            objXSDCfd.Add(null, _strPathEsquema + "2011\\cfdv2.xsd");
                            objXSDCfd.Compile();
                            // The second ContainsKey inside the lock stops a thread that compiled
                            // the same schema at the same time from adding a duplicate key, which
                            // would throw.
                            lock (dicXsd)
                            {
                                if (!dicXsd.ContainsKey("2.0"))
                                {
                                    dicXsd.Add("2.0", objXSDCfd);
                                }
                            }
                        }
                        break;
                    case "2.2":
                        if (!dicXsd.ContainsKey("2.2"))
                        {
                            objXSDCfd.Add(null, _strPathEsquema + "2012\\cfdv22.xsd");
                            objXSDCfd.Compile();
                            lock (dicXsd)
                            {
                                if (!dicXsd.ContainsKey("2.2"))
                                {
                                    dicXsd.Add("2.2", objXSDCfd);
                                }
                            }
                        }
                        break;
                    case "3.0":
                        if (!dicXsd.ContainsKey("3.0"))
                        {
                            objXSDCfd.Add(null, _strPathEsquema + "2011\\cfdv3.xsd");
                            objXSDCfd.Compile();
                            lock (dicXsd)
                            {
                                if (!dicXsd.ContainsKey("3.0"))
                                {
                                    dicXsd.Add("3.0", objXSDCfd);
                                }
                            }
                        }
                        break;
                    case "3.2":
                        if (!dicXsd.ContainsKey("3.2"))
                        {
                            objXSDCfd.Add(null, _strPathEsquema + "2014\\cfdv32.xsd");
                            objXSDCfd.Compile();
                            lock (dicXsd)
                            {
                                if (!dicXsd.ContainsKey("3.2"))
                                {
                                    dicXsd.Add("3.2", objXSDCfd);
                                }
                            }
                        }
                        break;
                    case "3.3":
                        if (!dicXsd.ContainsKey("3.3"))
                        {
                            objXSDCfd.Add(null, _strPathEsquema + "2017\\cfdv33.xsd");
                            objXSDCfd.Compile();
                            lock (dicXsd)
                            {
                                if (!dicXsd.ContainsKey("3.3"))
                                {
                                    dicXsd.Add("3.3", objXSDCfd);
                                }
                            }
                        }
                        break;
                }
                #endregion

                // These fields are read by validationCallback during Read, so they must be
                // assigned before the reader is created.
                xsdSbRes = new StringBuilder();
                settings = new XmlReaderSettings();
                settings.ValidationType = ValidationType.Schema;
                // Warnings are reported to the callback as well as errors, and both end up in the
                // message.
                settings.ValidationFlags = XmlSchemaValidationFlags.ReportValidationWarnings;
                settings.Schemas = dicXsd[_strversion];
                // The handler appends each problem to xsdSbRes instead of throwing, so reading
                // continues to the end of the document.
                settings.ValidationEventHandler += new ValidationEventHandler(validationCallback);
                readerXsd = XmlReader.Create(new StringReader(strCadenaXml), settings);

                // Reading to the end drives the schema validation. The loop also records element
                // names by depth for the callback's paths.
                while (readerXsd.Read())
                {
                    if (readerXsd.NodeType != XmlNodeType.Element) { continue; }
                    // Example: for cfdi:Comprobante/cfdi:Conceptos/cfdi:Concepto, entries 0 to 2
                    // hold those three names, so an error inside Concepto can be reported with its
                    // full path.
                    switch (readerXsd.Depth)
                    {
                        case 0:
                            xsdLevel[0] = readerXsd.Name;
                            break;
                        case 1:
                            xsdLevel[1] = readerXsd.Name;
                            break;
                        case 2:
                            xsdLevel[2] = readerXsd.Name;
                            break;
                        case 3:
                            xsdLevel[3] = readerXsd.Name;
                            break;
                        case 4:
                            xsdLevel[4] = readerXsd.Name;
                            break;
                        case 5:
                            xsdLevel[5] = readerXsd.Name;
                            break;
                        case 6:
                            xsdLevel[6] = readerXsd.Name;
                            break;
                        case 7:
                            xsdLevel[7] = readerXsd.Name;
                            break;
                        case 8:
                            xsdLevel[8] = readerXsd.Name;
                            break;
                        case 9:
                            xsdLevel[9] = readerXsd.Name;
                            break;
                        case 10:
                            xsdLevel[10] = readerXsd.Name;
                            break;
                    }
                    // Last element name seen.
                    xsdElement = readerXsd.Name;
                }
                // Any collected text fails the check with 1801-2, and that text becomes Resultado.
                if (xsdSbRes.ToString().Trim().Length > 0)
                {
                    _strResultado = xsdSbRes.ToString();
                    _strErrorCode = "1801";
                    _strErrorMetodo = "validarXsd";
                    _strRechazoId = "1801-2";
                    return false;
                }
            }
            catch (Exception ex)
            {
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                }
                _strErrorMetodo = "validarXsd";
                _strErrorCode = "9018";
                return false;
            }
            return true;
        }
        #region Meotodos Event validationCallback
        private void validationCallback(Object sender, ValidationEventArgs args)
        {
            // Builds a readable location for each schema message from the reader's current node
            // and the names stored in xsdLevel, and appends both to xsdSbRes.
            String strXPath = String.Empty;
            String strMienbro = String.Empty;
            String strAttributeName = String.Empty;
            String strAttributeValue = String.Empty;
            String strElementName = String.Empty;
            String strMessage = String.Empty;

            // The reader can be positioned on an attribute, on an element, or on another node when
            // the event fires.
            switch (readerXsd.NodeType)
            {
                case XmlNodeType.Attribute:
                    strAttributeName = readerXsd.LocalName;
                    strAttributeValue = readerXsd.Value;
                    // Moving to the owning element makes Depth the element's depth, so the loop
                    // below lists only its ancestors. Example: an error on Importe of a Concepto
                    // at depth 2 gives "/cfdi:Comprobante/cfdi:Conceptos", then
                    // "/cfdi:Concepto/@Importe" with its value.
                    if (readerXsd.MoveToElement())
                    {
                        strElementName = readerXsd.Name;
                    }
                    for (int i = 0; i < readerXsd.Depth; i++)
                    {
                        strXPath = strXPath + "/" + xsdLevel[i];
                    }
                    // Moves back to the attribute, so the validating reader continues from the
                    // position where the event fired.
                    readerXsd.MoveToAttribute(strAttributeName);
                    strMessage = "XPath: /" + strXPath + "/" + strElementName + "/@" + strAttributeName + "=" + "\"" + strAttributeValue + "\"";
                    xsdSbRes.Append(args.Message.Trim() + "\r\n" + strMessage + "\r\n");
                    break;

                case XmlNodeType.Element:
                    strElementName = readerXsd.Name;
                    // The member named between the first pair of apostrophes in the message is
                    // captured.
                    strMienbro = args.Message.Split('\'')[1];
                    for (int i = 0; i < readerXsd.Depth; i++)
                    {
                        strXPath = strXPath + "/" + xsdLevel[i];
                    }
                    strMessage = "XPath: /" + strXPath + "/" + strElementName;
                    // A trailing slash marks an element that has content.
                    if (!readerXsd.IsEmptyElement)
                    {
                        strMessage = strMessage + "/";
                    }
                    xsdSbRes.Append(args.Message.Trim() + "\r\n" + strMessage + "\r\n");
                    break;

                default:
                    // Other node types include the entry at the current depth in the path.
                    for (int i = 0; i <= readerXsd.Depth; i++)
                    {
                        strXPath = strXPath + "/" + xsdLevel[i];
                    }
                    strMessage = "XPath: /" + strXPath;
                    xsdSbRes.Append(args.Message.Trim() + "\r\n" + strMessage + "\r\n");
                    break;
            }
        }
        #endregion

        private Boolean ValidaRutaArchivos()
        {
            // Checks both folders even when the first is missing. If both are missing, the message
            // and id of the styles folder are the ones left.
            Boolean bolDatoOk = true;
            
            try
            {
                _strErrorCode = "301";
                _strErrorMetodo = "validaRutaArchivos";
                if (!Directory.Exists(_strPathEsquema))
                {
                    _strResultado = "no se encontro el siguiente path " + _strPathEsquema + " favor de revisar";
                    _strRechazoId = "301-1";
                    bolDatoOk = false;
                }
                if (!Directory.Exists(_strPathEstilos))
                {
                    _strResultado = "no se encontro el siguiente path " + _strPathEstilos + " favor de revisar";
                    _strRechazoId = "301-2";
                    bolDatoOk = false;
                }


            }
            catch (Exception ex)
            {
                bolDatoOk = false;
                _strErrorCode = "9003";
                _strErrorMetodo = "validaRutaArchivos";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                }
            }
            return bolDatoOk;
        }

        public Boolean AgregaEsquemaXSD()
        {
            // Walks every complement element, and for 3.2 and 3.3 the complements inside concepts
            // too, and passes each lower-cased local name to AgregaNS. The first rejection from
            // AgregaNS stops the walk.
            _strErrorCode = "1901";
            _strErrorMetodo = "AgregaEsquemaXSD";
            try
            {
                string strArregloAux = string.Empty;

                switch (_strversion)
                {
                    case "2.0":
                        #region 2.0
                        // For 2.0 and 3.0, Complemento is dereferenced directly, so a voucher
                        // without it throws into the 9019 catch. 2.2 tests for null first.
                        if (cfdi.comprobante20.Complemento.Any.Length > 0)
                        {
                            for (int i = 0; i < cfdi.comprobante20.Complemento.Any.Length; i++)
                            {
                                if (!AgregaNS(cfdi.comprobante20.Complemento.Any[i].LocalName.ToString().ToLower()))
                                {
                                    return false;
                                }
                            }
                        }
                        #endregion
                        break;

                    case "2.2":
                        #region 2.2
                        if (cfdi.comprobante22.Complemento != null && cfdi.comprobante22.Complemento.Any.Length > 0)
                        {
                            for (int i = 0; i < cfdi.comprobante22.Complemento.Any.Length; i++)
                            {
                                if (!AgregaNS(cfdi.comprobante22.Complemento.Any[i].LocalName.ToString().ToLower()))
                                {
                                    return false;
                                }
                            }
                        }
                        #endregion
                        break;

                    case "3.0":
                        #region 3.0
                        if (cfdi.comprobante30.Complemento.Any.Length > 0)
                        {
                            for (int i = 0; i < cfdi.comprobante30.Complemento.Any.Length; i++)
                            {
                                if (!AgregaNS(cfdi.comprobante30.Complemento.Any[i].LocalName.ToString().ToLower()))
                                {
                                    return false;
                                }
                            }
                        }
                        #endregion
                        break;

                    case "3.2":
                        #region 3.2
                        // For 3.2, concept complements are found by the runtime type name of each
                        // Items entry; other entry types are ignored.
                        if (cfdi.comprobante32.Conceptos.Length > 0)
                        {
                            
                            for (int i = 0; i < cfdi.comprobante32.Conceptos.Length; i++)
                            {
                                if (cfdi.comprobante32.Conceptos[i].Items != null)
                                {
                                    if (cfdi.comprobante32.Conceptos[i].Items.Length > 0)
                                    {
                                        for (int j = 0; j < cfdi.comprobante32.Conceptos[i].Items.Length; j++)
                                        {
                                            if (cfdi.comprobante32.Conceptos[i].Items[j].GetType().Name.Equals("ComprobanteConceptoComplementoConcepto"))
                                            {
                                                CfdiEltavo.Clases.Comprobante32.ComprobanteConceptoComplementoConcepto objConceptoCFD = (CfdiEltavo.Clases.Comprobante32.ComprobanteConceptoComplementoConcepto)cfdi.comprobante32.Conceptos[i].Items[j];
                                                if (objConceptoCFD.Any != null)
                                                {
                                                    for (int k = 0; k < objConceptoCFD.Any.Length; k++)
                                                    {
                                                        if (!AgregaNS(objConceptoCFD.Any[k].LocalName.ToString().ToLower()))
                                                        {
                                                            return false;
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                        if (cfdi.comprobante32.Complemento.Any.Length>0)
                        {
                            for (int i = 0; i < cfdi.comprobante32.Complemento.Any.Length; i++)
                            {
                                if (!AgregaNS(cfdi.comprobante32.Complemento.Any[i].LocalName.ToString().ToLower()))
                                {
                                    return false;
                                }
                            }
                        }
                        #endregion
                        break;

                    case "3.3":
                        #region 3.3
                        if (cfdi.comprobante33.Conceptos.Length > 0)
                        {
                            for (int i = 0; i < cfdi.comprobante33.Conceptos.Length; i++)
                            {
                                if (cfdi.comprobante33.Conceptos[i].ComplementoConcepto != null)
                                {
                                    if (cfdi.comprobante33.Conceptos[i].ComplementoConcepto.Any.Length>0)
                                    {
                                        for (int j=0; j< cfdi.comprobante33.Conceptos[i].ComplementoConcepto.Any.Length; j++)
                                        {
                                                if (!AgregaNS(cfdi.comprobante33.Conceptos[i].ComplementoConcepto.Any[j].LocalName.ToString().ToLower()))
                                                {
                                                    return false;
                                                }
                                            
                                        }
                                    }
                                }
                            }
                        }
                        // For 3.3, every Complemento element and each of its Any nodes is visited.
                        for (int i = 0; i< cfdi.comprobante33.Complemento.Length;i++)
                        {
                            for (int j =0; j< cfdi.comprobante33.Complemento[i].Any.Length; j++)
                            {
                                if (!AgregaNS(cfdi.comprobante33.Complemento[i].Any[j].LocalName.ToString().ToLower()))
                                {
                                    return false;
                                }
                            }
                        }
                        #endregion
                        break;
                }

                return true;
            }
            catch (Exception ex)
            {
                _strErrorMetodo = "AgregaEsquemaXSD";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                }
                _strErrorCode = "9019";
                return false;
            }
        }

        public Boolean AgregaNS(String strcomplemento)
        {
            // Sets the namespace flag for a known complement name. Some names also check the
            // voucher date against the validity window of the complement version found while
            // reading. Names it does not list pass without a flag, so removeNameSpace declares no
            // namespace for them.
            _strErrorCode = "2001";
            _strErrorMetodo = "AgregaNS";
            try
            {
                // The names arrive lower-cased from AgregaEsquemaXSD, so each case is written in
                // lower case.
                switch (strcomplemento)
                {
                    case "insteducativas":
                        _boolComplementoIedu = true;
                        break;
                    case "ventavehiculos":
                        _boolComplementoVehiculos = true;
                        break;
                    case "porcuentadeterceros":
                        _boolComplementoTerceros = true;
                        break;
                    case "acreditamientoieps":
                        _boolComplementoAieps = true;
                        break;
                    case "estadodecuentacombustible":
                        // Version 1.2 must come after its start date. 1.1 must come after its own
                        // start date. Any other version must come before the 1.1 start date. Each
                        // accepted version sets its own flag and namespace.
                        if (_strVersionEcc.Equals("1.2"))
                        {
                            if (_dtimeFecha <= DateTime.Parse("11/06/2018"))
                            {
                                _strRechazoId = "2001-3";
                                _strResultado = "La estructura del comprobante es incorrecta<br>El Complemento ECC Monederos Electronicos version 1.2 esta fuera de fecha <br> Vigencia apartir  el 12 de junio de 2018";
                                return false;
                            }
                            _boolComplementoEcc12 = true;
                        }
                        else
                        {
                            if (_strVersionEcc.Equals("1.1"))
                            {
                                if (_dtimeFecha <= DateTime.Parse("15/11/2015"))
                                {
                                    _strRechazoId = "2001-2";
                                    _strResultado = "La estructura del comprobante es incorrecta<br>El Complemento ECC Monederos Electronicos version 1.1 esta fuera de fecha <br> Vigencia apartir  el 16 de Noviembre de 2015";
                                    return false;
                                }
                                _boolComplementoEcc11 = true;
                            }
                            else
                            {
                                if (_dtimeFecha >= DateTime.Parse("15/11/2015"))
                                {
                                    _strRechazoId = "2001-1";
                                    _strResultado = "La estructura del comprobante es incorrecta<br>El Complemento ECC Monederos Electronicos esta fuera de fecha <br> Vigencia hasta el 15 de Noviembre de 2015";
                                    return false;
                                }
                                _boolComplementoEcc = true;
                            }
                        }
                        break;
                    case "donatarias":
                        _boolComplementoDonat = true;
                        break;
                    case "divisas":
                        _boolComplementoDivisas = true;
                        break;
                    case "impuestoslocales":
                        _boolComplementoImplocal = true;
                        break;
                    case "leyendasfiscales":
                        _boolComplementoLeyendas = true;
                        break;
                    case "pfintegrantecoordinado":
                        _boolComplementoPfic = true;
                        break;
                    case "turistapasajeroextranjero":
                        _boolComplementoTuristaPE = true;
                        break;
                    case "complemento_spei":
                        _boolComplementoSpei = true;
                        break;
                    case "detallista":
                        _boolComplementoDetallista = true;
                        break;
                    case "cfdiregistrofiscal":
                        _boolComplementoRegFiscal = true;
                        break;
                    case "timbrefiscaldigital":
                        _boolComplementoTfd = true;
                        break;
                    case "nomina":
                        // Nomina 1.1 must not be later than its end date. Every other Nomina
                        // version is treated as 1.2.
                        if (_strVersionNomina.Equals("1.1"))
                        {
                            if (_dtimeFecha > DateTime.Parse("31/05/2017"))
                            {
                                _strRechazoId = "2001-4";
                                _strResultado = "La estructura del comprobante es incorrecta<br>El Complemento Nomina esta fuera de fecha <br> Vigencia hasta el 31 de Marzo de 2017";
                                return false;
                            }
                            _boolComplementoNomina = true;
                        }
                        else
                        {
                            _boolComplementoNomina12 = true;
                        }
                        break;
                    case "pagoenespecie":
                        _boolComplementoPagoEspecie = true;
                        break;
                    case "valesdedespensa":
                        _boolComplementoValesDespensa = true;
                        break;
                    case "consumodecombustibles":
                        // 1.0 is accepted up to the cutoff date, and any other version only after
                        // it, which selects the 11 namespace.
                        if (_strVersionConsumoCombustibles.Equals("1.0"))
                        {
                            if (_dtimeFecha > DateTime.Parse("11/06/2018"))
                            {
                                _strRechazoId = "2001-5";
                                _strResultado = "La estructura del comprobante es incorrecta<br>>El Complemento Consumo de Combustibles version 1.0 esta fuera de fecha <br> vigencia hasta el 11 de junio de 2018";
                                return false;
                            }
                            _boolComplementoConsumoCombustibles = true;
                        }
                        else
                        {
                            if (_dtimeFecha <= DateTime.Parse("11/06/2018"))
                            {
                                _strRechazoId = "2001-6";
                                _strResultado = "La estructura del comprobante es incorrecta<br>El Complemento Consumo de Combustibles version 1.1 esta fuera de fecha <br> Vigencia apartir el 12 de junio de 2018";
                                return false;
                            }
                            _boolComplementoConsumoCombustibles11 = true;
                        }
                        break;
                    case "aerolineas":
                        _boolComplementoAerolineas = true;
                        break;
                    case "notariospublicos":
                        _boolComplementoNotarios = true;
                        break;
                    case "vehiculousado":
                        _boolComplementoVehiculoUsado = true;
                        break;
                    case "parcialesconstruccion":
                        _boolComplementoservicioparcialconstruccion = true;
                        break;
                    case "renovacionysustitucionvehiculos":
                        _boolComplementorenovacionysustitucionvehiculos = true;
                        break;
                    case "certificadodedestruccion":
                        _boolComplementocertificadodestruccion = true;
                        break;
                    case "obrasarteantiguedades":
                        _boolComplementoObras = true;
                        break;
                    case "ine":
                        _boolComplementoINE = true;
                        break;
                    case "comercioexterior":
                        // CCE 1.0 must come before its cutoff; any other version is treated as
                        // 1.1.
                        if (_strVersionCCE.Equals("1.0"))
                        {
                            if (_dtimeFecha >= DateTime.Parse("01/03/2017"))
                            {
                                _strRechazoId = "2001-7";
                                _strResultado = "La estructura del comprobante es incorrecta<br>El Complemento Comercio Exterior esta fuera de fecha <br> Vigencia hasta el 28 de Febrero de 2017";
                                return false;
                            }
                            _boolComplementoCCE = true;
                        }
                        else
                        {
                            _boolComplementoCCE11= true;
                        }
                        break;
                    case "pagos":
                        _boolComplementoRecPagos = true;
                        break;
                    case "estadodecuentabancario":
                        // This complement is checked only for date and sets no flag, so
                        // removeNameSpace declares no namespace for it.
                        if (_dtimeFecha > DateTime.Parse("30/06/2013"))
                        {
                            _strRechazoId = "2001-8";
                            _strResultado = "La estructura del comprobante es incorrecta<br>El complemento ECB esta fuera de fecha";
                            return false;
                        }
                        break;
                    case "prestadoresdeserviciosdecfdsp":
                        // The major version is the text before the first dot, so every 3.x voucher
                        // carrying this complement is rejected.
                        if (_strversion.Split('.')[0].Equals("3"))
                        {
                            _strRechazoId = "2001-9";
                            _strResultado = "La estructura del comprobante es incorrecta<br>El complemento prestadoresdeserviciosdecfdsp solo aplica para las versiones 2.0 y 2.2";
                            return false;
                        }
                        break;
                    case "prestadoresdeserviciosdecfd":
                        if (_strversion.Split('.')[0].Equals("3"))
                        {
                            _strRechazoId = "2001-10";
                            _strResultado = "La estructura del comprobante es incorrecta<br>El complemento prestadoresdeserviciosdecfd solo aplica para las versiones 2.0 y 2.2";
                            return false;
                        }
                        break;
                }
                // Names not listed above fall through to here and are accepted.
                return true;
            }
            catch (Exception ex)
            {
                _strErrorMetodo = "AgregaNS";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                }
                _strErrorCode = "9020";
                return false;
            }
        }
        /// <summary>
        /// Metodo privado para limpiar las ns
        /// </summary>
        /// <param name="strXml"></param>
        /// <returns>string con el Xml ya con el cambio de NS </returns>
        /// <seealso cref="CfdiEltavo.Clases.Eltavo.LimpiaNS"/>
        public String LimpiaNS(ref String strXml)
        {
            // Removes non-SAT namespace declarations and non-SAT schema locations from strXml. The
            // result is written back through the ref parameter and also returned.
            XPathDocument xpathdoc = new XPathDocument(new StringReader(strXml));
            XPathNavigator referenceDocNav = xpathdoc.CreateNavigator();
            // Only namespaces in scope at the root element are examined.
            referenceDocNav.MoveToFollowing(XPathNodeType.Element);
            IDictionary<string, string> namespaces = referenceDocNav.GetNamespacesInScope(XmlNamespaceScope.All);

            foreach (KeyValuePair<string, string> kvp in namespaces)
            {
                // A declaration is removed when its URI contains neither of the two host names
                // tested. The match is the exact text xmlns:prefix="uri", so a declaration written
                // with single quotes or extra spaces is left in place.
                if (!kvp.Value.ToLower().Contains("www.sat.gob.mx") && !kvp.Value.ToLower().Contains("www.w3.org"))
                {
                    String strNamespace = "xmlns:" + kvp.Key.ToString() + "=" + "\"" + kvp.Value.ToString() + "\"";
                    strXml = strXml.Replace(strNamespace, "");
                }
            }

            // The schemaLocation is read from _xml, not from strXml, so the instance document must
            // be loaded. A document without a schemaLocation attribute makes the next line throw.
            XmlNode sSL = _xml.SelectSingleNode("//@*[local-name()='schemaLocation']");
            // Split with no arguments splits on white space, giving alternating namespace URIs and
            // schema file locations.
            String[] SSLN = sSL.Value.Split();
            foreach (String strSSLN in SSLN)
            {
                if (!strSSLN.ToLower().Contains("www.sat.gob.mx"))
                {
                    if (strSSLN.ToString().Contains(".xsd"))
                    {
                        strXml = strXml.Replace(strSSLN.ToString(), "");
                    }
                }
            }
            // Only .xsd locations outside the SAT host are removed; their namespace URIs stay in
            // the string.
            return strXml;
        }

        private String removeNameSpace(String xmlDoc, CFDI cfdi, String version)
        {
            #region
            // Rebuilds the XML as text. It writes a fixed UTF-8 declaration, drops every namespace
            // and xsi attribute, and adds on the Comprobante element only the declarations that
            // the complement flags call for. Element, text and end-element nodes are copied;
            // comments, CDATA, processing instructions and white space are not written.
            XmlTextReader reader = new XmlTextReader(new StringReader(xmlDoc));
            reader.XmlResolver = null;
            StringBuilder sb = new StringBuilder();

            String dtyp, xsi, nsXSD2, nsXSD22, nsTerceros, nsVentavehiculos, nsIedu, nsAieps, nsTfd, nsDonat = String.Empty;
            String nsDivisas, nsImplocal, nsLeyendasFisc, nsPfic, nsTpe, nsSpei, nsDetallista, nsRegFiscal, nsNom, nsNom12, nsPagoEnEspecie, nsValesdeDespensa, nsConsumoGasolina = String.Empty;
            String nsConsumoGasolina1, nsAerolineas, nsNotarios, nsnsVehiculoUsado, nsServicioParcial, nsDecreto, nsDestruccion, nsObrasArte, nsINE, nsNsCCE, nsNsCCE1, nsNsCRP, nsNsEcc, nsNsEcc1 = String.Empty;

            // The document's own declaration is not copied, because only elements, text and end
            // tags are written.
            dtyp = "<?xml version=" + '"' + "1.0" + '"' + " encoding=" + '"' + "UTF-8" + '"' + "?>";
            // nsXSD2 makes the version 2 namespace the default namespace, and nsXSD22 binds the
            // cfdi prefix to the version 3 namespace. One of the two is written on Comprobante,
            // chosen by _boolCfdi.
            nsXSD2 = "xmlns" + '=' + '\"' + "http://www.sat.gob.mx/cfd/2" + '\"';
            nsXSD22 = "xmlns:cfdi" + '=' + '\"' + "http://www.sat.gob.mx/cfd/3" + '\"';
            nsTerceros = "xmlns:terceros" + '=' + '\"' + "http://www.sat.gob.mx/terceros" + '\"';
            nsVentavehiculos = "xmlns:ventavehiculos" + '=' + '\"' + "http://www.sat.gob.mx/ventavehiculos" + '\"';
            nsIedu = "xmlns:iedu" + '=' + '\"' + "http://www.sat.gob.mx/iedu" + '\"';
            nsAieps = "xmlns:aieps" + '=' + '\"' + "http://www.sat.gob.mx/acreditamiento" + '\"';
            nsTfd = "xmlns:tfd" + '=' + '\"' + "http://www.sat.gob.mx/TimbreFiscalDigital" + '\"';
            nsDonat = "xmlns:donat" + '=' + '\"' + "http://www.sat.gob.mx/donat" + '\"';
            nsDivisas = "xmlns:divisas" + '=' + '\"' + "http://www.sat.gob.mx/divisas" + '\"';
            nsImplocal = "xmlns:implocal" + '=' + '\"' + "http://www.sat.gob.mx/implocal" + '\"';
            nsLeyendasFisc = "xmlns:leyendasFisc" + '=' + '\"' + "http://www.sat.gob.mx/leyendasFiscales" + '\"';
            nsPfic = "xmlns:pfic" + '=' + '\"' + "http://www.sat.gob.mx/pfic" + '\"';
            nsTpe = "xmlns:tpe" + '=' + '\"' + "http://www.sat.gob.mx/TuristaPasajeroExtranjero" + '\"';
            nsSpei = "xmlns:spei" + '=' + '\"' + "http://www.sat.gob.mx/spei" + '\"';
            nsPagoEnEspecie = "xmlns:pagoenespecie" + '=' + '\"' + "http://www.sat.gob.mx/pagoenespecie" + '\"';
            nsDetallista = "xmlns:detallista" + '=' + '\"' + "http://www.sat.gob.mx/detallista" + '\"';
            nsRegFiscal = "xmlns:registrofiscal" + '=' + '\"' + "http://www.sat.gob.mx/registrofiscal" + '\"';
            nsNom = "xmlns:nomina" + '=' + '\"' + "http://www.sat.gob.mx/nomina" + '\"';
            nsNom12 = "xmlns:nomina12" + '=' + '\"' + "http://www.sat.gob.mx/nomina12" + '\"';
            nsValesdeDespensa = "xmlns:valesdedespensa" + '=' + '\"' + "http://www.sat.gob.mx/valesdedespensa" + '\"';
            nsConsumoGasolina = "xmlns:consumodecombustibles" + '=' + '\"' + "http://www.sat.gob.mx/consumodecombustibles" + '\"';
            nsConsumoGasolina1 = "xmlns:consumodecombustibles11" + '=' + '\"' + "http://www.sat.gob.mx/ConsumoDeCombustibles11" + '\"';
            nsAerolineas = "xmlns:aerolineas" + '=' + '\"' + "http://www.sat.gob.mx/aerolineas" + '\"';
            nsNotarios = "xmlns:notariospublicos" + '=' + '\"' + "http://www.sat.gob.mx/notariospublicos" + '\"';
            nsnsVehiculoUsado = "xmlns:vehiculousado" + '=' + '\"' + "http://www.sat.gob.mx/vehiculousado" + '\"';
            nsServicioParcial = "xmlns:servicioparcial" + '=' + '\"' + "http://www.sat.gob.mx/servicioparcialconstruccion" + '\"';
            nsDecreto = "xmlns:decreto" + '=' + '\"' + "http://www.sat.gob.mx/renovacionysustitucionvehiculos" + '\"';
            nsDestruccion = "xmlns:destruccion" + '=' + '\"' + "http://www.sat.gob.mx/certificadodestruccion" + '\"';
            nsObrasArte = "xmlns:obrasarte" + '=' + '\"' + "http://www.sat.gob.mx/arteantiguedades" + '\"';
            nsINE = "xmlns:ine" + '=' + '\"' + "http://www.sat.gob.mx/ine" + '\"';
            // The cce, cce11 and pago10 strings have a space after the equals sign, which XML
            // allows around = in an attribute.
            nsNsCCE = "xmlns:cce= " + '\"' + "http://www.sat.gob.mx/ComercioExterior" + '\"';
            nsNsCCE1 = "xmlns:cce11= " + '\"' + "http://www.sat.gob.mx/ComercioExterior11" + '\"';
            nsNsCRP = "xmlns:pago10= " + '\"' + "http://www.sat.gob.mx/Pagos" + '\"';
            nsNsEcc = "xmlns:ecc" + '=' + '\"' + "http://www.sat.gob.mx/ecc" + '\"';
            nsNsEcc1 = "xmlns:ecc11" + '=' + '\"' + "http://www.sat.gob.mx/EstadoDeCuentaCombustible" + '\"';
            String nsNsEcc2 = "xmlns:ecc12" + '=' + '\"' + "http://www.sat.gob.mx/EstadoDeCuentaCombustible12" + '\"';
            xsi = "xmlns:NS1" + '=' + '\"' + "http://www.w3.org/2001/XMLSchema-instance" + '\"';

            sb.Append(dtyp);

            // Element names are written with their original prefixes, so the declarations added on
            // the root must bind every prefix the voucher uses.
            while (reader.Read())
            {
                switch (reader.NodeType)
                {
                    case XmlNodeType.Element: // The node is an element.

                        Boolean IsEmpty = false;
                        if (reader.IsEmptyElement)
                        {
                            IsEmpty = true;
                        }
                        else
                        {
                            IsEmpty = false;
                        }

                        sb.Append("<" + reader.Name);

                        // The declarations are added to any element whose local name is
                        // comprobante, compared without case.
                        if (reader.LocalName.ToLower().Equals("comprobante"))
                        {
                            if (_boolCfdi)
                            {
                                sb.Append(" " + nsXSD22);
                            }
                            else
                            {
                                sb.Append(" " + nsXSD2);
                            }

                            // Each flag set by AgregaNS adds one declaration, in this fixed order.
                            if (_boolComplementoTfd)
                            {
                                sb.Append(" " + nsTfd);
                            }

                            if (_boolComplementoEcc)
                            {
                                sb.Append(" " + nsNsEcc);
                            }

                            if (_boolComplementoEcc11)
                            {
                                sb.Append(" " + nsNsEcc1);
                            }

                            if (_boolComplementoDonat)
                            {
                                sb.Append(" " + nsDonat);
                            }

                            if (_boolComplementoDivisas)
                            {
                                sb.Append(" " + nsDivisas);
                            }

                            if (_boolComplementoImplocal)
                            {
                                sb.Append(" " + nsImplocal);
                            }

                            if (_boolComplementoLeyendas)
                            {
                                sb.Append(" " + nsLeyendasFisc);
                            }

                            if (_boolComplementoPfic)
                            {
                                sb.Append(" " + nsPfic);
                            }

                            if (_boolComplementoTuristaPE)
                            {
                                sb.Append(" " + nsTpe);
                            }

                            if (_boolComplementoSpei)
                            {
                                sb.Append(" " + nsSpei);
                            }

                            if (_boolComplementoPagoEspecie)
                            {
                                sb.Append(" " + nsPagoEnEspecie);
                            }

                            if (_boolComplementoDetallista)
                            {
                                sb.Append(" " + nsDetallista);
                            }

                            if (_boolComplementoRegFiscal)
                            {
                                sb.Append(" " + nsRegFiscal);
                            }

                            if (_boolComplementoNomina)
                            {
                                sb.Append(" " + nsNom);
                            }

                            if (_boolComplementoNomina12)
                            {
                                sb.Append(" " + nsNom12);
                            }

                            if (_boolComplementoValesDespensa)
                            {
                                sb.Append(" " + nsValesdeDespensa);
                            }

                            if (_boolComplementoConsumoCombustibles)
                            {
                                sb.Append(" " + nsConsumoGasolina);
                            }

                            if (_boolComplementoAerolineas)
                            {
                                sb.Append(" " + nsAerolineas);
                            }

                            if (_boolComplementoNotarios)
                            {
                                sb.Append(" " + nsNotarios);
                            }

                            if (_boolComplementoVehiculoUsado)
                            {
                                sb.Append(" " + nsnsVehiculoUsado);
                            }

                            if (_boolComplementoservicioparcialconstruccion)
                            {
                                sb.Append(" " + nsServicioParcial);
                            }
                            
                            if (_boolComplementorenovacionysustitucionvehiculos)
                            {
                                sb.Append(" " + nsDecreto);
                            }

                            if (_boolComplementocertificadodestruccion)
                            {
                                sb.Append(" " + nsDestruccion);
                            }

                            if (_boolComplementoObras)
                            {
                                sb.Append(" " + nsObrasArte);
                            }

                            if (_boolComplementoINE)
                            {
                                sb.Append(" " + nsINE);
                            }

                            if (_boolComplementoCCE)
                            {
                                sb.Append(" " + nsNsCCE);
                            }

                            if (_boolComplementoCCE11)
                            {
                                sb.Append(" " + nsNsCCE1);
                            }

                            if (_boolComplementoRecPagos)
                            {
                                sb.Append(" " + nsNsCRP);
                            }

                            if (_boolComplementoConsumoCombustibles11)
                            {
                                sb.Append(" " + nsConsumoGasolina1);
                            }

                            if (_boolComplementoEcc12)
                            {
                                sb.Append(" " + nsNsEcc2);
                            }

                            if (_boolComplementoTerceros)
                            {
                                sb.Append(" " + nsTerceros);
                            }

                            if (_boolComplementoVehiculos)
                            {
                                sb.Append(" " + nsVentavehiculos);
                            }

                            if (_boolComplementoIedu)
                            {
                                sb.Append(" " + nsIedu);
                            }

                            if (_boolComplementoAieps)
                            {
                                sb.Append(" " + nsAieps);
                            }
                        }

                        // Attributes are written after any added declarations, in document order.
                        if (reader.HasAttributes)
                        {
                            while (reader.MoveToNextAttribute())
                            {
                                // Skips every attribute whose name contains "xmlns" or "xsi". This
                                // removes the original declarations and xsi:schemaLocation, and
                                // any other attribute whose name contains those letters.
                                if (!reader.Name.ToString().Contains("xmlns") && !reader.Name.ToString().Contains("xsi"))
                                {
                                    // Values are written inside double quotes after passing
                                    // through f.limpiarAtributo.
                                    sb.Append(" " + reader.Name + "=" + '"' + f.limpiarAtributo(reader.Value.ToString()) + '"');
                                }
                            }
                        }

                        // Empty elements keep their self-closing form, so the rewritten tree has
                        // the same shape as the original.
                        if (IsEmpty)
                        {
                            sb.Append("/>");
                        }
                        else
                        {
                            sb.Append(">");
                        }

                        break;

                    case XmlNodeType.Text: //Display the text in each element.

                        // Text is written as the reader returns it.
                        sb.Append(reader.Value);

                        break;

                    case XmlNodeType.EndElement: //Display the end of the element.

                        sb.Append("</" + reader.Name + ">");

                        break;

                    // Attributes are written in the element case above, so attribute nodes reached
                    // here add nothing.
                    case XmlNodeType.Attribute:

                        break;

                }
            }
            #endregion

            return sb.ToString();
        }

        private Boolean generaCo()
        {
            // Builds the cadena original with the cached XSLT for the version. The result is
            // stored in _strCO for validaSello and CadenaOriginal.
            _strErrorCode = "2101";
            _strErrorMetodo = "GeneraCo";
            try
            {
                String strPathEstilo = String.Empty;

                String strNombreXslt = String.Empty;


                Funciones objFuncion = new Funciones();

                // Each version maps to one stylesheet file under PathEstilos. The transform is
                // compiled and cached only the first time that version is seen.
                switch (_strversion)
                {
                    case "2.0":
                        strNombreXslt = "2011\\cfdv2.xslt";
                        if (!dicXslt.ContainsKey("2.0"))
                        {
                            XslCompiledTransform objXslt = new XslCompiledTransform();
                            // The stylesheet is loaded from the path as it stands on first use;
                            // later changes to PathEstilos do not reach the cached transform.
                            objXslt.Load(_strPathEstilos + strNombreXslt);
                            // Writers to dicXslt take the lock on dicXsd. The inner ContainsKey
                            // keeps two threads from adding the same version twice.
                            lock (dicXsd)
                            {
                                if (!dicXslt.ContainsKey("2.0"))
                                {
                                    dicXslt.Add("2.0", objXslt);
                                }
                            }
                        }
                        break;
                    case "2.2":
                        strNombreXslt = "2012\\cfdv22.xslt";
                        if (!dicXslt.ContainsKey("2.2"))
                        {
                            XslCompiledTransform objXslt = new XslCompiledTransform();
                            objXslt.Load(_strPathEstilos + strNombreXslt);
                            lock (dicXsd)
                            {
                                if (!dicXslt.ContainsKey("2.2"))
                                {
                                    dicXslt.Add("2.2", objXslt);
                                }
                            }
                        }
                        break;
                    case "3.0":
                        strNombreXslt = "2011\\cfdv3.xslt";
                        if (!dicXslt.ContainsKey("3.0"))
                        {
                            XslCompiledTransform objXslt = new XslCompiledTransform();
                            objXslt.Load(_strPathEstilos + strNombreXslt);
                            lock (dicXsd)
                            {
                                if (!dicXslt.ContainsKey("3.0"))
                                {
                                    dicXslt.Add("3.0", objXslt);
                                }
                            }
                        }
                        break;
                    case "3.2":
                        strNombreXslt = "2014\\cfdv32.xslt";
                        if (!dicXslt.ContainsKey("3.2"))
                        {
                            XslCompiledTransform objXslt = new XslCompiledTransform();
                            objXslt.Load(_strPathEstilos + strNombreXslt);
                            lock (dicXsd)
                            {
                                if (!dicXslt.ContainsKey("3.2"))
                                {
                                    dicXslt.Add("3.2", objXslt);
                                }
                            }
                        }
                        break;
                    case "3.3":
                        strNombreXslt = "2017\\cfdv33.xslt";
                        if (!dicXslt.ContainsKey("3.3"))
                        {
                            XslCompiledTransform objXslt = new XslCompiledTransform();
                            objXslt.Load(_strPathEstilos + strNombreXslt);
                            lock (dicXsd)
                            {
                                if (!dicXslt.ContainsKey("3.3"))
                                {
                                    dicXslt.Add("3.3", objXslt);
                                }
                            }
                        }
                        break;
                }

                // A separate document without a resolver is used, so no external resource named in
                // the voucher is fetched during the transform.
                XmlDocument doc = new XmlDocument();
                doc.XmlResolver = null;
                StringWriter strWriter = new StringWriter();

                // The transform reads the full cleaned voucher from _xml, not the copy rewritten
                // in validarXsd.
                doc.Load(new StringReader(objFuncion.limpiarXml(_xml.InnerXml)));
                XPathNavigator nav = doc.CreateNavigator();

                // The transform is looked up by _strversion. A version with no cache entry throws
                // KeyNotFoundException into the 9021 catch.
                dicXslt[_strversion].Transform(nav, null, strWriter);
                _strCO = strWriter.ToString();
                // The raw output is normalised, with double spaces collapsed and a further
                // cleaning step applied, before it is hashed.
                _strCO = objFuncion.removerDobleEspacio(_strCO);
                _strCO = objFuncion.limpiarCo(_strCO);

                strWriter.Close();
                doc = null;
                nav = null;
                strWriter.Dispose();

                // "|||" is what remains when the transform produced no fields, and it is treated
                // as an empty cadena original.
                if (_strCO.Equals("|||"))
                {
                    _strResultado = "La cadena original esta vacia.Error de generacion de Cadena original";
                    _strRechazoId = "2101-1";
                    return false;
                }
            }
            catch (Exception ex)
            {
                _strErrorMetodo = "GeneraCo";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                }
                _strErrorCode = "9021";
                return false;
            }
            return true;
        }
        /// <summary>
        /// Método que Genera la Cadena Original
        /// </summary>
        /// <param name="strCfdVersion"></param>
        /// <param name="strXml"></param>
        /// <param name="strPathEstilos"></param>
        /// <param name="strCadenaOrginal"></param>
        /// <returns></returns>
        public Boolean generaCadenaOriginal(string strCfdVersion, string strXml, string strPathEstilos, out string strCadenaOrginal)
        {
            // Public form of generaCo for any version, XML string and style path. The cadena
            // original is returned through the out parameter and _strCO is left unchanged.
            _strErrorCode = "2101";
            _strErrorMetodo = "generaCadenaOriginal";
            strCadenaOrginal = string.Empty;
            try
            {
                String strPathEstilo = String.Empty;

                String strNombreXslt = String.Empty;


                Funciones objFuncion = new Funciones();

                // Shares dicXslt with generaCo, so strPathEstilos is used only for versions not
                // yet cached in the process.
                switch (strCfdVersion)
                {
                    case "2.0":
                        strNombreXslt = "2011\\cfdv2.xslt";
                        if (!dicXslt.ContainsKey("2.0"))
                        {
                            XslCompiledTransform objXslt = new XslCompiledTransform();
                            objXslt.Load(strPathEstilos + strNombreXslt);
                            lock (dicXsd)
                            {
                                if (!dicXslt.ContainsKey("2.0"))
                                {
                                    dicXslt.Add("2.0", objXslt);
                                }
                            }
                        }
                        break;
                    case "2.2":
                        strNombreXslt = "2012\\cfdv22.xslt";
                        if (!dicXslt.ContainsKey("2.2"))
                        {
                            XslCompiledTransform objXslt = new XslCompiledTransform();
                            objXslt.Load(strPathEstilos + strNombreXslt);
                            lock (dicXsd)
                            {
                                if (!dicXslt.ContainsKey("2.2"))
                                {
                                    dicXslt.Add("2.2", objXslt);
                                }
                            }
                        }
                        break;
                    case "3.0":
                        strNombreXslt = "2011\\cfdv3.xslt";
                        if (!dicXslt.ContainsKey("3.0"))
                        {
                            XslCompiledTransform objXslt = new XslCompiledTransform();
                            objXslt.Load(strPathEstilos + strNombreXslt);
                            lock (dicXsd)
                            {
                                if (!dicXslt.ContainsKey("3.0"))
                                {
                                    dicXslt.Add("3.0", objXslt);
                                }
                            }
                        }
                        break;
                    case "3.2":
                        strNombreXslt = "2014\\cfdv32.xslt";
                        if (!dicXslt.ContainsKey("3.2"))
                        {
                            XslCompiledTransform objXslt = new XslCompiledTransform();
                            objXslt.Load(strPathEstilos + strNombreXslt);
                            lock (dicXsd)
                            {
                                if (!dicXslt.ContainsKey("3.2"))
                                {
                                    dicXslt.Add("3.2", objXslt);
                                }
                            }
                        }
                        break;
                    case "3.3":
                        strNombreXslt = "2017\\cfdv33.xslt";
                        if (!dicXslt.ContainsKey("3.3"))
                        {
                            XslCompiledTransform objXslt = new XslCompiledTransform();
                            objXslt.Load(strPathEstilos + strNombreXslt);
                            lock (dicXsd)
                            {
                                if (!dicXslt.ContainsKey("3.3"))
                                {
                                    dicXslt.Add("3.3", objXslt);
                                }
                            }
                        }
                        break;
                }

                XmlDocument doc = new XmlDocument();
                doc.XmlResolver = null;
                StringWriter strWriter = new StringWriter();

                // The XML is cleaned before loading, as in generaCo. The result's text depends on
                // that cleaning.
                doc.Load(new StringReader(objFuncion.limpiarXml(strXml)));
                XPathNavigator nav = doc.CreateNavigator();

                // An unrecognised strCfdVersion has no cache entry, so this lookup throws and the
                // method returns false with 9021.
                dicXslt[strCfdVersion].Transform(nav, null, strWriter);
                strCadenaOrginal = strWriter.ToString();
                strCadenaOrginal = objFuncion.removerDobleEspacio(strCadenaOrginal);
                strCadenaOrginal = objFuncion.limpiarCo(strCadenaOrginal);

                strWriter.Close();
                doc = null;
                nav = null;
                strWriter.Dispose();

                // An empty result still sets Resultado and RechazoId on this instance.
                if (strCadenaOrginal.Equals("|||"))
                {
                    _strResultado = "La cadena original esta vacia.Error de generacion de Cadena original";
                    _strRechazoId = "2101-1";
                    return false;
                }
            }
            catch (Exception ex)
            {
                _strErrorMetodo = "GeneraCo";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                }
                _strErrorCode = "9021";
                return false;
            }
            return true;
        }

        private Boolean validaSello()
        {
            // Verifies Sello as an RSA signature over the hash of the cadena original, using the
            // public key of the voucher's certificate. It therefore requires generaCo to have
            // filled _strCO.
            _strErrorCode = "2201";
            _strErrorMetodo = "validaSello";
            X509Certificate2 x509 = null;
            SHA1Managed sha1 = null;
            SHA256Managed sha256 = null;
            RSACryptoServiceProvider rsa;
            MD5CryptoServiceProvider md5;
            String AlgoritmoEnctbt = String.Empty;
            String strNoSerie = String.Empty;
            Byte[] hashValue = null;
            Exception ex1;
            try
            {
                try
                {
                    // The certificate is decoded again here from the Base64 attribute.
                    x509 = new X509Certificate2(Convert.FromBase64String(_strCertificado));
                }
                catch (Exception ex)
                {
                    ex1 = ex;
                    _strResultado = "El valor del atributo certificado no es correcto. no se pudo cargar el certificado " + "\r\n" + ex1.Message;
                    _strRechazoId = "2201-1";
                    return false;
                }

                // The cast assumes an RSA key. A certificate with another key type makes the cast
                // throw into the 9022 catch.
                rsa = (RSACryptoServiceProvider)x509.PublicKey.Key;

                // A non-FIEL voucher must carry a certificate whose subject has an OU entry.
                if (!_boolFiel)
                {
                    if (!(x509.Subject.IndexOf("OU=") > -1))
                    {
                        _strResultado = "Descripcion:<br>El certificado que contiene el comprobante, no es un Certificado de Sello Digital para la emision de CFDI favor de validar.";
                        _strRechazoId = "2201-1";
                        return false;
                    }
                }

                // The hash depends on version and year. A 3.3 voucher that passed validaFecha
                // always takes the SHA256 branch. Other versions use SHA1 when the year is above
                // the second bound, and MD5 otherwise.
                if (_dtimeFecha.Year > 2016 && _strversion.Equals("3.3"))
                {
                    sha256 = new SHA256Managed();
                    hashValue = sha256.ComputeHash(System.Text.Encoding.UTF8.GetBytes(_strCO));
                    AlgoritmoEnctbt = "SHA256";
                }
                else if (_dtimeFecha.Year > 2010)
                {
                    sha1 = new SHA1Managed();
                    hashValue = sha1.ComputeHash(System.Text.Encoding.UTF8.GetBytes(_strCO));
                    AlgoritmoEnctbt = "SHA1";
                }
                else
                {
                    md5 = new MD5CryptoServiceProvider();
                    hashValue = md5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(_strCO));
                    AlgoritmoEnctbt = "MD5";
                }
                _strTipoEncriptacion = AlgoritmoEnctbt;
                // Lower-case hex of the digest, used only in the failure message together with the
                // cadena original.
                strNoSerie = BitConverter.ToString(hashValue).Replace("-", "").ToString().ToLower();
               
                // CryptoConfig maps the algorithm name to its OID for VerifyHash. The Sello
                // attribute must be valid Base64, or the decode throws into the 9022 catch.
                if (!rsa.VerifyHash(hashValue, CryptoConfig.MapNameToOID(AlgoritmoEnctbt), Convert.FromBase64String(_strSello)))
                {
                    _strResultado = "Sello incorrecto <br> Digestion " + AlgoritmoEnctbt + ": " + strNoSerie.ToLower() + "<br>Cadena Original: " + _strCO;
                    _strRechazoId = "2201-2";
                    return false;
                }

                x509 = null;

                rsa = null;

            }
            catch (Exception ex)
            {
                ex1 = ex;
                _strErrorMetodo = "validaSello";
                _strResultado = ex1.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                if (ex1.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex1.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                }
                _strErrorCode = "9022";
                return false;
            }
            return true;
        }

        private Boolean validaWsSat()
        {
            // Queries the SAT status service with the QR string. It reports its answer through
            // _boolVigente, _boolValidaWsSat, RechazoId and status columns 7 and 11, and
            // ValidarCFDI reads those right after the call.
            _strErrorCode = "1201";
            _strErrorMetodo = "validaWsSat";
            try
            {
                // Versions 2.0 and 2.2 are not queried and pass without changing any flag.
                if (_strversion.Equals("2.2") || _strversion.Equals("2.0"))
                {
                    return true;
                }
                // The RFCs pass through f.limpiarAtributo before the QR string is built; the same
                // string becomes the QR output.
                _strQr = f.generaQr(f.limpiarAtributo(_strRfcE), f.limpiarAtributo(_strRfcR), _strTotal, _strUuid);

                CfdiEltavo.Sat.ConsultaCFDIServiceClient objWsSat = new CfdiEltavo.Sat.ConsultaCFDIServiceClient();
                CfdiEltavo.Sat.Acuse objAcuse = new CfdiEltavo.Sat.Acuse();
                // The answer's Estado is compared without case in the switch below.
                objAcuse = objWsSat.Consulta(_strQr);

                switch (objAcuse.Estado.ToLower())
                {
                    // Vigente clears _boolValidaWsSat, which sends ValidarCFDI to
                    // validaIntegridadCertificado, and marks both the service and certificate
                    // columns as passed.
                    case "vigente":
                        _boolValidaWsSat = false;
                        _boolVigente =true;
                        _strArrValidacion[2, 11] = "1";
                        _strArrValidacion[2, 7] = "1";
                        break;

                    // Cancelado leaves _boolVigente false, so the method returns false and
                    // ValidarCFDI stops with 1201-1.
                    case "cancelado":
                        _boolValidaWsSat = false;
                        _strRechazoId = "1201-1";
                        _strArrValidacion[2, 11] = "0";
                        _strArrValidacion[2, 7] = "0";
                       break;
                    
                    // Any other state lets the run continue with id 1201-2 and the service and
                    // certificate columns at "0". The flag stays true, so validaCertificado runs
                    // next.
                    default:
                        _boolVigente = true;
                        _strRechazoId = "1201-2";
                        _strArrValidacion[2, 11] = "0";
                        _strArrValidacion[2, 7] = "0";
                        break;
                }
                _strResultado = "<br> Descripcion : <br> Comprobante CFDI " + objAcuse.Estado + " ante el SAT";
                // Resultado names the service's state even when the run continues; a later full
                // pass overwrites it.
                return _boolVigente;
            }
            catch (Exception ex)
            {
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                }
                _strErrorMetodo = "validaWsSat";
                _strErrorCode = "9012";
                // An exception does not reject the voucher. The flag is set true, so ValidarCFDI
                // falls back to validaCertificado.
                _boolValidaWsSat = true;
                return true;
            }
        }

        public Boolean validaVigenciaSat(string strRfcE, string strRfcR, string strTotal, string strUuid, string strVersion)
        {
            // Public status query for any voucher. It returns true for vigente, for any state
            // other than cancelado, and when the call throws. It returns false for cancelado and
            // for 2.x versions, which are not queried.
            _strErrorMetodo = "validaVigenciaSat";
            _strErrorCode = "2401";
            try
            {
                // Unlike validaWsSat, versions 2.0 and 2.2 return false here.
                if (strVersion.Equals("2.2") || strVersion.Equals("2.0"))
                {
                    return false;
                }
                _strQr = f.generaQr(f.limpiarAtributo(strRfcE), f.limpiarAtributo(strRfcR), strTotal, strUuid);
                
                CfdiEltavo.Sat.ConsultaCFDIServiceClient objWsSat = new CfdiEltavo.Sat.ConsultaCFDIServiceClient();
                CfdiEltavo.Sat.Acuse objAcuse = new CfdiEltavo.Sat.Acuse();
                objAcuse = objWsSat.Consulta(_strQr);

                // The answer only sets _boolVigente, the id and Resultado. No status cell or
                // routing flag is changed.
                switch (objAcuse.Estado.ToLower())
                {
                    case "vigente":
                        _boolVigente = true;
                        break;

                    case "cancelado":
                        _strRechazoId = "2401-1";
                        _boolVigente = false;

                        break;

                    default:
                        _boolVigente = true;
                        _strRechazoId = "2401-2";
                        break;
                }
                _strResultado = "<br> Descripcion : <br> Comprobante CFDI " + objAcuse.Estado + " ante el SAT";                
                return _boolVigente;
            }
            catch (Exception ex)
            {
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                }
                _strErrorCode = "9024";
                _strErrorMetodo = "validaVigenciaSat";
                // A failed call counts as valid; the error text is left in Resultado and ErrorCode
                // 9024.
                return true;
            }
        }

        /// <summary>
        /// Consulta el rfc en las listas negras del SAT con ListaNegraSAT. Regresa false si su estatus es definitivo.
        /// Deja el estatus en EstatusListasNegras ("No consultado" si la consulta no se pudo hacer) y el registro en RegistroListasNegras.
        /// El token del servicio se reutiliza durante TiempoToken minutos.
        /// </summary>
        public Boolean validaListaNegra(String strRfc)
        {
            // Sets the status and register fields first, so a failure anywhere below leaves them
            // at "No consultado" and null.
            _strErrorCode = "2301";
            _strErrorMetodo = "validaListaNegra";
            _strEstatusListasNegras = "No consultado";
            _registroListasNegras = null;
            try
            {
                ListaNegraSAT objLN = new ListaNegraSAT();
                objLN.RfcEmisor = strRfc;
                // The token is fetched when none is cached or it is at least TiempoToken minutes
                // old. With 30 minutes and a token from minute 0, a call at minute 29 reuses it
                // and a call at minute 30 fetches a new one.
                if (String.IsNullOrEmpty(_strTokenListasNegras) || DateTime.Now >= _dtimeTokenListasNegras.AddMinutes(objLN.TiempoToken))
                {
                    if (!objLN.obtenerTokenApi())
                    {
                        // If no token can be obtained, the voucher passes with status "No
                        // consultado".
                        return true;
                    }
                    _strTokenListasNegras = objLN.Token;
                    _dtimeTokenListasNegras = DateTime.Now;
                }
                // The instance always uses the shared token, whether it was just fetched or cached
                // earlier.
                objLN.Token = _strTokenListasNegras;

                Boolean boolResultado = objLN.validarContribuyenteApi();
                _strEstatusListasNegras = objLN.EstatusContibuyente;
                _registroListasNegras = objLN.RegistroListasNegras;
                // Only a false result writes Resultado and the RechazoId the lists service
                // returned.
                if (!boolResultado)
                {
                    _strResultado = "Descripcion:<br>El RFC " + strRfc + " se encuentra con estatus de " + _strEstatusListasNegras + " en las Listas Negras del SAT";
                    _strRechazoId = objLN.RechazoId;
                }
                return boolResultado;
            }
            catch (Exception)
            {
                // Any exception lets the voucher pass, with the status left at "No consultado".
                return true;
            }
        }

        private Boolean validaListaNegraSat()
        {
            // Checks the emitter against rows returned by DataAccess.Certificados, reading the
            // 108-prefixed columns. A matching row fails with 2301-1 and a message holding its
            // publication date and status.
            _strErrorMetodo = "validaListaNegraSat";
            _strErrorCode = "2301";
            String strResultado = String.Empty;
            StringBuilder objSb = new StringBuilder();
            DataTable objDt = new DataTable();
            DataAccess objDa = new DataAccess();
            try
            {
                // A failed query returns true, and so does a result with no rows.
                if (objDa.Certificados(_strRfcE, _strNoCer, _strSqlConexion, _strSqlTimeout, out objDt))
                {
                    if (objDt.Rows.Count > 0)
                    {
                        foreach (DataRow dr in objDt.Rows)
                        {
                            // The first row whose trimmed RFC equals the emitter RFC rejects the
                            // voucher.
                            if (dr["108rfc"].ToString().Trim().Equals(_strRfcE))
                            {
                                objSb.Append("Descripcion:<br>El Contribuyente se encuentra en la lista negra del sat<br>");
                                objSb.Append("La Fecha de publicacion de la lista es: " + dr["108FechaPublicacion"].ToString().Trim() + " <br><br>");
                                objSb.Append("El Estatus del contibuyente es: " + dr["108TipoDato"].ToString().Trim() + " <br><br>");
                                _strResultado = objSb.ToString();
                                _strRechazoId = "2301-1";
                                return false;
                            }
                        }
                    }
                    else
                    {
                        return true;
                    }
                }
                return true;
            }
            catch (Exception ex)
            {
                _strErrorMetodo = "validaListaNegraSat";
                _strResultado = ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                if (ex.InnerException != null)
                {
                    _strResultado = _strResultado + "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(System.Environment.NewLine, " ");
                }
                _strErrorCode = "9023";
                return false;
            }
        }
        #endregion
        #endregion

        #region Default
        // The bulk of the clean-up code is implemented in Dispose(bool)
        /// <summary>
        /// Free up resources used by this class.
        /// </summary>
        public void Dispose()
        {
            // Comprobante_Validar calls this from its finally block. After the first call, the
            // disposed flag stops later calls from running Reset again.
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Ensures Reset runs only once per instance.
        /// </summary>
        private bool disposed = false;

        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                #region bloque Try para liberar recursos
                // Reset runs only on the explicit path; the finalizer passes false and touches
                // nothing.
                if (disposing)
                {
                    Reset();
                }
                #endregion
                disposed = true;
            }
        }

        // Use C# destructor syntax for finalization code.
        ~Eltavo()
        {
            // Simply call Dispose(false).
            Dispose(false);
        }

        private void Reset()
        {
            // Clears the validation reader state, disposes the stream, and drops the document,
            // serializer and readers. The output fields stay intact, so the properties remain
            // readable after disposal.
            try
            {
                #region Reset Variables Para XsdValidation
                readerXsd = null;
                settings = null;
                xsdSbRes = null;
                xsdElement = String.Empty;
                xsdLevel = new string[10];
                #endregion

                #region Reset Variables XML
                // The stream is disposed here. Comprobante_Validar assigns a new one at the start
                // of each run.
                ms.Dispose();
                xmlReader = null;
                Reader = null;
                _xml = null;
                // A fresh CFDI replaces the deserialized voucher, so later reads of cfdi find no
                // voucher data.
                cfdi = new CFDI();
                // cfd33 is disposed but the field keeps the reference; any exception here or above
                // is swallowed by the empty catch.
                cfd33.Dispose();
                #endregion
            }
            catch (Exception)
            {
            }
        }
        #endregion         
    }
}
