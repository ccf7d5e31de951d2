''' <summary>
''' The jobs of 004's dataBase against the SQL Server stand-in (stubs/SqlServer), which run-tests.sh
''' starts on 127.0.0.1:14330 with the database of sql/PruebasDb.sql. Each test uses keys of its own,
''' so the tests can run again on the same database.
''' </summary>
Public Class DataBaseTests
    ''' <summary>
    ''' Every call in this class receives this string, which points at port 14330 on the loopback
    ''' address and the PruebasDb catalog.
    ''' </summary>
    Private Const Conexion As String = "Data Source=127.0.0.1,14330;Initial Catalog=PruebasDb;User ID=sa;Password=sa;"

    Private Shared Function NuevaClave() As String
        ' Format "N" gives 32 hex digits with no dashes, so each run writes rows under its own
        ' key.
        Return Guid.NewGuid().ToString("N")
    End Function

    <Fact>
    Public Sub TextoSinFilasYConFilas()
        Dim db As New dataBase.dataBase()
        ' This test uses a fixed key, so any earlier row is deleted first. The check shows that a
        ' DELETE matching no rows still returns True.
        Assert.True(db.SqlExecuteQuery(Conexion, "DELETE FROM Prueba WHERE clave = 'sin parametros'"))
        ' monto and activo are sent as text but come back as decimal 12.5 and Boolean False, so
        ' the column types convert them.
        Assert.True(db.SqlExecuteQuery(Conexion, "INSERT INTO Prueba (clave, monto, activo) VALUES ('sin parametros', '12.50', 'false')"))
        Dim datos As DataTable = Nothing
        ' This overload fills the DataTable passed by reference.
        Assert.True(db.SqlExecuteQuery(Conexion, "SELECT clave, monto, activo FROM [dbo].[Prueba] WHERE clave = 'sin parametros'", datos))
        Assert.Equal(1, datos.Rows.Count)
        Assert.Equal(12.5D, CDec(datos.Rows(0)("monto")))
        Assert.Equal(False, datos.Rows(0)("activo"))
    End Sub

    <Fact>
    Public Sub TextoConParametros()
        Dim db As New dataBase.dataBase()
        Dim clave = NuevaClave()
        ' This overload sends the parameters alongside the text.
        Assert.True(db.SqlExecuteQuery(Conexion, "INSERT INTO Prueba (clave, monto) VALUES (@clave, @monto)",
                                       {New SqlParameter("@clave", clave), New SqlParameter("@monto", 7.25D)}))
        Dim datos As DataTable = Nothing
        Assert.True(db.SqlExecuteQuery(Conexion, "SELECT monto FROM Prueba WHERE clave = @clave", {New SqlParameter("@clave", clave)}, datos))
        Assert.Equal(7.25D, CDec(datos.Rows(0)("monto")))
    End Sub

    <Fact>
    Public Sub ProcedimientoSinFilasYConFilas()
        Dim db As New dataBase.dataBase()
        Dim clave = NuevaClave()
        Assert.True(db.SqlExecuteSp(Conexion, "sp_prueba",
                                    {New SqlParameter("@opcion", "insPrueba"), New SqlParameter("@clave", clave), New SqlParameter("@monto", 3D)}))
        Dim datos As DataTable = Nothing
        ' A bracketed, schema-qualified name is also accepted. insPrueba was given no activo or
        ' fecha, yet they come back as True and today's date.
        Assert.True(db.SqlExecuteSp(Conexion, "[dbo].[sp_prueba]", {New SqlParameter("@opcion", "getPrueba"), New SqlParameter("@clave", clave)}, datos))
        Assert.Equal(1, datos.Rows.Count)
        Assert.Equal(True, datos.Rows(0)("activo"))
        Assert.Equal(Date.Today, CDate(datos.Rows(0)("fecha")).Date)
    End Sub

    <Fact>
    Public Sub VariosResultadosEnDataSet()
        Dim db As New dataBase.dataBase()
        Dim clave = NuevaClave()
        Dim datos As DataSet = Nothing
        ' The DataSet overload keeps each result set. With a new key, the first table reports a
        ' total of 0 and the second names monto as its second column.
        Assert.True(db.SqlExecuteSp(Conexion, "sp_prueba", {New SqlParameter("@opcion", "getResumen"), New SqlParameter("@clave", clave)}, datos))
        Assert.Equal(2, datos.Tables.Count)
        Assert.Equal(0, CInt(datos.Tables(0).Rows(0)("total")))
        Assert.Equal("monto", datos.Tables(1).Columns(1).ColumnName)
    End Sub

    <Fact>
    Public Sub ErrorDevuelveFalseYElMensajeSinComillas()
        Dim db As New dataBase.dataBase()
        Dim datos As DataTable = Nothing
        ' On failure the call returns False and keeps the error text in _dbError, and datos still
        ' comes back with zero rows. The expected text has no quotes around the object name.
        Assert.False(db.SqlExecuteQuery(Conexion, "SELECT * FROM NoExiste", datos))
        ' Mono's SqlException repeats the message on a second line.
        Assert.StartsWith("Invalid object name NoExiste.", db._dbError)
        Assert.Equal(0, datos.Rows.Count)
        ' A successful call clears _dbError to "", so the field reflects only the latest call.
        Assert.True(db.SqlExecuteQuery(Conexion, "DELETE FROM Prueba WHERE 1 = 0"))
        Assert.Equal("", db._dbError)
    End Sub
End Class
