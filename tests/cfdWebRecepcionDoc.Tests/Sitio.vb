Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports Xunit

' Un navegador del sitio 007 (127.0.0.1:8087, 007_cfdWebRecepcionDoc/start.sh) con su propia sesion, y los
' datos que preparan las pruebas: usuarios y receptores por remote.aspx, facturas por sp_othCfd como las
' guarda DataAccess.insCfd, y los registros de stubs/Services.
Public Class Sitio
    Inherits SesionHttp
    Public Const Base As String = "http://127.0.0.1:8087/src/"

    Public Sub New()
        MyBase.New(Base)
    End Sub

    Public Function Enviar(ByVal opcion As String, ByVal contenido As HttpContent) As String
        Return Texto(cliente.PostAsync("remote.aspx?opcion=" & opcion, contenido).Result)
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
        Return Sql("CfdRecepcionDoc", "EXEC sp_othCfd @opcion = 'insCfd', @cfdSerie = @p0, @cfdFolio = @p1, @cfdFecha = @p2, @cfdTotal = '116.00', @cfdMetodoPago = 'PUE', " &
                   "@cfdEmisorRfc = @p3, @cfdEmisorNombre = @p4, @cfdReceptorRfc = @p5, @cfdReceptorNombre = @p6, @cfdUUID = @p7, @cfdFechaTimbrado = @p2, " &
                   "@cfdNoCertificado = '30001000000400000001', @cfdSello = 'c2VsbG8=', @cfdNoCertificadoSat = '30001000000400000002', @sesatDetalle = 'c2Vsbw==', " &
                   "@coDetalle = @p8, @xmlDoc = @p9, @cfdVersion = '3.3', @cfdEstatusId = '1', @cfdEstatusLN = @p10, @usrUsuario = 'pruebas'",
                   serie, folio, fecha, rfcE, "EMISOR " & rfcE, rfcR, "RECEPTOR " & rfcR, uuid, "||1.1|" & uuid & "||", Cfdi(serie, folio, fecha, rfcE, rfcR, uuid), estatusLN).Rows(0)(0).ToString()
    End Function

    ' Deja la linea en el registro de stubs/Services si no esta (otras pruebas escriben los mismos archivos)
    Public Shared Sub Registro(ByVal archivo As String, ByVal linea As String)
        Dim ruta = Path.Combine(Registros, archivo)
        If Not File.Exists(ruta) OrElse Not File.ReadAllLines(ruta).Contains(linea) Then File.AppendAllText(ruta, linea & vbLf)
    End Sub

    ' Un RFC con su estatus en la lista negra (host/start-deps.sh deja las credenciales del sitio)
    Public Shared Sub ListaNegra(ByVal rfc As String, ByVal estatus As String)
        Registro("listanegra-rfcs.txt", rfc & "|" & estatus & "|CONTRIBUYENTE " & rfc & "|2019-01-10|2019-01-15")
    End Sub

    Public Shared Function Bytes(ByVal r As HttpResponseMessage) As String
        Assert.Equal(HttpStatusCode.OK, r.StatusCode)
        Return Encoding.GetEncoding("iso-8859-1").GetString(r.Content.ReadAsByteArrayAsync().Result)
    End Function
End Class
