-- CfdRecepcion: the invoice database (002's "cadena", 001's Conciliacion.Conexion), which 002 also
-- hands to 005 as SqlConexion. Dates are yyyyMMdd text and times HHmmss text, as the site reads them.

-- Payment status of an invoice (recepcion_cfd.estatusPagoEncId).
CREATE TABLE recepcion_estatusPagoEnc (
    estatusPagoEncId int NOT NULL PRIMARY KEY,
    estatusPagoEncDesc nvarchar(50) NOT NULL
)
GO
INSERT INTO recepcion_estatusPagoEnc (estatusPagoEncId, estatusPagoEncDesc) VALUES (1, 'Pendiente de pago')
INSERT INTO recepcion_estatusPagoEnc (estatusPagoEncId, estatusPagoEncDesc) VALUES (2, 'Pago parcial')
INSERT INTO recepcion_estatusPagoEnc (estatusPagoEncId, estatusPagoEncDesc) VALUES (3, 'Pagado')
GO

-- Status of an invoice (recepcion_cfd.cfdEstatusId): 1 valid (005's EstatusId), 2 invalid (uploadFile),
-- 3 paid (pagado, voucher status file), 4 commercially accepted (aceptadoComercial), 5 rejected (insComment).
CREATE TABLE recepcion_estatus (
    estatusId int NOT NULL PRIMARY KEY,
    descripcion nvarchar(50) NOT NULL
)
GO
INSERT INTO recepcion_estatus (estatusId, descripcion) VALUES (1, 'Pendiente de Pago')
INSERT INTO recepcion_estatus (estatusId, descripcion) VALUES (2, 'No Valido Fiscal')
INSERT INTO recepcion_estatus (estatusId, descripcion) VALUES (3, 'Pagado')
INSERT INTO recepcion_estatus (estatusId, descripcion) VALUES (4, 'Aceptado Comercial')
INSERT INTO recepcion_estatus (estatusId, descripcion) VALUES (5, 'Rechazado')
GO

-- Received invoices. peTotalInsoluto = cfdTotal - peTotalAcumulado - peTotalCompensado.
CREATE TABLE recepcion_cfd (
    cfdId bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    cfdUUID nvarchar(36) NOT NULL,
    cfdTotal decimal(18,2) NOT NULL,
    cfdEstatusId int NOT NULL DEFAULT 1,
    estatusPagoEncId int NOT NULL DEFAULT 1,
    peTotalAcumulado decimal(18,2) NOT NULL DEFAULT 0,
    peTotalCompensado decimal(18,2) NOT NULL DEFAULT 0,
    peTotalInsoluto decimal(18,2) NULL,
    cfdVersion nvarchar(5) NOT NULL DEFAULT '',
    cfdTipoComprobante nvarchar(10) NOT NULL DEFAULT '',
    cfdSerie nvarchar(25) NOT NULL DEFAULT '',
    cfdFolio nvarchar(40) NOT NULL DEFAULT '',
    cfdFecha varchar(8) NOT NULL DEFAULT (CONVERT(varchar(8), GETDATE(), 112)),
    cfdEmisorRfc nvarchar(13) NOT NULL DEFAULT '',
    cfdEmisorNombre nvarchar(300) NOT NULL DEFAULT '',
    cfdReceptorRfc nvarchar(13) NOT NULL DEFAULT '',
    cfdReceptorNombre nvarchar(300) NOT NULL DEFAULT '',
    cfdMoneda nvarchar(5) NOT NULL DEFAULT '',
    cfdVoucher nvarchar(50) NOT NULL DEFAULT '',
    cfdOc nvarchar(50) NOT NULL DEFAULT '',
    cfdFechaPago varchar(8) NOT NULL DEFAULT '',
    cfdUsuario nvarchar(50) NOT NULL DEFAULT '',
    cfdArchivo nvarchar(260) NOT NULL DEFAULT '',
    cfdFechaRecepcion varchar(8) NOT NULL DEFAULT (CONVERT(varchar(8), GETDATE(), 112)),
    cfdHoraRecepcion varchar(6) NOT NULL DEFAULT '000000',
    cfdAceptado bit NOT NULL DEFAULT 0,
    cfdUsuarioAcepta nvarchar(100) NOT NULL DEFAULT '',
    cfdPdf varbinary(max) NULL,
    cfdPdfExtra varbinary(max) NULL
)
GO

:r Validacion.sql

-- The documents of an invoice: its XML, original chain, SAT seal and validation report (RptMail).
CREATE TABLE recepcion_xml (
    xmlCfdId bigint NOT NULL PRIMARY KEY,
    xmlDoc nvarchar(max) NOT NULL DEFAULT '',
    coDetalle nvarchar(max) NOT NULL DEFAULT '',
    sesatDetalle nvarchar(max) NOT NULL DEFAULT '',
    xmlValidacion nvarchar(max) NOT NULL DEFAULT ''
)
GO

-- Comments; each one rejects its invoice.
CREATE TABLE recepcion_comentario (
    cmtID bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    cmtCfdId bigint NOT NULL,
    cmtComentario nvarchar(500) NOT NULL,
    cmtFecha varchar(8) NOT NULL,
    cmtHora varchar(6) NOT NULL,
    cmtUser nvarchar(100) NOT NULL
)
GO

-- Logo of each receiving RFC.
CREATE TABLE recepcion_Logotipos (
    fileId bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    fileRfcReceptor nvarchar(13) NOT NULL,
    fileNombre nvarchar(260) NOT NULL,
    fileLogotipo varbinary(max) NOT NULL
)
GO

-- Vouchers of the customer's payables (uploadVoucherFile). vouEstatus: 1 loaded, 2 assigned to an
-- invoice, 3 paid, 4 error; a voucher of a credit note has IHTYPE 'NC'.
CREATE TABLE recepcion_voucher (
    voucher nvarchar(50) NOT NULL PRIMARY KEY,
    vouFactura nvarchar(50) NOT NULL,
    vouFechaFactura varchar(8) NOT NULL,
    vouIhsupno nvarchar(50) NOT NULL,
    vouRfc nvarchar(13) NOT NULL,
    vouMontoTotal decimal(18,2) NOT NULL,
    vouMoneda nvarchar(5) NOT NULL,
    vouTerminosPago nvarchar(50) NOT NULL,
    vouFechaVencimiento varchar(8) NOT NULL,
    vouIhtype nvarchar(10) NOT NULL,
    vouEstatus int NOT NULL,
    vouIdProceso varchar(14) NOT NULL,
    vouFechaPago varchar(8) NULL
)
GO

-- Payments published by the customer (layout loaded by PublicarPago).
CREATE TABLE recepcion_pagoPublicado (
    ppId bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ppCfdId bigint NOT NULL,
    ppParcialidad int NOT NULL,
    ppMonto decimal(18,2) NOT NULL,
    ppFecha varchar(8) NULL,
    ppUsuario nvarchar(50) NULL
)
GO

-- Instalments applied to an invoice by payment receipts (CRP).
CREATE TABLE recepcion_pagoParcialidad (
    pdCfdId bigint NOT NULL,
    pdParcialidad int NOT NULL,
    pdImpPagado decimal(18,2) NOT NULL,
    PRIMARY KEY (pdCfdId, pdParcialidad)
)
GO

-- Log of uploaded payment files.
CREATE TABLE recepcion_bitacoraPago (
    bitId bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    bitNombreArchivo nvarchar(260) NOT NULL,
    bitUsuario nvarchar(50) NULL,
    bitArchivo varbinary(max) NULL
)
GO

-- Users of a local installation, which keeps them in this database.
CREATE TABLE T201_Usuario (
    [201ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [201USUARIO] nvarchar(50) NOT NULL
)
GO
CREATE TABLE T204_UsuarioPermisoRecepcion (
    [204usuarioId] int NOT NULL PRIMARY KEY,
    [204pBloqueado] bit NULL
)
GO

-- 002's DataAccess: one branch per @opcion that it sends (the member's name for the queries).
CREATE PROCEDURE sp_othCfd
    @opcion nvarchar(60),
    @cfdId bigint = NULL,
    @xmlDoc nvarchar(max) = NULL,
    @xmlVal nvarchar(max) = NULL,
    @cadenaOriginal nvarchar(max) = NULL,
    @estatusId nvarchar(10) = NULL,
    @version nvarchar(5) = NULL,
    @tipoComprobante nvarchar(10) = NULL,
    @serie nvarchar(25) = NULL,
    @folio nvarchar(40) = NULL,
    @fecha varchar(8) = NULL,
    @uuid nvarchar(36) = NULL,
    @rfcEmisor nvarchar(13) = NULL,
    @nombreEmisor nvarchar(300) = NULL,
    @rfcReceptor nvarchar(13) = NULL,
    @nombreReceptor nvarchar(300) = NULL,
    @total decimal(18,2) = NULL,
    @moneda nvarchar(5) = NULL,
    @voucher nvarchar(50) = NULL,
    @prevVoucher nvarchar(50) = NULL,
    @usuario nvarchar(100) = NULL,
    @archivo nvarchar(260) = NULL,
    @rfcE nvarchar(13) = NULL,
    @rfcR nvarchar(13) = NULL,
    @fecha1 varchar(8) = NULL,
    @fecha2 varchar(8) = NULL,
    @fechaI varchar(8) = NULL,
    @fechaF varchar(8) = NULL,
    @sort nvarchar(30) = NULL,
    @dir nvarchar(4) = NULL,
    @oc nvarchar(50) = NULL,
    @estatus nvarchar(10) = NULL,
    @estatusPago nvarchar(10) = NULL,
    @usrRfc nvarchar(13) = NULL,
    @usrRfc2 nvarchar(13) = NULL,
    @usrAdmin nvarchar(5) = NULL,
    @usrAceptar nvarchar(5) = NULL,
    @pdf varbinary(max) = NULL,
    @pdfOc varbinary(max) = NULL,
    @comentario nvarchar(500) = NULL,
    @rfc nvarchar(13) = NULL,
    @nombre nvarchar(260) = NULL,
    @logo varbinary(max) = NULL,
    @admin bit = NULL,
    @modo nvarchar(1) = NULL,
    @factura nvarchar(50) = NULL,
    @fechaFactura varchar(8) = NULL,
    @ihsupno nvarchar(50) = NULL,
    @montoTotal decimal(18,2) = NULL,
    @terminosPago nvarchar(50) = NULL,
    @fechaVencimiento varchar(8) = NULL,
    @idProceso varchar(14) = NULL,
    @ihtype nvarchar(10) = NULL,
    @fechaPago varchar(8) = NULL,
    @addversion nvarchar(10) = NULL,
    @addnoproveedor nvarchar(50) = NULL,
    @addmoneda nvarchar(5) = NULL,
    @addoc nvarchar(50) = NULL,
    @addcorreo nvarchar(250) = NULL
AS
BEGIN
    SET NOCOUNT ON

    -- Invoices
    IF @opcion = 'insCfd'
    BEGIN
        INSERT INTO recepcion_cfd (cfdUUID, cfdTotal, cfdEstatusId, peTotalInsoluto, cfdVersion, cfdTipoComprobante, cfdSerie, cfdFolio, cfdFecha,
            cfdEmisorRfc, cfdEmisorNombre, cfdReceptorRfc, cfdReceptorNombre, cfdMoneda, cfdVoucher, cfdUsuario, cfdArchivo, cfdHoraRecepcion)
        VALUES (ISNULL(@uuid, ''), @total, @estatusId, @total, @version, @tipoComprobante, @serie, @folio, @fecha,
            @rfcEmisor, @nombreEmisor, @rfcReceptor, @nombreReceptor, @moneda, ISNULL(@voucher, ''), @usuario, @archivo,
            REPLACE(SUBSTRING(CONVERT(varchar(19), GETDATE(), 120), 12, 8), ':', ''))
        SET @cfdId = SCOPE_IDENTITY()
        INSERT INTO recepcion_xml (xmlCfdId, xmlDoc, coDetalle) VALUES (@cfdId, @xmlDoc, ISNULL(@cadenaOriginal, ''))
        UPDATE recepcion_voucher SET vouEstatus = 2 WHERE voucher = @voucher AND vouEstatus = 1
        SELECT cfdUUID, cfdEstatusId, cfdId FROM recepcion_cfd WHERE cfdId = @cfdId
    END

    IF @opcion = 'insXmlVal'
        UPDATE recepcion_xml SET xmlValidacion = @xmlVal WHERE xmlCfdId = @cfdId

    -- The Viewer's reports (the *Impuestos options fill the EPO VF template) list the same columns.
    IF @opcion IN ('getFacturas', 'getNCPagos', 'getFacturasImpuestos', 'getNCPagosImpuestos')
        SELECT c.cfdId AS ID, c.cfdSerie AS SERIE, c.cfdFolio AS FOLIO, c.cfdVersion AS VERSION, c.cfdEmisorNombre AS NOMBRE_EMISOR,
            c.cfdEmisorRfc AS RFC_EMISOR, c.cfdReceptorNombre AS NOMBRE_RECEPTOR, c.cfdReceptorRfc AS RFC_RECEPTOR, c.cfdFecha AS FECHA_EMISION,
            c.cfdFecha AS FECHA, c.cfdFechaRecepcion AS FECHA_RECEPCION, c.cfdTotal AS TOTAL, c.cfdUsuario AS USUARIO, e.descripcion AS ESTATUS,
            c.cfdVoucher AS CFDVOUCHER, c.cfdVoucher AS VOUCHER, c.cfdFechaPago AS FECHA_PAGO,
            CASE WHEN c.cfdEstatusId = 2 THEN 'Comprobante no valido fiscalmente' ELSE '' END AS ADVERTENCIA,
            c.cfdEstatusId AS ESTATUSID, c.cfdTipoComprobante AS TIPOCOMPROBANTE, c.cfdUUID AS UUID, c.cfdMoneda AS MONEDA,
            c.estatusPagoEncId, p.estatusPagoEncDesc, c.peTotalAcumulado, c.peTotalCompensado, CAST(ISNULL(c.peTotalInsoluto, c.cfdTotal) AS decimal(18,2)) AS peTotalInsoluto
        FROM recepcion_cfd c INNER JOIN recepcion_estatus e ON e.estatusId = c.cfdEstatusId
            INNER JOIN recepcion_estatusPagoEnc p ON p.estatusPagoEncId = c.estatusPagoEncId
        WHERE (ISNULL(@serie, '') = '' OR c.cfdSerie = @serie) AND (ISNULL(@folio, '') = '' OR c.cfdFolio = @folio)
            AND (ISNULL(@rfcE, '') = '' OR c.cfdEmisorRfc = @rfcE) AND (ISNULL(@rfcR, '') = '' OR c.cfdReceptorRfc = @rfcR)
            -- The CRP report's second date is the payment date (pagado).
            AND (ISNULL(@fecha1, '') = '' OR c.cfdFecha >= @fecha1) AND (ISNULL(@fecha2, '') = ''
                OR (@opcion = 'getNCPagosImpuestos' AND c.cfdFechaPago = @fecha2) OR (@opcion <> 'getNCPagosImpuestos' AND c.cfdFecha <= @fecha2))
            AND (ISNULL(@oc, '') = '' OR c.cfdOc = @oc) AND (ISNULL(@estatus, '') = '' OR c.cfdEstatusId = @estatus)
            AND (ISNULL(@estatusPago, '') = '' OR c.estatusPagoEncId = @estatusPago) AND (ISNULL(@voucher, '') = '' OR c.cfdVoucher = @voucher)
            -- getNCPagos lists credit notes and payment receipts; a user who is not an administrator sees
            -- only the issuer of his filter.
            AND (@opcion IN ('getFacturas', 'getFacturasImpuestos') OR (ISNULL(@tipoComprobante, '') = '' AND c.cfdTipoComprobante IN ('E', 'P')) OR c.cfdTipoComprobante = @tipoComprobante)
            AND (ISNULL(@usrAdmin, 'true') = 'true' OR ISNULL(@usrRfc, '') = '' OR c.cfdEmisorRfc = @usrRfc)
        ORDER BY CASE WHEN @sort = 'TOTAL' AND @dir = 'DESC' THEN c.cfdTotal END DESC, CASE WHEN @sort = 'TOTAL' THEN c.cfdTotal END,
            CASE WHEN @dir = 'DESC' THEN CASE @sort WHEN 'SERIE' THEN c.cfdSerie WHEN 'FOLIO' THEN c.cfdFolio WHEN 'FECHA' THEN c.cfdFecha
                WHEN 'NOMBRE' THEN c.cfdEmisorNombre WHEN 'RFC' THEN c.cfdEmisorRfc END END DESC,
            CASE @sort WHEN 'SERIE' THEN c.cfdSerie WHEN 'FOLIO' THEN c.cfdFolio WHEN 'FECHA' THEN c.cfdFecha
                WHEN 'NOMBRE' THEN c.cfdEmisorNombre WHEN 'RFC' THEN c.cfdEmisorRfc END,
            CASE WHEN @dir = 'DESC' THEN c.cfdId END DESC, c.cfdId

    IF @opcion = 'updEstatusComprobante'
        UPDATE recepcion_cfd SET cfdEstatusId = @estatusId WHERE cfdId = @cfdId

    -- pagado: the invoice and its voucher are paid on that date.
    IF @opcion = 'pagoVoucherCfd'
    BEGIN
        UPDATE recepcion_voucher SET vouFechaPago = @fecha, vouEstatus = 3 WHERE voucher IN (SELECT cfdVoucher FROM recepcion_cfd WHERE cfdId = @cfdId)
        UPDATE recepcion_cfd SET cfdFechaPago = @fecha, cfdEstatusId = 3 WHERE cfdId = @cfdId
    END

    IF @opcion = 'insAddenda'
        UPDATE recepcion_cfd SET cfdOc = @addoc WHERE cfdId = @cfdId

    IF @opcion = 'selCfd'
    BEGIN
        IF NOT EXISTS (SELECT cfdId FROM recepcion_cfd WHERE cfdId = @cfdId)
            RAISERROR('No existe el comprobante', 16, 1)
        -- The voucher names its invoice by the last 7 characters of the UUID.
        SELECT RIGHT(cfdUUID, 7) AS cfdUUID, cfdTotal FROM recepcion_cfd WHERE cfdId = @cfdId
    END

    -- A file field left empty is none: the file stored before stays.
    IF @opcion = 'insPdfOc'
        UPDATE recepcion_cfd SET cfdPdf = CASE WHEN DATALENGTH(@pdf) > 0 THEN @pdf ELSE cfdPdf END,
            cfdPdfExtra = CASE WHEN DATALENGTH(@pdfOc) > 0 THEN @pdfOc ELSE cfdPdfExtra END WHERE cfdId = @cfdId

    IF @opcion = 'insComment'
    BEGIN
        INSERT INTO recepcion_comentario (cmtCfdId, cmtComentario, cmtFecha, cmtHora, cmtUser)
        VALUES (@cfdId, @comentario, CONVERT(varchar(8), GETDATE(), 112), REPLACE(SUBSTRING(CONVERT(varchar(19), GETDATE(), 120), 12, 8), ':', ''), @usuario)
        UPDATE recepcion_cfd SET cfdEstatusId = 5 WHERE cfdId = @cfdId
    END

    IF @opcion = 'getComments'
        SELECT cmtID, cmtComentario, cmtCfdId, cmtFecha, cmtHora, cmtUser FROM recepcion_comentario WHERE cmtCfdId = @cfdId ORDER BY cmtID

    -- Column 0: '0' accepted before, '1' accepted now.
    IF @opcion = 'aceptarDoc'
    BEGIN
        IF EXISTS (SELECT cfdId FROM recepcion_cfd WHERE cfdId = @cfdId AND cfdAceptado = 1)
            SELECT '0' AS aceptado
        ELSE
        BEGIN
            UPDATE recepcion_cfd SET cfdAceptado = 1, cfdUsuarioAcepta = @usuario WHERE cfdId = @cfdId
            SELECT CASE WHEN @@ROWCOUNT > 0 THEN '1' ELSE '' END AS aceptado
        END
    END

    IF @opcion = 'loadEstatus'
        SELECT estatusId, descripcion FROM recepcion_estatus ORDER BY estatusId

    IF @opcion = 'loadEstatusPagoEnc'
        SELECT estatusPagoEncId, estatusPagoEncDesc FROM recepcion_estatusPagoEnc ORDER BY estatusPagoEncId

    -- Published payments of the invoice, with the instalment of a payment receipt of the same number.
    IF @opcion = 'loadRelacionados'
        SELECT ISNULL(d.pdImpPagado, 0) AS ImpPagado, c.cfdMoneda AS Moneda, '' AS FechaPago, ISNULL(d.pdParcialidad, 0) AS Parcialidad,
            '' AS UsrCarga, c.cfdUUID AS UUID, c.cfdTipoComprobante AS TipoComprobante, p.ppMonto AS MontoPP, ISNULL(p.ppFecha, '') AS FechaPP,
            p.ppParcialidad AS ParcialidadPP, c.estatusPagoEncId AS EstatusPagoId, e.estatusPagoEncDesc AS EstatusPP, ISNULL(p.ppUsuario, '') AS UsrPP
        FROM recepcion_pagoPublicado p INNER JOIN recepcion_cfd c ON c.cfdId = p.ppCfdId
            INNER JOIN recepcion_estatusPagoEnc e ON e.estatusPagoEncId = c.estatusPagoEncId
            LEFT JOIN recepcion_pagoParcialidad d ON d.pdCfdId = p.ppCfdId AND d.pdParcialidad = p.ppParcialidad
        WHERE p.ppCfdId = @cfdId ORDER BY p.ppParcialidad

    IF @opcion = 'getReceptores'
        SELECT DISTINCT cfdReceptorRfc AS recRfc FROM recepcion_cfd WHERE cfdReceptorRfc <> '' ORDER BY cfdReceptorRfc

    -- Charts: invoices received in the period by status, and comments written in it.
    IF @opcion = 'getdatosfiscales'
        SELECT e.descripcion, COUNT(c.cfdId) AS CANTIDAD_COMPROBANTES FROM recepcion_cfd c INNER JOIN recepcion_estatus e ON e.estatusId = c.cfdEstatusId
        WHERE c.cfdFechaRecepcion BETWEEN @fechaI AND @fechaF GROUP BY e.descripcion ORDER BY e.descripcion

    IF @opcion = 'getdatosComerciales'
        SELECT cmtComentario AS cmtcomentario, COUNT(cmtID) AS CANTIDAD_COMPROBANTES FROM recepcion_comentario
        WHERE cmtFecha BETWEEN @fechaI AND @fechaF GROUP BY cmtComentario ORDER BY cmtComentario

    -- Logos
    IF @opcion = 'getLogotipos'
        SELECT fileId, fileRfcReceptor FROM recepcion_Logotipos ORDER BY fileRfcReceptor

    IF @opcion = 'insLogo'
    BEGIN
        DELETE FROM recepcion_Logotipos WHERE fileRfcReceptor = @rfc
        INSERT INTO recepcion_Logotipos (fileRfcReceptor, fileNombre, fileLogotipo) VALUES (@rfc, @nombre, @logo)
    END

    IF @opcion = 'getlogo'
        SELECT fileLogotipo, fileNombre FROM recepcion_Logotipos WHERE fileRfcReceptor = @rfc

    -- Documents of an invoice (Viewer); a PDF of one byte is none.
    IF @opcion = 'getPdfFile'
        SELECT CASE WHEN DATALENGTH(cfdPdf) > 0 THEN cfdPdf ELSE 0x00 END AS cfdPdf, cfdPdfExtra, cfdEmisorRfc, cfdSerie, cfdFolio, cfdVersion, cfdUUID FROM recepcion_cfd WHERE cfdId = @cfdId

    IF @opcion = 'getPdf'
        SELECT x.xmlDoc, x.coDetalle, c.cfdVersion, l.fileLogotipo, x.sesatDetalle, c.cfdEmisorRfc, c.cfdSerie, c.cfdFolio, c.cfdUUID
        FROM recepcion_cfd c INNER JOIN recepcion_xml x ON x.xmlCfdId = c.cfdId LEFT JOIN recepcion_Logotipos l ON l.fileRfcReceptor = c.cfdReceptorRfc
        WHERE c.cfdId = @cfdId

    IF @opcion = 'getOcFile'
        SELECT CASE WHEN DATALENGTH(cfdPdfExtra) > 0 THEN cfdPdfExtra ELSE 0x00 END AS cfdPdfExtra FROM recepcion_cfd WHERE cfdId = @cfdId

    IF @opcion = 'getXml'
        SELECT x.xmlDoc, c.cfdEmisorRfc, c.cfdSerie, c.cfdFolio FROM recepcion_cfd c INNER JOIN recepcion_xml x ON x.xmlCfdId = c.cfdId WHERE c.cfdId = @cfdId

    IF @opcion = 'getXmlVal'
        SELECT x.xmlValidacion, l.fileLogotipo FROM recepcion_cfd c INNER JOIN recepcion_xml x ON x.xmlCfdId = c.cfdId
            LEFT JOIN recepcion_Logotipos l ON l.fileRfcReceptor = c.cfdReceptorRfc
        WHERE c.cfdId = @cfdId AND x.xmlValidacion <> ''

    -- The validation XML of a stored invoice, in the shape of an upload's (ValidarCFD.enviaCorreo, RptMail).
    IF @opcion = 'setXmlVal'
    BEGIN
        IF EXISTS (SELECT cfdId FROM recepcion_cfd WHERE cfdId = @cfdId)
            SELECT '0' AS resultado, cfdId AS cfdid, '<?xml version="1.0" encoding="UTF-8"?><Correo><Archivo nombre="' + REPLACE(REPLACE(REPLACE(cfdArchivo, '&', '&amp;'), '<', '&lt;'), '"', '&quot;')
                + '" fechaRecepcion="' + SUBSTRING(cfdFechaRecepcion, 1, 4) + '/' + SUBSTRING(cfdFechaRecepcion, 5, 2) + '/' + SUBSTRING(cfdFechaRecepcion, 7, 2)
                + ' ' + SUBSTRING(cfdHoraRecepcion, 1, 2) + ':' + SUBSTRING(cfdHoraRecepcion, 3, 2) + ':' + SUBSTRING(cfdHoraRecepcion, 5, 2)
                + '" resultado="' + CASE WHEN cfdEstatusId = 2 THEN 'Comprobante Invalido' ELSE 'Comprobante Valido' END
                + '"/><Emisor rfc="' + REPLACE(REPLACE(REPLACE(cfdEmisorRfc, '&', '&amp;'), '<', '&lt;'), '"', '&quot;') + '" nombre="' + REPLACE(REPLACE(REPLACE(cfdEmisorNombre, '&', '&amp;'), '<', '&lt;'), '"', '&quot;')
                + '"/><Receptor rfc="' + REPLACE(REPLACE(REPLACE(cfdReceptorRfc, '&', '&amp;'), '<', '&lt;'), '"', '&quot;') + '" nombre="' + REPLACE(REPLACE(REPLACE(cfdReceptorNombre, '&', '&amp;'), '<', '&lt;'), '"', '&quot;')
                + '"/><Comprobante serie="' + REPLACE(REPLACE(REPLACE(cfdSerie, '&', '&amp;'), '<', '&lt;'), '"', '&quot;') + '" folio="' + REPLACE(REPLACE(REPLACE(cfdFolio, '&', '&amp;'), '<', '&lt;'), '"', '&quot;')
                + '" fecha="' + SUBSTRING(cfdFecha, 1, 4) + '-' + SUBSTRING(cfdFecha, 5, 2) + '-' + SUBSTRING(cfdFecha, 7, 2)
                + '" version="' + cfdVersion + '" uuid="' + cfdUUID + '" total="' + CAST(cfdTotal AS varchar(20)) + '"/></Correo>' AS xmlValidacion
            FROM recepcion_cfd WHERE cfdId = @cfdId
        ELSE
            SELECT '1' AS resultado, @cfdId AS cfdid, '' AS xmlValidacion
    END

    -- Vouchers: the ten columns of ExcelProcessor.headersInfoVouchers, in order.
    IF @opcion = 'getVouchersByStatusId'
        SELECT voucher, vouFactura, vouFechaFactura, vouIhsupno, vouRfc, vouMontoTotal, vouMoneda, vouTerminosPago, vouFechaVencimiento, vouIhtype
        FROM recepcion_voucher WHERE vouEstatus = @estatus ORDER BY voucher

    IF @opcion = 'getVouchersByRFC'
        SELECT voucher, vouFactura, vouFechaFactura, vouIhsupno, vouRfc, vouMontoTotal, vouMoneda, vouTerminosPago, vouFechaVencimiento, vouIhtype
        FROM recepcion_voucher WHERE vouEstatus = 1 AND vouIhtype <> 'NC' AND (@admin = 1 OR vouRfc = @rfc) ORDER BY voucher

    IF @opcion = 'getVouchersByRFCNC'
        SELECT voucher, vouFactura, vouFechaFactura, vouIhsupno, vouRfc, vouMontoTotal, vouMoneda, vouTerminosPago, vouFechaVencimiento, vouIhtype
        FROM recepcion_voucher WHERE vouEstatus = 1 AND vouIhtype = 'NC' AND (@admin = 1 OR vouRfc = @rfc) ORDER BY voucher

    IF @opcion IN ('selVoucher', 'delVouchers') AND NOT EXISTS (SELECT voucher FROM recepcion_voucher WHERE voucher = @voucher)
        RAISERROR('No existe el voucher %s', 16, 1, @voucher)

    IF @opcion = 'selVoucher'
        SELECT vouFactura, vouMontoTotal FROM recepcion_voucher WHERE voucher = @voucher

    IF @opcion = 'delVouchers'
    BEGIN
        UPDATE recepcion_cfd SET cfdVoucher = '' WHERE cfdVoucher = @voucher
        DELETE FROM recepcion_voucher WHERE voucher = @voucher
    END

    -- updateVoucher: the invoice takes the voucher, and frees the one it had.
    IF @opcion = 'updCFDVoucher'
    BEGIN
        UPDATE recepcion_voucher SET vouEstatus = 1 WHERE voucher = @prevVoucher AND voucher <> @voucher AND vouEstatus = 2
        UPDATE recepcion_voucher SET vouEstatus = 2 WHERE voucher = @voucher AND vouEstatus = 1
        UPDATE recepcion_cfd SET cfdVoucher = @voucher WHERE cfdId = @cfdId
    END

    IF @opcion = 'getVouchersByIdProceso'
        SELECT voucher, vouFechaPago, vouEstatus FROM recepcion_voucher WHERE vouIdProceso = @idProceso ORDER BY voucher

    IF @opcion = 'insVouchersInd'
        INSERT INTO recepcion_voucher (voucher, vouFactura, vouFechaFactura, vouIhsupno, vouRfc, vouMontoTotal, vouMoneda, vouTerminosPago,
            vouFechaVencimiento, vouIhtype, vouEstatus, vouIdProceso)
        VALUES (@voucher, @factura, @fechaFactura, @ihsupno, @rfc, @montoTotal, @moneda, @terminosPago, @fechaVencimiento, @ihtype, @estatus, @idProceso)

    -- The status file: modo 1 a loaded voucher, 2 one assigned to an invoice, 3 one already paid.
    IF @opcion = 'getVouchersByID'
        SELECT voucher FROM recepcion_voucher WHERE voucher = @voucher AND vouEstatus = @modo

    IF @opcion = 'updVoucherIdProceso'
        UPDATE recepcion_voucher SET vouIdProceso = @idProceso WHERE voucher = @voucher

    IF @opcion = 'updCFDVoucherEstatusPagado'
    BEGIN
        UPDATE recepcion_voucher SET vouFechaPago = @fechaPago, vouEstatus = 3, vouIdProceso = @idProceso WHERE voucher = @voucher
        UPDATE recepcion_cfd SET cfdFechaPago = @fechaPago, cfdEstatusId = 3 WHERE cfdVoucher = @voucher
    END

    IF @opcion = 'updVoucherEstatus'
        UPDATE recepcion_voucher SET vouEstatus = @estatus, vouIdProceso = @idProceso WHERE voucher = @voucher
END
GO

CREATE PROCEDURE sp_dllConciliacion
    @opcion nvarchar(50),
    @uuid nvarchar(36) = NULL,
    @cfdId bigint = NULL,
    @parcialidadPago int = NULL,
    @montoPago decimal(18,2) = NULL,
    @fechaPago varchar(8) = NULL,
    @montoEgreso decimal(18,2) = NULL,
    @usuario nvarchar(50) = NULL,
    @usuarioId int = NULL,
    @nombreArchivo nvarchar(260) = NULL,
    @archivo varbinary(max) = NULL
AS
BEGIN
    -- The options that take a UUID need its invoice.
    IF @opcion IN ('InsPagos', 'ValidarCRP', 'ValidarEgreso') AND NOT EXISTS (SELECT cfdId FROM recepcion_cfd WHERE cfdUUID = @uuid)
    BEGIN
        RAISERROR('No existe la factura con UUID %s', 16, 1, @uuid)
        RETURN
    END

    IF @opcion = 'InsPagos'
    BEGIN
        INSERT INTO recepcion_pagoPublicado (ppCfdId, ppParcialidad, ppMonto, ppFecha, ppUsuario)
            SELECT cfdId, @parcialidadPago, @montoPago, @fechaPago, @usuario FROM recepcion_cfd WHERE cfdUUID = @uuid
    END

    IF @opcion = 'ValidarCRP'
    BEGIN
        IF EXISTS (SELECT pdCfdId FROM recepcion_pagoParcialidad INNER JOIN recepcion_cfd ON cfdId = pdCfdId WHERE cfdUUID = @uuid AND pdParcialidad = @parcialidadPago)
        BEGIN
            RAISERROR('La parcialidad ya fue aplicada', 16, 1)
            RETURN
        END
        IF EXISTS (SELECT cfdId FROM recepcion_cfd WHERE cfdUUID = @uuid AND peTotalInsoluto < @montoPago)
        BEGIN
            RAISERROR('El monto pagado excede el saldo insoluto', 16, 1)
            RETURN
        END
        SELECT cfdId FROM recepcion_cfd WHERE cfdUUID = @uuid
    END

    IF @opcion = 'ConciliaCRP'
    BEGIN
        INSERT INTO recepcion_pagoParcialidad (pdCfdId, pdParcialidad, pdImpPagado) VALUES (@cfdId, @parcialidadPago, @montoPago)
        UPDATE recepcion_cfd SET peTotalAcumulado = peTotalAcumulado + @montoPago, peTotalInsoluto = peTotalInsoluto - @montoPago WHERE cfdId = @cfdId
    END

    IF @opcion = 'RollBackCrp'
    BEGIN
        DECLARE @pagado decimal(18,2)
        SET @pagado = (SELECT pdImpPagado FROM recepcion_pagoParcialidad WHERE pdCfdId = @cfdId AND pdParcialidad = @parcialidadPago)
        DELETE FROM recepcion_pagoParcialidad WHERE pdCfdId = @cfdId AND pdParcialidad = @parcialidadPago
        UPDATE recepcion_cfd SET peTotalAcumulado = peTotalAcumulado - @pagado, peTotalInsoluto = peTotalInsoluto + @pagado WHERE cfdId = @cfdId AND @pagado IS NOT NULL
    END

    IF @opcion = 'ValidarEgreso'
    BEGIN
        IF EXISTS (SELECT cfdId FROM recepcion_cfd WHERE cfdUUID = @uuid AND peTotalInsoluto < @montoEgreso)
        BEGIN
            RAISERROR('El monto del egreso excede el saldo insoluto', 16, 1)
            RETURN
        END
        SELECT cfdId FROM recepcion_cfd WHERE cfdUUID = @uuid
    END

    IF @opcion = 'ConciliaEgreso'
    BEGIN
        UPDATE recepcion_cfd SET peTotalCompensado = peTotalCompensado + @montoEgreso, peTotalInsoluto = peTotalInsoluto - @montoEgreso WHERE cfdId = @cfdId
    END

    IF @opcion = 'RollBackEgreso'
    BEGIN
        UPDATE recepcion_cfd SET peTotalCompensado = peTotalCompensado - @montoEgreso, peTotalInsoluto = peTotalInsoluto + @montoEgreso WHERE cfdId = @cfdId
    END

    IF @opcion = 'desbloqueoUsuarioLocal'
    BEGIN
        IF NOT EXISTS (SELECT [201ID] FROM T201_Usuario WHERE [201ID] = @usuarioId AND [201USUARIO] = @usuario)
        BEGIN
            RAISERROR('No existe el usuario %s', 16, 1, @usuario)
            RETURN
        END
        UPDATE T204_UsuarioPermisoRecepcion SET [204pBloqueado] = 0 WHERE [204usuarioId] = @usuarioId
    END

    IF @opcion = 'insBitacora'
    BEGIN
        INSERT INTO recepcion_bitacoraPago (bitNombreArchivo, bitUsuario, bitArchivo) VALUES (@nombreArchivo, @usuario, @archivo)
    END

    -- The options that change the totals set the invoice's payment status from its unpaid balance.
    IF @opcion IN ('ConciliaCRP', 'RollBackCrp', 'ConciliaEgreso', 'RollBackEgreso')
        UPDATE recepcion_cfd SET estatusPagoEncId = CASE WHEN peTotalInsoluto <= 0 THEN 3 WHEN peTotalInsoluto < cfdTotal THEN 2 ELSE 1 END WHERE cfdId = @cfdId
END
GO
