-- CfdLicencias: the licence and user database (002's "cadenaLic", 001's Conciliacion.ConexionLic).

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
