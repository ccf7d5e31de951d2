''' <summary>
''' Paginas del sitio 002 por HTTP, sin sesion iniciada. El sitio debe estar arriba
''' (002_cfdWebRecepcionJalrovan/start.sh); SITE002_URL cambia la direccion.
''' </summary>
Public Class PaginasTests

    ''' <summary>
    ''' Shared by every Pedir call in one test, so a session cookie set by Start.aspx carries into
    ''' later requests. xUnit builds a new instance for each test, so each test starts without a
    ''' session.
    ''' </summary>
    Private ReadOnly cookies As New CookieContainer()

    ''' <summary>
    ''' Pide la pagina sin seguir redirecciones; devuelve el codigo, la direccion destino y el cuerpo.
    ''' </summary>
    Private Function Pedir(ByVal pagina As String) As Tuple(Of Integer, String, String)
        Dim req = CType(WebRequest.Create(Navegador.Base & pagina), HttpWebRequest)
        ' Redirects are not followed, so the 302 status and the Location header can be asserted.
        req.AllowAutoRedirect = False
        req.CookieContainer = cookies
        Dim resp As HttpWebResponse
        Try
            resp = CType(req.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            resp = CType(ex.Response, HttpWebResponse)
        End Try
        Using lector As New IO.StreamReader(resp.GetResponseStream())
            ' The Location item is Nothing when the header is absent.
            Return Tuple.Create(CInt(resp.StatusCode), resp.Headers("Location"), lector.ReadToEnd())
        End Using
    End Function

    <Fact>
    Public Sub Start_MuestraVersionYLosFormulariosDeEntrada()
        Dim r = Pedir("Start.aspx")
        Assert.Equal(200, r.Item1)
        Assert.Contains("Version 3.15.0413", r.Item3)
        Assert.Contains("data-sitekey=""sitekey-local""", r.Item3)
        For Each opcion In {"login", "checkCaptcha", "recuperacionPass", "logoutUser"}
            Assert.Contains("remote.aspx?opcion=" & opcion & """", r.Item3)
        Next
    End Sub

    <Fact>
    Public Sub PaginasSinSesion_RedirigenAStart()
        ' Without any session cookie, these pages redirect instead of rendering.
        For Each pagina In {"MainPage.aspx", "Usuarios.aspx", "Creditos.aspx", "Estadisticas.aspx", "Logotipo.aspx"}
            Dim r = Pedir(pagina)
            Assert.Equal(302, r.Item1)
            Assert.EndsWith("/Start.aspx", r.Item2)
        Next
        ' Viewer.aspx does not redirect. It answers with a session-expired message in the body.
        Assert.Contains("Sesion expirada", Pedir("Viewer.aspx?params=x").Item3)
    End Sub

    <Fact>
    Public Sub PaginasConSesionSinUsuario_TransfierenAAccesoDenegado()
        ' Only creates the session cookie; no user is logged in on it.
        Pedir("Start.aspx")
        For Each pagina In {"MainPage.aspx", "Usuarios.aspx", "Creditos.aspx", "Estadisticas.aspx", "Logotipo.aspx"}
            Dim r = Pedir(pagina)
            Assert.Equal(200, r.Item1)
            ' With a session but no user, each page answers 200 with access-denied text naming
            ' "Sin Usuario" and the page requested.
            Assert.Contains("El usuario <b>Sin Usuario</b> no tiene acceso a la pagina <b>" & pagina & "</b>", r.Item3)
        Next
        Assert.Contains("Acceso denegado", Pedir("Viewer.aspx?params=x").Item3)
    End Sub

    <Fact>
    Public Sub PaginasSinCodigo_Responden()
        ' AccessDenied.aspx builds its message from the query-string values.
        Assert.Contains("El usuario <b>ana</b> no tiene acceso a la pagina <b>Usuarios.aspx</b>", Pedir("AccessDenied.aspx?usuario=ana&pagina=Usuarios.aspx").Item3)
        Assert.Contains("Ocurrio un error en la aplicacion", Pedir("Error.aspx").Item3)
        Assert.Contains("id=""form1""", Pedir("verificarSolicitudEmpaqueCorreos.aspx").Item3)
    End Sub

    <Fact>
    Public Sub ValidaUsuario_SinSesion_RespondeSesionFinalizada()
        ' Answers 200 with success:false in the body, not with an HTTP error.
        Dim r = Pedir("remote.aspx?opcion=ValidaUsuario")
        Assert.Equal(200, r.Item1)
        Assert.Contains("success:false", r.Item3)
        Assert.Contains("La Session del Usuario ha finalizado", r.Item3)
    End Sub

End Class
