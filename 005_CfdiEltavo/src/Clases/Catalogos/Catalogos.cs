namespace CfdiEltavo.Clases.Catalogos
{
    /// <summary>
    /// RFC que se envia al servicio de licencias: E emisor, R receptor, G el RfcGenerico.
    /// </summary>
    public enum c_TipoCredito {
        E,
        R,
        G,
    }

    /// <summary>
    /// Aplicaciones que no consumen creditos, con el nombre "Item" + AppId. El repositorio no nombra
    /// ninguna, asi que toda aplicacion valida sus creditos.
    /// </summary>
    public enum c_AppConsumoLibre {
    }

    /// <summary>
    /// RFC de los proveedores (PCECFDI) cuyo certificado se acepta aunque no sea el del emisor. El
    /// repositorio no nombra ninguno.
    /// </summary>
    public enum c_PCECFDI {
    }

    /// <summary>
    /// Claves de c_RegimenFiscal (nombre del miembro de Comprobante33.c_RegimenFiscal) que aplican a
    /// personas morales.
    /// </summary>
    public enum c_PersonasMorales {
        Item601, Item603, Item609, Item610, Item620, Item622, Item623, Item624, Item628,
    }

    /// <summary>
    /// Claves de c_RegimenFiscal que aplican a personas fisicas.
    /// </summary>
    public enum c_PersonasFisicas {
        Item605, Item606, Item607, Item608, Item610, Item611, Item612, Item614, Item615, Item616, Item621, Item622, Item629, Item630,
    }

    /// <summary>
    /// Claves de c_UsoCFDI que puede usar un receptor persona moral.
    /// </summary>
    public enum c_usoCFDIMorales {
        G01, G02, G03, I01, I02, I03, I04, I05, I06, I07, I08, P01,
    }

    /// <summary>
    /// Claves de c_UsoCFDI que puede usar un receptor persona fisica.
    /// </summary>
    public enum c_UsoCFDIFisicas {
        G01, G02, G03, I01, I02, I03, I04, I05, I06, I07, I08, D01, D02, D03, D04, D05, D06, D07, D08, D09, D10, P01,
    }

    /// <summary>
    /// Claves de c_ClaveProdServ que piden el complemento Divisas; el valor es la clave.
    /// </summary>
    public enum c_ClaveProdServDivisas {
        Item84121603 = 84121603,
    }

    /// <summary>
    /// Claves de c_ClaveProdServ que piden el complemento instEducativas; el valor es la clave.
    /// </summary>
    public enum c_ClaveProdServIEDU {
        Item86121500 = 86121500,
        Item86121501 = 86121501,
        Item86121502 = 86121502,
        Item86121503 = 86121503,
        Item86121504 = 86121504,
    }
}
