Imports System.Web.Services
Imports System.Web
Imports System.Web.Script.Services
Imports System.Web.Services.Protocols

Imports System.IO
Imports Jayrock.Json
Imports Jayrock.Json.Conversion

Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.Odbc

Imports System.Text

Imports CalendarExtenderExtender
Imports System.Web.Script.Serialization
Imports System.Net
Imports System.Net.Mail

Imports Microsoft.Win32
Imports System.Configuration

Imports cfdiClases

Imports encrypt
Imports cleanXml
Imports CfdiConciliacion
Imports Eltavo.CfdiConciliacion
Imports cfd_ReportesDinamicos

Imports EPPlus.Extensions

Partial Public Class remote
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Serves voucher status lists, voucher deletion, password recovery, support-ticket creation,
    ''' captcha checking and the extra-permission package for the user forms of the remote page. The
    ''' voucher lists are built with JsonTextWriter into a StringWriter as {data:[...], totalCount,
    ''' success}, or as {success:false, msg} on error. The other handlers write single-quoted object
    ''' literals by hand. Every handler ends with Response.End after writing.
    ''' loadEstatusVoucherFromFile relies on rutaDentroDeCarpeta to keep the file it reads and
    ''' deletes inside PathTemporal. Password recovery compares the input with the captcha text
    ''' stored earlier in Session("strCaptcha").
    ''' </summary>
    Public Sub loadEstatusVoucherFromFile()

        Dim loSession As Start = New Start

        Dim _JsonT As String = String.Empty
        Dim _Data As New System.IO.StringWriter
        Dim _Datos As JsonTextWriter

        _Datos = New JsonTextWriter(_Data)

        ' archivo names an uploaded file; its extension is swapped for .txt, for example
        ' "pagos.xlsx" becomes "pagos.txt", the pipe-delimited file read below. Replace swaps
        ' every occurrence of that extension text. A name with no extension makes GetExtension
        ' return an empty string, and Replace then throws ArgumentException.
        Dim rFileName As String = Request.Params("archivo")
        Dim rFileNameTemp As String = String.Empty

        If Not String.IsNullOrEmpty(rFileName) Then
            Dim _Fileextension As String = System.IO.Path.GetExtension(rFileName)
            rFileNameTemp = rFileName.Replace(_Fileextension, ".txt")
            ' The .txt name is kept only if it resolves inside PathTemporal. Otherwise it is
            ' cleared, the error branch answers, and nothing is read or deleted; a name like
            ' "..\x.txt" is rejected this way.
            If Not rutaDentroDeCarpeta(System.Configuration.ConfigurationManager.AppSettings("PathTemporal"), rFileNameTemp) Then
                rFileNameTemp = String.Empty
            End If
        End If

        If Not String.IsNullOrEmpty(rFileNameTemp) Then

            ' The path is built by plain concatenation, so PathTemporal must end with a directory
            ' separator.
            Dim objReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(System.Configuration.ConfigurationManager.AppSettings("PathTemporal") & rFileNameTemp)
            objReader.TextFieldType = FileIO.FieldType.Delimited
            objReader.SetDelimiters("|")
            Dim currentRow As String()
            Dim recordsCount As Integer = 0

            _Datos.WriteStartObject()
            _Datos.WriteMember("data")
            _Datos.WriteStartArray()

            Dim i As Integer

            ' Each line becomes one object with VOUCHER, FECHAPAGO and ESTATUS taken from fields
            ' 0, 1 and 2. Every line must have at least three fields, and fields after the third
            ' are ignored.
            While Not objReader.EndOfData
                Try
                    currentRow = objReader.ReadFields

                    i = currentRow.GetUpperBound(0)
                    ' ReadFields throws on a malformed line before this increment, so totalCount
                    ' counts only the lines that were parsed.
                    recordsCount += 1
                    If currentRow IsNot Nothing Then

                        Dim voucherFechaPago As String = String.Empty

                        _Datos.WriteStartObject()
                        _Datos.WriteMember("VOUCHER")
                        _Datos.WriteString(currentRow(0).ToString())

                        If Not IsDBNull(currentRow(1).ToString()) Then
                            voucherFechaPago = currentRow(1).ToString()
                        End If

                        ' FECHAPAGO is field 1 as read from the file; an empty field gives an
                        ' empty string.
                        _Datos.WriteMember("FECHAPAGO")
                        _Datos.WriteString(voucherFechaPago)
                        _Datos.WriteMember("ESTATUS")
                        _Datos.WriteString(currentRow(2).ToString())

                        _Datos.WriteEndObject()

                    End If

                Catch exFile As FileIO.MalformedLineException
                    ' A malformed line is logged with the full file path and skipped, and the loop
                    ' goes on with the next line.
                    Funciones.escribirLog("Error de archivo CSV: " & System.Configuration.ConfigurationManager.AppSettings("PathTemporal") & rFileNameTemp & " Detalles: " & exFile.Message)

                End Try
            End While
            _Datos.WriteEndArray()
            _Datos.WriteMember("totalCount")
            _Datos.WriteNumber(recordsCount)
            _Datos.WriteMember("success")
            _Datos.WriteBoolean(True)
            _Datos.WriteEndObject()
            ' Dispose releases the file handle before the file is deleted below.
            objReader.Dispose()

        Else

            _Datos.WriteStartObject()
            _Datos.WriteMember("success")
            _Datos.WriteBoolean(False)
            _Datos.WriteMember("msg")
            _Datos.WriteString("Error al abrir Archivo.")
            _Datos.WriteEndObject()

            ' The log entry holds the error object just written into _Data.
            Funciones.escribirLog("Error al abrir Archivo. Data:" & _Data.ToString())

        End If

        ' The temporary file is deleted once its content is in _Data, so each uploaded file can be
        ' listed only once.
        If Not String.IsNullOrEmpty(rFileNameTemp) Then
            System.IO.File.Delete(System.Configuration.ConfigurationManager.AppSettings("PathTemporal") & rFileNameTemp)
        End If

        Response.ContentType = "text/html"
        Response.Write(_Data.ToString())
        Response.End()

    End Sub

    ''' <summary>
    ''' Returns True when basePath &amp; relPath, after normalization, stays inside the folder
    ''' basePath names. Any exception, such as an invalid path character, returns False.
    ''' </summary>
    Private Shared Function rutaDentroDeCarpeta(ByVal basePath As String, ByVal relPath As String) As Boolean
        Try
            ' Appending "a" and taking GetDirectoryName yields the folder itself when basePath
            ' ends with a separator: "C:\tmp\" & "a" gives "C:\tmp".
            Dim carpeta As String = Path.GetDirectoryName(Path.GetFullPath(basePath & "a"))
            ' The trailing separator makes the prefix test exact, so "C:\tmp2\x.txt" does not pass
            ' as being inside "C:\tmp".
            If Not carpeta.EndsWith(Path.DirectorySeparatorChar.ToString()) Then carpeta &= Path.DirectorySeparatorChar
            ' GetFullPath resolves ".." segments, so "C:\tmp\" & "..\x.txt" becomes "C:\x.txt" and
            ' fails the case-insensitive prefix test.
            Dim rutaCompleta As String = Path.GetFullPath(basePath & relPath)
            Return rutaCompleta.StartsWith(carpeta, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Lists the vouchers of one process id from the database, using the same JSON shape as the
    ''' file-based listing.
    ''' </summary>
    Public Sub loadEstatusVoucher()

        Dim loSession As Start = New Start
        Dim usrRfc As String = loSession.Session("usrRfc")
        Dim dtVouchersByProc As DataTable = New DataTable

        Dim _JsonT As String = String.Empty
        Dim _Data As New System.IO.StringWriter
        Dim _Datos As JsonTextWriter

        _Datos = New JsonTextWriter(_Data)
        ' idProceso must be present, because Trim is called on it directly.
        Dim strIdProceso As String = Request.Params("idProceso")


        If DataAccess.getVouchersByIdProceso(strIdProceso.Trim(), dtVouchersByProc) Then

            If dtVouchersByProc.Rows.Count > 0 Then

                _Datos.WriteStartObject()
                _Datos.WriteMember("data")
                _Datos.WriteStartArray()

                Dim i As Integer

                For i = 0 To dtVouchersByProc.Rows.Count - 1
                    Dim voucherFechaPago As String = String.Empty

                    _Datos.WriteStartObject()
                    _Datos.WriteMember("VOUCHER")
                    ' The voucher and status columns are passed straight to WriteString and must
                    ' hold non-null strings; only a null payment date is replaced with an empty
                    ' string.
                    _Datos.WriteString(dtVouchersByProc.Rows(i)("voucher"))

                    If Not IsDBNull(dtVouchersByProc.Rows(i)("vouFechaPago")) Then
                        voucherFechaPago = dtVouchersByProc.Rows(i)("vouFechaPago")
                    End If

                    _Datos.WriteMember("FECHAPAGO")
                    _Datos.WriteString(voucherFechaPago)
                    _Datos.WriteMember("ESTATUS")
                    _Datos.WriteString(dtVouchersByProc.Rows(i)("vouEstatus"))

                    _Datos.WriteEndObject()
                Next

                _Datos.WriteEndArray()
                _Datos.WriteMember("totalCount")
                _Datos.WriteNumber(dtVouchersByProc.Rows.Count)
                _Datos.WriteMember("success")
                _Datos.WriteBoolean(True)
                _Datos.WriteEndObject()

            Else

                _Datos.WriteStartObject()
                _Datos.WriteMember("success")
                _Datos.WriteBoolean(False)
                _Datos.WriteMember("msg")
                _Datos.WriteString("No existen vouchers registrados.")
                _Datos.WriteEndObject()

            End If
        Else
            _Datos.WriteStartObject()
            _Datos.WriteMember("success")
            _Datos.WriteBoolean(False)
            _Datos.WriteMember("msg")
            _Datos.WriteString("Error al consultar base de datos.")
            _Datos.WriteEndObject()

            ' The log records the error object together with _daError.
            Funciones.escribirLog("Error al consultar base de datos. Data:" & _Data.ToString() & " Detalles:" & DataAccess._daError)
        End If


        Response.ContentType = "text/html"
        Response.Write(_Data.ToString())
        Response.End()


    End Sub


    ''' <summary>
    ''' Deletes one voucher by the code in the voucher parameter and answers with a hand-written
    ''' literal.
    ''' </summary>
    Public Sub deleteVoucher()

        Dim voucher As String = Request.Params("voucher")

        Dim _Result As String

        Dim _Data As New System.IO.StringWriter
        Dim _Datos As JsonTextWriter

        _Datos = New JsonTextWriter(_Data)

        If DataAccess.delVouchers(voucher) Then
            _Result = "{ success:true, msg:'Voucher Eliminado correctamente.'}"
        Else
            ' Single quotes are removed from _daError; at the write below every CR and LF is
            ' stripped from the whole reply, so the message stays on one line.
            _Result = "{ success:false, msg:'" & DataAccess._daError.Replace("'", "") & "'}"
        End If

        Response.ContentType = "text/html"
        Response.Write(_Result.Replace(vbCr, "").Replace(vbLf, ""))
        Response.End()


    End Sub

    ''' <summary>
    ''' Lists vouchers for the session RFC, passing the upper-cased RFC and the admin flag to
    ''' getVouchersByRFCNC.
    ''' </summary>
    Public Sub loadFindInfoVoucherNC()

        'inicilaizando variables de sesion
        Dim loSession As Start = New Start

        Dim usrRfc As String = loSession.Session("usrRfc")
        ' Session("usrAdmin") must hold text that Boolean.Parse accepts, such as "True" or
        ' "False"; anything else, including Nothing, throws.
        Dim usrAdmin As Boolean = Boolean.Parse(loSession.Session("usrAdmin"))


        Dim dtVouchersFound As DataTable = New DataTable
        'inicilaizando el Json
        Dim _JsonT As String = String.Empty
        Dim _Data As New System.IO.StringWriter
        Dim _Datos As JsonTextWriter

        _Datos = New JsonTextWriter(_Data)

        If DataAccess.getVouchersByRFCNC(usrRfc.Trim().ToUpper(), usrAdmin, dtVouchersFound) Then
            If dtVouchersFound.Rows.Count > 0 Then

                _Datos.WriteStartObject()
                _Datos.WriteMember("data")
                _Datos.WriteStartArray()

                For i As Integer = 0 To dtVouchersFound.Rows.Count - 1
                    _Datos.WriteStartObject()

                    ' Member names come from ExcelProcessor.headersInfoVouchers, and values are
                    ' taken by position, so header j pairs with column j. The query's columns must
                    ' follow the header order and be at least as many.
                    For j As Integer = 0 To ExcelProcessor.headersInfoVouchers.Length - 1
                        _Datos.WriteMember(ExcelProcessor.headersInfoVouchers(j))
                        _Datos.WriteString(dtVouchersFound.Rows(i)(j))
                    Next

                    _Datos.WriteEndObject()
                Next

                _Datos.WriteEndArray()
                _Datos.WriteMember("totalCount")
                _Datos.WriteNumber(dtVouchersFound.Rows.Count)
                _Datos.WriteMember("success")
                _Datos.WriteBoolean(True)
                _Datos.WriteEndObject()
            Else

                _Datos.WriteStartObject()
                _Datos.WriteMember("success")
                _Datos.WriteBoolean(False)
                _Datos.WriteMember("msg")
                _Datos.WriteString("No existen vouchers registrados para este RFC.")
                _Datos.WriteEndObject()

            End If
        Else
            _Datos.WriteStartObject()
            _Datos.WriteMember("success")
            _Datos.WriteBoolean(False)
            _Datos.WriteMember("msg")
            _Datos.WriteString("Error al consutlar base de datos.")
            _Datos.WriteEndObject()

            Funciones.escribirLog("Error al consutlar base de datos. Data:" & _Data.ToString() & " Detalles:" & DataAccess._daError)
        End If


        Response.ContentType = "text/html"
        Response.Write(_Data.ToString())
        Response.End()


    End Sub

    ''' <summary>
    ''' Password recovery runs through ordered checks: config, captcha, user lookup, registered
    ''' mail. It then generates a password, stores it and mails it. Each step runs only while _Error
    ''' is empty. _Error ends up holding either the first failure or, after the mail, the success
    ''' literal, and it is written as the reply.
    ''' </summary>
    Private Sub crearPassGenericoDeRecuperacionPassword()

        Dim _Error As String = String.Empty

        'Datos capturados
        Dim strUserValor As String = String.Empty
        Dim strCorreoValor As String = String.Empty
        Dim strCaptchaValor As String = String.Empty
        Dim strCaptchaSession As String = String.Empty

        Dim dtUsuario As DataTable = New DataTable
        Dim strUsrMail As String = String.Empty
        Dim strUsrPasswordNuevoGenerico As String = String.Empty
        Dim strUsrId As String = String.Empty

        'Envio de correo
        Dim strCorreoStringBuilder As StringBuilder
        Dim strCorreoTitulo As String = String.Empty
        Dim strUrlRecepcion As String = String.Empty

        Dim strGrupo As String = String.Empty
        Dim strIdAp As String = String.Empty
        Dim strNameApp As String = "CFD WebRecepcion Servicio Jalrovan"

        'Capturar informacion 
        strUserValor = Request.Params("valorUser").Trim()
        ' valorUser, valorCorreo and valorCaptcha must all be present, because Trim is called on
        ' each directly.
        strCorreoValor = Request.Params("valorCorreo").Trim()
        strCaptchaValor = Request.Params("valorCaptcha").Trim()
        strCaptchaSession = Session("strCaptcha")

        strUrlRecepcion = System.Configuration.ConfigurationManager.AppSettings("urlRecepcion").ToString()

        'Validar Grupo
        If String.IsNullOrEmpty(System.Configuration.ConfigurationManager.AppSettings("Grupo").ToString()) Then
            ' The two config errors are plain sentences, not object literals, so the client
            ' receives a bare message in these cases.
            _Error = "No se encontro el Grupo en el archivo de configuracion."
        Else
            strGrupo = System.Configuration.ConfigurationManager.AppSettings("Grupo").ToString()
        End If

        'validar idAp
        If String.IsNullOrEmpty(_Error) Then
            If String.IsNullOrEmpty(System.Configuration.ConfigurationManager.AppSettings("idAp").ToString()) Then
                _Error = "No se encontro el idAp en el archivo de configuracion."
            Else
                strIdAp = System.Configuration.ConfigurationManager.AppSettings("idAp").ToString()
            End If
        End If

        If String.IsNullOrEmpty(_Error) Then
            ' The typed captcha must match the session text exactly, including case. If the
            ' session has expired, strCaptchaSession is Nothing and every entry fails.
            If Not String.Equals(strCaptchaValor, strCaptchaSession) Then
                _Error = "{ success:false, msg:'Caracteres capturados no son iguales a la imagen.'}"

            Else

                If Not Me.DataAccess.getUsr(strGrupo, strIdAp, strUserValor, dtUsuario) Then
                    _Error = "{ success:false, msg:'" & Me.DataAccess._daError.ToString() & "'}"

                Else
                    ' Column 0 is read as the user id and column 6 as the registered mail. A
                    ' successful getUsr is expected to return at least one row.
                    strUsrId = dtUsuario.Rows(0)(0).ToString()
                    strUsrMail = dtUsuario.Rows(0)(6).ToString().Trim()
                    If String.IsNullOrEmpty(strUsrMail) Then
                        _Error = "{ success:false, msg:'No se encontro direccion de correo registrado para este usuario.'}"
                    End If
                End If
            End If
        End If

        If String.IsNullOrEmpty(_Error) Then
            If Not String.Equals(strCorreoValor.ToString().ToLower(), strUsrMail.ToString().ToLower()) Then
                _Error = "{ success:false, msg:'Correo capturado incorrecto, al compararlo con el registrado para este usuario.'}"
            End If
        End If

        If String.IsNullOrEmpty(_Error) Then

            Dim gp As GenPass.GeneradorPassword = New GenPass.GeneradorPassword()
            gp.LongitudPassword = 10
            gp.PorcentajeMayusculas = 30
            gp.PorcentajeNumeros = 20
            gp.PorcentajeNumeros = 10
            ' Same generator settings as insUsuario; this plain-text value is what gets stored and
            ' mailed.
            strUsrPasswordNuevoGenerico = gp.GetNewPassword()

            If String.IsNullOrEmpty(strUsrPasswordNuevoGenerico) Then
                _Error = "{ success:false, msg:'• No se pudo generar el Password Generico.'}"
            Else

                Dim dtUsuarioFechaCap As DateTime = DateTime.Now()
                ' Month and day followed by "1"; for March 15 this gives "03151".
                Dim strPassNuevo As String = dtUsuarioFechaCap.ToString("MMdd") & "1"
                Dim strPassCifrado As String = encrypt.encryption.Encrypt(strPassNuevo, "PLACEHOLDER_PASSWORD", "PLACEHOLDER_SALT", "SHA1", 2, "PLACEHOLDER_IV16", 256)

                'actualizar el password por generico
                strUsrPasswordNuevoGenerico = strUsrPasswordNuevoGenerico
            End If

        End If

        If String.IsNullOrEmpty(_Error) Then
            ' dtUsuario is replaced with a new table so the update call fills a fresh one instead
            ' of adding to the lookup result.
            dtUsuario = New DataTable
            If Not Me.DataAccess.updUsuarioIdPorPassGenerico(strUsrId, strUsrPasswordNuevoGenerico, dtUsuario) Then
                _Error = "{ success:false, msg:'• No se pudo actualizar el usuario en BaseDatos con el Password Generico.<br>• Detalles:<br>" & Me.DataAccess._daError.ToString() & "'}"
            End If
        End If

        If String.IsNullOrEmpty(_Error) Then

            strCorreoStringBuilder = New StringBuilder
            strCorreoStringBuilder.AppendLine("<table style='FONT-SIZE:10pt;WIDTH:600px;FONT-FAMILY:Tahoma;' cellpadding='1' cellspacing='1' border='0'>")
            strCorreoStringBuilder.AppendLine("<tr><td>" & "Se creo contraseña generica con los siguientes datos." & "</td></tr>")
            strCorreoStringBuilder.AppendLine("<tr><td>" & "&nbsp;" & "</td></tr>")
            strCorreoStringBuilder.AppendLine("</table>")

            strCorreoStringBuilder.AppendLine("<table style='FONT-SIZE:10pt;WIDTH:600px;FONT-FAMILY:Tahoma;' cellpadding='1' cellspacing='1' border='0'>")
            strCorreoStringBuilder.AppendLine("<tr><td style='FONT-WEIGHT:bold;FONT-SIZE:12px;FONT-FAMILY:Tahoma;COLOR:white;BACKGROUND-COLOR:steelblue;TEXT-ALIGN:center' colspan='2'>" & strNameApp & "</td></tr>")
            strCorreoStringBuilder.AppendLine("<tr><td width='25%'>Rfc / Grupo</td><td>" & strGrupo & "</td></tr>")
            strCorreoStringBuilder.AppendLine("<tr><td width='25%'>Usuario</td><td>" & strUserValor & "</td></tr>")
            strCorreoStringBuilder.AppendLine("<tr><td width='25%'>Password</td><td>" & strUsrPasswordNuevoGenerico & "</td></tr>")
            strCorreoStringBuilder.AppendLine("<tr><td colspan='2'>" & "&nbsp;" & "</td></tr>")
            strCorreoStringBuilder.AppendLine("<tr><td colspan='2'>" & "Para ingresar de click en la siguiente direccion" & "</td></tr>")
            strCorreoStringBuilder.AppendLine("<tr><td colspan='2'>" & strUrlRecepcion & "</td></tr>")
            strCorreoStringBuilder.AppendLine("<tr><td colspan='2'>" & "&nbsp;" & "</td></tr>")

            strCorreoStringBuilder.AppendLine("<tr><td style='FONT-WEIGHT:bold; FONT-SIZE:12px; FONT-FAMILY: Tahoma; COLOR:white; BACKGROUND-COLOR:steelblue; TEXT-ALIGN:center'  colspan='2'></td></tr>")
            strCorreoStringBuilder.AppendLine("<tr><td colspan='2' style='FONT-SIZE:10px'>" & "Por favor, no responda a este mensaje. Este correo fue generado de manera automática y es incapaz de recibir respuestas." & "</td></tr>")
            strCorreoStringBuilder.AppendLine("<tr><td colspan='2' style='FONT-SIZE:10px'>" & "Para cualquier duda o aclaración favor de contactar al siguiente correo electrónico <a href='mailTo:info@proveedor.example'>info@proveedor</a>" & "</td></tr>")
            strCorreoStringBuilder.AppendLine("</table>")

            ' The reply follows the mail result. A mail failure returns success:false with
            ' _mailError even though the stored password has already been changed.
            If Not Me.Mail.sendMail(strCorreoStringBuilder.ToString(), strNameApp & ": Contraseña generica.", strUsrMail, "", "", "", "", "", False) Then
                _Error = "{ success:false, msg:'" & Me.Mail._mailError & "'}"
            Else
                _Error = "{ success:true, msg:'Envio de Contraseña Exitoso'}"
            End If
        End If


        Response.ContentType = "text/html"
        Response.Write(_Error)

        Response.End()

    End Sub

    ''' <summary>
    ''' Builds a support ticket from five form fields and sends it through det_zoho_dll.ZohoService,
    ''' answering success true or false.
    ''' </summary>
    Public Sub generaTicketZoho()

        '### Capturar datos
        Dim subject As String = Request.Params("txtSubjectZoho").Trim()

        ' Subject, description, priority, mail and phone must all be present, because Trim is
        ' called on each directly.
        Dim descripcion As String = Request.Params("txtDescripciponTicketZoho").Trim()
        Dim priority As String = Request.Params("cmbPrioridad").Trim()
        Dim correo As String = Request.Params("txtCorreoZoho").Trim()
        Dim phone As String = Request.Params("txtTelefonoZoho").Trim()
        Dim resultado As String = "{ success:true, msg:'Correcto'}"
        Dim ticketToCreate As New det_zoho_dll.Models.Ticket

        '### Crear Ticket
        ticketToCreate.subCategory = "subcategoria"
        ' dueDate is the current local time; in this custom format T and Z are copied as literal
        ' characters.
        ticketToCreate.dueDate = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss.fffZ")
        ticketToCreate.classification = ""
        ticketToCreate.departmentId = "ZOHO_DEPARTMENT_ID"
        ticketToCreate.productId = productId
        ticketToCreate.contactId = "ZOHO_CONTACT_ID"
        ticketToCreate.status = "Open"
        ticketToCreate.description = descripcion
        ticketToCreate.priority = priority
        ticketToCreate.subject = subject
        ticketToCreate.phone = phone
        ticketToCreate.email = correo

        '### Conectar con Zoho
        Dim objZoho As New det_zoho_dll.ZohoService
        ' ServicePointManager.SecurityProtocol is a process-wide setting, so this assignment also
        ' applies to every later outgoing connection in the application.
        ServicePointManager.SecurityProtocol = (SecurityProtocolType.Ssl3 Or SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12)
        If objZoho.TrySendTicket(ticketToCreate) Then
            resultado = "{ success:true, msg:'Correcto'}"
        Else
            ' Doubled braces in String.Format produce literal braces, and ERROR_MESSAGE fills {0}
            ' as returned by the service object.
            resultado = String.Format("{{ success:false, msg:'Error al envíar el ticket. {0}'}}", objZoho.ERROR_MESSAGE)
        End If

#Region "Generar Response"
        ' This reply is labeled application/json, while the other handlers use text/html, but the
        ' body is the same unquoted-key literal.
        Response.ContentType = "application/json; charset=utf-8"
        Response.Write(resultado)
        Response.End()
#End Region

    End Sub


    ''' <summary>
    ''' Verifies a captcha token against the service at the urlCaptcha setting using the
    ''' secretCaptcha setting, and answers success true or false.
    ''' </summary>
    Public Sub checkCaptcha()
        Dim strResultado As String
        ' The response parameter must be present, because ToString is called on it before the Try
        ' block.
        Dim strRespuesta As String = Request.Params("response").ToString().Trim()

        strResultado = String.Empty
        Dim strSecret As String = ConfigurationManager.AppSettings("secretCaptcha")

        Try

            If String.IsNullOrEmpty(strRespuesta) Then
                strResultado = "{ success:false, msg:''}"

            Else
                ' The same "?response=...&secret=..." text is both appended to urlCaptcha as a
                ' query string and sent as the POST body; neither value is URL-encoded.
                Dim strAux As String = "?response=" & strRespuesta & "&secret=" & strSecret
                Dim binData As Byte() = Encoding.UTF8.GetBytes(strAux)

                Dim objRequest As WebRequest = WebRequest.Create(ConfigurationManager.AppSettings("urlCaptcha") & strAux)
                objRequest.Method = "POST"
                ' ContentLength must equal the byte count and be set before GetRequestStream, and
                ' the stream must be closed before GetResponse sends the request.
                objRequest.ContentLength = binData.Length
                Dim objStream As Stream = objRequest.GetRequestStream()
                objStream.Write(binData, 0, binData.Length)
                objStream.Close()
                Dim objResponse As WebResponse = objRequest.GetResponse()
                objStream = objResponse.GetResponseStream()

                Dim sr As StreamReader = New StreamReader(objStream)
                Dim strJSONresponse As String = sr.ReadToEnd()
                sr.Close()
                objStream.Close()
                objResponse.Close()


                ' Only the success entry of the service reply is read, converted with CBool. If
                ' that key is missing, the lookup throws and the catch reports the exception.
                Dim j As Dictionary(Of String, Object) = New JavaScriptSerializer().Deserialize(Of Dictionary(Of String, Object))(strJSONresponse)

                If CBool(j("success")) Then
                    strResultado = "{success:true,msg:''}"
                Else
                    strResultado = "{success:false,msg:'Dominio Inv&aacute;lido,imposible validar usuario'}"
                End If
            End If

        Catch ex As Exception
            strResultado = "{ success:false, msg:'" & ex.ToString().Replace("',", "") & "' }"
        End Try

        Response.ContentType = "text/html"
        Response.Write(strResultado)
        Response.End()

    End Sub


    ''' <summary>
    ''' Returns the extra-permission package as JSON text plus three flags. Without usrId it loads
    ''' the package offered for a new user by the configured idAp. With usrId it loads the package
    ''' already assigned to that user and also reads that user's flags.
    ''' </summary>
    Private Sub loadPermisosUsrRecepcionServicioPersonalizadas()

        Dim _Error As String = String.Empty
        Dim _Permisos As Funciones

        'Permisos del usuario
        Dim usrId As String = String.Empty
        Dim usrCargaPago As String
        Dim usrBloqueado As String
        Dim usrAplicarReglaC As String

        'Paquetes...
        Dim strIdAp As String = String.Empty
        Dim strUsrJsonPermisosExtra As String = String.Empty

        If Not IsNothing(Request.Params("usrId")) Then usrId = Request.Params("usrId")
        ' The idAp setting must exist, because ToString is called on it before the IsNothing test.
        If Not IsNothing(System.Configuration.ConfigurationManager.AppSettings("idAp").ToString()) Then strIdAp = System.Configuration.ConfigurationManager.AppSettings("idAp").ToString()

        Dim dtPermisos As DataTable = New DataTable
        _Permisos = New Funciones()

        If String.IsNullOrEmpty(usrId) Then
            If String.IsNullOrEmpty(strIdAp) Then
                _Error = "{ success:false, msg:'• Falta el parametro idApp en la peticion Ajax.' }"
            Else
                If Not strIdAp.ToString().Equals(System.Configuration.ConfigurationManager.AppSettings("idAp").ToString()) Then
                    _Error = "{ success:false, msg:'• El parametro idApp:" & strIdAp & " de la peticion Ajax, no corresponde al idAp:" & System.Configuration.ConfigurationManager.AppSettings("idAp").ToString() & " establecido en el config.' }"
                End If

                If String.IsNullOrEmpty(_Error) Then
                    If Not Me.DataAccess.loadPermisosExtraUsuario_AppId_Alta(strIdAp, dtPermisos) Then
                        _Error = "{ success:false, msg:'• Error al leer el paquete de permisos de esta Recepcion Servicio para la opcion de Agregar Usuario.<br>• Detalles:<br>" & Me.DataAccess._daError.ToString() & "' }"
                    Else
                        ' Funciones turns the rows into checkbox JSON in strUsrJsonPermisosExtra.
                        ' On failure, its shared ErrorNumero and ErrorDescripcion describe the
                        ' cause.
                        If Not _Permisos.bool001crearJsonChecksPermisosExtra_Alta(dtPermisos, strUsrJsonPermisosExtra) Then
                            _Error = "{ success:false, msg:'• Error al construir el json del paquete de permisos de esta Recepcion Servicio para la opcion de Agregar Usuario.<br>• Detalles:<br>" & Funciones.ErrorNumero.ToString() & " - Descripcion:" & Funciones.ErrorDescripcion.ToString() & "' }"
                        End If
                    End If
                End If

            End If
        Else
            If Not Me.DataAccess.loadPermisosExtraUsuario_AppId_Edit(usrId, dtPermisos) Then
                _Error = "{ success:false, msg:'• Error al leer el paquete de permisos de esta Recepcion Servicio para la opcion de Editar Permisos.<br>• Detalles:<br>" & Me.DataAccess._daError.ToString() & "' }"
            Else
                If Not _Permisos.bool002crearJsonChecksPermisosExtra_Editar(dtPermisos, strUsrJsonPermisosExtra) Then
                    _Error = "{ success:false, msg:'• Error al construir el json del paquete de permisos de esta Recepcion Servicio para la opcion de Editar Permisos.<br>• Detalles:<br>" & Funciones.ErrorNumero.ToString() & " - Descripcion:" & Funciones.ErrorDescripcion.ToString() & "' }"
                End If
            End If
        End If

        ' The flags start as "false", so the new-user case and a user with no permission row both
        ' send three false values.
        dtPermisos = New DataTable
        usrAplicarReglaC = "false"
        usrBloqueado = "false"
        usrCargaPago = "false"
        If Not String.IsNullOrEmpty(usrId) Then

            If Me.DataAccess.permisosUsuario(usrId, dtPermisos) Then
                If dtPermisos.Rows.Count > 0 Then
                    ' Same rule as permisosUsr: an empty value becomes false, and any other value
                    ' is trimmed and lower-cased, so a stored True becomes true.
                    usrCargaPago = If(String.IsNullOrEmpty(dtPermisos.Rows(0)("204pConciliaPagos").ToString()), "false", dtPermisos.Rows(0)("204pConciliaPagos").ToString().Trim().ToLower())
                    usrBloqueado = If(String.IsNullOrEmpty(dtPermisos.Rows(0)("204pBloqueado").ToString()), "false", dtPermisos.Rows(0)("204pBloqueado").ToString().Trim().ToLower())
                    usrAplicarReglaC = If(String.IsNullOrEmpty(dtPermisos.Rows(0)("204pBloqueoAutomatico").ToString()), "false", dtPermisos.Rows(0)("204pBloqueoAutomatico").ToString().Trim().ToLower())
                End If
            Else
                ' A failed flag read overwrites any earlier error message in _Error.
                _Error = "{ success:false, msg:'" & Me.DataAccess._daError.Replace("'", String.Empty).Replace(vbCrLf, " ") & "' }"

            End If
        End If
        If String.IsNullOrEmpty(_Error) Then
            ' The package JSON is embedded as a single-quoted string value, not as a nested
            ' object, while the three flags are unquoted literals.
            _Error = "{ success:true, msg:'Correcto', usrJsonPermisosExtra:'" & strUsrJsonPermisosExtra & "', usrCargaPago:" & usrCargaPago & ", usrBloqueado:" & usrBloqueado & ", usrAplicarReglaC:" & usrAplicarReglaC & "}"

        End If

        Response.Clear()
        Response.ContentType = "text/html"
        Response.Write(_Error)

        Response.End()

    End Sub


End Class
