-- CfdLicencias: the licence and user database (002's "cadenaLic", 001's Conciliacion.ConexionLic).
-- No user rows: the README shows how the first one is added. Passwords compare with case
-- (as varbinary); the site shows them to administrators, so they are stored as typed.

-- Licences: the group of a site (appSetting Grupo) and the RFC that receives its invoices.
CREATE TABLE T001_Licencia (
    [001idLic] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [001grupo] nvarchar(50) NOT NULL UNIQUE,
    [001rfcEmisor] nvarchar(13) NOT NULL
)
GO

-- Applications (appSetting idAp).
CREATE TABLE T101_Aplicacion (
    [101id] int NOT NULL PRIMARY KEY,
    [101nombre] nvarchar(100) NOT NULL
)
GO
INSERT INTO T101_Aplicacion ([101id], [101nombre]) VALUES (1, 'CFD WebRecepcion Servicio Jalrovan')
GO

-- User statuses.
CREATE TABLE T102_Estatus (
    [102ID] int NOT NULL PRIMARY KEY,
    [102NOMBRE] nvarchar(50) NOT NULL
)
GO
INSERT INTO T102_Estatus ([102ID], [102NOMBRE]) VALUES (1, 'Activo')
INSERT INTO T102_Estatus ([102ID], [102NOMBRE]) VALUES (2, 'Inactivo')
GO

-- Users. 201ESTATUSSESION is 1 while the user has a session open (login) and 0 after logout or logoutUser.
CREATE TABLE T201_Usuario (
    [201ID] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [201USUARIO] nvarchar(50) NOT NULL,
    [201idLic] int NULL,
    [201idAp] int NOT NULL DEFAULT 1,
    [201PASSWORD] nvarchar(100) NOT NULL DEFAULT '',
    [201NOMBRE] nvarchar(100) NOT NULL DEFAULT '',
    [201APELLIDOP] nvarchar(100) NOT NULL DEFAULT '',
    [201APELLIDOM] nvarchar(100) NOT NULL DEFAULT '',
    [201CORREOELECTRONICO] nvarchar(250) NOT NULL DEFAULT '',
    [201CC] nvarchar(250) NOT NULL DEFAULT '',
    [201CCO] nvarchar(250) NOT NULL DEFAULT '',
    [201RFC] nvarchar(13) NOT NULL DEFAULT '',
    [201estatusId] int NOT NULL DEFAULT 1,
    [201ESTATUSSESION] int NOT NULL DEFAULT 0,
    UNIQUE ([201idLic], [201USUARIO])
)
GO

-- Reception permissions (permisosUsr, updPermisosUsr) and the payment flags.
CREATE TABLE T204_UsuarioPermisoRecepcion (
    [204usuarioId] int NOT NULL PRIMARY KEY,
    [204pCarga] bit NOT NULL DEFAULT 0,
    [204pDescarga] bit NOT NULL DEFAULT 0,
    [204pVer] bit NOT NULL DEFAULT 0,
    [204pAceptar] bit NOT NULL DEFAULT 0,
    [204fRfcEmisor] nvarchar(13) NOT NULL DEFAULT '',
    [204pConciliaPagos] bit NOT NULL DEFAULT 0,
    [204pBloqueado] bit NOT NULL DEFAULT 0,
    [204pBloqueoAutomatico] bit NOT NULL DEFAULT 0
)
GO

-- Extra permissions of the custom user form: administrator, and Extra1 commercial acceptance,
-- Extra2 payment, Extra3 credit-note upload (0/1, as login reads them).
CREATE TABLE T207_UsuarioPermisoExtra (
    [207usuarioId] int NOT NULL PRIMARY KEY,
    [207pAdministrador] bit NOT NULL DEFAULT 0,
    [207pExtra1] int NOT NULL DEFAULT 0,
    [207pExtra2] int NOT NULL DEFAULT 0,
    [207pExtra3] int NOT NULL DEFAULT 0
)
GO

-- Controls of the custom user form of each application, in order ('-' is a tab). The client sends
-- their values joined by '|' after the operation (1 new, 2 update) and, on update, the user id.
CREATE TABLE T206_PermisoExtraControl (
    [206idAp] int NOT NULL,
    [206orden] int NOT NULL,
    [206tipo] nvarchar(20) NOT NULL,
    [206idCtrl] nvarchar(30) NOT NULL,
    [206nombre] nvarchar(60) NOT NULL,
    [206longitud] int NOT NULL,
    [206permitirVacio] int NOT NULL,
    [206deshabilitado] int NOT NULL,
    [206oculto] int NOT NULL,
    PRIMARY KEY ([206idAp], [206orden])
)
GO
INSERT INTO T206_PermisoExtraControl VALUES (1, 0, '-', 'tabUsuario', 'Datos del usuario', 0, 1, 0, 0)
INSERT INTO T206_PermisoExtraControl VALUES (1, 1, 'textfield', 'usuario', 'Usuario', 50, 0, 0, 0)
INSERT INTO T206_PermisoExtraControl VALUES (1, 2, 'textfield', 'nombre', 'Nombre', 100, 0, 0, 0)
INSERT INTO T206_PermisoExtraControl VALUES (1, 3, 'textfield', 'apellidoP', 'Apellido paterno', 100, 1, 0, 0)
INSERT INTO T206_PermisoExtraControl VALUES (1, 4, 'textfield', 'apellidoM', 'Apellido materno', 100, 1, 0, 0)
INSERT INTO T206_PermisoExtraControl VALUES (1, 5, 'textfield', 'correo', 'Correo', 250, 0, 0, 0)
INSERT INTO T206_PermisoExtraControl VALUES (1, 6, 'textfield', 'cc', 'CC', 250, 1, 0, 0)
INSERT INTO T206_PermisoExtraControl VALUES (1, 7, 'textfield', 'cco', 'CCO', 250, 1, 0, 0)
INSERT INTO T206_PermisoExtraControl VALUES (1, 8, 'textfield', 'rfc', 'RFC', 13, 1, 0, 0)
INSERT INTO T206_PermisoExtraControl VALUES (1, 9, '-', 'tabPermisos', 'Permisos extra', 0, 1, 0, 0)
INSERT INTO T206_PermisoExtraControl VALUES (1, 10, 'checkbox', 'administrador', 'Administrador', 0, 1, 0, 0)
INSERT INTO T206_PermisoExtraControl VALUES (1, 11, 'checkbox', 'extra1', 'Aceptado comercial', 0, 1, 0, 0)
INSERT INTO T206_PermisoExtraControl VALUES (1, 12, 'checkbox', 'extra2', 'Pagar', 0, 1, 0, 0)
INSERT INTO T206_PermisoExtraControl VALUES (1, 13, 'checkbox', 'extra3', 'Carga de notas de credito', 0, 1, 0, 0)
GO

-- Validation credits of a licence (written by the licence service; the site shows them).
CREATE TABLE T002_Credito (
    [002id] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [002idLic] int NOT NULL,
    [002idAp] int NOT NULL,
    [002creditoInicio] int NOT NULL,
    [002creditoFin] int NOT NULL,
    [002estatusId] int NOT NULL,
    [002creditoActual] int NOT NULL,
    [002fechaUltimoConsumo] varchar(8) NOT NULL DEFAULT '',
    [002creditoAlerta] int NOT NULL,
    [002fechaRegistro] varchar(8) NOT NULL,
    [002usuario] nvarchar(50) NOT NULL
)
GO

-- Welcome image of a licence.
CREATE TABLE T003_ImagenBienvenida (
    [003idLic] int NOT NULL PRIMARY KEY,
    [003imagen1] varbinary(max) NOT NULL
)
GO

-- 002's DataAccess: one branch per @opcion that it sends (the member's name).
CREATE PROCEDURE sp_othCfd
    @opcion nvarchar(60),
    @grupo nvarchar(50) = NULL,
    @usuario nvarchar(50) = NULL,
    @password nvarchar(100) = NULL,
    @usrId int = NULL,
    @passActual nvarchar(100) = NULL,
    @passNuevo nvarchar(100) = NULL,
    @idLic int = NULL,
    @idAp int = NULL,
    @rfc nvarchar(13) = NULL,
    @nombre nvarchar(100) = NULL,
    @apellidoP nvarchar(100) = NULL,
    @apellidoM nvarchar(100) = NULL,
    @correo nvarchar(250) = NULL,
    @cc nvarchar(250) = NULL,
    @cco nvarchar(250) = NULL,
    @fRfcEmisor nvarchar(13) = NULL,
    @pCarga nvarchar(5) = NULL,
    @pDescarga nvarchar(5) = NULL,
    @pVer nvarchar(5) = NULL,
    @pAceptar nvarchar(5) = NULL,
    @pConciliaPagos nvarchar(5) = NULL,
    @pBloqueado nvarchar(5) = NULL,
    @pBloqueoAutomatico nvarchar(5) = NULL,
    @pAdministrador nvarchar(5) = NULL,
    @pExtra1 nvarchar(5) = NULL,
    @pExtra2 nvarchar(5) = NULL,
    @pExtra3 nvarchar(5) = NULL,
    @imagen varbinary(max) = NULL
AS
BEGIN
    SET NOCOUNT ON

    -- Login: a row for a user of the group (column 3 its id); Descripcion empty lets him in and
    -- opens his session. A user who left a session open ends it with logoutUser.
    IF @opcion = 'loginLic'
    BEGIN
        SELECT CASE WHEN CAST(u.[201PASSWORD] AS varbinary(200)) = CAST(@password AS varbinary(200))
                THEN CASE WHEN u.[201ESTATUSSESION] = 1 THEN 'El usuario ya tiene una sesion activa' ELSE '' END
                ELSE 'Password incorrecto' END AS Descripcion,
            l.[001rfcEmisor] AS RfcEmisor, u.[201USUARIO], u.[201ID]
        FROM T201_Usuario u INNER JOIN T001_Licencia l ON l.[001idLic] = u.[201idLic]
        WHERE l.[001grupo] = @grupo AND u.[201USUARIO] = @usuario
        UPDATE T201_Usuario SET [201ESTATUSSESION] = 1
        WHERE [201USUARIO] = @usuario AND CAST([201PASSWORD] AS varbinary(200)) = CAST(@password AS varbinary(200))
            AND [201idLic] IN (SELECT [001idLic] FROM T001_Licencia WHERE [001grupo] = @grupo)
    END

    IF @opcion = 'validaUsuario'
        SELECT u.[201ID] AS [201Id] FROM T201_Usuario u INNER JOIN T001_Licencia l ON l.[001idLic] = u.[201idLic]
        WHERE l.[001grupo] = @grupo AND u.[201USUARIO] = @usuario AND CAST(u.[201PASSWORD] AS varbinary(200)) = CAST(@password AS varbinary(200))

    IF @opcion = 'logout'
        UPDATE T201_Usuario SET [201ESTATUSSESION] = 0 WHERE [201ID] = @usrId

    -- Session data and permissions read at login (the 207 names are the login's).
    IF @opcion = 'permisosExtraUsuario'
        SELECT u.[201idLic], LTRIM(RTRIM(u.[201NOMBRE] + ' ' + u.[201APELLIDOP] + ' ' + u.[201APELLIDOM])) AS NombreUser,
            u.[201CORREOELECTRONICO] AS [201CorreoElectronico], u.[201CC], u.[201CCO],
            CAST(ISNULL(p.[204pCarga], 0) AS bit) AS [207pCarga], CAST(ISNULL(p.[204pDescarga], 0) AS bit) AS [207pDescarga],
            CAST(ISNULL(p.[204pVer], 0) AS bit) AS [207pBuscar], CAST(ISNULL(p.[204pAceptar], 0) AS bit) AS [207pAceptar],
            ISNULL(p.[204fRfcEmisor], '') AS [207fRfcEmisor], CAST(ISNULL(e.[207pAdministrador], 0) AS bit) AS [207pAdministrador],
            ISNULL(e.[207pExtra1], 0) AS [207pExtra1], ISNULL(e.[207pExtra2], 0) AS [207pExtra2], ISNULL(e.[207pExtra3], 0) AS [207pExtra3]
        FROM T201_Usuario u LEFT JOIN T204_UsuarioPermisoRecepcion p ON p.[204usuarioId] = u.[201ID]
            LEFT JOIN T207_UsuarioPermisoExtra e ON e.[207usuarioId] = u.[201ID]
        WHERE u.[201ID] = @usrId

    IF @opcion IN ('permisosLic', 'permisosUsuario')
        SELECT [204pCarga], [204pDescarga], [204pVer], [204pAceptar], [204fRfcEmisor], [204pConciliaPagos], [204pBloqueado], [204pBloqueoAutomatico]
        FROM T204_UsuarioPermisoRecepcion WHERE [204usuarioId] = @usrId

    IF @opcion = 'cambioPass'
    BEGIN
        IF EXISTS (SELECT [201ID] FROM T201_Usuario WHERE [201ID] = @usrId AND CAST([201PASSWORD] AS varbinary(200)) = CAST(@passActual AS varbinary(200)))
        BEGIN
            UPDATE T201_Usuario SET [201PASSWORD] = @passNuevo WHERE [201ID] = @usrId
            SELECT '0' AS Error, '' AS ErrorMessage
        END
        ELSE
            SELECT '1' AS Error, 'El password actual es incorrecto' AS ErrorMessage
    END

    IF @opcion = 'updUsuarioIdPorPassGenerico'
        UPDATE T201_Usuario SET [201PASSWORD] = @password WHERE [201ID] = @usrId

    -- Users of a licence
    IF @opcion = 'loadUsr'
        SELECT u.[201ID], u.[201USUARIO], u.[201NOMBRE], u.[201APELLIDOP], u.[201APELLIDOM], u.[201CORREOELECTRONICO], s.[102NOMBRE],
            u.[201CC], u.[201CCO], u.[201PASSWORD]
        FROM T201_Usuario u INNER JOIN T102_Estatus s ON s.[102ID] = u.[201estatusId] WHERE u.[201idLic] = @idLic ORDER BY u.[201USUARIO]

    IF @opcion IN ('getUsr', 'getUsrbyId')
        SELECT [201ID], [201RFC], [201USUARIO], [201NOMBRE], [201APELLIDOP], [201APELLIDOM], [201CORREOELECTRONICO], [201CC], [201CCO]
        FROM T201_Usuario WHERE [201idLic] = @idLic AND ([201USUARIO] = @usuario OR [201ID] = @usrId)

    -- Password recovery: column 0 the id, column 6 the e-mail.
    IF @opcion = 'getUsrGrupo'
    BEGIN
        IF NOT EXISTS (SELECT u.[201ID] FROM T201_Usuario u INNER JOIN T001_Licencia l ON l.[001idLic] = u.[201idLic]
                WHERE l.[001grupo] = @grupo AND u.[201idAp] = @idAp AND u.[201USUARIO] = @usuario)
            RAISERROR('No existe el usuario %s', 16, 1, @usuario)
        SELECT u.[201ID], u.[201USUARIO], u.[201NOMBRE], u.[201APELLIDOP], u.[201APELLIDOM], u.[201RFC], u.[201CORREOELECTRONICO]
        FROM T201_Usuario u INNER JOIN T001_Licencia l ON l.[001idLic] = u.[201idLic]
        WHERE l.[001grupo] = @grupo AND u.[201idAp] = @idAp AND u.[201USUARIO] = @usuario
    END

    IF @opcion IN ('insUsuario', 'insUsuarioRecepcionServicioPersonalizada')
    BEGIN
        INSERT INTO T201_Usuario ([201USUARIO], [201idLic], [201idAp], [201PASSWORD], [201NOMBRE], [201APELLIDOP], [201APELLIDOM],
            [201CORREOELECTRONICO], [201CC], [201CCO], [201RFC])
        VALUES (@usuario, @idLic, @idAp, @password, @nombre, @apellidoP, @apellidoM, @correo, @cc, @cco, @rfc)
        SET @usrId = SCOPE_IDENTITY()
    END

    IF @opcion = 'insUsuario'
        INSERT INTO T204_UsuarioPermisoRecepcion ([204usuarioId], [204pCarga], [204pDescarga], [204pVer], [204pAceptar], [204fRfcEmisor],
            [204pConciliaPagos], [204pBloqueado], [204pBloqueoAutomatico])
        VALUES (@usrId, @pCarga, @pDescarga, @pVer, @pAceptar, UPPER(@fRfcEmisor), @pConciliaPagos, @pBloqueado, @pBloqueoAutomatico)

    -- The custom form (see T206): its user data and its extra permissions ('true' or '1' grant one).
    IF @opcion = 'updPermisosUsuarioRecepcionServicioPersonalizada'
    BEGIN
        UPDATE T201_Usuario SET [201USUARIO] = @usuario, [201NOMBRE] = @nombre, [201APELLIDOP] = @apellidoP, [201APELLIDOM] = @apellidoM,
            [201CORREOELECTRONICO] = @correo, [201CC] = @cc, [201CCO] = @cco, [201RFC] = @rfc
        WHERE [201ID] = @usrId
        DELETE FROM T207_UsuarioPermisoExtra WHERE [207usuarioId] = @usrId
    END

    IF @opcion IN ('insUsuarioRecepcionServicioPersonalizada', 'updPermisosUsuarioRecepcionServicioPersonalizada')
    BEGIN
        INSERT INTO T207_UsuarioPermisoExtra ([207usuarioId], [207pAdministrador], [207pExtra1], [207pExtra2], [207pExtra3])
        VALUES (@usrId, CASE WHEN @pAdministrador IN ('true', '1') THEN 1 ELSE 0 END, CASE WHEN @pExtra1 IN ('true', '1') THEN 1 ELSE 0 END,
            CASE WHEN @pExtra2 IN ('true', '1') THEN 1 ELSE 0 END, CASE WHEN @pExtra3 IN ('true', '1') THEN 1 ELSE 0 END)
        SELECT @usrId AS usrId
    END

    IF @opcion = 'delUsuario'
    BEGIN
        DELETE FROM T204_UsuarioPermisoRecepcion WHERE [204usuarioId] = @usrId
        DELETE FROM T207_UsuarioPermisoExtra WHERE [207usuarioId] = @usrId
        DELETE FROM T201_Usuario WHERE [201ID] = @usrId
    END

    IF @opcion = 'cantidadUsr'
        SELECT COUNT([201ID]) AS cantidad FROM T201_Usuario WHERE [201idLic] = @idLic

    IF @opcion = 'loadPermisosExtraUsuario_AppId_Alta'
        SELECT [206orden], [206tipo], [206idCtrl], [206nombre], [206longitud], [206permitirVacio], [206deshabilitado], [206oculto]
        FROM T206_PermisoExtraControl WHERE [206idAp] = @idAp ORDER BY [206orden]

    -- The same controls with the user's value in column 8.
    IF @opcion = 'loadPermisosExtraUsuario_AppId_Edit'
        SELECT c.[206orden], c.[206tipo], c.[206idCtrl], c.[206nombre], c.[206longitud], c.[206permitirVacio], c.[206deshabilitado], c.[206oculto],
            CASE c.[206idCtrl] WHEN 'usuario' THEN u.[201USUARIO] WHEN 'nombre' THEN u.[201NOMBRE] WHEN 'apellidoP' THEN u.[201APELLIDOP]
                WHEN 'apellidoM' THEN u.[201APELLIDOM] WHEN 'correo' THEN u.[201CORREOELECTRONICO] WHEN 'cc' THEN u.[201CC] WHEN 'cco' THEN u.[201CCO]
                WHEN 'rfc' THEN u.[201RFC] WHEN 'administrador' THEN CAST(ISNULL(e.[207pAdministrador], 0) AS nvarchar(1))
                WHEN 'extra1' THEN CAST(ISNULL(e.[207pExtra1], 0) AS nvarchar(1)) WHEN 'extra2' THEN CAST(ISNULL(e.[207pExtra2], 0) AS nvarchar(1))
                WHEN 'extra3' THEN CAST(ISNULL(e.[207pExtra3], 0) AS nvarchar(1)) ELSE '' END AS valor
        FROM T206_PermisoExtraControl c INNER JOIN T201_Usuario u ON u.[201idAp] = c.[206idAp]
            LEFT JOIN T207_UsuarioPermisoExtra e ON e.[207usuarioId] = u.[201ID]
        WHERE u.[201ID] = @usrId ORDER BY c.[206orden]

    IF @opcion = 'getCreditos'
        SELECT c.[002id], a.[101nombre], c.[002creditoInicio], c.[002creditoFin], c.[002estatusId], c.[002creditoActual], c.[002fechaUltimoConsumo],
            c.[002creditoAlerta], c.[002fechaRegistro], c.[002usuario]
        FROM T002_Credito c INNER JOIN T101_Aplicacion a ON a.[101id] = c.[002idAp] WHERE c.[002idLic] = @idLic ORDER BY c.[002id]

    IF @opcion = 'getImgBienvenida'
        SELECT [003imagen1] FROM T003_ImagenBienvenida WHERE [003idLic] = @idLic

    IF @opcion = 'insImgBienvenida'
    BEGIN
        DELETE FROM T003_ImagenBienvenida WHERE [003idLic] = @idLic
        INSERT INTO T003_ImagenBienvenida ([003idLic], [003imagen1]) VALUES (@idLic, @imagen)
    END
END
GO

-- 001's cloud unlock (desbloqueoUsuarioNube) runs here.
CREATE PROCEDURE sp_dllConciliacion
    @opcion nvarchar(50),
    @usuario nvarchar(50) = NULL,
    @usuarioId int = NULL
AS
BEGIN
    IF @opcion = 'desbloqueoUsuarioNube'
    BEGIN
        IF NOT EXISTS (SELECT [201ID] FROM T201_Usuario WHERE [201ID] = @usuarioId AND [201USUARIO] = @usuario)
        BEGIN
            RAISERROR('No existe el usuario %s', 16, 1, @usuario)
            RETURN
        END
        UPDATE T204_UsuarioPermisoRecepcion SET [204pBloqueado] = 0 WHERE [204usuarioId] = @usuarioId
    END
END
GO
