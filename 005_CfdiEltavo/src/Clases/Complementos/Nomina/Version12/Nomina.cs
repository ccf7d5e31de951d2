/*
 * Maps the payroll 1.2 complement onto fields for XmlSerializer, with the payroll catalogs its
 * attributes use, keeping only what the validation reads. Subelements such as Emisor, Receptor,
 * Percepciones, Deducciones and EntidadSNCF are null when their element is absent, so readers test
 * them before use. Optional value-type attributes pair with an XmlIgnore'd ...Specified flag that
 * the serializer sets only when the attribute is present; required ones have no flag and read as 0
 * or the enum's first member when missing. Catalog enums accept only their listed codes, so any
 * other code makes deserialization throw.
 */
namespace CfdiEltavo.Clases.Complementos.Nomina.Version12
{
    using System.Xml.Serialization;

    // Modelo del complemento de nomina 1.2 (nomina12.xsd), solo con lo que lee la validacion.
    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/nomina12")]
    [XmlRoot(Namespace="http://www.sat.gob.mx/nomina12", IsNullable=false)]
    public partial class Nomina {
        public NominaEmisor Emisor;
        public NominaReceptor Receptor;
        public NominaPercepciones Percepciones;
        public NominaDeducciones Deducciones;
        /// <summary>
        /// OtrosPagos and Incapacidades are wrapper elements around their items; without the
        /// wrapper the array is null.
        /// </summary>
        [XmlArrayItem("OtroPago", IsNullable=false)]
        public NominaOtroPago[] OtrosPagos;
        [XmlArrayItem("Incapacidad", IsNullable=false)]
        public NominaIncapacidad[] Incapacidades;
        /// <summary>
        /// DataType date reads an xs:date value, year-month-day with no time part; text that is not
        /// such a date makes deserialization throw.
        /// </summary>
        [XmlAttribute(DataType="date")] public System.DateTime FechaInicialPago;
        [XmlAttribute(DataType="date")] public System.DateTime FechaFinalPago;
        /// <summary>
        /// The three totals are optional, so a value of 0 is only meaningful when its Specified
        /// flag is true.
        /// </summary>
        [XmlAttribute] public decimal TotalPercepciones;
        [XmlIgnore] public bool TotalPercepcionesSpecified;
        [XmlAttribute] public decimal TotalDeducciones;
        [XmlIgnore] public bool TotalDeduccionesSpecified;
        [XmlAttribute] public decimal TotalOtrosPagos;
        [XmlIgnore] public bool TotalOtrosPagosSpecified;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/nomina12")]
    public partial class NominaEmisor {
        /// <summary>
        /// EntidadSNCF is null unless the element is present.
        /// </summary>
        public NominaEmisorEntidadSNCF EntidadSNCF;
        [XmlAttribute] public string Curp;
        [XmlAttribute] public string RegistroPatronal;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/nomina12")]
    public partial class NominaEmisorEntidadSNCF {
        /// <summary>
        /// OrigenRecurso uses the enum from the nested catCFDI namespace at the end of this file.
        /// </summary>
        [XmlAttribute] public catCFDI.c_OrigenRecurso OrigenRecurso;
        /// <summary>
        /// MontoRecursoPropio is optional; when absent it reads 0 with its flag false.
        /// </summary>
        [XmlAttribute] public decimal MontoRecursoPropio;
        [XmlIgnore] public bool MontoRecursoPropioSpecified;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/nomina12")]
    public partial class NominaReceptor {
        /// <summary>
        /// SubContratacion repeats directly under Receptor without a wrapper; the array is null
        /// when there is none.
        /// </summary>
        [XmlElement("SubContratacion")]
        public NominaReceptorSubContratacion[] SubContratacion;
        [XmlAttribute] public string NumSeguridadSocial;
        [XmlAttribute(DataType="date")] public System.DateTime FechaInicioRelLaboral;
        [XmlIgnore] public bool FechaInicioRelLaboralSpecified;
        /// <summary>
        /// Antigüedad is kept as raw text; nothing in the model parses it.
        /// </summary>
        [XmlAttribute] public string Antigüedad;
        /// <summary>
        /// TipoContrato and TipoRegimen are required: an absent attribute reads as Item01 and
        /// Item02 respectively, the zero members.
        /// </summary>
        [XmlAttribute] public c_TipoContrato TipoContrato;
        [XmlAttribute] public c_TipoRegimen TipoRegimen;
        /// <summary>
        /// RiesgoPuesto and Banco are strings that still carry Specified flags, so presence can be
        /// tested apart from the text.
        /// </summary>
        [XmlAttribute] public string RiesgoPuesto;
        [XmlIgnore] public bool RiesgoPuestoSpecified;
        [XmlAttribute] public string Banco;
        [XmlIgnore] public bool BancoSpecified;
        [XmlAttribute] public string CuentaBancaria;
        /// <summary>
        /// SalarioDiarioIntegrado is optional and keeps the scale written in the XML.
        /// </summary>
        [XmlAttribute] public decimal SalarioDiarioIntegrado;
        [XmlIgnore] public bool SalarioDiarioIntegradoSpecified;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/nomina12")]
    public partial class NominaReceptorSubContratacion {
        /// <summary>
        /// PorcentajeTiempo has no flag, so a missing attribute reads as 0.
        /// </summary>
        [XmlAttribute] public decimal PorcentajeTiempo;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/nomina12")]
    public partial class NominaPercepciones {
        /// <summary>
        /// Each Percepcion element repeats directly under Percepciones.
        /// </summary>
        [XmlElement("Percepcion")]
        public NominaPercepcionesPercepcion[] Percepcion;
        /// <summary>
        /// Both subelements are null unless present; SeparacionIndemnizacion has no members, so
        /// only its presence is recorded.
        /// </summary>
        public NominaPercepcionesJubilacionPensionRetiro JubilacionPensionRetiro;
        public NominaPercepcionesSeparacionIndemnizacion SeparacionIndemnizacion;
        /// <summary>
        /// The three section totals are optional, each with its own Specified flag.
        /// </summary>
        [XmlAttribute] public decimal TotalSueldos;
        [XmlIgnore] public bool TotalSueldosSpecified;
        [XmlAttribute] public decimal TotalSeparacionIndemnizacion;
        [XmlIgnore] public bool TotalSeparacionIndemnizacionSpecified;
        [XmlAttribute] public decimal TotalJubilacionPensionRetiro;
        [XmlIgnore] public bool TotalJubilacionPensionRetiroSpecified;
        /// <summary>
        /// TotalGravado and TotalExento are required and read as 0 when missing.
        /// </summary>
        [XmlAttribute] public decimal TotalGravado;
        [XmlAttribute] public decimal TotalExento;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/nomina12")]
    public partial class NominaPercepcionesPercepcion {
        /// <summary>
        /// AccionesOTitulos and HorasExtra map to classes with no fields, so they record only
        /// whether the elements appear and, for HorasExtra, how many.
        /// </summary>
        public NominaPercepcionesPercepcionAccionesOTitulos AccionesOTitulos;
        [XmlElement("HorasExtra")]
        public NominaPercepcionesPercepcionHorasExtra[] HorasExtra;
        /// <summary>
        /// TipoPercepcion must be one of the listed three-digit codes; the list has gaps, so a code
        /// between listed ones, such as "007", makes deserialization throw.
        /// </summary>
        [XmlAttribute] public c_TipoPercepcion TipoPercepcion;
        [XmlAttribute] public decimal ImporteGravado;
        [XmlAttribute] public decimal ImporteExento;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/nomina12")]
    public partial class NominaPercepcionesPercepcionAccionesOTitulos {
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/nomina12")]
    public partial class NominaPercepcionesPercepcionHorasExtra {
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/nomina12")]
    public partial class NominaPercepcionesJubilacionPensionRetiro {
        /// <summary>
        /// Each of the three amounts is optional with its own flag, so readers tell which are
        /// present from the flags rather than from zero values.
        /// </summary>
        [XmlAttribute] public decimal TotalUnaExhibicion;
        [XmlIgnore] public bool TotalUnaExhibicionSpecified;
        [XmlAttribute] public decimal TotalParcialidad;
        [XmlIgnore] public bool TotalParcialidadSpecified;
        [XmlAttribute] public decimal MontoDiario;
        [XmlIgnore] public bool MontoDiarioSpecified;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/nomina12")]
    public partial class NominaPercepcionesSeparacionIndemnizacion {
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/nomina12")]
    public partial class NominaDeducciones {
        /// <summary>
        /// Each Deduccion repeats directly under Deducciones; the two totals have no flags and read
        /// as 0 when absent.
        /// </summary>
        [XmlElement("Deduccion")]
        public NominaDeduccionesDeduccion[] Deduccion;
        [XmlAttribute] public decimal TotalOtrasDeducciones;
        [XmlAttribute] public decimal TotalImpuestosRetenidos;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/nomina12")]
    public partial class NominaDeduccionesDeduccion {
        /// <summary>
        /// TipoDeduccion accepts "001" through "101" with no gaps.
        /// </summary>
        [XmlAttribute] public c_TipoDeduccion TipoDeduccion;
        [XmlAttribute] public decimal Importe;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/nomina12")]
    public partial class NominaOtroPago {
        /// <summary>
        /// SubsidioAlEmpleo and CompensacionSaldosAFavor are null unless their elements appear.
        /// </summary>
        public NominaOtroPagoSubsidioAlEmpleo SubsidioAlEmpleo;
        public NominaOtroPagoCompensacionSaldosAFavor CompensacionSaldosAFavor;
        [XmlAttribute] public c_TipoOtroPago TipoOtroPago;
        [XmlAttribute] public decimal Importe;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/nomina12")]
    public partial class NominaOtroPagoSubsidioAlEmpleo {
        [XmlAttribute] public decimal SubsidioCausado;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/nomina12")]
    public partial class NominaOtroPagoCompensacionSaldosAFavor {
        [XmlAttribute] public decimal SaldoAFavor;
        /// <summary>
        /// Año is a short, so the year text must parse as a 16-bit integer.
        /// </summary>
        [XmlAttribute] public short Año;
        [XmlAttribute] public decimal RemanenteSalFav;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/nomina12")]
    public partial class NominaIncapacidad {
        /// <summary>
        /// ImporteMonetario is required and reads as 0 when absent.
        /// </summary>
        [XmlAttribute] public decimal ImporteMonetario;
    }

    // Catalogos de nomina del SAT (catNomina.xsd).
    [XmlType(Namespace="http://www.sat.gob.mx/sitio_internet/cfd/catalogos/Nomina")]
    public enum c_TipoContrato {
        /// <summary>
        /// Codes are two digits with a leading zero; "1" instead of "01" does not match and throws.
        /// </summary>
        [XmlEnum("01")] Item01, [XmlEnum("02")] Item02, [XmlEnum("03")] Item03, [XmlEnum("04")] Item04,
        [XmlEnum("05")] Item05, [XmlEnum("06")] Item06, [XmlEnum("07")] Item07, [XmlEnum("08")] Item08,
        [XmlEnum("09")] Item09, [XmlEnum("10")] Item10, [XmlEnum("99")] Item99,
    }

    [XmlType(Namespace="http://www.sat.gob.mx/sitio_internet/cfd/catalogos/Nomina")]
    public enum c_TipoRegimen {
        /// <summary>
        /// The list starts at "02"; "01" is not a member and throws.
        /// </summary>
        [XmlEnum("02")] Item02, [XmlEnum("03")] Item03, [XmlEnum("04")] Item04, [XmlEnum("05")] Item05,
        [XmlEnum("06")] Item06, [XmlEnum("07")] Item07, [XmlEnum("08")] Item08, [XmlEnum("09")] Item09,
        [XmlEnum("10")] Item10, [XmlEnum("11")] Item11, [XmlEnum("12")] Item12, [XmlEnum("13")] Item13,
        [XmlEnum("99")] Item99,
    }

    [XmlType(Namespace="http://www.sat.gob.mx/sitio_internet/cfd/catalogos/Nomina")]
    public enum c_TipoPercepcion {
        [XmlEnum("001")] Item001, [XmlEnum("002")] Item002, [XmlEnum("003")] Item003, [XmlEnum("004")] Item004,
        [XmlEnum("005")] Item005, [XmlEnum("006")] Item006, [XmlEnum("009")] Item009, [XmlEnum("010")] Item010,
        [XmlEnum("011")] Item011, [XmlEnum("012")] Item012, [XmlEnum("013")] Item013, [XmlEnum("014")] Item014,
        [XmlEnum("015")] Item015, [XmlEnum("019")] Item019, [XmlEnum("020")] Item020, [XmlEnum("021")] Item021,
        [XmlEnum("022")] Item022, [XmlEnum("023")] Item023, [XmlEnum("024")] Item024, [XmlEnum("025")] Item025,
        [XmlEnum("026")] Item026, [XmlEnum("027")] Item027, [XmlEnum("028")] Item028, [XmlEnum("029")] Item029,
        [XmlEnum("030")] Item030, [XmlEnum("031")] Item031, [XmlEnum("032")] Item032, [XmlEnum("033")] Item033,
        [XmlEnum("034")] Item034, [XmlEnum("035")] Item035, [XmlEnum("036")] Item036, [XmlEnum("037")] Item037,
        [XmlEnum("038")] Item038, [XmlEnum("039")] Item039, [XmlEnum("044")] Item044, [XmlEnum("045")] Item045,
        [XmlEnum("046")] Item046, [XmlEnum("047")] Item047, [XmlEnum("048")] Item048, [XmlEnum("049")] Item049,
        [XmlEnum("050")] Item050,
    }

    [XmlType(Namespace="http://www.sat.gob.mx/sitio_internet/cfd/catalogos/Nomina")]
    public enum c_TipoDeduccion {
        [XmlEnum("001")] Item001, [XmlEnum("002")] Item002, [XmlEnum("003")] Item003, [XmlEnum("004")] Item004,
        [XmlEnum("005")] Item005, [XmlEnum("006")] Item006, [XmlEnum("007")] Item007, [XmlEnum("008")] Item008,
        [XmlEnum("009")] Item009, [XmlEnum("010")] Item010, [XmlEnum("011")] Item011, [XmlEnum("012")] Item012,
        [XmlEnum("013")] Item013, [XmlEnum("014")] Item014, [XmlEnum("015")] Item015, [XmlEnum("016")] Item016,
        [XmlEnum("017")] Item017, [XmlEnum("018")] Item018, [XmlEnum("019")] Item019, [XmlEnum("020")] Item020,
        [XmlEnum("021")] Item021, [XmlEnum("022")] Item022, [XmlEnum("023")] Item023, [XmlEnum("024")] Item024,
        [XmlEnum("025")] Item025, [XmlEnum("026")] Item026, [XmlEnum("027")] Item027, [XmlEnum("028")] Item028,
        [XmlEnum("029")] Item029, [XmlEnum("030")] Item030, [XmlEnum("031")] Item031, [XmlEnum("032")] Item032,
        [XmlEnum("033")] Item033, [XmlEnum("034")] Item034, [XmlEnum("035")] Item035, [XmlEnum("036")] Item036,
        [XmlEnum("037")] Item037, [XmlEnum("038")] Item038, [XmlEnum("039")] Item039, [XmlEnum("040")] Item040,
        [XmlEnum("041")] Item041, [XmlEnum("042")] Item042, [XmlEnum("043")] Item043, [XmlEnum("044")] Item044,
        [XmlEnum("045")] Item045, [XmlEnum("046")] Item046, [XmlEnum("047")] Item047, [XmlEnum("048")] Item048,
        [XmlEnum("049")] Item049, [XmlEnum("050")] Item050, [XmlEnum("051")] Item051, [XmlEnum("052")] Item052,
        [XmlEnum("053")] Item053, [XmlEnum("054")] Item054, [XmlEnum("055")] Item055, [XmlEnum("056")] Item056,
        [XmlEnum("057")] Item057, [XmlEnum("058")] Item058, [XmlEnum("059")] Item059, [XmlEnum("060")] Item060,
        [XmlEnum("061")] Item061, [XmlEnum("062")] Item062, [XmlEnum("063")] Item063, [XmlEnum("064")] Item064,
        [XmlEnum("065")] Item065, [XmlEnum("066")] Item066, [XmlEnum("067")] Item067, [XmlEnum("068")] Item068,
        [XmlEnum("069")] Item069, [XmlEnum("070")] Item070, [XmlEnum("071")] Item071, [XmlEnum("072")] Item072,
        [XmlEnum("073")] Item073, [XmlEnum("074")] Item074, [XmlEnum("075")] Item075, [XmlEnum("076")] Item076,
        [XmlEnum("077")] Item077, [XmlEnum("078")] Item078, [XmlEnum("079")] Item079, [XmlEnum("080")] Item080,
        [XmlEnum("081")] Item081, [XmlEnum("082")] Item082, [XmlEnum("083")] Item083, [XmlEnum("084")] Item084,
        [XmlEnum("085")] Item085, [XmlEnum("086")] Item086, [XmlEnum("087")] Item087, [XmlEnum("088")] Item088,
        [XmlEnum("089")] Item089, [XmlEnum("090")] Item090, [XmlEnum("091")] Item091, [XmlEnum("092")] Item092,
        [XmlEnum("093")] Item093, [XmlEnum("094")] Item094, [XmlEnum("095")] Item095, [XmlEnum("096")] Item096,
        [XmlEnum("097")] Item097, [XmlEnum("098")] Item098, [XmlEnum("099")] Item099, [XmlEnum("100")] Item100,
        [XmlEnum("101")] Item101,
    }

    [XmlType(Namespace="http://www.sat.gob.mx/sitio_internet/cfd/catalogos/Nomina")]
    public enum c_TipoOtroPago {
        /// <summary>
        /// Codes "001" to "007" and "999" are the only accepted values.
        /// </summary>
        [XmlEnum("001")] Item001, [XmlEnum("002")] Item002, [XmlEnum("003")] Item003, [XmlEnum("004")] Item004,
        [XmlEnum("005")] Item005, [XmlEnum("006")] Item006, [XmlEnum("007")] Item007, [XmlEnum("999")] Item999,
    }

    namespace catCFDI
    {
        /// <summary>
        /// The nested namespace gives the enum the full name
        /// ...Nomina.Version12.catCFDI.c_OrigenRecurso, which is why NominaEmisorEntidadSNCF refers
        /// to it as catCFDI.c_OrigenRecurso.
        /// </summary>
        [XmlType(Namespace="http://www.sat.gob.mx/sitio_internet/cfd/catalogos/Nomina")]
        public enum c_OrigenRecurso {
            /// <summary>
            /// Members have no XmlEnum, so the attribute text must equal IP, IF or IM exactly; IP,
            /// the zero member, is what a missing attribute reads as.
            /// </summary>
            IP, IF, IM,
        }
    }
}
