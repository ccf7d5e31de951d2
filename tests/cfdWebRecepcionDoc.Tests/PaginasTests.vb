Imports System.Net
Imports System.Net.Http
Imports Xunit

' Las paginas del sitio 007 por HTTP, sin sesion iniciada; el sitio corre en 127.0.0.1:8087
' (007_cfdWebRecepcionDoc/start.sh). Cada prueba tiene su propia cookie de sesion.
Public Class PaginasTests
    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so every test gets its own cookie
    ''' container and session. Redirects are turned off so that the 302 status and its Location
    ''' header reach the assertions instead of being followed.
    ''' </summary>
    Private ReadOnly cliente As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False, .CookieContainer = New CookieContainer}) With {.BaseAddress = New Uri(Sitio.Base)}

    Private Function Pedir(ByVal pagina As String) As HttpResponseMessage
        ' Blocks on the GET. The page name is relative, so it resolves against Sitio.Base.
        Return cliente.GetAsync(pagina).Result
    End Function

    Private Function Texto(ByVal pagina As String) As String
        Dim r = Pedir(pagina)
        ' Requiring 200 means a redirect, which comes back as a 302 because redirects are not
        ' followed, cannot pass as an empty page.
        Assert.Equal(HttpStatusCode.OK, r.StatusCode)
        Return r.Content.ReadAsStringAsync().Result
    End Function

    <Fact>
    Public Sub Start_muestra_la_version_y_la_entrada()
        Dim html = Texto("Start.aspx")
        Assert.Contains("Version v4.20.01.09", html)
        ' The login form must post to remote.aspx with opcion=login.
        Assert.Contains("action=""remote.aspx?opcion=login""", html)
    End Sub

    <Theory>
    <InlineData("MainPage.aspx")>
    <InlineData("usuarios.aspx")>
    <InlineData("Receptores.aspx")>
    <InlineData("FtpSat.aspx")>
    <InlineData("Estadisticas.aspx")>
    Public Sub Sin_sesion_las_paginas_llevan_a_Start(ByVal pagina As String)
        Dim r = Pedir(pagina)
        ' No request has been made before, so no session exists, and each protected page must
        ' answer 302 to the Start page instead of rendering.
        Assert.Equal(HttpStatusCode.Found, r.StatusCode)
        Assert.Equal("/src/Start.aspx", r.Headers.Location.OriginalString)
    End Sub

    <Theory>
    <InlineData("MainPage.aspx", "MainPage.aspx")>
    <InlineData("usuarios.aspx", "Usuarios.aspx")>
    <InlineData("Receptores.aspx", "Usuarios.aspx")>
    <InlineData("FtpSat.aspx", "Usuarios.aspx")>
    <InlineData("Estadisticas.aspx", "Usuarios.aspx")>
    <InlineData("Viewer.aspx", "MainPage.aspx")>
    Public Sub Tras_Start_sin_usuario_se_niega_el_acceso(ByVal pagina As String, ByVal negada As String)
        ' Fetching Start first creates the session cookie. The next page then renders the denial
        ' for the anonymous user, naming the page in the second column. For several pages that is
        ' Usuarios.aspx, not the page requested.
        Texto("Start.aspx")
        Assert.Contains("Usuario Sin Usuario no tiene acceso a " & negada & ".", Texto(pagina))
    End Sub

    <Fact>
    Public Sub Viewer_sin_sesion_responde_sesion_expirada()
        ' With no session the whole body is this plain text, not a redirect.
        Assert.Equal("Sesion expirada", Texto("Viewer.aspx"))
    End Sub

    <Fact>
    Public Sub AccessDenied_muestra_usuario_y_pagina_y_correo_abre()
        Assert.Contains("Usuario ana no tiene acceso a Receptores.aspx.", Texto("AccessDenied.aspx?usuario=ana&pagina=Receptores.aspx"))
        Assert.Contains("id=""form1""", Texto("correo.aspx"))
    End Sub

    <Fact>
    Public Sub Una_pagina_que_falla_lleva_a_Error()
        ' With no opcion the page fails and redirects. Only the prefix is checked, so a query
        ' string may follow, and the path resolves against the host of the base address.
        Dim destino = Pedir("remote.aspx").Headers.Location.OriginalString
        Assert.StartsWith("/src/Error.aspx", destino)
        Assert.Contains("<h1>Error</h1>", Texto(destino))
    End Sub

    <Fact>
    Public Sub BtnSoporte_responde_que_el_soporte_esta_activo()
        ' The reply is a script-style literal with unquoted keys and single quotes, so it is
        ' compared as an exact string instead of parsed.
        Assert.Equal("{ success:true, msg:'1'}", Texto("remote.aspx?opcion=btnSoporte"))
    End Sub
End Class
