-- CfdRecepcion: the invoice database (002's "cadena", 001's Conciliacion.Conexion).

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

-- Received invoices. peTotalInsoluto = cfdTotal - peTotalAcumulado - peTotalCompensado.
CREATE TABLE recepcion_cfd (
    cfdId bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    cfdUUID nvarchar(36) NOT NULL,
    cfdTotal decimal(18,2) NOT NULL,
    cfdEstatusId int NULL,
    estatusPagoEncId int NOT NULL DEFAULT 1,
    peTotalAcumulado decimal(18,2) NOT NULL DEFAULT 0,
    peTotalCompensado decimal(18,2) NOT NULL DEFAULT 0,
    peTotalInsoluto decimal(18,2) NULL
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
        DELETE FROM recepcion_pagoParcialidad WHERE pdCfdId = @cfdId AND pdParcialidad = @parcialidadPago
        UPDATE recepcion_cfd SET peTotalAcumulado = peTotalAcumulado - @montoPago, peTotalInsoluto = peTotalInsoluto + @montoPago WHERE cfdId = @cfdId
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
