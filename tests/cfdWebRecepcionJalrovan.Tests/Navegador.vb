Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Web.Script.Serialization
Imports OfficeOpenXml

''' <summary>
''' Un navegador del sitio 002 con su propia sesion, y lo que las pruebas preparan fuera del sitio:
''' usuarios y facturas en el sustituto de SQL Server (SQLSERVER), los registros de stubs/Services
''' (SERVICES_URL, SERVICES_RECORDS) y el correo recibido (correo.log junto a los registros). Sin esas
''' variables, las direcciones de start.sh y run-tests.sh.
''' </summary>
Public Class Navegador
    Public Shared ReadOnly Base As String = If(Environment.GetEnvironmentVariable("SITE002_URL"), "http://127.0.0.1:8082/src/")
    Public Shared ReadOnly Servicios As String = If(Environment.GetEnvironmentVariable("SERVICES_URL"), "http://127.0.0.1:18080/")
    Public Shared ReadOnly Registros As String = If(Environment.GetEnvironmentVariable("SERVICES_RECORDS"), "/tmp/cfdi-servicios/records")
    Shared ReadOnly Servidor As String = If(Environment.GetEnvironmentVariable("SQLSERVER"), "127.0.0.1,14330")
    Public Const Clave As String = "Clave123@"
    Public Const Rfc2 As String = "JAL010101AB1"

    Private ReadOnly cliente As New HttpClient(New HttpClientHandler With {.UseCookies = True}) With {.BaseAddress = New Uri(Base)}
    Public Usuario As String

    ''' <summary>
    ''' Un usuario administrador nuevo, dado de alta como en el README, con su sesion iniciada.
    ''' </summary>
    Public Shared Function Entrar() As Navegador
        Dim n As New Navegador With {.Usuario = Alta()}
        Assert.Contains("success:true", n.Remote("login", "user", n.Usuario, "pass", Clave))
        Return n
    End Function

    Public Shared Function Alta(Optional ByVal correo As String = Nothing) As String
        Dim usuario = "u" & Unico()
        Sql("CfdLicencias", "IF NOT EXISTS (SELECT 1 FROM T001_Licencia WHERE [001grupo] = 'JALROVAN') INSERT INTO T001_Licencia ([001grupo], [001rfcEmisor]) VALUES ('JALROVAN', @p3);" &
            "INSERT INTO T201_Usuario ([201USUARIO], [201idLic], [201PASSWORD], [201NOMBRE], [201CORREOELECTRONICO]) SELECT @p0, [001idLic], @p1, 'Prueba', @p2 FROM T001_Licencia WHERE [001grupo] = 'JALROVAN';" &
            "INSERT INTO T204_UsuarioPermisoRecepcion ([204usuarioId], [204pCarga], [204pDescarga], [204pVer], [204pAceptar], [204pConciliaPagos]) SELECT [201ID], 1, 1, 1, 1, 1 FROM T201_Usuario WHERE [201USUARIO] = @p0;" &
            "INSERT INTO T207_UsuarioPermisoExtra ([207usuarioId], [207pAdministrador], [207pExtra1], [207pExtra2], [207pExtra3]) SELECT [201ID], 1, 1, 1, 1 FROM T201_Usuario WHERE [201USUARIO] = @p0",
            usuario, Clave, If(correo, usuario & "@localhost"), Rfc2)
        Return usuario
    End Function

    ' El RFC de la licencia del grupo (usrRfc2 de la sesion)
    Public Shared Function RfcLicencia() As String
        Return Sql("CfdLicencias", "SELECT [001rfcEmisor] FROM T001_Licencia WHERE [001grupo] = 'JALROVAN'").Rows(0)(0).ToString()
    End Function

    Public Shared Function Unico() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 8).ToUpper()
    End Function

    Public Function Remote(ByVal opcion As String, ByVal ParamArray pares() As String) As String
        Dim datos As New List(Of KeyValuePair(Of String, String))
        For i = 0 To pares.Length - 1 Step 2
            datos.Add(New KeyValuePair(Of String, String)(pares(i), pares(i + 1)))
        Next
        Return Texto(cliente.PostAsync("remote.aspx?opcion=" & opcion, New FormUrlEncodedContent(datos)).Result)
    End Function

    ''' <summary>
    ''' Sube archivos (nombre, bytes y tipo de cada uno) en el cuerpo que escribe un navegador: el sitio
    ''' lee las cabeceras de cada parte en ese orden. Los demas parametros van en la direccion.
    ''' </summary>
    Public Function Subir(ByVal opcion As String, ByVal archivos As Tuple(Of String, Byte(), String)(), ByVal ParamArray pares() As String) As String
        Dim limite = "----prueba" & Unico()
        Dim cuerpo As New MemoryStream()
        For Each a In archivos
            Dim cabecera = Text.Encoding.UTF8.GetBytes("--" & limite & vbCrLf & "Content-Disposition: form-data; name=""archivo""; filename=""" & a.Item1 & """" & vbCrLf &
                                                      "Content-Type: " & a.Item3 & vbCrLf & vbCrLf)
            cuerpo.Write(cabecera, 0, cabecera.Length)
            cuerpo.Write(a.Item2, 0, a.Item2.Length)
            cuerpo.Write({13, 10}, 0, 2)
        Next
        Dim fin = Text.Encoding.UTF8.GetBytes("--" & limite & "--" & vbCrLf)
        cuerpo.Write(fin, 0, fin.Length)
        Dim contenido As New ByteArrayContent(cuerpo.ToArray())
        contenido.Headers.ContentType = MediaTypeHeaderValue.Parse("multipart/form-data; boundary=" & limite)
        Dim url = "remote.aspx?opcion=" & opcion
        For i = 0 To pares.Length - 1 Step 2
            url &= "&" & pares(i) & "=" & Uri.EscapeDataString(pares(i + 1))
        Next
        Return Texto(cliente.PostAsync(url, contenido).Result)
    End Function

    Public Function Subir(ByVal opcion As String, ByVal nombre As String, ByVal contenido As Byte(), ByVal tipo As String, ByVal ParamArray pares() As String) As String
        Return Subir(opcion, {Tuple.Create(nombre, contenido, tipo)}, pares)
    End Function

    Private Shared Function Texto(ByVal r As HttpResponseMessage) As String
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

    ' Los renglones de una respuesta de rejilla ("data"), o de un arreglo JSON
    Public Shared Function Datos(ByVal texto As String) As List(Of Dictionary(Of String, Object))
        Return CType(Json(texto)("data"), ArrayList).Cast(Of Dictionary(Of String, Object)).ToList()
    End Function

    Public Shared Function Lista(ByVal arreglo As Object) As List(Of Dictionary(Of String, Object))
        Return New JavaScriptSerializer().Deserialize(Of List(Of Dictionary(Of String, Object)))(arreglo.ToString())
    End Function

    ' Un libro de Excel con los renglones dados en su primera hoja
    Public Shared Function Libro(ByVal ParamArray renglones()() As Object) As Byte()
        Using p As New ExcelPackage()
            Dim hoja = p.Workbook.Worksheets.Add("Hoja1")
            For r = 0 To renglones.Length - 1
                For c = 0 To renglones(r).Length - 1
                    hoja.Cells(r + 1, c + 1).Value = renglones(r)(c)
                Next
            Next
            Return p.GetAsByteArray()
        End Using
    End Function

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
    ''' Guarda una factura como DataAccess.insCfd (sp_othCfd insCfd) y da su id y su UUID.
    ''' </summary>
    Public Shared Function Factura(ByVal serie As String, ByVal folio As String, ByVal fecha As String, ByVal total As Decimal, Optional ByVal tipo As String = "I",
                                   Optional ByVal rfcE As String = "AAA010101AAA", Optional ByVal estatus As String = "1", Optional ByVal xml As String = "<cfdi/>", Optional ByVal version As String = "3.3") As String()
        Dim uuid = Guid.NewGuid().ToString().ToUpper()
        Dim dt = Sql("CfdRecepcion", "EXEC sp_othCfd @opcion = 'insCfd', @uuid = @p0, @serie = @p1, @folio = @p2, @fecha = @p3, @total = @p4, @tipoComprobante = @p5, " &
                     "@rfcEmisor = @p6, @estatusId = @p7, @version = @p9, @nombreEmisor = 'EMISOR', @rfcReceptor = 'JAL010101AB1', @nombreReceptor = 'RECEPTOR', " &
                     "@moneda = 'MXN', @usuario = 'pruebas', @archivo = 'f.xml', @xmlDoc = @p8", uuid, serie, folio, fecha, total, tipo, rfcE, estatus, xml, version)
        Return {dt.Rows(0)("cfdId").ToString(), uuid}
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

    Public Function Pagina(ByVal url As String) As String
        Return Texto(cliente.GetAsync(url).Result)
    End Function

    ' Un documento de Viewer.aspx por la liga que da encriptarParams
    Public Function Viewer(ByVal tipo As String, ByVal item As String) As HttpResponseMessage
        Return Viewer(Json(Remote("encriptarParams", "param1", tipo, "param2", item))("msg").ToString())
    End Function

    Public Function Viewer(ByVal liga As String) As HttpResponseMessage
        Return cliente.GetAsync("Viewer.aspx?params=" & Uri.EscapeDataString(liga)).Result
    End Function

    ''' <summary>
    ''' El texto que dibujan las paginas de un PDF: sus contenidos van comprimidos (FlateDecode, tras
    ''' dos bytes de cabecera zlib), con el texto en literales "(...) Tj".
    ''' </summary>
    Public Shared Function TextoPdf(ByVal pdf As Byte()) As String
        Dim s = Text.Encoding.GetEncoding(28591).GetString(pdf), texto As New Text.StringBuilder
        Dim i = s.IndexOf("stream" & vbLf)
        While i >= 0
            Dim fin = s.IndexOf("endstream", i), o = s.LastIndexOf(" obj", i)
            If s.IndexOf("/FlateDecode", o, i - o) > 0 Then
                Using z As New Compression.DeflateStream(New MemoryStream(pdf, i + 9, fin - i - 9), Compression.CompressionMode.Decompress), r As New StreamReader(z, Text.Encoding.GetEncoding(28591))
                    texto.Append(r.ReadToEnd())
                End Using
            End If
            i = s.IndexOf("stream" & vbLf, fin + 9)
        End While
        Return texto.ToString()
    End Function

End Class
