-- Test database of tests/dataBase.Tests, loaded by the SQL Server stand-in (stubs/SqlServer).
CREATE TABLE [dbo].[Prueba] (
    [id] int IDENTITY(1,1) NOT NULL,
    [clave] varchar(40) NOT NULL,
    [monto] decimal(18,2) NULL,
    [activo] bit NOT NULL DEFAULT 0,
    [fecha] datetime NULL,
    CONSTRAINT [PK_Prueba] PRIMARY KEY CLUSTERED ([id] ASC)
)
GO
CREATE PROCEDURE [dbo].[sp_prueba]
    @opcion varchar(20),
    @clave varchar(40) = NULL,
    @monto decimal(18,2) = NULL
AS
BEGIN
    SET NOCOUNT ON
    IF @opcion = 'insPrueba'
    BEGIN
        INSERT INTO Prueba (clave, monto, activo, fecha) VALUES (@clave, @monto, 'true', GETDATE())
    END
    IF @opcion = 'getPrueba'
    BEGIN
        SELECT clave, monto, activo, fecha FROM Prueba WHERE clave = @clave
    END
    IF @opcion = 'getResumen'
    BEGIN
        SELECT COUNT(*) AS total FROM Prueba WHERE clave = @clave
        SELECT TOP 1 clave, monto FROM Prueba WHERE clave = @clave ORDER BY id DESC
    END
END
GO
