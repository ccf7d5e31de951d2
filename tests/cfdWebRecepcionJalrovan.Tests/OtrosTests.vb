Imports System.IO
Imports System.Net.Http

''' <summary>
''' Graficas, logotipos, imagen de bienvenida, captcha y mesa de ayuda (stubs/Services).
''' </summary>
Public Class OtrosTests

    ' Un PNG de 1x1
    Private Shared ReadOnly Png As Byte() = Convert.FromBase64String("iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAADUlEQVR42mNk+M9QDwADhgGAWjR9awAAAABJRU5ErkJggg==")

    ''' <summary>
    ''' Maps each status label in a chart response to its voucher count. ToDictionary throws if a
    ''' status repeats, so each label must appear only once.
    ''' </summary>
    Private Shared Function Conteos(ByVal respuesta As String) As Dictionary(Of String, Integer)
        Return Navegador.Datos(respuesta).ToDictionary(Function(d) d("ESTATUS").ToString(), Function(d) CInt(d("CANTIDAD_COMPROBANTES")))
    End Function

    <Fact>
    Public Sub Graficas_Y_ReceptoresDeLasFacturas()
        Dim n = Navegador.Entrar()
        ' Facturas recibidas en un dia propio de la prueba, una valida y una no valida
        Dim dia = New Date(1990, 1, 1).AddDays(New Random().Next(3650)).ToString("yyyy/MM/dd")
        ' Takes a baseline for the test's own random day, between 1990 and about 2000. A status
        ' missing here counts as 0 below, so the first run on a day still expects exactly one
        ' more.
        Dim antes = Conteos(n.Remote("loadgraffiscales", "fechaI", dia, "fechaF", dia))
        ' f(0) is the cfdId used as the key below. The invoice created with estatus 2 is expected
        ' under "No Valido Fiscal", and the default one under "Pendiente de Pago".
        For Each f In {Navegador.Factura("G", "1", "20240105", 116D), Navegador.Factura("G", "2", "20240105", 116D, estatus:="2")}
            ' The reception date is stored without slashes, e.g. 1995/06/14 becomes 19950614,
            ' while the chart query takes the slashed form.
            Navegador.Sql("CfdRecepcion", "UPDATE recepcion_cfd SET cfdFechaRecepcion = @p0 WHERE cfdId = @p1", dia.Replace("/", ""), f(0))
        Next
        Dim despues = Conteos(n.Remote("loadgraffiscales", "fechaI", dia, "fechaF", dia))
        For Each e In {"Pendiente de Pago", "No Valido Fiscal"}
            Assert.Equal(If(antes.ContainsKey(e), antes(e), 0) + 1, despues(e))
        Next

        ' The comment text itself becomes the chart's label, so making it unique keeps today's
        ' count at exactly 1.
        Dim comentario = "Sin orden de compra " & Navegador.Unico()
        n.Remote("insComment", "cfdid", Navegador.Factura("G", "3", "20240105", 116D)(0), "comment", comentario)
        Dim hoy = Date.Now.ToString("yyyy/MM/dd")
        ' The commented invoice is received today, so today is used as both bounds of the range.
        Assert.Equal(1, Conteos(n.Remote("loadgrafComercial", "fechaI", hoy, "fechaF", hoy))(comentario))

        Dim rfcs = Navegador.Datos(n.Remote("loadCboRFC"))
        Assert.Contains("JAL010101AB1", rfcs.Select(Function(r) r("DESC").ToString()))
        ' IDs are positional: the n-th RFC in the list must carry ID n as text, counting from 0.
        Assert.Equal(Enumerable.Range(0, rfcs.Count).Select(Function(i) i.ToString()), rfcs.Select(Function(r) r("ID").ToString()))
    End Sub

    <Fact>
    Public Sub UploadLogo_Y_LoadLogotipos()
        Dim n = Navegador.Entrar()
        Dim rfc = "L" & Navegador.Unico()
        ' The same PNG bytes are rejected when sent as a .gif, so the check goes by name or type,
        ' not by content.
        Assert.Contains("no es un archivo valido", n.Subir("uploadLogo", "logo.gif", Png, "image/gif", "rfc", rfc))
        Assert.Contains("Archivo Almacenado Correctamente", n.Subir("uploadLogo", "logo.png", Png, "image/png", "rfc", rfc))
        ' A second upload for the same RFC replaces the first. There is still one row in
        ' loadLogotipos, and the stored name is the newer file.
        Assert.Contains("Archivo Almacenado Correctamente", n.Subir("uploadLogo", "nuevo.png", Png, "image/png", "rfc", rfc))
        Assert.Single(Navegador.Datos(n.Remote("loadLogotipos")).Where(Function(l) l("RFC").Equals(rfc)))
        Assert.Equal("nuevo.png", Navegador.Sql("CfdRecepcion", "SELECT fileNombre FROM recepcion_Logotipos WHERE fileRfcReceptor = @p0", rfc).Rows(0)(0))
        ' A new Navegador has no session, and then the list call answers with an empty body.
        Assert.Equal("", New Navegador().Remote("loadLogotipos"))
    End Sub

    <Fact>
    Public Sub UploadImgBienvenida_Y_LoadImgBienvenida()
        Dim n = Navegador.Entrar()
        Assert.Contains("extension incorrecta", n.Subir("uploadImgBienvenida", "b.bmp", Png, "image/bmp"))
        ' The exact text is compared, so the spacing and quotes of this reply are part of what the
        ' test fixes.
        Assert.Equal("{ success:true, msg:'Archivo Almacenado Correctamente'}", n.Subir("uploadImgBienvenida", "b.png", Png, "image/png"))
        ' The stored image comes back byte for byte, Base64-encoded in the "bytes" field.
        Assert.Equal(Convert.ToBase64String(Png), Navegador.Json(n.Remote("loadImgBienvenida"))("bytes"))
        ' Without a session the field is still present, but empty.
        Assert.Equal("", Navegador.Json(New Navegador().Remote("loadImgBienvenida"))("bytes"))
    End Sub

    <Fact>
    Public Sub CheckCaptcha_Y_GeneraTicketZoho_ContraStubsServices()
        Dim n As New Navegador
        ' Gets a token from the captcha stub. Posting it back through checkCaptcha must then
        ' validate against the same stub.
        Dim respuesta = New HttpClient().PostAsync(Navegador.Servicios & "recaptcha/api/emitir", New StringContent("")).Result.Content.ReadAsStringAsync().Result
        Assert.Equal("{success:true,msg:''}", n.Remote("checkCaptcha", "response", respuesta))
        ' A token the stub never issued fails validation. An empty one gives success:false with no
        ' message.
        Assert.Contains("imposible validar usuario", n.Remote("checkCaptcha", "response", "x"))
        Assert.Equal("{ success:false, msg:''}", n.Remote("checkCaptcha", "response", ""))

        Dim asunto = "No carga la factura " & Navegador.Unico()
        Assert.Equal("{ success:true, msg:'Correcto'}", n.Remote("generaTicketZoho", "txtSubjectZoho", asunto, "txtDescripciponTicketZoho", "Error al validar",
                                                               "cmbPrioridad", "High", "txtCorreoZoho", "cliente@localhost", "txtTelefonoZoho", "5555555555"))
        ' The help-desk stub writes each ticket as a JSON file in Navegador.Registros. The unique
        ' subject picks this run's ticket, and Single fails if none or several match.
        Dim ticket = Directory.GetFiles(Navegador.Registros, "zoho-ticket-*.json").Select(Function(a) File.ReadAllText(a)).Single(Function(t) t.Contains(asunto))
        Assert.Contains("""email"":""cliente@localhost""", ticket)
        Assert.Contains("""priority"":""High""", ticket)
        ' An empty subject and phone make the send fail, and the error comes back as the reply
        ' text.
        Assert.Contains("success:false, msg:'Error al envíar el ticket.", n.Remote("generaTicketZoho", "txtSubjectZoho", "", "txtDescripciponTicketZoho", "x",
                                                                                "cmbPrioridad", "Low", "txtCorreoZoho", "cliente@localhost", "txtTelefonoZoho", ""))
    End Sub

End Class
