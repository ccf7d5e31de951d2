/*
 * Maps the INE 1.1 complement onto fields for XmlSerializer: the process type, the optional
 * committee type and the repeated Entidad elements that ValINE11 checks.
 */
namespace CfdiEltavo.Clases.Complementos.INE.Version11
{
    using System.Xml.Serialization;

    // Modelo del complemento INE 1.1 (ine11.xsd), solo con lo que lee la validacion.
    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/ine")]
    [XmlRoot(Namespace="http://www.sat.gob.mx/ine", IsNullable=false)]
    public partial class INE {
        [XmlElement("Entidad")]
        public INEEntidad[] Entidad;
        /// <summary>
        /// TipoProceso has no Specified flag, so a missing attribute reads as Ordinario, the enum's
        /// zero value.
        /// </summary>
        [XmlAttribute] public INETipoProceso TipoProceso;
        [XmlAttribute] public INETipoComite TipoComite;
        [XmlIgnore] public bool TipoComiteSpecified;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/ine")]
    public enum INETipoProceso {
        Ordinario,
        /// <summary>
        /// Member names must match the XML text exactly, including the ñ.
        /// </summary>
        Precampaña,
        Campaña,
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/ine")]
    public enum INETipoComite {
        /// <summary>
        /// XmlEnum supplies the spaced text, since member names cannot contain spaces.
        /// </summary>
        [XmlEnum("Ejecutivo Nacional")] EjecutivoNacional,
        [XmlEnum("Ejecutivo Estatal")] EjecutivoEstatal,
        [XmlEnum("Directivo Estatal")] DirectivoEstatal,
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/ine")]
    public partial class INEEntidad {
        [XmlAttribute] public string ClaveEntidad;
        [XmlAttribute] public INEEntidadAmbito Ambito;
        [XmlIgnore] public bool AmbitoSpecified;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/ine")]
    public enum INEEntidadAmbito {
        Local,
        Federal,
    }
}
