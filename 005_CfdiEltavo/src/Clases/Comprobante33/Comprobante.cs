/*
 * Maps the CFDI 3.3 nodes and attributes that validation reads. Catalog codes are typed with the
 * c_ catalog types, so a code with no matching member fails deserialization. Each concept carries
 * its own taxes, customs entries, parts and complement. The document can hold several Complemento
 * elements, each keeping its children as raw XML. Optional value-type attributes pair with
 * XxxSpecified flags that XmlSerializer sets on presence. ClaveUnidad is read as text and
 * converted on demand, so a code that is not a member yields null instead of an exception.
 */
namespace CfdiEltavo.Clases.Comprobante33
{
    using System.Xml;
    using System.Xml.Serialization;

    // Modelo del CFDI 3.3 (cfdv33.xsd), solo con los nodos y atributos que lee la validacion.
    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/cfd/3")]
    [XmlRoot(Namespace="http://www.sat.gob.mx/cfd/3", IsNullable=false)]
    public partial class Comprobante {
        public ComprobanteEmisor Emisor;
        public ComprobanteReceptor Receptor;
        [XmlArrayItem("Concepto", IsNullable=false)]
        public ComprobanteConcepto[] Conceptos;
        public ComprobanteImpuestos Impuestos;
        /// <summary>
        /// Complemento repeats directly under Comprobante here, and each occurrence becomes one
        /// array entry with its own Any list.
        /// </summary>
        [XmlElement("Complemento")]
        public ComprobanteComplemento[] Complemento;
        public ComprobanteAddenda Addenda;
        [XmlAttribute] public string Version;
        [XmlAttribute] public string Serie;
        [XmlAttribute] public string Folio;
        [XmlAttribute] public System.DateTime Fecha;
        [XmlAttribute] public string Sello;
        /// <summary>
        /// When false, FormaPago holds the catalog's zero value and was not read from the document.
        /// </summary>
        [XmlAttribute] public c_FormaPago FormaPago;
        [XmlIgnore] public bool FormaPagoSpecified;
        [XmlAttribute] public string NoCertificado;
        [XmlAttribute] public string Certificado;
        [XmlAttribute] public string CondicionesDePago;
        [XmlAttribute] public decimal SubTotal;
        [XmlAttribute] public decimal Descuento;
        [XmlIgnore] public bool DescuentoSpecified;
        /// <summary>
        /// Moneda has no flag, so a missing attribute reads the zero value of c_Moneda.
        /// </summary>
        [XmlAttribute] public c_Moneda Moneda;
        /// <summary>
        /// TipoCambio is a decimal here, unlike the text field of the earlier models, so
        /// non-numeric text fails deserialization. TipoCambioSpecified records whether it was
        /// present.
        /// </summary>
        [XmlAttribute] public decimal TipoCambio;
        [XmlIgnore] public bool TipoCambioSpecified;
        [XmlAttribute] public decimal Total;
        [XmlAttribute] public c_TipoDeComprobante TipoDeComprobante;
        [XmlAttribute] public c_MetodoPago MetodoPago;
        /// <summary>
        /// Check this flag before trusting MetodoPago.
        /// </summary>
        [XmlIgnore] public bool MetodoPagoSpecified;
        [XmlAttribute] public string LugarExpedicion;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/cfd/3")]
    public partial class ComprobanteEmisor {
        [XmlAttribute] public string Rfc;
        [XmlAttribute] public string Nombre;
        /// <summary>
        /// With no flag, a missing RegimenFiscal reads the catalog's zero value.
        /// </summary>
        [XmlAttribute] public c_RegimenFiscal RegimenFiscal;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/cfd/3")]
    public partial class ComprobanteReceptor {
        [XmlAttribute] public string Rfc;
        [XmlAttribute] public string Nombre;
        [XmlAttribute] public c_Pais ResidenciaFiscal;
        /// <summary>
        /// ResidenciaFiscal is meaningful only when this flag is true. NumRegIdTrib is text and
        /// reads null when absent.
        /// </summary>
        [XmlIgnore] public bool ResidenciaFiscalSpecified;
        [XmlAttribute] public string NumRegIdTrib;
        [XmlAttribute] public c_UsoCFDI UsoCFDI;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/cfd/3")]
    public partial class ComprobanteConcepto {
        public ComprobanteConceptoImpuestos Impuestos;
        /// <summary>
        /// Customs entries repeat directly under Concepto, and each one reads only NumeroPedimento.
        /// </summary>
        [XmlElement("InformacionAduanera")]
        public ComprobanteConceptoInformacionAduanera[] InformacionAduanera;
        public ComprobanteConceptoCuentaPredial CuentaPredial;
        public ComprobanteConceptoComplementoConcepto ComplementoConcepto;
        [XmlElement("Parte")]
        public ComprobanteConceptoParte[] Parte;
        // c_ClaveProdServ tiene mas de 50,000 claves: se lee como texto.
        [XmlAttribute] public string ClaveProdServ;
        [XmlAttribute] public string NoIdentificacion;
        [XmlAttribute] public decimal Cantidad;
        // c_ClaveUnidad tiene unas 2,000 claves: se lee como texto y solo la clave que nombran las
        // reglas (ACT) tiene miembro; cualquier otra clave da null.
        [XmlAttribute("ClaveUnidad")]
        public string ClaveUnidadTexto;
        /// <summary>
        /// Computed on every read from ClaveUnidadTexto and ignored by XmlSerializer, so writing
        /// the object back emits only the raw text attribute.
        /// </summary>
        [XmlIgnore] public c_ClaveUnidad? ClaveUnidad {
            get {
                c_ClaveUnidad clave;
                // IsDefined accepts only an exact member name. TryParse alone would also accept
                // numeric text such as "5" or comma-separated lists and return values with no
                // member. The ?? "" keeps a missing attribute from reaching IsDefined as null,
                // which would throw. Example: an absent attribute becomes "", which is not
                // defined, so the getter returns null.
                if (System.Enum.IsDefined(typeof(c_ClaveUnidad), ClaveUnidadTexto ?? "") && System.Enum.TryParse(ClaveUnidadTexto, out clave)) { return clave; }
                // Reached for a missing attribute or any text that is not a member name, including
                // a member name spelled in a different case.
                return null;
            }
        }
        [XmlAttribute] public string Unidad;
        [XmlAttribute] public string Descripcion;
        [XmlAttribute] public decimal ValorUnitario;
        [XmlAttribute] public decimal Importe;
        [XmlAttribute] public decimal Descuento;
        [XmlIgnore] public bool DescuentoSpecified;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/cfd/3")]
    public partial class ComprobanteConceptoImpuestos {
        /// <summary>
        /// These are wrapper elements inside the concept's own Impuestos element.
        /// </summary>
        [XmlArrayItem("Traslado", IsNullable=false)]
        public ComprobanteConceptoImpuestosTraslado[] Traslados;
        [XmlArrayItem("Retencion", IsNullable=false)]
        public ComprobanteConceptoImpuestosRetencion[] Retenciones;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/cfd/3")]
    public partial class ComprobanteConceptoImpuestosTraslado {
        [XmlAttribute] public decimal Base;
        [XmlAttribute] public c_Impuesto Impuesto;
        [XmlAttribute] public c_TipoFactor TipoFactor;
        [XmlAttribute] public decimal TasaOCuota;
        /// <summary>
        /// TasaOCuota and Importe each have a flag, so a transfer line can omit them. Read them
        /// only when their flag is true.
        /// </summary>
        [XmlIgnore] public bool TasaOCuotaSpecified;
        [XmlAttribute] public decimal Importe;
        [XmlIgnore] public bool ImporteSpecified;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/cfd/3")]
    public partial class ComprobanteConceptoImpuestosRetencion {
        [XmlAttribute] public decimal Base;
        [XmlAttribute] public c_Impuesto Impuesto;
        [XmlAttribute] public c_TipoFactor TipoFactor;
        [XmlAttribute] public decimal TasaOCuota;
        /// <summary>
        /// No retention field has a flag, so missing amounts read 0.
        /// </summary>
        [XmlAttribute] public decimal Importe;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/cfd/3")]
    public partial class ComprobanteConceptoInformacionAduanera {
        [XmlAttribute] public string NumeroPedimento;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/cfd/3")]
    public partial class ComprobanteConceptoCuentaPredial {
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/cfd/3")]
    public partial class ComprobanteConceptoComplementoConcepto {
        [XmlAnyElement] public XmlElement[] Any;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/cfd/3")]
    public partial class ComprobanteConceptoParte {
        [XmlElement("InformacionAduanera")]
        public ComprobanteConceptoParteInformacionAduanera[] InformacionAduanera;
        [XmlAttribute] public decimal Cantidad;
        [XmlAttribute] public decimal ValorUnitario;
        /// <summary>
        /// ValorUnitario and Importe on a part are tracked by flags. Cantidad has none and reads 0
        /// when absent.
        /// </summary>
        [XmlIgnore] public bool ValorUnitarioSpecified;
        [XmlAttribute] public decimal Importe;
        [XmlIgnore] public bool ImporteSpecified;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/cfd/3")]
    public partial class ComprobanteConceptoParteInformacionAduanera {
        [XmlAttribute] public string NumeroPedimento;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/cfd/3")]
    public partial class ComprobanteImpuestos {
        [XmlArrayItem("Retencion", IsNullable=false)]
        public ComprobanteImpuestosRetencion[] Retenciones;
        [XmlArrayItem("Traslado", IsNullable=false)]
        public ComprobanteImpuestosTraslado[] Traslados;
        [XmlAttribute] public decimal TotalImpuestosRetenidos;
        /// <summary>
        /// A false flag means the document states no such total, so the field's 0 was not read from
        /// it.
        /// </summary>
        [XmlIgnore] public bool TotalImpuestosRetenidosSpecified;
        [XmlAttribute] public decimal TotalImpuestosTrasladados;
        [XmlIgnore] public bool TotalImpuestosTrasladadosSpecified;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/cfd/3")]
    public partial class ComprobanteImpuestosRetencion {
        [XmlAttribute] public c_Impuesto Impuesto;
        [XmlAttribute] public decimal Importe;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/cfd/3")]
    public partial class ComprobanteImpuestosTraslado {
        [XmlAttribute] public c_Impuesto Impuesto;
        [XmlAttribute] public c_TipoFactor TipoFactor;
        [XmlAttribute] public decimal TasaOCuota;
        [XmlAttribute] public decimal Importe;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/cfd/3")]
    public partial class ComprobanteComplemento {
        /// <summary>
        /// Holds the children of one Complemento element as raw XML, such as a Pagos element that
        /// the Pagos 1.0 model can deserialize on its own.
        /// </summary>
        [XmlAnyElement] public XmlElement[] Any;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/cfd/3")]
    public partial class ComprobanteAddenda {
        [XmlAnyElement] public XmlElement[] Any;
    }
}
