/*
 * Maps the Comercio Exterior 1.0 complement XML onto plain fields for XmlSerializer, so a
 * validator can deserialize the complement and read its nodes. TipoOperacion, ClaveDePedimento,
 * Incoterm and every domicilio field are plain strings, so any text deserializes and catalog
 * checks are left to whoever reads the model. Value-type attributes that may be absent pair with
 * an XmlIgnore'd ...Specified flag, which the serializer sets to true only when the attribute is
 * present; without that flag a missing attribute and an explicit 0 both read as 0.
 */
namespace CfdiEltavo.Clases.Complementos.ComercioExterior.Version10
{
    using System.Xml.Serialization;

    // Modelo del complemento Comercio Exterior 1.0 (ComercioExterior.xsd), solo con lo que lee la validacion.
    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/ComercioExterior")]
    [XmlRoot(Namespace="http://www.sat.gob.mx/ComercioExterior", IsNullable=false)]
    public partial class ComercioExterior {
        public ComercioExteriorEmisor Emisor;
        public ComercioExteriorDestinatario Destinatario;
        /// <summary>
        /// Mercancias is a wrapper element whose Mercancia children fill the array; with no wrapper
        /// the field stays null.
        /// </summary>
        [XmlArrayItem("Mercancia", IsNullable=false)]
        public ComercioExteriorMercancia[] Mercancias;
        [XmlAttribute] public string TipoOperacion;
        [XmlAttribute] public string ClaveDePedimento;
        /// <summary>
        /// CertificadoOrigen is read as an int, so text that is not an integer makes
        /// deserialization throw.
        /// </summary>
        [XmlAttribute] public int CertificadoOrigen;
        [XmlIgnore] public bool CertificadoOrigenSpecified;
        [XmlAttribute] public string NumCertificadoOrigen;
        [XmlAttribute] public string NumeroExportadorConfiable;
        [XmlAttribute] public string Incoterm;
        [XmlAttribute] public int Subdivision;
        [XmlIgnore] public bool SubdivisionSpecified;
        [XmlAttribute] public decimal TipoCambioUSD;
        [XmlIgnore] public bool TipoCambioUSDSpecified;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/ComercioExterior")]
    public partial class ComercioExteriorEmisor {
        [XmlAttribute] public string Curp;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/ComercioExterior")]
    public partial class ComercioExteriorDestinatario {
        public ComercioExteriorDestinatarioDomicilio Domicilio;
        [XmlAttribute] public string NumRegIdTrib;
        [XmlAttribute] public string Rfc;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/ComercioExterior")]
    public partial class ComercioExteriorDestinatarioDomicilio {
        [XmlAttribute] public string Colonia;
        [XmlAttribute] public string Localidad;
        [XmlAttribute] public string Municipio;
        [XmlAttribute] public string Estado;
        [XmlAttribute] public string Pais;
        [XmlAttribute] public string CodigoPostal;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/ComercioExterior")]
    public partial class ComercioExteriorMercancia {
        [XmlAttribute] public string NoIdentificacion;
        [XmlAttribute] public string FraccionArancelaria;
        [XmlAttribute] public decimal CantidadAduana;
        [XmlIgnore] public bool CantidadAduanaSpecified;
        [XmlAttribute] public string UnidadAduana;
        [XmlAttribute] public decimal ValorUnitarioAduana;
        [XmlIgnore] public bool ValorUnitarioAduanaSpecified;
        /// <summary>
        /// ValorDolares has no Specified flag, so when absent it reads as 0.
        /// </summary>
        [XmlAttribute] public decimal ValorDolares;
    }
}
