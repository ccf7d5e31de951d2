/*
 * Maps the SAT payment-receipt complement, version 1.0, onto fields so XmlSerializer can turn a
 * Pagos element into objects for validation. The Pagos root holds repeated Pago entries, and each
 * Pago holds its related documents and optional tax blocks. Catalog codes become the enums at the
 * end of the file, and text that matches no member makes deserialization fail. Optional value-type
 * attributes pair with an XxxSpecified flag that XmlSerializer sets when the attribute is present.
 * Fields without a flag read the type's default when absent.
 */
namespace CfdiEltavo.Clases.Complementos.Pagos.Version10
{
    using System.Xml.Serialization;

    // Modelo del complemento para recepcion de pagos 1.0 (Pagos10.xsd), solo con lo que lee la validacion.
    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/Pagos")]
    [XmlRoot(Namespace="http://www.sat.gob.mx/Pagos", IsNullable=false)]
    public partial class Pagos {
        /// <summary>
        /// Each Pago child sits directly under the root with no wrapper element and is kept in
        /// document order.
        /// </summary>
        [XmlElement("Pago")]
        public PagosPago[] Pago;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/Pagos")]
    public partial class PagosPago {
        /// <summary>
        /// Related documents repeat directly under Pago, and so does Impuestos below, so one
        /// payment can carry several tax blocks.
        /// </summary>
        [XmlElement("DoctoRelacionado")]
        public PagosPagoDoctoRelacionado[] DoctoRelacionado;
        [XmlElement("Impuestos")]
        public PagosPagoImpuestos[] Impuestos;
        /// <summary>
        /// Parsed as xs:dateTime. Text that is not a valid date fails deserialization, and a
        /// missing attribute leaves DateTime.MinValue.
        /// </summary>
        [XmlAttribute] public System.DateTime FechaPago;
        /// <summary>
        /// The code text is matched against the XmlEnum texts of c_FormaPago, so FormaDePagoP="03"
        /// reads as Item03.
        /// </summary>
        [XmlAttribute] public c_FormaPago FormaDePagoP;
        /// <summary>
        /// With no Specified flag, a missing MonedaP keeps enum value 0, which is AED, the first
        /// c_Moneda member, so absence looks the same as an explicit AED.
        /// </summary>
        [XmlAttribute] public c_Moneda MonedaP;
        [XmlAttribute] public decimal TipoCambioP;
        /// <summary>
        /// XmlSerializer sets this to true when TipoCambioP appears. While it is false, TipoCambioP
        /// just holds 0.
        /// </summary>
        [XmlIgnore] public bool TipoCambioPSpecified;
        [XmlAttribute] public decimal Monto;
        [XmlAttribute] public string RfcEmisorCtaOrd;
        [XmlAttribute] public string NomBancoOrdExt;
        [XmlAttribute] public string TipoCadPago;
        [XmlIgnore] public bool TipoCadPagoSpecified;
        /// <summary>
        /// Decoded from base64 into raw bytes, and text that is not valid base64 fails
        /// deserialization. SelloPago is read the same way.
        /// </summary>
        [XmlAttribute(DataType="base64Binary")] public byte[] CertPago;
        [XmlAttribute] public string CadPago;
        [XmlAttribute(DataType="base64Binary")] public byte[] SelloPago;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/Pagos")]
    public partial class PagosPagoDoctoRelacionado {
        [XmlAttribute] public c_Moneda MonedaDR;
        [XmlAttribute] public decimal TipoCambioDR;
        [XmlIgnore] public bool TipoCambioDRSpecified;
        [XmlAttribute] public c_MetodoPago MetodoDePagoDR;
        /// <summary>
        /// Kept as a string because XmlSerializer maps xs:integer to string, so the digits are
        /// neither converted nor range-checked here.
        /// </summary>
        [XmlAttribute(DataType="integer")] public string NumParcialidad;
        [XmlAttribute] public decimal ImpSaldoAnt;
        /// <summary>
        /// Example: with ImpSaldoAnt="1000.00" and no ImpPagado, ImpSaldoAntSpecified is true,
        /// ImpPagadoSpecified is false and ImpPagado reads 0.
        /// </summary>
        [XmlIgnore] public bool ImpSaldoAntSpecified;
        [XmlAttribute] public decimal ImpPagado;
        [XmlIgnore] public bool ImpPagadoSpecified;
        [XmlAttribute] public decimal ImpSaldoInsoluto;
        [XmlIgnore] public bool ImpSaldoInsolutoSpecified;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/Pagos")]
    public partial class PagosPagoImpuestos {
        /// <summary>
        /// Retenciones and Traslados are wrapper elements, and their Retencion and Traslado
        /// children fill these arrays.
        /// </summary>
        [XmlArrayItem("Retencion", IsNullable=false)]
        public PagosPagoImpuestosRetencion[] Retenciones;
        [XmlArrayItem("Traslado", IsNullable=false)]
        public PagosPagoImpuestosTraslado[] Traslados;
        [XmlAttribute] public decimal TotalImpuestosRetenidos;
        [XmlIgnore] public bool TotalImpuestosRetenidosSpecified;
        [XmlAttribute] public decimal TotalImpuestosTrasladados;
        [XmlIgnore] public bool TotalImpuestosTrasladadosSpecified;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/Pagos")]
    public partial class PagosPagoImpuestosRetencion {
        [XmlAttribute] public c_Impuesto Impuesto;
        [XmlAttribute] public decimal Importe;
    }

    [XmlType(AnonymousType=true, Namespace="http://www.sat.gob.mx/Pagos")]
    public partial class PagosPagoImpuestosTraslado {
        [XmlAttribute] public c_Impuesto Impuesto;
        [XmlAttribute] public c_TipoFactor TipoFactor;
        [XmlAttribute] public decimal TasaOCuota;
        [XmlAttribute] public decimal Importe;
    }

    // Catalogos del SAT que importa Pagos10.xsd (catCFDI), en el espacio de nombres del complemento.
    [XmlType(Namespace="http://www.sat.gob.mx/sitio_internet/cfd/catalogos")]
    public enum c_FormaPago {
        /// <summary>
        /// Each member carries the exact code text. A value with no member here, such as "07",
        /// fails deserialization instead of producing a value.
        /// </summary>
        [XmlEnum("01")] Item01, [XmlEnum("02")] Item02, [XmlEnum("03")] Item03, [XmlEnum("04")] Item04,
        [XmlEnum("05")] Item05, [XmlEnum("06")] Item06, [XmlEnum("08")] Item08, [XmlEnum("12")] Item12,
        [XmlEnum("13")] Item13, [XmlEnum("14")] Item14, [XmlEnum("15")] Item15, [XmlEnum("17")] Item17,
        [XmlEnum("23")] Item23, [XmlEnum("24")] Item24, [XmlEnum("25")] Item25, [XmlEnum("26")] Item26,
        [XmlEnum("27")] Item27, [XmlEnum("28")] Item28, [XmlEnum("29")] Item29, [XmlEnum("30")] Item30,
        [XmlEnum("31")] Item31, [XmlEnum("99")] Item99,
    }

    [XmlType(Namespace="http://www.sat.gob.mx/sitio_internet/cfd/catalogos")]
    public enum c_MetodoPago {
        /// <summary>
        /// Without XmlEnum the member names are the texts matched, so only "PUE" and "PPD"
        /// deserialize.
        /// </summary>
        PUE, PPD,
    }

    [XmlType(Namespace="http://www.sat.gob.mx/sitio_internet/cfd/catalogos")]
    public enum c_Moneda {
        AED, AFN, ALL, AMD, ANG, AOA, ARS, AUD, AWG, AZN, BAM, BBD, BDT, BGN, BHD,
        BIF, BMD, BND, BOB, BOV, BRL, BSD, BTN, BWP, BYR, BZD, CAD, CDF, CHE, CHF,
        CHW, CLF, CLP, CNY, COP, COU, CRC, CUC, CUP, CVE, CZK, DJF, DKK, DOP, DZD,
        EGP, ERN, ETB, EUR, FJD, FKP, GBP, GEL, GHS, GIP, GMD, GNF, GTQ, GYD, HKD,
        HNL, HRK, HTG, HUF, IDR, ILS, INR, IQD, IRR, ISK, JMD, JOD, JPY, KES, KGS,
        KHR, KMF, KPW, KRW, KWD, KYD, KZT, LAK, LBP, LKR, LRD, LSL, LYD, MAD, MDL,
        MGA, MKD, MMK, MNT, MOP, MRO, MUR, MVR, MWK, MXN, MXV, MYR, MZN, NAD, NGN,
        NIO, NOK, NPR, NZD, OMR, PAB, PEN, PGK, PHP, PKR, PLN, PYG, QAR, RON, RSD,
        RUB, RWF, SAR, SBD, SCR, SDG, SEK, SGD, SHP, SLL, SOS, SRD, SSP, STD, SVC,
        SYP, SZL, THB, TJS, TMT, TND, TOP, TRY, TTD, TWD, TZS, UAH, UGX, USD, USN,
        UYI, UYU, UZS, VEF, VND, VUV, WST, XAF, XAG, XAU, XBA, XBB, XBC, XBD, XCD,
        XDR, XOF, XPD, XPF, XPT, XSU, XTS, XUA, XXX, YER, ZAR, ZMW, ZWL,
    }

    [XmlType(Namespace="http://www.sat.gob.mx/sitio_internet/cfd/catalogos")]
    public enum c_Impuesto {
        /// <summary>
        /// The three-digit texts map to Item001 through Item003, and "1" without leading zeros does
        /// not match.
        /// </summary>
        [XmlEnum("001")] Item001, [XmlEnum("002")] Item002, [XmlEnum("003")] Item003,
    }

    [XmlType(Namespace="http://www.sat.gob.mx/sitio_internet/cfd/catalogos")]
    public enum c_TipoFactor {
        /// <summary>
        /// A Traslado with no TipoFactor reads Tasa, the member with value 0.
        /// </summary>
        Tasa, Cuota, Exento,
    }
}
