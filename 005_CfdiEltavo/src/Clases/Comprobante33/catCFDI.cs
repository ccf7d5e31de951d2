/*
 * Declares catalog enumerations for XmlSerializer to use when reading and writing coded attribute
 * values. XmlSerializer maps XML text to a member by exact match, so a value that is not listed
 * fails deserialization rather than passing through. Keys that start with digits need an XmlEnum
 * text, and their member is named "Item" plus the key, which is the form Enumeraciones.GetEnum
 * builds. The other members are written under their own names. Integer values follow declaration
 * order only, so only names and XML texts carry meaning.
 */
namespace CfdiEltavo.Clases.Comprobante33
{
    using System.Xml.Serialization;

    /// <summary>
    /// XmlType places the type in the catalog namespace for schema purposes; attribute values are
    /// still written as bare text such as "01", with no namespace prefix.
    /// </summary>
    [XmlType(Namespace="http://www.sat.gob.mx/sitio_internet/cfd/catalogos")]
    public enum c_FormaPago {
        /// <summary>
        /// Integer values follow position, not key: Item01 is 0 and Item08 is 6, because 07 is
        /// absent, so casting a number never gives the code. default(c_FormaPago) is Item01, so a
        /// field that is never set holds Item01. GetEnum&lt;c_FormaPago&gt;("08", ...) builds
        /// "Item08" and succeeds; "07" builds "Item07" and returns false.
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
        /// With no XmlEnum, the text is the member name and is case-sensitive: "PUE" matches and
        /// "pue" does not. Enumeraciones.GetEnum cannot find these members, because it looks for
        /// "ItemPUE".
        /// </summary>
        PUE, PPD,
    }

    [XmlType(Namespace="http://www.sat.gob.mx/sitio_internet/cfd/catalogos")]
    public enum c_Moneda {
        /// <summary>
        /// Member names are the XML text. Inserting a code here renumbers every later member, so
        /// only names, never integer values, stay stable across edits.
        /// </summary>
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
    public enum c_TipoDeComprobante {
        /// <summary>
        /// Single-letter names are written as they are. default(c_TipoDeComprobante) is I, so an
        /// attribute that is never set reads as I, not as "no value".
        /// </summary>
        I, E, T, N, P,
    }

    [XmlType(Namespace="http://www.sat.gob.mx/sitio_internet/cfd/catalogos")]
    public enum c_Pais {
        /// <summary>
        /// This list is not alphabetical (DEU follows ALB), so look a code up by name, never by
        /// position or integer value.
        /// </summary>
        AFG, ALA, ALB, DEU, AND, AGO, AIA, ATA, ATG, SAU, DZA, ARG, ARM, ABW, AUS,
        AUT, AZE, BHS, BGD, BRB, BHR, BEL, BLZ, BEN, BMU, BLR, MMR, BOL, BIH, BWA,
        BRA, BRN, BGR, BFA, BDI, BTN, CPV, KHM, CMR, CAN, QAT, BES, TCD, CHL, CHN,
        CYP, COL, COM, PRK, KOR, CIV, CRI, HRV, CUB, CUW, DNK, DMA, ECU, EGY, SLV,
        ARE, ERI, SVK, SVN, ESP, USA, EST, ETH, PHL, FIN, FJI, FRA, GAB, GMB, GEO,
        GHA, GIB, GRD, GRC, GRL, GLP, GUM, GTM, GUF, GGY, GIN, GNB, GNQ, GUY, HTI,
        HND, HKG, HUN, IND, IDN, IRQ, IRN, IRL, BVT, IMN, CXR, NFK, ISL, CYM, CCK,
        COK, FRO, SGS, HMD, FLK, MNP, MHL, PCN, SLB, TCA, UMI, VGB, VIR, ISR, ITA,
        JAM, JPN, JEY, JOR, KAZ, KEN, KGZ, KIR, KWT, LAO, LSO, LVA, LBN, LBR, LBY,
        LIE, LTU, LUX, MAC, MDG, MYS, MWI, MDV, MLI, MLT, MAR, MTQ, MUS, MRT, MYT,
        MEX, FSM, MDA, MCO, MNG, MNE, MSR, MOZ, NAM, NRU, NPL, NIC, NER, NGA, NIU,
        NOR, NCL, NZL, OMN, NLD, PAK, PLW, PSE, PAN, PNG, PRY, PER, PYF, POL, PRT,
        PRI, GBR, CAF, CZE, MKD, COG, COD, DOM, REU, RWA, ROU, RUS, ESH, WSM, ASM,
        BLM, KNA, SMR, MAF, SPM, VCT, SHN, LCA, STP, SEN, SRB, SYC, SLE, SGP, SXM,
        SYR, SOM, LKA, SWZ, ZAF, SDN, SSD, SWE, CHE, SUR, SJM, THA, TWN, TZA, TJK,
        IOT, ATF, TLS, TGO, TKL, TON, TTO, TUN, TKM, TUR, TUV, UKR, UGA, URY, UZB,
        VUT, VAT, VEN, VNM, WLF, YEM, DJI, ZMB, ZWE, ZZZ,
    }

    [XmlType(Namespace="http://www.sat.gob.mx/sitio_internet/cfd/catalogos")]
    public enum c_TipoFactor {
        /// <summary>
        /// Matching is case-sensitive, so "tasa" or "EXENTO" fails to deserialize.
        /// </summary>
        Tasa, Cuota, Exento,
    }

    [XmlType(Namespace="http://www.sat.gob.mx/sitio_internet/cfd/catalogos")]
    public enum c_Impuesto {
        /// <summary>
        /// Leading zeros are part of the key: "001" matches Item001, while "1" matches nothing and
        /// deserialization fails.
        /// </summary>
        [XmlEnum("001")] Item001, [XmlEnum("002")] Item002, [XmlEnum("003")] Item003,
    }

    [XmlType(Namespace="http://www.sat.gob.mx/sitio_internet/cfd/catalogos")]
    public enum c_UsoCFDI {
        /// <summary>
        /// Names are the XML text; default(c_UsoCFDI) is G01, so a field that is never set holds
        /// G01.
        /// </summary>
        G01, G02, G03, I01, I02, I03, I04, I05, I06, I07, I08,
        D01, D02, D03, D04, D05, D06, D07, D08, D09, D10, P01,
    }

    [XmlType(Namespace="http://www.sat.gob.mx/sitio_internet/cfd/catalogos")]
    public enum c_RegimenFiscal {
        /// <summary>
        /// Keys are three digits long, and Item601 is 0 and Item603 is 1, so integer values bear no
        /// relation to the keys. GetEnum&lt;c_RegimenFiscal&gt;("601", ...) resolves to Item601.
        /// </summary>
        [XmlEnum("601")] Item601, [XmlEnum("603")] Item603, [XmlEnum("605")] Item605, [XmlEnum("606")] Item606,
        [XmlEnum("607")] Item607, [XmlEnum("608")] Item608, [XmlEnum("609")] Item609, [XmlEnum("610")] Item610,
        [XmlEnum("611")] Item611, [XmlEnum("612")] Item612, [XmlEnum("614")] Item614, [XmlEnum("615")] Item615,
        [XmlEnum("616")] Item616, [XmlEnum("620")] Item620, [XmlEnum("621")] Item621, [XmlEnum("622")] Item622,
        [XmlEnum("623")] Item623, [XmlEnum("624")] Item624, [XmlEnum("628")] Item628, [XmlEnum("629")] Item629,
        [XmlEnum("630")] Item630,
    }

    // Solo la clave que nombran las reglas; el atributo se lee como texto (ComprobanteConcepto.ClaveUnidadTexto).
    [XmlType(Namespace="http://www.sat.gob.mx/sitio_internet/cfd/catalogos")]
    public enum c_ClaveUnidad {
        /// <summary>
        /// With a single member, ACT and the default value are the same, so a field of this type
        /// cannot show that no key was given.
        /// </summary>
        ACT,
    }

    [XmlType(Namespace="http://www.sat.gob.mx/sitio_internet/cfd/catalogos")]
    public enum c_Aduana {
        /// <summary>
        /// Several keys ("01", "02", "06"...) also appear in c_FormaPago, but the types are
        /// separate: Item01 here and Item01 there are unrelated members of different enums.
        /// </summary>
        [XmlEnum("01")] Item01, [XmlEnum("02")] Item02, [XmlEnum("05")] Item05, [XmlEnum("06")] Item06, [XmlEnum("07")] Item07,
        [XmlEnum("08")] Item08, [XmlEnum("11")] Item11, [XmlEnum("12")] Item12, [XmlEnum("14")] Item14, [XmlEnum("16")] Item16,
        [XmlEnum("17")] Item17, [XmlEnum("18")] Item18, [XmlEnum("19")] Item19, [XmlEnum("20")] Item20, [XmlEnum("22")] Item22,
        [XmlEnum("23")] Item23, [XmlEnum("24")] Item24, [XmlEnum("25")] Item25, [XmlEnum("26")] Item26, [XmlEnum("27")] Item27,
        [XmlEnum("28")] Item28, [XmlEnum("30")] Item30, [XmlEnum("31")] Item31, [XmlEnum("33")] Item33, [XmlEnum("34")] Item34,
        [XmlEnum("37")] Item37, [XmlEnum("38")] Item38, [XmlEnum("39")] Item39, [XmlEnum("40")] Item40, [XmlEnum("42")] Item42,
        [XmlEnum("43")] Item43, [XmlEnum("44")] Item44, [XmlEnum("46")] Item46, [XmlEnum("47")] Item47, [XmlEnum("48")] Item48,
        [XmlEnum("50")] Item50, [XmlEnum("51")] Item51, [XmlEnum("52")] Item52, [XmlEnum("53")] Item53, [XmlEnum("64")] Item64,
        [XmlEnum("65")] Item65, [XmlEnum("67")] Item67, [XmlEnum("73")] Item73, [XmlEnum("75")] Item75, [XmlEnum("80")] Item80,
        [XmlEnum("81")] Item81, [XmlEnum("82")] Item82, [XmlEnum("83")] Item83, [XmlEnum("84")] Item84,
    }
}
