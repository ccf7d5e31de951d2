/*
 * Maps the CFDI 3.2 nodes and attributes that validation reads. Compared with the 3.0 subset, it
 * adds the version text, payment and discount fields, issuer addresses and tax regimes, the
 * receiver address, concept amounts and the per-concept complement. Optional value-type attributes
 * come with XxxSpecified flags that XmlSerializer sets on presence, and amounts without flags read
 * 0 when absent. Complement content at document and concept level stays as raw XmlElement nodes,
 * unparsed here.
 */
namespace CfdiEltavo.Clases.Comprobante32
{
    using System.Xml;
    using System.Xml.Serialization;

    // Modelo del CFDI 3.2 (cfdv32.xsd), solo con los nodos y atributos que lee la validacion.
    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/cfd/3")]
    [XmlRoot(Namespace="http://www.sat.gob.mx/cfd/3", IsNullable=false)]
    public partial class Comprobante {
        public ComprobanteEmisor Emisor;
        public ComprobanteReceptor Receptor;
        [XmlArrayItem("Concepto", IsNullable=false)]
        public ComprobanteConcepto[] Conceptos;
        public ComprobanteImpuestos Impuestos;
        public ComprobanteComplemento Complemento;
        public ComprobanteAddenda Addenda;
        /// <summary>
        /// version is plain text, so deserialization enforces no version number. An absent version
        /// reads null.
        /// </summary>
        [XmlAttribute] public string version;
        [XmlAttribute] public string serie;
        [XmlAttribute] public string folio;
        [XmlAttribute] public System.DateTime fecha;
        [XmlAttribute] public string sello;
        [XmlAttribute] public string formaDePago;
        [XmlAttribute] public string noCertificado;
        [XmlAttribute] public string certificado;
        [XmlAttribute] public string condicionesDePago;
        [XmlAttribute] public decimal subTotal;
        [XmlAttribute] public decimal descuento;
        /// <summary>
        /// Example: descuento="50.00" gives descuento 50.00 with descuentoSpecified true, while no
        /// attribute gives 0 and false.
        /// </summary>
        [XmlIgnore] public bool descuentoSpecified;
        [XmlAttribute] public string motivoDescuento;
        /// <summary>
        /// TipoCambio and Moneda remain raw text, so an odd value is left for validation instead of
        /// failing deserialization.
        /// </summary>
        [XmlAttribute] public string TipoCambio;
        [XmlAttribute] public string Moneda;
        [XmlAttribute] public decimal total;
        [XmlAttribute] public ComprobanteTipoDeComprobante tipoDeComprobante;
        [XmlAttribute] public string metodoDePago;
        [XmlAttribute] public string LugarExpedicion;
        [XmlAttribute] public string NumCtaPago;
        [XmlAttribute] public string SerieFolioFiscalOrig;
        [XmlAttribute] public System.DateTime FechaFolioFiscalOrig;
        /// <summary>
        /// FechaFolioFiscalOrig and MontoFolioFiscalOrig each have their own flag, so either one
        /// can appear without the other.
        /// </summary>
        [XmlIgnore] public bool FechaFolioFiscalOrigSpecified;
        [XmlAttribute] public decimal MontoFolioFiscalOrig;
        [XmlIgnore] public bool MontoFolioFiscalOrigSpecified;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/cfd/3")]
    public enum ComprobanteTipoDeComprobante {
        ingreso,
        egreso,
        traslado,
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/cfd/3")]
    public partial class ComprobanteEmisor {
        /// <summary>
        /// DomicilioFiscal and ExpedidoEn share t_Ubicacion, and each stays null when its element
        /// is missing.
        /// </summary>
        public t_Ubicacion DomicilioFiscal;
        public t_Ubicacion ExpedidoEn;
        /// <summary>
        /// RegimenFiscal children sit directly under Emisor with no wrapper, so an issuer can list
        /// several regimes.
        /// </summary>
        [XmlElement("RegimenFiscal")]
        public ComprobanteEmisorRegimenFiscal[] RegimenFiscal;
        [XmlAttribute] public string rfc;
        [XmlAttribute] public string nombre;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/cfd/3")]
    public partial class ComprobanteEmisorRegimenFiscal {
        [XmlAttribute] public string Regimen;
    }

    // Domicilio (t_UbicacionFiscal y t_Ubicacion tienen los mismos atributos).
    [XmlType(Namespace="http://www.sat.gob.mx/cfd/3")]
    public partial class t_Ubicacion {
        /// <summary>
        /// Only these address attributes are read, and any others on the element are skipped.
        /// </summary>
        [XmlAttribute] public string colonia;
        [XmlAttribute] public string localidad;
        [XmlAttribute] public string municipio;
        [XmlAttribute] public string estado;
        [XmlAttribute] public string pais;
        [XmlAttribute] public string codigoPostal;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/cfd/3")]
    public partial class ComprobanteReceptor {
        public t_Ubicacion Domicilio;
        [XmlAttribute] public string rfc;
        [XmlAttribute] public string nombre;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/cfd/3")]
    public partial class ComprobanteConcepto {
        /// <summary>
        /// Each ComplementoConcepto child of the concept becomes one
        /// ComprobanteConceptoComplementoConcepto in Items. Other children of the concept are not
        /// mapped.
        /// </summary>
        [XmlElement("ComplementoConcepto", typeof(ComprobanteConceptoComplementoConcepto))]
        public object[] Items;
        /// <summary>
        /// cantidad, valorUnitario and importe have no flags, so a missing one reads 0.
        /// </summary>
        [XmlAttribute] public decimal cantidad;
        [XmlAttribute] public string unidad;
        [XmlAttribute] public string noIdentificacion;
        [XmlAttribute] public string descripcion;
        [XmlAttribute] public decimal valorUnitario;
        [XmlAttribute] public decimal importe;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/cfd/3")]
    public partial class ComprobanteConceptoComplementoConcepto {
        /// <summary>
        /// Per-concept complement content is kept raw so it can be deserialized separately.
        /// </summary>
        [XmlAnyElement] public XmlElement[] Any;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/cfd/3")]
    public partial class ComprobanteImpuestos {
        /// <summary>
        /// Retenciones and Traslados are wrapper elements, and each item reads only its importe.
        /// </summary>
        [XmlArrayItem("Retencion", IsNullable=false)]
        public ComprobanteImpuestosRetencion[] Retenciones;
        [XmlArrayItem("Traslado", IsNullable=false)]
        public ComprobanteImpuestosTraslado[] Traslados;
        [XmlAttribute] public decimal totalImpuestosRetenidos;
        /// <summary>
        /// The flags show which totals the document states. A false flag leaves the total at 0.
        /// </summary>
        [XmlIgnore] public bool totalImpuestosRetenidosSpecified;
        [XmlAttribute] public decimal totalImpuestosTrasladados;
        [XmlIgnore] public bool totalImpuestosTrasladadosSpecified;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/cfd/3")]
    public partial class ComprobanteImpuestosRetencion {
        [XmlAttribute] public decimal importe;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/cfd/3")]
    public partial class ComprobanteImpuestosTraslado {
        [XmlAttribute] public decimal importe;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/cfd/3")]
    public partial class ComprobanteComplemento {
        [XmlAnyElement] public XmlElement[] Any;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/cfd/3")]
    public partial class ComprobanteAddenda {
        [XmlAnyElement] public XmlElement[] Any;
    }
}
