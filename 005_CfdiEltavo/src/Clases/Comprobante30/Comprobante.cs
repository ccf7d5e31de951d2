/*
 * Maps the part of a CFDI 3.0 document that validation reads from the cfd/3 namespace. The 3.2 and
 * 3.3 models use the same root name and namespace. It reads the issuer, receiver, concept count,
 * tax totals, and raw complement and addenda XML. Other attributes and elements are skipped.
 */
namespace CfdiEltavo.Clases.Comprobante30
{
    using System.Xml;
    using System.Xml.Serialization;

    // Modelo del CFDI 3.0 (cfdv3.xsd), solo con los nodos y atributos que lee la validacion.
    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/cfd/3")]
    [XmlRoot(Namespace="http://www.sat.gob.mx/cfd/3", IsNullable=false)]
    public partial class Comprobante {
        public ComprobanteEmisor Emisor;
        public ComprobanteReceptor Receptor;
        /// <summary>
        /// Items have no fields, so Conceptos only tells how many Concepto elements the wrapper
        /// holds.
        /// </summary>
        [XmlArrayItem("Concepto", IsNullable=false)]
        public ComprobanteConcepto[] Conceptos;
        public ComprobanteImpuestos Impuestos;
        public ComprobanteComplemento Complemento;
        public ComprobanteAddenda Addenda;
        [XmlAttribute] public string serie;
        [XmlAttribute] public string folio;
        [XmlAttribute] public System.DateTime fecha;
        [XmlAttribute] public string sello;
        /// <summary>
        /// TipoCambio and Moneda stay as text, so no numeric or catalog check happens while
        /// deserializing. Absence reads null.
        /// </summary>
        [XmlAttribute] public string TipoCambio;
        [XmlAttribute] public string Moneda;
        [XmlAttribute] public string noCertificado;
        [XmlAttribute] public string certificado;
        /// <summary>
        /// A missing total reads 0, which cannot be told apart from "0".
        /// </summary>
        [XmlAttribute] public decimal total;
        /// <summary>
        /// The text must equal a member name, and anything else fails deserialization.
        /// </summary>
        [XmlAttribute] public ComprobanteTipoDeComprobante tipoDeComprobante;
        [XmlAttribute] public string metodoDePago;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/cfd/3")]
    public enum ComprobanteTipoDeComprobante {
        ingreso,
        egreso,
        traslado,
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/cfd/3")]
    public partial class ComprobanteEmisor {
        [XmlAttribute] public string rfc;
        [XmlAttribute] public string nombre;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/cfd/3")]
    public partial class ComprobanteReceptor {
        [XmlAttribute] public string rfc;
        [XmlAttribute] public string nombre;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/cfd/3")]
    public partial class ComprobanteConcepto {
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/cfd/3")]
    public partial class ComprobanteImpuestos {
        [XmlAttribute] public decimal totalImpuestosRetenidos;
        /// <summary>
        /// False when the attribute is absent. In that case totalImpuestosRetenidos holds its
        /// default 0.
        /// </summary>
        [XmlIgnore] public bool totalImpuestosRetenidosSpecified;
        [XmlAttribute] public decimal totalImpuestosTrasladados;
        [XmlIgnore] public bool totalImpuestosTrasladadosSpecified;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/cfd/3")]
    public partial class ComprobanteComplemento {
        /// <summary>
        /// Each complement child, whatever its namespace, is kept as a raw XmlElement.
        /// </summary>
        [XmlAnyElement] public XmlElement[] Any;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/cfd/3")]
    public partial class ComprobanteAddenda {
        [XmlAnyElement] public XmlElement[] Any;
    }
}
