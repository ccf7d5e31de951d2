/*
 * Maps the fuel account statement 1.2 complement onto fields for XmlSerializer, keeping only
 * concept amounts, transferred tax amounts and the SubTotal and Total attributes that ValEcc12
 * checks. Decimal attributes keep the scale written in the XML, which ValEcc12 reads to set
 * rounding.
 */
namespace CfdiEltavo.Clases.Complementos.ECC.Version12
{
    using System.Xml.Serialization;

    // Modelo del complemento Estado de cuenta de combustibles 1.2 (EstadoDeCuentaCombustible12.xsd),
    // solo con lo que lee la validacion.
    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/EstadoDeCuentaCombustible12")]
    [XmlRoot(Namespace="http://www.sat.gob.mx/EstadoDeCuentaCombustible12", IsNullable=false)]
    public partial class EstadoDeCuentaCombustible {
        /// <summary>
        /// Conceptos is a wrapper whose ConceptoEstadoDeCuentaCombustible children fill the array;
        /// without the wrapper it stays null.
        /// </summary>
        [XmlArrayItem("ConceptoEstadoDeCuentaCombustible", IsNullable=false)]
        public EstadoDeCuentaCombustibleConcepto[] Conceptos;
        [XmlAttribute] public decimal SubTotal;
        [XmlAttribute] public decimal Total;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/EstadoDeCuentaCombustible12")]
    public partial class EstadoDeCuentaCombustibleConcepto {
        /// <summary>
        /// Traslados is null on a concept that has no Traslados wrapper, which validarTotales
        /// checks for.
        /// </summary>
        [XmlArrayItem("Traslado", IsNullable=false)]
        public EstadoDeCuentaCombustibleConceptoTraslado[] Traslados;
        [XmlAttribute] public decimal Cantidad;
        [XmlAttribute] public decimal ValorUnitario;
        [XmlAttribute] public decimal Importe;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/EstadoDeCuentaCombustible12")]
    public partial class EstadoDeCuentaCombustibleConceptoTraslado {
        [XmlAttribute] public decimal Importe;
    }
}
