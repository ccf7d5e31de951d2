-- 005's sp_dllValidacion and what it reads: the SAT lists of CSD certificates and CFD folios, and the
-- SAT catalogues of 3.2 payment methods and of the foreign-trade complement 1.0 (addresses, customs
-- units). The catalogue rows below are the ones that the checks need on good input; the rest of each
-- SAT catalogue is loaded the same way. Included (:r) by each database that sites hand to 005 as
-- SqlConexion (CfdRecepcion, CfdRecepcionDoc); buscarCfdi and buscarCfd read that database's
-- recepcion_cfd (cfdId, cfdUUID, cfdSerie, cfdFolio, cfdEmisorRfc).

-- SAT list of CSD certificates (CSD.txt).
CREATE TABLE sat_Certificados (
    rfc nvarchar(13) NOT NULL,
    no_Serie nvarchar(20) NOT NULL,
    fec_inicial_cert datetime NOT NULL,
    fec_final_cert datetime NOT NULL,
    PRIMARY KEY (rfc, no_Serie)
)
GO

-- SAT list of approved CFD folio ranges (FoliosCFD.txt), for CFD 2.0 and 2.2.
CREATE TABLE T103_Folios (
    [103rfc] nvarchar(13) NOT NULL,
    [103serie] nvarchar(25) NULL,
    [103noAprobacion] nvarchar(20) NOT NULL,
    [103anoAprobacion] nvarchar(4) NOT NULL,
    [103folioInicial] int NOT NULL,
    [103folioFinal] int NOT NULL
)
GO

-- Payment methods of CFDI 3.2 (c_MetodoPago).
CREATE TABLE cat_MetodoPago (
    clave nvarchar(2) NOT NULL PRIMARY KEY,
    descripcion nvarchar(100) NOT NULL
)
GO
INSERT INTO cat_MetodoPago (clave, descripcion) VALUES ('01', 'Efectivo')
INSERT INTO cat_MetodoPago (clave, descripcion) VALUES ('02', 'Cheque nominativo')
INSERT INTO cat_MetodoPago (clave, descripcion) VALUES ('03', 'Transferencia electrónica de fondos')
INSERT INTO cat_MetodoPago (clave, descripcion) VALUES ('04', 'Tarjeta de crédito')
INSERT INTO cat_MetodoPago (clave, descripcion) VALUES ('05', 'Monedero electrónico')
INSERT INTO cat_MetodoPago (clave, descripcion) VALUES ('06', 'Dinero electrónico')
INSERT INTO cat_MetodoPago (clave, descripcion) VALUES ('08', 'Vales de despensa')
INSERT INTO cat_MetodoPago (clave, descripcion) VALUES ('28', 'Tarjeta de débito')
INSERT INTO cat_MetodoPago (clave, descripcion) VALUES ('29', 'Tarjeta de servicio')
INSERT INTO cat_MetodoPago (clave, descripcion) VALUES ('99', 'Otros')
GO

-- Countries, states, municipalities, localities, neighbourhoods and postal codes (catCCE).
CREATE TABLE cat_Pais (
    clave nvarchar(3) NOT NULL PRIMARY KEY,
    descripcion nvarchar(100) NOT NULL
)
GO
INSERT INTO cat_Pais (clave, descripcion) VALUES ('MEX', 'México')
INSERT INTO cat_Pais (clave, descripcion) VALUES ('USA', 'Estados Unidos (Los)')
INSERT INTO cat_Pais (clave, descripcion) VALUES ('CAN', 'Canadá')
GO

CREATE TABLE cat_Estado (
    clave nvarchar(3) NOT NULL,
    pais nvarchar(3) NOT NULL,
    descripcion nvarchar(100) NOT NULL,
    PRIMARY KEY (clave, pais)
)
GO
INSERT INTO cat_Estado (clave, pais, descripcion) VALUES ('AGU', 'MEX', 'Aguascalientes')
INSERT INTO cat_Estado (clave, pais, descripcion) VALUES ('BCN', 'MEX', 'Baja California')
INSERT INTO cat_Estado (clave, pais, descripcion) VALUES ('CMX', 'MEX', 'Ciudad de México')
INSERT INTO cat_Estado (clave, pais, descripcion) VALUES ('JAL', 'MEX', 'Jalisco')
INSERT INTO cat_Estado (clave, pais, descripcion) VALUES ('MEX', 'MEX', 'Estado de México')
INSERT INTO cat_Estado (clave, pais, descripcion) VALUES ('NLE', 'MEX', 'Nuevo León')
INSERT INTO cat_Estado (clave, pais, descripcion) VALUES ('CA', 'USA', 'California')
INSERT INTO cat_Estado (clave, pais, descripcion) VALUES ('TX', 'USA', 'Texas')
INSERT INTO cat_Estado (clave, pais, descripcion) VALUES ('ON', 'CAN', 'Ontario')
GO

CREATE TABLE cat_Municipio (
    clave nvarchar(3) NOT NULL,
    estado nvarchar(3) NOT NULL,
    descripcion nvarchar(100) NOT NULL,
    PRIMARY KEY (clave, estado)
)
GO
INSERT INTO cat_Municipio (clave, estado, descripcion) VALUES ('015', 'CMX', 'Cuauhtémoc')
INSERT INTO cat_Municipio (clave, estado, descripcion) VALUES ('039', 'JAL', 'Guadalajara')
INSERT INTO cat_Municipio (clave, estado, descripcion) VALUES ('039', 'NLE', 'Monterrey')
GO

CREATE TABLE cat_Localidad (
    clave nvarchar(2) NOT NULL,
    estado nvarchar(3) NOT NULL,
    descripcion nvarchar(100) NOT NULL,
    PRIMARY KEY (clave, estado)
)
GO
INSERT INTO cat_Localidad (clave, estado, descripcion) VALUES ('01', 'CMX', 'Ciudad de México')
INSERT INTO cat_Localidad (clave, estado, descripcion) VALUES ('03', 'JAL', 'Guadalajara')
INSERT INTO cat_Localidad (clave, estado, descripcion) VALUES ('07', 'NLE', 'Monterrey')
GO

CREATE TABLE cat_Colonia (
    clave nvarchar(4) NOT NULL,
    codigoPostal nvarchar(5) NOT NULL,
    descripcion nvarchar(100) NOT NULL,
    PRIMARY KEY (clave, codigoPostal)
)
GO
INSERT INTO cat_Colonia (clave, codigoPostal, descripcion) VALUES ('0001', '06600', 'Juárez')
INSERT INTO cat_Colonia (clave, codigoPostal, descripcion) VALUES ('0001', '44100', 'Guadalajara Centro')
INSERT INTO cat_Colonia (clave, codigoPostal, descripcion) VALUES ('0001', '64000', 'Monterrey Centro')
GO

CREATE TABLE cat_CodigoPostal (
    clave nvarchar(5) NOT NULL PRIMARY KEY,
    estado nvarchar(3) NOT NULL,
    municipio nvarchar(3) NOT NULL,
    localidad nvarchar(2) NULL
)
GO
INSERT INTO cat_CodigoPostal (clave, estado, municipio, localidad) VALUES ('06600', 'CMX', '015', '01')
INSERT INTO cat_CodigoPostal (clave, estado, municipio, localidad) VALUES ('44100', 'JAL', '039', '03')
INSERT INTO cat_CodigoPostal (clave, estado, municipio, localidad) VALUES ('64000', 'NLE', '039', '07')
GO

-- Customs units of the foreign-trade complement 1.0 (c_UnidadMedidaAduana).
CREATE TABLE cat_UnidadMedida (
    clave nvarchar(2) NOT NULL PRIMARY KEY,
    descripcion nvarchar(100) NOT NULL
)
GO
INSERT INTO cat_UnidadMedida (clave, descripcion) VALUES ('01', 'Kilo')
INSERT INTO cat_UnidadMedida (clave, descripcion) VALUES ('06', 'Pieza')
INSERT INTO cat_UnidadMedida (clave, descripcion) VALUES ('08', 'Litro')
INSERT INTO cat_UnidadMedida (clave, descripcion) VALUES ('99', 'Servicio')
GO

-- 005's look-ups, one branch per @opcion; each returns the matching rows (the callers count them).
-- An empty localidad matches a postal code without one.
CREATE PROCEDURE sp_dllValidacion
    @opcion nvarchar(30) = NULL,
    @rfc nvarchar(13) = NULL,
    @noSerie nvarchar(20) = NULL,
    @uuid nvarchar(36) = NULL,
    @serie nvarchar(25) = NULL,
    @folio nvarchar(40) = NULL,
    @pais nvarchar(3) = NULL,
    @estado nvarchar(3) = NULL,
    @municipio nvarchar(3) = NULL,
    @localidad nvarchar(2) = NULL,
    @colonia nvarchar(4) = NULL,
    @cp nvarchar(5) = NULL,
    @unidadMedida nvarchar(2) = NULL
AS
BEGIN
    IF @opcion = 'getCertificados'
        SELECT rfc, no_Serie, fec_inicial_cert, fec_final_cert FROM sat_Certificados WHERE rfc = @rfc AND no_Serie = @noSerie

    IF @opcion = 'getFolios'
        SELECT [103rfc], [103serie], [103noAprobacion], [103anoAprobacion], [103folioInicial], [103folioFinal]
        FROM T103_Folios WHERE [103rfc] = @rfc

    IF @opcion = 'buscarCfdi'
        SELECT cfdId FROM recepcion_cfd WHERE cfdUUID = @uuid

    IF @opcion = 'buscarCfd'
        SELECT cfdId FROM recepcion_cfd
        WHERE ISNULL(cfdSerie, '') = ISNULL(@serie, '') AND cfdFolio = @folio AND cfdEmisorRfc = @rfc

    IF @opcion = 'getMetodoPago'
        SELECT clave, descripcion FROM cat_MetodoPago ORDER BY clave

    IF @opcion = 'getPais'
        SELECT clave, descripcion FROM cat_Pais WHERE clave = @pais

    IF @opcion = 'getEstado'
        SELECT clave, pais, descripcion FROM cat_Estado WHERE clave = @estado AND pais = @pais

    IF @opcion = 'getEstadoPais'
        SELECT clave, pais, descripcion FROM cat_Estado WHERE pais = @pais

    IF @opcion = 'getMunicipio'
        SELECT clave, estado, descripcion FROM cat_Municipio WHERE clave = @municipio AND estado = @estado

    IF @opcion = 'getLocalidad'
        SELECT clave, estado, descripcion FROM cat_Localidad WHERE clave = @localidad AND estado = @estado

    IF @opcion = 'getColonia'
        SELECT clave, codigoPostal, descripcion FROM cat_Colonia WHERE clave = @colonia AND codigoPostal = @cp

    IF @opcion = 'getCp'
        SELECT clave, estado, municipio, localidad FROM cat_CodigoPostal
        WHERE clave = @cp AND estado = @estado AND municipio = @municipio AND ISNULL(localidad, '') = ISNULL(@localidad, '')

    IF @opcion = 'getUnidadMedida'
        SELECT clave, descripcion FROM cat_UnidadMedida WHERE clave = @unidadMedida
END
GO
