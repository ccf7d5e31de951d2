Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Web.Script.Serialization
Imports OfficeOpenXml

''' <summary>
''' Un navegador del sitio 002 (SITE002_URL, o la direccion de start.sh) con su propia sesion, y lo que
''' las pruebas preparan fuera del sitio: usuarios y facturas en el sustituto de SQL Server y los
''' servicios de stubs/Services (SERVICES_URL).
''' </summary>
Public Class Navegador
    Inherits SesionHttp
    Public Shared ReadOnly Base As String = If(Environment.GetEnvironmentVariable("SITE002_URL"), "http://127.0.0.1:8082/src/")
    Public Shared ReadOnly Servicios As String = If(Environment.GetEnvironmentVariable("SERVICES_URL"), "http://127.0.0.1:18080/")
    Public Const Clave As String = "Clave123@"
    Public Const Rfc2 As String = "JAL010101AB1"

    Public Usuario As String

    Public Sub New()
        MyBase.New(Base)
    End Sub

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
