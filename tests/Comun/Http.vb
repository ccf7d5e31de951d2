Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Web.Script.Serialization
Imports Xunit

''' <summary>
''' Lo comun a los navegadores de las pruebas de los sitios 002 (Navegador) y 007 (Sitio): una sesion
''' propia en el sitio de la direccion base dada, el sustituto de SQL Server (SQLSERVER), los registros
''' de stubs/Services (SERVICES_RECORDS) y el correo recibido (correo.log junto a los registros). Sin
''' esas variables, las direcciones de host/start-deps.sh.
''' </summary>
Public Class SesionHttp
    Public Shared ReadOnly Registros As String = If(Environment.GetEnvironmentVariable("SERVICES_RECORDS"), "/tmp/cfdi-servicios/records")
    Shared ReadOnly Servidor As String = If(Environment.GetEnvironmentVariable("SQLSERVER"), "127.0.0.1,14330")

    Protected ReadOnly cliente As HttpClient

    Public Sub New(ByVal base As String)
        cliente = New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer}) With {.BaseAddress = New Uri(base)}
    End Sub

    ' Texto unico de cada prueba, para nombres y RFC que no choquen entre corridas
    Public Shared Function Unico() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 6).ToUpper()
    End Function

    Public Function Remote(ByVal opcion As String, ByVal ParamArray pares() As String) As String
        Dim datos As New List(Of KeyValuePair(Of String, String))
        For i = 0 To pares.Length - 1 Step 2
            datos.Add(New KeyValuePair(Of String, String)(pares(i), pares(i + 1)))
        Next
        Return Texto(cliente.PostAsync("remote.aspx?opcion=" & opcion, New FormUrlEncodedContent(datos)).Result)
    End Function

    Public Function Pagina(ByVal url As String) As HttpResponseMessage
        Return cliente.GetAsync(url).Result
    End Function

    ' Un documento de Viewer.aspx por la liga que da encriptarParams
    Public Function Viewer(ByVal tipo As String, ByVal item As String) As HttpResponseMessage
        Return Viewer(Json(Remote("encriptarParams", "param1", tipo, "param2", item))("msg").ToString())
    End Function

    Public Function Viewer(ByVal liga As String) As HttpResponseMessage
        Return Pagina("Viewer.aspx?params=" & Uri.EscapeDataString(liga))
    End Function

    Public Shared Function Texto(ByVal r As HttpResponseMessage) As String
        Dim t = r.Content.ReadAsStringAsync().Result
        Assert.True(r.IsSuccessStatusCode, t)
        Return t
    End Function

    ''' <summary>
    ''' Las respuestas del sitio (JSON o literales de JavaScript) como diccionario.
    ''' </summary>
    Public Shared Function Json(ByVal texto As String) As Dictionary(Of String, Object)
        Return New JavaScriptSerializer().Deserialize(Of Dictionary(Of String, Object))(texto)
    End Function

    ' Una consulta a la base dada con los valores como @p0, @p1...
    Public Shared Function Sql(ByVal base As String, ByVal texto As String, ByVal ParamArray valores() As Object) As DataTable
        Dim dt As New DataTable
        Using con As New SqlConnection("Data Source=" & Servidor & ";Initial Catalog=" & base & ";User ID=sa;Password=sa;"), cmd As New SqlCommand(texto, con)
            For i = 0 To valores.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, valores(i))
            Next
            Call New SqlDataAdapter(cmd).Fill(dt)
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' El ultimo correo recibido para la direccion dada (correo.log del receptor de correo): sus
    ''' encabezados y su cuerpo, decodificado si viene en base64.
    ''' </summary>
    Public Shared Function Correo(ByVal para As String) As String
        Dim log = Path.Combine(Path.GetDirectoryName(Registros), "correo.log")
        For intento = 1 To 50
            Dim texto = File.ReadAllText(log)
            Dim i = texto.LastIndexOf("To: " & para)
            Dim fin = If(i < 0, -1, texto.IndexOf("END MESSAGE", i))
            If fin > 0 Then
                Dim lineas = texto.Substring(i, fin - i).Split(CChar(vbLf)).Select(Function(l) l.Trim().TrimStart("b"c).Trim("'"c, """"c)).ToList()
                Dim cuerpo = lineas.IndexOf("")
                If lineas.Take(cuerpo).Any(Function(l) l.Contains("base64")) Then
                    Return String.Join(vbLf, lineas.Take(cuerpo)) & vbLf & Text.Encoding.UTF8.GetString(Convert.FromBase64String(String.Concat(lineas.Skip(cuerpo).Where(Function(l) Not l.StartsWith("-")))))
                End If
                Return String.Join(vbLf, lineas)
            End If
            Threading.Thread.Sleep(100)
        Next
        Throw New Xunit.Sdk.XunitException("No llego correo para " & para)
    End Function

End Class
