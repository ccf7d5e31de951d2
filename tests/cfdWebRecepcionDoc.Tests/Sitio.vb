Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports Xunit

' Un navegador del sitio 007 (127.0.0.1:8087, 007_cfdWebRecepcionDoc/start.sh) con su propia sesion, y los
' datos que preparan las pruebas: usuarios y receptores por remote.aspx, facturas por sp_othCfd como las
' guarda DataAccess.insCfd, y los registros de stubs/Services (carpeta SERVICES_RECORDS o la de start.sh,
' con correo.log del receptor de correo a su lado).
Public Class Sitio
    Public Shared ReadOnly Registros As String = If(Environment.GetEnvironmentVariable("SERVICES_RECORDS"), "/tmp/cfdi-servicios/records")
    Public Shared ReadOnly CorreoLog As String = Path.Combine(Path.GetDirectoryName(Registros), "correo.log")
    Const Cadena As String = "Data Source=127.0.0.1,14330;Initial Catalog=CfdRecepcionDoc;User ID=sa;Password=sa;"

    Private ReadOnly cliente As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer}) With {.BaseAddress = New Uri("http://127.0.0.1:8087/src/")}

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

    Public Function Enviar(ByVal opcion As String, ByVal contenido As HttpContent) As String
        Return Texto(cliente.PostAsync("remote.aspx?opcion=" & opcion, contenido).Result)
    End Function

    Public Function Pagina(ByVal url As String) As HttpResponseMessage
        Return cliente.GetAsync(url).Result
    End Function

    Public Shared Function Texto(ByVal r As HttpResponseMessage) As String
        Assert.Equal(HttpStatusCode.OK, r.StatusCode)
        Return r.Content.ReadAsStringAsync().Result
    End Function

    ' Alta por insUsuario (contraseña "clave", correo <usuario>@localhost) y entrada con ese usuario
    Public Function Alta(ByVal usuario As String, ByVal rfcE As String, ByVal rfcR As String, Optional ByVal admin As String = "true") As String
        Return Remote("insUsuario", "usuario", usuario, "nombre", "Nombre " & usuario, "pass", "clave", "correo", usuario & "@localhost", "cc", "", "cco", "",
                      "rfcE", rfcE, "rfcR", rfcR, "buscar", "true", "cargar", "true", "vPdf", "true", "vXml", "true", "dPdf", "true", "dXml", "true", "admin", admin)
    End Function

    Public Function Entrar(ByVal usuario As String, Optional ByVal pass As String = "clave") As String
        Return Remote("login", "user", usuario, "pass", pass)
    End Function

    Public Function IdUsuario(ByVal usuario As String) As String
        Dim lista = Remote("loadUsuarios")
        Dim i = lista.IndexOf("""usrUsuario"":""" & usuario & """")
        Return lista.Substring(lista.LastIndexOf("""usrId"":", i) + 8).Split(","c)(0)
    End Function

    ' Receptor con licencia y el receptor de correo de las pruebas como SMTP
    Public Function Receptor(ByVal rfc As String) As String
        Return Remote("insReceptor", "rfc", rfc, "razonS", "Receptor " & rfc, "licencia", "LIC-" & rfc, "smtpD", "127.0.0.1", "smtpP", "2525",
                      "mail", "recepcion@localhost", "mailP", "clave-correo", "mailA", "false", "mailUser", "", "mailPass", "", "mailDominio", "")
    End Function

    ' La liga de Viewer.aspx que da encriptarParams
    Public Function Viewer(ByVal tipo As String, ByVal valor As String) As HttpResponseMessage
        Dim r = Remote("encriptarParams", "param1", tipo, "param2", valor)
        Return Pagina("Viewer.aspx?params=" & Uri.EscapeDataString(r.Split("'"c)(1)))
    End Function

    Public Shared Function Cfdi(ByVal serie As String, ByVal folio As String, ByVal fecha As String, ByVal rfcE As String, ByVal rfcR As String, ByVal uuid As String) As String
        Return $"<?xml version=""1.0"" encoding=""UTF-8""?><cfdi:Comprobante xmlns:cfdi=""http://www.sat.gob.mx/cfd/3"" Version=""3.3"" Serie=""{serie}"" Folio=""{folio}"" " &
            $"Fecha=""{fecha}"" Sello=""c2VsbG8="" NoCertificado=""30001000000400000001"" SubTotal=""100.00"" Moneda=""MXN"" Total=""116.00"" TipoDeComprobante=""I"" " &
            $"MetodoPago=""PUE"" LugarExpedicion=""06600""><cfdi:Emisor Rfc=""{rfcE}"" Nombre=""EMISOR {rfcE}"" RegimenFiscal=""601""/>" &
            $"<cfdi:Receptor Rfc=""{rfcR}"" Nombre=""RECEPTOR {rfcR}"" UsoCFDI=""G03""/><cfdi:Conceptos><cfdi:Concepto ClaveProdServ=""84111506"" Cantidad=""1"" " &
            "ClaveUnidad=""E48"" Descripcion=""Servicio"" ValorUnitario=""100.00"" Importe=""100.00""/></cfdi:Conceptos><cfdi:Complemento>" &
            $"<tfd:TimbreFiscalDigital xmlns:tfd=""http://www.sat.gob.mx/TimbreFiscalDigital"" Version=""1.1"" UUID=""{uuid}"" FechaTimbrado=""{fecha}"" " &
            "RfcProvCertif=""PPR020304EF5"" SelloCFD=""c2VsbG8="" NoCertificadoSAT=""30001000000400000002"" SelloSAT=""c2Vsbw==""/></cfdi:Complemento></cfdi:Comprobante>"
    End Function

    ' Guarda una factura CFDI 3.3 por sp_othCfd 'insCfd' con los datos de su XML y da su id
    Public Shared Function Factura(ByVal serie As String, ByVal folio As String, ByVal fecha As String, ByVal rfcE As String, ByVal rfcR As String, Optional ByVal estatusLN As String = "1") As String
        Dim uuid = Guid.NewGuid().ToString().ToUpper()
        Return Consulta("sp_othCfd", "@opcion", "insCfd", "@cfdSerie", serie, "@cfdFolio", folio, "@cfdFecha", fecha, "@cfdTotal", "116.00", "@cfdMetodoPago", "PUE",
                        "@cfdEmisorRfc", rfcE, "@cfdEmisorNombre", "EMISOR " & rfcE, "@cfdReceptorRfc", rfcR, "@cfdReceptorNombre", "RECEPTOR " & rfcR, "@cfdUUID", uuid,
                        "@cfdFechaTimbrado", fecha, "@cfdNoCertificado", "30001000000400000001", "@cfdSello", "c2VsbG8=", "@cfdNoCertificadoSat", "30001000000400000002",
                        "@sesatDetalle", "c2Vsbw==", "@coDetalle", "||1.1|" & uuid & "||", "@xmlDoc", Cfdi(serie, folio, fecha, rfcE, rfcR, uuid), "@cfdVersion", "3.3",
                        "@cfdEstatusId", "1", "@cfdEstatusLN", estatusLN, "@usrUsuario", "pruebas").Rows(0)(0).ToString()
    End Function

    Public Shared Function Consulta(ByVal procedimiento As String, ByVal ParamArray pares() As String) As DataTable
        Dim dt As New DataTable
        Using con As New SqlConnection(Cadena), cmd As New SqlCommand(procedimiento, con) With {.CommandType = CommandType.StoredProcedure}
            For i = 0 To pares.Length - 1 Step 2
                cmd.Parameters.AddWithValue(pares(i), pares(i + 1))
            Next
            Call New SqlDataAdapter(cmd).Fill(dt)
        End Using
        Return dt
    End Function

    ' Deja la linea en el registro de stubs/Services si no esta (otras pruebas escriben los mismos archivos)
    Public Shared Sub Registro(ByVal archivo As String, ByVal linea As String)
        Dim ruta = Path.Combine(Registros, archivo)
        If Not File.Exists(ruta) OrElse Not File.ReadAllLines(ruta).Contains(linea) Then File.AppendAllText(ruta, linea & vbLf)
    End Sub

    ' Credenciales del sitio (Web.config UsuarioApi/ContrasenaApi) y un RFC con su estatus en la lista negra
    Public Shared Sub ListaNegra(ByVal rfc As String, ByVal estatus As String)
        Registro("listanegra-usuarios.txt", "recepcion|recepcion")
        Registro("listanegra-rfcs.txt", rfc & "|" & estatus & "|CONTRIBUYENTE " & rfc & "|2019-01-10|2019-01-15")
    End Sub

    ' El correo recibido para la direccion dada (correo.log del receptor de correo)
    Public Shared Function Correo(ByVal para As String) As String
        For intento = 1 To 50
            Dim log = File.ReadAllText(CorreoLog)
            Dim i = log.IndexOf("To: " & para)
            Dim fin = If(i < 0, -1, log.IndexOf("END MESSAGE", i))
            If fin > 0 Then Return log.Substring(i, fin - i)
            Threading.Thread.Sleep(100)
        Next
        Throw New Xunit.Sdk.XunitException("No llego correo para " & para)
    End Function

    Public Shared Function Bytes(ByVal r As HttpResponseMessage) As String
        Assert.Equal(HttpStatusCode.OK, r.StatusCode)
        Return Encoding.GetEncoding("iso-8859-1").GetString(r.Content.ReadAsByteArrayAsync().Result)
    End Function
End Class
