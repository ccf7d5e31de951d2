-- CfdCancelacion: cancellation requests received for the receivers (006's Cadena). Dates are
-- char(8) yyyyMMdd and times char(6) HHmmss, as 006 takes them apart.

-- Status of a cancellation request (1 pending, 2 accepted, 3 rejected, 5 refused by the SAT).
CREATE TABLE recepcion_EstatusCancelacion (
    ESTATUS int NOT NULL PRIMARY KEY,
    ESTATUSDESC nvarchar(100) NOT NULL
)
GO
INSERT INTO recepcion_EstatusCancelacion (ESTATUS, ESTATUSDESC) VALUES (1, 'Pendiente')
INSERT INTO recepcion_EstatusCancelacion (ESTATUS, ESTATUSDESC) VALUES (2, 'Aceptada')
INSERT INTO recepcion_EstatusCancelacion (ESTATUS, ESTATUSDESC) VALUES (3, 'Rechazada')
INSERT INTO recepcion_EstatusCancelacion (ESTATUS, ESTATUSDESC) VALUES (5, 'Petición rechazada')
GO

-- Cancellation requests that the issuers sent for invoices received, with the answer given at the PAC.
CREATE TABLE recepcion_PeticionCancelacion (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    UUID nvarchar(36) NOT NULL,
    SERIE nvarchar(25) NULL,
    FOLIO nvarchar(40) NULL,
    RFCEMISOR nvarchar(13) NULL,
    RFCRECEPTOR nvarchar(13) NOT NULL,
    ESTATUSID int NOT NULL DEFAULT 1,
    FORMAPAGO nvarchar(2) NULL,
    FECHAEMISION char(8) NULL,
    FECHAPETICION char(8) NOT NULL,
    RESPUESTA nvarchar(10) NULL,
    ESTATUSUUID nvarchar(10) NULL,
    DESCRIPCIONPAC nvarchar(500) NULL,
    ERROR nvarchar(max) NULL,
    ACUSE nvarchar(max) NULL
)
GO

-- The receivers' CSD (.cer, encrypted .key, encoded key password) and their PAC credentials
-- (password encrypted); ESTADO 'A' active, 'R' revoked.
CREATE TABLE recepcion_CertificadoCancelacion (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    RFC nvarchar(13) NOT NULL,
    NOCER nvarchar(20) NOT NULL,
    CERTIFICADO varbinary(max) NOT NULL,
    LLAVE varbinary(max) NOT NULL,
    CONTRASENA nvarchar(200) NOT NULL,
    USUARIOPAC nvarchar(100) NULL,
    CONTRASENAPAC nvarchar(200) NULL,
    FECHAVIG char(8) NOT NULL,
    HORAVIG char(6) NOT NULL,
    FECHACAD char(8) NOT NULL,
    HORACAD char(6) NOT NULL,
    ESTADO char(1) NOT NULL DEFAULT 'A'
)
GO

-- Automatic answer ('Aceptacion', 'Rechazo' or none) for the requests of a status, and its log.
CREATE TABLE recepcion_ConfiguracionEstatus (
    ESTATUSID int NOT NULL PRIMARY KEY,
    RESPUESTAAUT nvarchar(10) NULL,
    FECHA char(8) NULL,
    HORA char(6) NULL
)
GO
INSERT INTO recepcion_ConfiguracionEstatus (ESTATUSID, RESPUESTAAUT) VALUES (1, '')
GO

CREATE TABLE recepcion_BitacoraEstatus (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    USUARIOID int NULL,
    USUARIO nvarchar(100) NULL,
    ESTATUSID int NOT NULL,
    RESPUESTAAUT nvarchar(10) NULL,
    RESPUESTAANTERIOR nvarchar(10) NULL,
    FECHA char(8) NOT NULL,
    HORA char(6) NOT NULL
)
GO

-- Schedule of the automatic processing of requests: daily at HORAEJECUCION and/or every RANGOHORA hours.
CREATE TABLE recepcion_ConfiguracionPeticiones (
    EJECUCIOND bit NOT NULL,
    HORAEJECUCION nvarchar(5) NULL,
    EJECUCIONH bit NOT NULL,
    RANGOHORA nvarchar(5) NULL,
    FECHA char(8) NULL,
    USUARIO nvarchar(100) NULL
)
GO
INSERT INTO recepcion_ConfiguracionPeticiones (EJECUCIOND, HORAEJECUCION, EJECUCIONH, RANGOHORA) VALUES (0, '', 0, '')
GO

-- 006's DataAccess: @opcion is the name of the method that calls.
CREATE PROCEDURE sp_dllCancelacion
    @opcion nvarchar(50),
    @id int = NULL,
    @rfc nvarchar(13) = NULL,
    @uuid nvarchar(36) = NULL,
    @estatus nvarchar(10) = NULL,
    @estatusId int = NULL,
    @fechaInicio char(8) = NULL,
    @fechaFinal char(8) = NULL,
    @noCertificado nvarchar(20) = NULL,
    @certificado varbinary(max) = NULL,
    @llave varbinary(max) = NULL,
    @contrasena nvarchar(200) = NULL,
    @usuarioPac nvarchar(100) = NULL,
    @contrasenaPac nvarchar(200) = NULL,
    @fechaVigencia char(8) = NULL,
    @horaVigencia char(6) = NULL,
    @fechaCaducidad char(8) = NULL,
    @horaCaducidad char(6) = NULL,
    @respuesta nvarchar(10) = NULL,
    @estatusUuid nvarchar(10) = NULL,
    @estatusDesc nvarchar(500) = NULL,
    @error nvarchar(max) = NULL,
    @acuse nvarchar(max) = NULL,
    @respuestaAut nvarchar(10) = NULL,
    @usuarioId int = NULL,
    @usuario nvarchar(100) = NULL,
    @fecha char(8) = NULL,
    @hora char(6) = NULL,
    @ejecucionDiaria bit = NULL,
    @horaEjecucion nvarchar(5) = NULL,
    @ejecucionHora bit = NULL,
    @rangoHora nvarchar(5) = NULL
AS
BEGIN
    IF @opcion = 'getEstatus'
        SELECT ESTATUS, ESTATUSDESC FROM recepcion_EstatusCancelacion ORDER BY ESTATUS

    -- Empty filters select all.
    IF @opcion = 'getCancelaciones'
        SELECT p.ID, p.UUID, p.SERIE, p.FOLIO, p.RFCEMISOR, p.RFCRECEPTOR, p.ESTATUSID, p.FORMAPAGO, e.ESTATUSDESC,
               p.FECHAEMISION, p.FECHAPETICION
        FROM recepcion_PeticionCancelacion p
        INNER JOIN recepcion_EstatusCancelacion e ON e.ESTATUS = p.ESTATUSID
        WHERE (ISNULL(@uuid, '') = '' OR p.UUID = @uuid)
          AND (ISNULL(@estatus, '') = '' OR p.ESTATUSID = @estatus)
          AND (ISNULL(@fechaInicio, '') = '' OR p.FECHAPETICION >= @fechaInicio)
          AND (ISNULL(@fechaFinal, '') = '' OR p.FECHAPETICION <= @fechaFinal)
          AND (ISNULL(@rfc, '') = '' OR p.RFCRECEPTOR = @rfc)
        ORDER BY p.FECHAPETICION DESC, p.ID DESC

    IF @opcion = 'getCertificados'
        SELECT ID, NOCER, RFC, FECHAVIG, HORAVIG, FECHACAD, HORACAD, ESTADO
        FROM recepcion_CertificadoCancelacion
        WHERE ISNULL(@rfc, '') = '' OR RFC = @rfc
        ORDER BY ID DESC

    IF @opcion = 'revocarCertificado'
    BEGIN
        UPDATE recepcion_CertificadoCancelacion SET ESTADO = 'R' WHERE ID = @id AND ESTADO = 'A'
        SELECT CASE WHEN @@ROWCOUNT = 1 THEN '0' ELSE '1' END AS Error
    END

    -- The new certificate takes the place of the RFC's active one.
    IF @opcion = 'insCertificado'
    BEGIN
        DECLARE @anteriores int
        UPDATE recepcion_CertificadoCancelacion SET ESTADO = 'R' WHERE RFC = @rfc AND ESTADO = 'A'
        SET @anteriores = @@ROWCOUNT
        INSERT INTO recepcion_CertificadoCancelacion (RFC, NOCER, CERTIFICADO, LLAVE, CONTRASENA, USUARIOPAC, CONTRASENAPAC,
                FECHAVIG, HORAVIG, FECHACAD, HORACAD, ESTADO)
            VALUES (@rfc, @noCertificado, @certificado, @llave, @contrasena, @usuarioPac, @contrasenaPac,
                @fechaVigencia, @horaVigencia, @fechaCaducidad, @horaCaducidad, 'A')
        IF @anteriores = 0
            SELECT '0' AS Codigo, '' AS Mensaje
        ELSE
            SELECT '01' AS Codigo, 'Registro guardado correctamente. Se revocó el certificado anterior del RFC.' AS Mensaje
    END

    IF @opcion = 'getConfiguracionEstatus'
        SELECT c.ESTATUSID, e.ESTATUSDESC, c.RESPUESTAAUT
        FROM recepcion_ConfiguracionEstatus c
        INNER JOIN recepcion_EstatusCancelacion e ON e.ESTATUS = c.ESTATUSID
        ORDER BY c.ESTATUSID

    IF @opcion = 'getCredencialesPac'
        SELECT TOP 1 USUARIOPAC, CONTRASENAPAC, CERTIFICADO, LLAVE, CONTRASENA
        FROM recepcion_CertificadoCancelacion
        WHERE RFC = @rfc AND ESTADO = 'A'
        ORDER BY ID DESC

    IF @opcion = 'updPeticion'
        UPDATE recepcion_PeticionCancelacion
        SET ESTATUSID = @estatusId, RESPUESTA = @respuesta, ESTATUSUUID = @estatusUuid, DESCRIPCIONPAC = @estatusDesc,
            ERROR = @error, ACUSE = @acuse
        WHERE ID = @id

    IF @opcion = 'updRespuesta'
    BEGIN
        INSERT INTO recepcion_BitacoraEstatus (USUARIOID, USUARIO, ESTATUSID, RESPUESTAAUT, RESPUESTAANTERIOR, FECHA, HORA)
            SELECT @usuarioId, @usuario, ESTATUSID, @respuestaAut, RESPUESTAAUT, @fecha, @hora
            FROM recepcion_ConfiguracionEstatus WHERE ESTATUSID = @estatusId
        UPDATE recepcion_ConfiguracionEstatus SET RESPUESTAAUT = @respuestaAut, FECHA = @fecha, HORA = @hora
        WHERE ESTATUSID = @estatusId
    END

    IF @opcion = 'getBitacoraEstatus'
        SELECT b.ID, b.USUARIOID, b.USUARIO, b.ESTATUSID, e.ESTATUSDESC AS DESCRIPCION, b.RESPUESTAAUT,
               b.RESPUESTAANTERIOR AS RESPUESTAATUOLD, b.FECHA, b.HORA
        FROM recepcion_BitacoraEstatus b
        INNER JOIN recepcion_EstatusCancelacion e ON e.ESTATUS = b.ESTATUSID
        ORDER BY b.ID DESC

    IF @opcion = 'updConfiguracionPeticiones'
        UPDATE recepcion_ConfiguracionPeticiones
        SET EJECUCIOND = @ejecucionDiaria, HORAEJECUCION = @horaEjecucion, EJECUCIONH = @ejecucionHora,
            RANGOHORA = @rangoHora, FECHA = @fecha, USUARIO = @usuario

    IF @opcion = 'getConfiguracionPeticiones'
        SELECT EJECUCIOND, HORAEJECUCION, EJECUCIONH, RANGOHORA, FECHA, USUARIO FROM recepcion_ConfiguracionPeticiones
END
GO
