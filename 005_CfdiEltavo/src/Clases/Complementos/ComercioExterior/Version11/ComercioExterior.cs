/*
 * Maps the Comercio Exterior 1.1 complement XML onto fields for XmlSerializer, together with the
 * catalog enums its attributes use. An enum-typed attribute deserializes only when its text equals
 * a member's XmlEnum text, or the member name where there is none; any other value makes
 * Deserialize throw, so catalog membership is enforced while reading. Optional value-type
 * attributes carry an XmlIgnore'd ...Specified flag that the serializer sets only when the
 * attribute is present. Deserialize also throws when the root is not ComercioExterior in the
 * ComercioExterior11 namespace.
 */
namespace CfdiEltavo.Clases.Complementos.ComercioExterior.Version11
{
    using System.Xml.Serialization;
    using CfdiEltavo.Clases.Comprobante33;

    // Modelo del complemento Comercio Exterior 1.1 (ComercioExterior11.xsd), solo con lo que lee la validacion.
    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/ComercioExterior11")]
    [XmlRoot(Namespace="http://www.sat.gob.mx/ComercioExterior11", IsNullable=false)]
    public partial class ComercioExterior {
        public ComercioExteriorEmisor Emisor;
        /// <summary>
        /// Propietario and Destinatario use XmlElement, so each repeats directly under the root
        /// with no wrapper; when none appear the array is null rather than empty.
        /// </summary>
        [XmlElement("Propietario")]
        public ComercioExteriorPropietario[] Propietario;
        public ComercioExteriorReceptor Receptor;
        [XmlElement("Destinatario")]
        public ComercioExteriorDestinatario[] Destinatario;
        /// <summary>
        /// Mercancias, by contrast, is a wrapper element holding Mercancia items.
        /// </summary>
        [XmlArrayItem("Mercancia", IsNullable=false)]
        public ComercioExteriorMercancia[] Mercancias;
        [XmlAttribute] public c_MotivoTraslado MotivoTraslado;
        [XmlIgnore] public bool MotivoTrasladoSpecified;
        /// <summary>
        /// TipoOperacion has one member, so only the text "2" deserializes; it has no Specified
        /// flag and an absent attribute reads as Item2, the enum's zero value.
        /// </summary>
        [XmlAttribute] public c_TipoOperacion TipoOperacion;
        /// <summary>
        /// ClaveDePedimento likewise accepts only A1; its Specified flag tells an absent attribute
        /// from A1, since both leave the field at its zero value.
        /// </summary>
        [XmlAttribute] public c_ClaveDePedimento ClaveDePedimento;
        [XmlIgnore] public bool ClaveDePedimentoSpecified;
        [XmlAttribute] public int CertificadoOrigen;
        [XmlIgnore] public bool CertificadoOrigenSpecified;
        [XmlAttribute] public string NumCertificadoOrigen;
        [XmlAttribute] public string NumeroExportadorConfiable;
        /// <summary>
        /// Incoterm text must match one of the listed member names exactly, case included.
        /// </summary>
        [XmlAttribute] public c_INCOTERM Incoterm;
        [XmlIgnore] public bool IncotermSpecified;
        [XmlAttribute] public int Subdivision;
        [XmlIgnore] public bool SubdivisionSpecified;
        [XmlAttribute] public decimal TipoCambioUSD;
        [XmlIgnore] public bool TipoCambioUSDSpecified;
        [XmlAttribute] public decimal TotalUSD;
        [XmlIgnore] public bool TotalUSDSpecified;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/ComercioExterior11")]
    public partial class ComercioExteriorEmisor {
        public ComercioExteriorEmisorDomicilio Domicilio;
        [XmlAttribute] public string Curp;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/ComercioExterior11")]
    public partial class ComercioExteriorEmisorDomicilio {
        [XmlAttribute] public string Colonia;
        /// <summary>
        /// In the emisor's domicilio Localidad, Estado and Pais are catalog enums, while the shared
        /// ComercioExteriorDomicilio below keeps Colonia, Localidad, Municipio and Estado as text.
        /// For example Localidad="07" reads as Item07, and "7" makes deserialization throw.
        /// </summary>
        [XmlAttribute] public c_Localidad Localidad;
        [XmlIgnore] public bool LocalidadSpecified;
        [XmlAttribute] public string Municipio;
        /// <summary>
        /// Estado has no Specified flag, so a missing attribute reads as AGU, the first member.
        /// </summary>
        [XmlAttribute] public c_Estado Estado;
        /// <summary>
        /// c_Pais comes from the Comprobante33 namespace through the using directive above.
        /// </summary>
        [XmlAttribute] public c_Pais Pais;
        [XmlAttribute] public string CodigoPostal;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/ComercioExterior11")]
    public partial class ComercioExteriorPropietario {
        [XmlAttribute] public string NumRegIdTrib;
        /// <summary>
        /// ResidenciaFiscal has no flag: when absent it reads as the zero value of c_Pais.
        /// </summary>
        [XmlAttribute] public c_Pais ResidenciaFiscal;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/ComercioExterior11")]
    public partial class ComercioExteriorReceptor {
        public ComercioExteriorDomicilio Domicilio;
        [XmlAttribute] public string NumRegIdTrib;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/ComercioExterior11")]
    public partial class ComercioExteriorDestinatario {
        /// <summary>
        /// Each destinatario may carry several Domicilio elements, each read into the shared named
        /// type; the array is null when there are none.
        /// </summary>
        [XmlElement("Domicilio")]
        public ComercioExteriorDomicilio[] Domicilio;
        [XmlAttribute] public string NumRegIdTrib;
    }

    // Domicilio del receptor y de los destinatarios (el de extranjeros lleva texto libre).
    [XmlType(Namespace="http://www.sat.gob.mx/ComercioExterior11")]
    public partial class ComercioExteriorDomicilio {
        /// <summary>
        /// This named, not anonymous, type serves both Receptor.Domicilio and the destinatarios'
        /// Domicilio entries, so a change here affects both.
        /// </summary>
        [XmlAttribute] public string Colonia;
        [XmlAttribute] public string Localidad;
        [XmlAttribute] public string Municipio;
        [XmlAttribute] public string Estado;
        /// <summary>
        /// Only Pais is a catalog here; it has no Specified flag and reads as the zero value of
        /// c_Pais when absent.
        /// </summary>
        [XmlAttribute] public c_Pais Pais;
        [XmlAttribute] public string CodigoPostal;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/ComercioExterior11")]
    public partial class ComercioExteriorMercancia {
        [XmlAttribute] public string NoIdentificacion;
        [XmlAttribute] public string FraccionArancelaria;
        [XmlAttribute] public decimal CantidadAduana;
        [XmlIgnore] public bool CantidadAduanaSpecified;
        [XmlAttribute] public decimal ValorDolares;
    }

    // Catalogos del SAT que importa ComercioExterior11.xsd (catCFDI, catCCE); c_Pais es el de Comprobante33.
    [XmlType(Namespace="http://www.sat.gob.mx/sitio_internet/cfd/catalogos/ComExt")]
    public enum c_MotivoTraslado {
        /// <summary>
        /// C# names cannot start with a digit, so each member is named Item plus the code and
        /// XmlEnum gives the text found in the XML; for example "05" maps to Item05.
        /// </summary>
        [XmlEnum("01")] Item01, [XmlEnum("02")] Item02, [XmlEnum("03")] Item03, [XmlEnum("04")] Item04, [XmlEnum("05")] Item05, [XmlEnum("99")] Item99,
    }

    [XmlType(Namespace="http://www.sat.gob.mx/sitio_internet/cfd/catalogos/ComExt")]
    public enum c_TipoOperacion {
        [XmlEnum("2")] Item2,
    }

    [XmlType(Namespace="http://www.sat.gob.mx/sitio_internet/cfd/catalogos/ComExt")]
    public enum c_ClaveDePedimento {
        A1,
    }

    [XmlType(Namespace="http://www.sat.gob.mx/sitio_internet/cfd/catalogos/ComExt")]
    public enum c_INCOTERM {
        /// <summary>
        /// Members without XmlEnum match their own names, so "FOB" reads as FOB and "fob" throws.
        /// </summary>
        CFR, CIF, CPT, CIP, DAF, DAP, DAT, DES, DEQ, DDU, DDP, EXW, FCA, FAS, FOB,
    }

    [XmlType(Namespace="http://www.sat.gob.mx/sitio_internet/cfd/catalogos")]
    public enum c_Estado {
        /// <summary>
        /// State codes match by member name; CMX and DIF are both listed, so either text
        /// deserializes.
        /// </summary>
        AGU, BCN, BCS, CAM, CHP, CHH, CMX, COA, COL, DIF, DUR, GUA, GRO, HID, JAL, MEX, MIC, MOR, NAY, NLE, OAX, PUE, QUE, ROO, SLP, SIN, SON, TAB, TAM, TLA, VER, YUC, ZAC,
    }

    // Clave de localidad: dos digitos, que se buscan con su estado en el catalogo de dllCatCCE.
    [XmlType(Namespace="http://www.sat.gob.mx/sitio_internet/cfd/catalogos")]
    public enum c_Localidad {
        /// <summary>
        /// The two-digit codes run from "01" to "99" with no gaps, each mapped to Item plus the
        /// same digits.
        /// </summary>
        [XmlEnum("01")] Item01, [XmlEnum("02")] Item02, [XmlEnum("03")] Item03, [XmlEnum("04")] Item04, [XmlEnum("05")] Item05,
        [XmlEnum("06")] Item06, [XmlEnum("07")] Item07, [XmlEnum("08")] Item08, [XmlEnum("09")] Item09, [XmlEnum("10")] Item10,
        [XmlEnum("11")] Item11, [XmlEnum("12")] Item12, [XmlEnum("13")] Item13, [XmlEnum("14")] Item14, [XmlEnum("15")] Item15,
        [XmlEnum("16")] Item16, [XmlEnum("17")] Item17, [XmlEnum("18")] Item18, [XmlEnum("19")] Item19, [XmlEnum("20")] Item20,
        [XmlEnum("21")] Item21, [XmlEnum("22")] Item22, [XmlEnum("23")] Item23, [XmlEnum("24")] Item24, [XmlEnum("25")] Item25,
        [XmlEnum("26")] Item26, [XmlEnum("27")] Item27, [XmlEnum("28")] Item28, [XmlEnum("29")] Item29, [XmlEnum("30")] Item30,
        [XmlEnum("31")] Item31, [XmlEnum("32")] Item32, [XmlEnum("33")] Item33, [XmlEnum("34")] Item34, [XmlEnum("35")] Item35,
        [XmlEnum("36")] Item36, [XmlEnum("37")] Item37, [XmlEnum("38")] Item38, [XmlEnum("39")] Item39, [XmlEnum("40")] Item40,
        [XmlEnum("41")] Item41, [XmlEnum("42")] Item42, [XmlEnum("43")] Item43, [XmlEnum("44")] Item44, [XmlEnum("45")] Item45,
        [XmlEnum("46")] Item46, [XmlEnum("47")] Item47, [XmlEnum("48")] Item48, [XmlEnum("49")] Item49, [XmlEnum("50")] Item50,
        [XmlEnum("51")] Item51, [XmlEnum("52")] Item52, [XmlEnum("53")] Item53, [XmlEnum("54")] Item54, [XmlEnum("55")] Item55,
        [XmlEnum("56")] Item56, [XmlEnum("57")] Item57, [XmlEnum("58")] Item58, [XmlEnum("59")] Item59, [XmlEnum("60")] Item60,
        [XmlEnum("61")] Item61, [XmlEnum("62")] Item62, [XmlEnum("63")] Item63, [XmlEnum("64")] Item64, [XmlEnum("65")] Item65,
        [XmlEnum("66")] Item66, [XmlEnum("67")] Item67, [XmlEnum("68")] Item68, [XmlEnum("69")] Item69, [XmlEnum("70")] Item70,
        [XmlEnum("71")] Item71, [XmlEnum("72")] Item72, [XmlEnum("73")] Item73, [XmlEnum("74")] Item74, [XmlEnum("75")] Item75,
        [XmlEnum("76")] Item76, [XmlEnum("77")] Item77, [XmlEnum("78")] Item78, [XmlEnum("79")] Item79, [XmlEnum("80")] Item80,
        [XmlEnum("81")] Item81, [XmlEnum("82")] Item82, [XmlEnum("83")] Item83, [XmlEnum("84")] Item84, [XmlEnum("85")] Item85,
        [XmlEnum("86")] Item86, [XmlEnum("87")] Item87, [XmlEnum("88")] Item88, [XmlEnum("89")] Item89, [XmlEnum("90")] Item90,
        [XmlEnum("91")] Item91, [XmlEnum("92")] Item92, [XmlEnum("93")] Item93, [XmlEnum("94")] Item94, [XmlEnum("95")] Item95,
        [XmlEnum("96")] Item96, [XmlEnum("97")] Item97, [XmlEnum("98")] Item98, [XmlEnum("99")] Item99,
    }
}
