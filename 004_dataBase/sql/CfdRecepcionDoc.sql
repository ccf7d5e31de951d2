-- CfdRecepcionDoc: 007's database (its cadena), which 007 also hands to 005 as SqlConexion.
-- This part holds the invoices received; Validacion.sql brings what 005's sp_dllValidacion reads.

-- Invoices received (one row per CFD/CFDI).
CREATE TABLE recepcion_cfd (
    cfdId int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    cfdUUID nvarchar(36) NULL,
    cfdSerie nvarchar(25) NULL,
    cfdFolio nvarchar(40) NULL,
    cfdEmisorRfc nvarchar(13) NOT NULL,
    cfdEmisorNombre nvarchar(300) NULL,
    cfdReceptorRfc nvarchar(13) NULL,
    cfdReceptorNombre nvarchar(300) NULL,
    cfdVersion nvarchar(5) NULL,
    cfdFecha datetime NOT NULL,
    cfdTotal decimal(18,2) NULL,
    cfdMetodoPago nvarchar(50) NULL,
    cfdNoCertificado nvarchar(20) NULL,
    cfdSello nvarchar(max) NULL,
    cfdNoCertificadoSat nvarchar(20) NULL,
    cfdFechaTimbrado datetime NULL,
    sesatDetalle nvarchar(max) NULL,
    coDetalle nvarchar(max) NULL,
    xmlDoc nvarchar(max) NULL,
    cfdEstatusId int NOT NULL DEFAULT 1,
    cfdEstatusLN nvarchar(2) NULL,
    cfdUsuario nvarchar(50) NULL,
    cfdFechaRecepcion datetime NOT NULL DEFAULT GETDATE(),
    pdfCfd varbinary(max) NULL,
    pdfExtra varbinary(max) NULL
)
GO

:r Validacion.sql

-- 007's own data: users, receptors (SMTP and licence of each receiving RFC), the blacklist statuses,
-- and the procedures sp_othCfd (one branch per DataAccess member) and sp_insFtpSat.

-- Users of the site. usrPassword holds the password encrypted with encrypt.encryption, as login
-- decrypts it; usrRfc and usrRfc2 are comma lists of issuer and receiver RFCs.
CREATE TABLE recepcion_usuario (
    usrId int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    usrUsuario nvarchar(50) NOT NULL UNIQUE,
    usrNombre nvarchar(150) NOT NULL DEFAULT '',
    usrPassword nvarchar(250) NOT NULL,
    usrCorreo nvarchar(250) NOT NULL DEFAULT '',
    usrCc nvarchar(250) NOT NULL DEFAULT '',
    usrCco nvarchar(250) NOT NULL DEFAULT '',
    usrRfc nvarchar(500) NOT NULL DEFAULT '',
    usrRfc2 nvarchar(500) NOT NULL DEFAULT '',
    usrBuscar bit NOT NULL DEFAULT 0,
    usrCargar bit NOT NULL DEFAULT 0,
    usrVpdf bit NOT NULL DEFAULT 0,
    usrVxml bit NOT NULL DEFAULT 0,
    usrDpdf bit NOT NULL DEFAULT 0,
    usrDxml bit NOT NULL DEFAULT 0,
    usrAdmin bit NOT NULL DEFAULT 0,
    usrBuscarT bit NOT NULL DEFAULT 0,
    usrEstatusListasNegras nvarchar(30) NULL
)
GO

-- Receivers: the licence sent to 005's licence service and the SMTP data of their mail.
CREATE TABLE recepcion_receptor (
    recRfc nvarchar(13) NOT NULL PRIMARY KEY,
    recNombre nvarchar(250) NOT NULL DEFAULT '',
    recLicencia nvarchar(100) NOT NULL DEFAULT '',
    recSmtpDir nvarchar(100) NOT NULL DEFAULT '',
    recSmtpPort nvarchar(5) NOT NULL DEFAULT '',
    recMailFrom nvarchar(250) NOT NULL DEFAULT '',
    recMailPass nvarchar(100) NOT NULL DEFAULT '',
    recMailSsl bit NOT NULL DEFAULT 0,
    recMailUserName nvarchar(250) NOT NULL DEFAULT '',
    recMailUserPass nvarchar(100) NOT NULL DEFAULT '',
    recMailDominio nvarchar(100) NOT NULL DEFAULT ''
)
GO

-- Blacklist statuses, numbered as Funciones.validarEstatusLN numbers them.
CREATE TABLE recepcion_estatusListasNegras (
    estatusId int NOT NULL PRIMARY KEY,
    descripcion nvarchar(30) NOT NULL
)
GO
INSERT INTO recepcion_estatusListasNegras (estatusId, descripcion) VALUES (1, 'Confiable')
INSERT INTO recepcion_estatusListasNegras (estatusId, descripcion) VALUES (2, 'No localizado')
INSERT INTO recepcion_estatusListasNegras (estatusId, descripcion) VALUES (3, 'Presunto')
INSERT INTO recepcion_estatusListasNegras (estatusId, descripcion) VALUES (4, 'Definitivo')
INSERT INTO recepcion_estatusListasNegras (estatusId, descripcion) VALUES (5, 'Desvirtuado')
INSERT INTO recepcion_estatusListasNegras (estatusId, descripcion) VALUES (6, 'No consultado')
GO

-- The SAT files as sp_insFtpSat reads them (CSD.txt and FoliosCFD.txt, '|' between fields, a header line).
CREATE TABLE sat_CertificadosArchivo (
    no_serie nvarchar(20) NULL,
    fec_inicial_cert nvarchar(30) NULL,
    fec_final_cert nvarchar(30) NULL,
    RFC nvarchar(13) NULL,
    edo_certificado nvarchar(1) NULL
)
GO

CREATE TABLE sat_FoliosArchivo (
    RFC nvarchar(13) NULL,
    NoAprobacion nvarchar(20) NULL,
    AnoAprobacion nvarchar(4) NULL,
    Serie nvarchar(25) NULL,
    FolioInicial nvarchar(20) NULL,
    FolioFinal nvarchar(20) NULL
)
GO

-- One branch per DataAccess member (@opcion is the member's name; getFacturasXls is the Excel
-- report's getFacturas). Dates go out as yyyyMMdd text, the receipt time as HHmmss.
CREATE PROCEDURE sp_othCfd
    @opcion nvarchar(30) = NULL,
    @usrId int = NULL,
    @usrUsuario nvarchar(50) = NULL,
    @usrNombre nvarchar(150) = NULL,
    @usrPass nvarchar(250) = NULL,
    @usrCorreo nvarchar(250) = NULL,
    @usrCc nvarchar(250) = NULL,
    @usrCco nvarchar(250) = NULL,
    @usrRfc nvarchar(500) = NULL,
    @usrRfc2 nvarchar(500) = NULL,
    @usrBuscar bit = NULL,
    @usrCargar bit = NULL,
    @usrVpdf bit = NULL,
    @usrVxml bit = NULL,
    @usrDpdf bit = NULL,
    @usrDxml bit = NULL,
    @usrAdmin bit = NULL,
    @usrBuscarT bit = NULL,
    @usrEstatusListasNegras nvarchar(30) = NULL,
    @recRfc nvarchar(13) = NULL,
    @recRazonS nvarchar(250) = NULL,
    @recLicencia nvarchar(100) = NULL,
    @recSmtpD nvarchar(100) = NULL,
    @recSmtpP nvarchar(5) = NULL,
    @recMail nvarchar(250) = NULL,
    @recMailP nvarchar(100) = NULL,
    @recMailA nvarchar(5) = NULL,
    @recMailUser nvarchar(250) = NULL,
    @recMailPass nvarchar(100) = NULL,
    @recMailDominio nvarchar(100) = NULL,
    @cfdId int = NULL,
    @cfdUUID nvarchar(36) = NULL,
    @cfdSerie nvarchar(25) = NULL,
    @cfdFolio nvarchar(40) = NULL,
    @cfdFecha nvarchar(30) = NULL,
    @cfdTotal nvarchar(30) = NULL,
    @cfdMetodoPago nvarchar(50) = NULL,
    @cfdNoCertificado nvarchar(20) = NULL,
    @cfdSello nvarchar(max) = NULL,
    @cfdEmisorRfc nvarchar(13) = NULL,
    @cfdEmisorNombre nvarchar(300) = NULL,
    @cfdReceptorRfc nvarchar(13) = NULL,
    @cfdReceptorNombre nvarchar(300) = NULL,
    @cfdFechaTimbrado nvarchar(30) = NULL,
    @cfdNoCertificadoSat nvarchar(20) = NULL,
    @sesatDetalle nvarchar(max) = NULL,
    @coDetalle nvarchar(max) = NULL,
    @xmlDoc nvarchar(max) = NULL,
    @cfdVersion nvarchar(5) = NULL,
    @cfdEstatusId int = NULL,
    @cfdEstatusLN nvarchar(2) = NULL,
    @pdfCfd varbinary(max) = NULL,
    @pdfExtra varbinary(max) = NULL,
    @fecha1 nvarchar(10) = NULL,
    @fecha2 nvarchar(10) = NULL,
    @orden nvarchar(30) = NULL,
    @dir nvarchar(4) = NULL,
    @estatusLN nvarchar(2) = NULL,
    @anio nvarchar(4) = NULL,
    @mes nvarchar(2) = NULL,
    @idAcepta nvarchar(10) = NULL,
    @idEmpresa nvarchar(13) = NULL
AS
BEGIN
    SET NOCOUNT ON

    -- Users
    IF @opcion = 'login'
        SELECT usrId, usrUsuario, usrNombre, usrCorreo, usrCc, usrCco, usrPassword, usrBuscar, usrCargar, usrVpdf, usrVxml,
            usrDpdf, usrDxml, usrAdmin, usrBuscarT, usrRfc, usrRfc2
        FROM recepcion_usuario WHERE usrUsuario = @usrUsuario

    IF @opcion = 'getPermisos'
        SELECT usrBuscar, usrCargar, usrVpdf, usrVxml, usrDpdf, usrDxml, usrAdmin, usrBuscarT
        FROM recepcion_usuario WHERE usrUsuario = @usrUsuario

    IF @opcion = 'getUsuarios'
        SELECT usrId, usrUsuario, usrNombre, usrCorreo, usrCc, usrCco, usrRfc, usrRfc2, usrEstatusListasNegras
        FROM recepcion_usuario ORDER BY usrUsuario

    IF @opcion = 'getUsuario'
        SELECT usrUsuario, usrNombre, usrCorreo, usrCc, usrCco, usrRfc, usrRfc2
        FROM recepcion_usuario WHERE usrUsuario = @usrUsuario

    IF @opcion = 'insUsuario'
    BEGIN
        IF EXISTS (SELECT 1 FROM recepcion_usuario WHERE usrUsuario = @usrUsuario)
            RAISERROR('El usuario %s ya existe', 16, 1, @usrUsuario)
        ELSE
            INSERT INTO recepcion_usuario (usrUsuario, usrNombre, usrPassword, usrCorreo, usrCc, usrCco, usrRfc, usrRfc2, usrBuscar,
                usrCargar, usrVpdf, usrVxml, usrDpdf, usrDxml, usrAdmin, usrEstatusListasNegras)
            VALUES (@usrUsuario, @usrNombre, @usrPass, @usrCorreo, @usrCc, @usrCco, @usrRfc, @usrRfc2, @usrBuscar,
                @usrCargar, @usrVpdf, @usrVxml, @usrDpdf, @usrDxml, @usrAdmin, @usrEstatusListasNegras)
    END

    IF @opcion = 'updUsuario'
        UPDATE recepcion_usuario SET usrUsuario = @usrUsuario, usrNombre = @usrNombre, usrCorreo = @usrCorreo, usrCc = @usrCc,
            usrCco = @usrCco, usrRfc = @usrRfc, usrRfc2 = @usrRfc2
        WHERE usrId = @usrId

    IF @opcion = 'delUsuario'
        DELETE FROM recepcion_usuario WHERE usrId = @usrId

    IF @opcion = 'updPassword'
        UPDATE recepcion_usuario SET usrPassword = @usrPass WHERE usrId = @usrId

    IF @opcion = 'updPermisos'
        UPDATE recepcion_usuario SET usrBuscar = @usrBuscar, usrCargar = @usrCargar, usrVpdf = @usrVpdf, usrVxml = @usrVxml,
            usrDpdf = @usrDpdf, usrDxml = @usrDxml, usrAdmin = @usrAdmin, usrBuscarT = @usrBuscarT
        WHERE usrId = @usrId

    IF @opcion = 'getUsuarioFiltroRfc' OR @opcion = 'buscarFiltroRFC'
        SELECT usrRfc FROM recepcion_usuario WHERE usrId = @usrId

    IF @opcion = 'getUsuarioFiltroRfc2'
        SELECT usrRfc2 FROM recepcion_usuario WHERE usrId = @usrId

    -- Receivers; of remote.aspx's fields, mailP is the account's password, mailA its SSL switch and
    -- mailPass the password of mailUser
    IF @opcion = 'getReceptores'
        SELECT recRfc, recNombre, recLicencia, recSmtpDir, recSmtpPort, recMailFrom, recMailPass, recMailSsl, recMailUserName,
            recMailUserPass, recMailDominio
        FROM recepcion_receptor ORDER BY recRfc

    IF @opcion = 'insReceptor'
        INSERT INTO recepcion_receptor (recRfc, recNombre, recLicencia, recSmtpDir, recSmtpPort, recMailFrom, recMailPass, recMailSsl,
            recMailUserName, recMailUserPass, recMailDominio)
        VALUES (@recRfc, @recRazonS, @recLicencia, @recSmtpD, @recSmtpP, @recMail, @recMailP, @recMailA, @recMailUser, @recMailPass, @recMailDominio)

    IF @opcion = 'updReceptor'
        UPDATE recepcion_receptor SET recNombre = @recRazonS, recLicencia = @recLicencia, recSmtpDir = @recSmtpD, recSmtpPort = @recSmtpP,
            recMailFrom = @recMail, recMailPass = @recMailP, recMailSsl = @recMailA, recMailUserName = @recMailUser,
            recMailUserPass = @recMailPass, recMailDominio = @recMailDominio
        WHERE recRfc = @recRfc

    IF @opcion = 'delReceptor'
        DELETE FROM recepcion_receptor WHERE recRfc = @recRfc

    IF @opcion = 'getReceptorCorreo'
        SELECT recSmtpDir, recSmtpPort, recMailFrom, recMailPass, recMailUserName, recMailUserPass, recMailDominio, recMailSsl
        FROM recepcion_receptor WHERE recRfc = @recRfc

    IF @opcion = 'getLiencia'
        SELECT recLicencia AS licencia FROM recepcion_receptor WHERE recRfc = @recRfc

    -- Invoices; a PDF of one byte or less stands for none
    IF @opcion = 'insCfd'
    BEGIN
        INSERT INTO recepcion_cfd (cfdUUID, cfdSerie, cfdFolio, cfdEmisorRfc, cfdEmisorNombre, cfdReceptorRfc, cfdReceptorNombre, cfdVersion,
            cfdFecha, cfdTotal, cfdMetodoPago, cfdNoCertificado, cfdSello, cfdNoCertificadoSat, cfdFechaTimbrado, sesatDetalle, coDetalle,
            xmlDoc, cfdEstatusId, cfdEstatusLN, cfdUsuario)
        VALUES (NULLIF(@cfdUUID, ''), @cfdSerie, @cfdFolio, @cfdEmisorRfc, @cfdEmisorNombre, @cfdReceptorRfc, @cfdReceptorNombre, @cfdVersion,
            @cfdFecha, NULLIF(@cfdTotal, ''), @cfdMetodoPago, @cfdNoCertificado, @cfdSello, @cfdNoCertificadoSat,
            NULLIF(@cfdFechaTimbrado, ''), @sesatDetalle, @coDetalle, @xmlDoc, @cfdEstatusId, @cfdEstatusLN, @usrUsuario)
        SELECT CAST(SCOPE_IDENTITY() AS int) AS cfdId
    END

    IF @opcion = 'insPdfExtra'
        UPDATE recepcion_cfd SET pdfCfd = CASE WHEN DATALENGTH(@pdfCfd) > 1 THEN @pdfCfd ELSE pdfCfd END,
            pdfExtra = CASE WHEN DATALENGTH(@pdfExtra) > 1 THEN @pdfExtra ELSE pdfExtra END
        WHERE cfdId = @cfdId

    IF @opcion = 'getPdfFile'
        SELECT pdfCfd, cfdEmisorRfc FROM recepcion_cfd WHERE cfdId = @cfdId AND DATALENGTH(pdfCfd) > 1

    IF @opcion = 'getOcFile'
        SELECT pdfExtra FROM recepcion_cfd WHERE cfdId = @cfdId AND DATALENGTH(pdfExtra) > 1

    IF @opcion = 'getPdf'
        SELECT xmlDoc, coDetalle, cfdVersion, sesatDetalle, cfdEmisorRfc, cfdSerie, cfdFolio FROM recepcion_cfd WHERE cfdId = @cfdId

    IF @opcion = 'getXml'
        SELECT xmlDoc, cfdEmisorRfc, cfdSerie, cfdFolio FROM recepcion_cfd WHERE cfdId = @cfdId

    IF @opcion = 'getQueryxmlcorreo'
        SELECT CONVERT(varchar(8), cfdFechaRecepcion, 112) AS fechaRecepcion,
            REPLACE(SUBSTRING(CONVERT(varchar(19), cfdFechaRecepcion, 120), 12, 8), ':', '') AS horaRecepcion,
            cfdEmisorRfc, cfdEmisorNombre, cfdReceptorRfc, cfdReceptorNombre, cfdSerie, cfdFolio, cfdVersion, cfdNoCertificado,
            coDetalle, cfdSello, cfdNoCertificadoSat, cfdUUID, CONVERT(varchar(19), cfdFechaTimbrado, 120) AS fechaTimbrado, sesatDetalle,
            CONVERT(varchar(19), cfdFecha, 120) AS fechaEmision
        FROM recepcion_cfd WHERE cfdId = @cfdId

    -- The invoice grid, filtered; sorted by the grid column named in @orden (its text in ORDEN, TOTAL as a number), then by ID
    IF @opcion = 'getFacturas'
        SELECT * FROM (
            SELECT cfdId AS ID, cfdSerie AS SERIE, cfdFolio AS FOLIO, cfdVersion AS VERSION, cfdEmisorNombre AS NOMBRE,
                cfdEmisorRfc AS RFC, cfdReceptorNombre AS NOMBRE2, cfdReceptorRfc AS RFC2, CONVERT(varchar(8), cfdFecha, 112) AS FECHA,
                CONVERT(varchar(8), cfdFechaRecepcion, 112) AS FECHA2, cfdTotal AS TOTAL, cfdMetodoPago AS METODOPAGO, cfdUUID AS UUID,
                cfdUsuario AS USUARIO, cfdEstatusLN AS ESTATUSIDLN,
                CASE @orden WHEN 'SERIE' THEN cfdSerie WHEN 'FOLIO' THEN cfdFolio WHEN 'VERSION' THEN cfdVersion WHEN 'NOMBRE' THEN cfdEmisorNombre
                    WHEN 'RFC' THEN cfdEmisorRfc WHEN 'NOMBRE2' THEN cfdReceptorNombre WHEN 'RFC2' THEN cfdReceptorRfc WHEN 'FECHA' THEN CONVERT(varchar(8), cfdFecha, 112)
                    WHEN 'FECHA2' THEN CONVERT(varchar(8), cfdFechaRecepcion, 112) WHEN 'METODOPAGO' THEN cfdMetodoPago WHEN 'UUID' THEN cfdUUID
                    WHEN 'USUARIO' THEN cfdUsuario WHEN 'ESTATUSIDLN' THEN cfdEstatusLN END AS ORDEN
            FROM recepcion_cfd
            WHERE (ISNULL(@cfdSerie, '') = '' OR cfdSerie = @cfdSerie) AND (ISNULL(@cfdFolio, '') = '' OR cfdFolio = @cfdFolio)
                AND (ISNULL(@cfdEmisorRfc, '') = '' OR cfdEmisorRfc = @cfdEmisorRfc)
                AND (ISNULL(@cfdReceptorRfc, '') = '' OR cfdReceptorRfc = @cfdReceptorRfc)
                AND (ISNULL(@fecha1, '') = '' OR CONVERT(varchar(8), cfdFecha, 112) >= @fecha1)
                AND (ISNULL(@fecha2, '') = '' OR CONVERT(varchar(8), cfdFecha, 112) <= @fecha2)
                AND (ISNULL(@estatusLN, '') = '' OR cfdEstatusLN = @estatusLN)
        ) f
        ORDER BY CASE WHEN @dir = 'DESC' THEN ORDEN END DESC, ORDEN,
            CASE WHEN @orden = 'TOTAL' AND @dir = 'DESC' THEN TOTAL END DESC, CASE WHEN @orden = 'TOTAL' THEN TOTAL END,
            CASE WHEN @dir = 'DESC' THEN ID END DESC, ID

    -- The Excel report: the invoices of a year and month, or of a date range (yyyy/MM/dd), of a receiver and a status
    IF @opcion = 'getFacturasXls'
        SELECT cfdSerie AS Serie, cfdFolio AS Folio, CONVERT(varchar(10), cfdFecha, 120) AS Fecha, cfdEmisorRfc AS RfcEmisor,
            cfdEmisorNombre AS Emisor, cfdReceptorRfc AS RfcReceptor, cfdReceptorNombre AS Receptor, cfdTotal AS Total,
            cfdMetodoPago AS MetodoPago, cfdUUID AS UUID
        FROM recepcion_cfd
        WHERE (ISNULL(@anio, '') = '' OR LEFT(CONVERT(varchar(8), cfdFecha, 112), 4) = @anio)
            AND (ISNULL(@mes, '') = '' OR SUBSTRING(CONVERT(varchar(8), cfdFecha, 112), 5, 2) = @mes)
            AND (ISNULL(@fecha1, '') = '' OR CONVERT(varchar(8), cfdFecha, 112) >= REPLACE(@fecha1, '/', ''))
            AND (ISNULL(@fecha2, '') = '' OR CONVERT(varchar(8), cfdFecha, 112) <= REPLACE(@fecha2, '/', ''))
            AND (ISNULL(@idEmpresa, '') = '' OR cfdReceptorRfc = @idEmpresa)
            AND (ISNULL(@idAcepta, '') = '' OR cfdEstatusId = @idAcepta)
        ORDER BY cfdFecha, cfdId

    -- Statistics (by issue date)
    IF @opcion = 'getdatosfiscales'
        SELECT cfdEmisorRfc, COUNT(*) AS CANTIDAD_COMPROBANTES FROM recepcion_cfd
        WHERE ISNULL(@cfdEmisorRfc, '') = '' OR cfdEmisorRfc = @cfdEmisorRfc
        GROUP BY cfdEmisorRfc ORDER BY cfdEmisorRfc

    IF @opcion = 'getdatosfiscalesMes'
        SELECT SUBSTRING(CONVERT(varchar(8), cfdFecha, 112), 5, 2) AS mes, COUNT(*) AS CANTIDAD_COMPROBANTES FROM recepcion_cfd
        WHERE LEFT(CONVERT(varchar(8), cfdFecha, 112), 4) = @anio AND (ISNULL(@cfdEmisorRfc, '') = '' OR cfdEmisorRfc = @cfdEmisorRfc)
        GROUP BY SUBSTRING(CONVERT(varchar(8), cfdFecha, 112), 5, 2) ORDER BY mes

    IF @opcion = 'getdatosfiscalesYear'
        SELECT LEFT(CONVERT(varchar(8), cfdFecha, 112), 4) AS [año], COUNT(*) AS CANTIDAD_COMPROBANTES FROM recepcion_cfd
        GROUP BY LEFT(CONVERT(varchar(8), cfdFecha, 112), 4) ORDER BY [año]

    IF @opcion = 'loadRfcEmisor'
        SELECT DISTINCT cfdEmisorRfc FROM recepcion_cfd ORDER BY cfdEmisorRfc

    IF @opcion = 'loadYears'
        SELECT DISTINCT LEFT(CONVERT(varchar(8), cfdFecha, 112), 4) AS [año] FROM recepcion_cfd ORDER BY [año]

    IF @opcion = 'loadEstatusLN'
        SELECT estatusId, descripcion FROM recepcion_estatusListasNegras ORDER BY estatusId
END
GO

-- Loads a SAT file named by @archivo (a path that the server can read): '1' the CSD certificates
-- (CSD.txt) into sat_Certificados, active ones only; '2' the CFD folio ranges (FoliosCFD.txt) into
-- T103_Folios. The rows of the file replace those with the same key. BULK INSERT takes the file name
-- only as a literal, hence the statement built around it.
CREATE PROCEDURE sp_insFtpSat
    @opcion nvarchar(2) = NULL,
    @archivo nvarchar(260) = NULL
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @carga nvarchar(max)

    IF @opcion = '1'
    BEGIN
        DELETE FROM sat_CertificadosArchivo
        SET @carga = N'BULK INSERT sat_CertificadosArchivo FROM ''' + REPLACE(@archivo, '''', '''''')
            + N''' WITH (FIELDTERMINATOR = ''|'', ROWTERMINATOR = ''\n'', FIRSTROW = 2)'
        EXEC sp_executesql @carga
        DELETE FROM sat_Certificados
        WHERE EXISTS (SELECT 1 FROM sat_CertificadosArchivo a WHERE a.RFC = sat_Certificados.rfc AND a.no_serie = sat_Certificados.no_Serie)
        INSERT INTO sat_Certificados (rfc, no_Serie, fec_inicial_cert, fec_final_cert)
        SELECT RFC, no_serie, fec_inicial_cert, fec_final_cert FROM sat_CertificadosArchivo WHERE edo_certificado = 'A'
    END

    IF @opcion = '2'
    BEGIN
        DELETE FROM sat_FoliosArchivo
        SET @carga = N'BULK INSERT sat_FoliosArchivo FROM ''' + REPLACE(@archivo, '''', '''''')
            + N''' WITH (FIELDTERMINATOR = ''|'', ROWTERMINATOR = ''\n'', FIRSTROW = 2)'
        EXEC sp_executesql @carga
        DELETE FROM T103_Folios
        WHERE EXISTS (SELECT 1 FROM sat_FoliosArchivo a WHERE a.RFC = T103_Folios.[103rfc] AND a.NoAprobacion = T103_Folios.[103noAprobacion]
            AND a.AnoAprobacion = T103_Folios.[103anoAprobacion] AND ISNULL(a.Serie, '') = ISNULL(T103_Folios.[103serie], ''))
        INSERT INTO T103_Folios ([103rfc], [103serie], [103noAprobacion], [103anoAprobacion], [103folioInicial], [103folioFinal])
        SELECT RFC, NULLIF(Serie, ''), NoAprobacion, AnoAprobacion, FolioInicial, FolioFinal FROM sat_FoliosArchivo
    END
END
GO
