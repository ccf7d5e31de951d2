Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports Jayrock.Json
Imports Jayrock.Json.Conversion
Imports System.Web.Script.Services
Imports System.IO
Imports cleanXml
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Text
Imports SpreadsheetGear
Imports encrypt
Imports System.Web.HttpContext
Imports System.Configuration
Imports det_zoho_dll
Imports cfd
Imports cfdSat
Imports System.Xml.Serialization
Imports System.Xml.XPath
Imports System.Xml.Xsl
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.WebService
Imports Ionic.Zip
Imports System.Web.Script.Serialization
Imports System.Math
Imports dataBase.DataAccess
Imports dataBase.DataAccess.sqlConection
Imports MSCaptcha
Imports System.Drawing
Imports System.Net.Mime.MediaTypeNames
Imports System.Web.UI.Page
Imports GenPass

Partial Public Class remote
    Inherits System.Web.UI.Page

#Region "Objects"
#End Region
#Region "Methods"

#Region "JALROVAN"
#Region "Alta Usuario Jalrovan"
    ''' <summary>
    ''' Creates a user, or updates an existing user's permissions, from the pipe-separated
    ''' "valoresPermisosUsuarioRecepcionServicionPersonalizada" parameter and three boolean flags.
    ''' Each step runs only while respuesta is still empty, so the first failure skips every later
    ''' step and becomes the reply.
    ''' </summary>
    Private Sub insUpdUsuarioPermisosExtraRecepcionServicioPersonalizada()
        Dim respuesta As String = String.Empty
        ' A one-element array, so when the parameter is absent the length check below fails and a
        ' message is returned.
        Dim params() As String = New String(0) {}
        Dim nuevoUsuario As Boolean = False
        Dim usuarioId As String = String.Empty
        Dim usuarioPassword As String = String.Empty

        Dim tmpQuery As String = String.Empty
        Dim dTemp As New DataTable
        Dim tmpCadena As String = String.Empty
        Dim sHTML As New System.Text.StringBuilder
        Dim appId As String = String.Empty
        Dim URL As String = String.Empty
        Dim bdId As String = String.Empty
        Dim grupo As String = String.Empty
        Dim email As String = String.Empty
        Dim Asunto As String = String.Empty

        Dim permisos As String = String.Empty
        Dim tmpUsrCargaPago As String
        Dim tmpUsuarioBloqueado As String
        Dim tmpAplicaReglasComerciales As String

        ' The three flags must be present, since ToString is called on them directly. Only "false"
        ' (any case, trimmed) maps to "0"; any other value, such as "true" or "on", maps to "1".
        tmpUsrCargaPago = If(Request.Params("usrCargaPago").ToString.Trim.ToLower = "false", "0", "1")
        tmpUsuarioBloqueado = If(Request.Params("usrBloqueado").ToString.Trim.ToLower = "false", "0", "1")
        tmpAplicaReglasComerciales = If(Request.Params("usrAplicarReglaC").ToString.Trim.ToLower = "false", "0", "1")

        If Not IsNothing(Request.Params("valoresPermisosUsuarioRecepcionServicionPersonalizada")) Then
            permisos = Request.Params("valoresPermisosUsuarioRecepcionServicionPersonalizada")
            params = permisos.Split("|"c)
        End If
        ' At least nine fields are required. Index 0 is the operation, 1 is the user name shown in
        ' the mail, 5 to 7 are passed to sendMail, and 8 becomes tmpCadena.
        If params.Length < 9 Then
            respuesta = "{ success:false, msg:'• No se encontraron datos de usuario por procesar.'}"
        End If

        If String.IsNullOrEmpty(respuesta) Then
            tmpCadena = params(8).ToString()
        End If

        If String.IsNullOrEmpty(respuesta) Then
            ' "1" creates a user and "2" updates one; any other value stops processing with an
            ' error reply.
            If params(0).ToString.Equals("1") Then
                nuevoUsuario = True
            ElseIf params(0).ToString.Equals("2") Then
                nuevoUsuario = False
            Else
                respuesta = "{ success:false, msg:'• No se identifico el tipo de operacion a realizar.'}"
            End If
        End If
        If String.IsNullOrEmpty(respuesta) Then
            If nuevoUsuario Then
                ' A 10-character password is generated only for new users. An empty result is
                ' treated as failure.
                Dim MyPass As New GenPass.GeneradorPassword()
                MyPass.LongitudPassword = 10
                MyPass.PorcentajeMayusculas = 30
                MyPass.PorcentajeNumeros = 20
                MyPass.PorcentajeNumeros = 10
                usuarioPassword = MyPass.GetNewPassword()
                If String.IsNullOrEmpty(usuarioPassword) Then
                    respuesta = "{ success:false, msg:'• No se pudo generar el Password Generico.'}"
                End If
            End If
        End If

        If String.IsNullOrEmpty(respuesta) Then
            If nuevoUsuario Then
                ' These settings and Session("idLic") are needed only for creation. They feed the
                ' insert call and the notification mail.
                appId = ConfigurationManager.AppSettings("idAp").ToString
                URL = ConfigurationManager.AppSettings("urlRecepcion").ToString
                bdId = CStr(Session("idLic"))
                grupo = ConfigurationManager.AppSettings("Grupo").ToString
                Asunto = "CFD WebRecepcion Servicio Jalrovan"
                ' The mail body is built before the user is inserted. It contains params(1) as the
                ' user name and the generated password in plain text.
                sHTML.AppendLine("<table style='FONT-SIZE:10pt;WIDTH:600px;FONT-FAMILY:Tahoma;' cellpadding='1' cellspacing='1' border='0'>")
                sHTML.AppendLine("<tr><td>Se ha registrado un Nuevo Usuario en el Sistema</td></tr>")
                sHTML.AppendLine("<tr><td>&nbsp;</td></tr>")
                sHTML.AppendLine("</table>")
                sHTML.AppendLine("<table style='FONT-SIZE:10pt;WIDTH:600px;FONT-FAMILY:Tahoma;' cellpadding='1' cellspacing='1' border='0'>")
                sHTML.AppendLine("<tr><td style='FONT-WEIGHT:bold;FONT-SIZE:12px;FONT-FAMILY:Tahoma;COLOR:white;BACKGROUND-COLOR:steelblue;TEXT-ALIGN:center' colspan='2'>" + Asunto + "</td></tr>")
                sHTML.AppendLine("<tr><td width='25%'>" + "Rfc / Grupo" + "</td><td>" + grupo + "</td></tr>")
                sHTML.AppendLine("<tr><td width='25%'>" + "Usuario" + "</td><td>" + params(1) + "</td></tr>")
                sHTML.AppendLine("<tr><td width='25%'>" + "Password" + "</td><td>" + usuarioPassword + "</td></tr>")
                sHTML.AppendLine("<tr><td colspan='2'>&nbsp;</td></tr>")
                sHTML.AppendLine("<tr><td colspan='2'>" + "Para ingresar de click en la siguiente direccion" + "</td></tr>")
                sHTML.AppendLine("<tr><td colspan='2'>" + URL + "</td></tr>")
                sHTML.AppendLine("<tr><td colspan='2'>&nbsp;</td></tr>")
                sHTML.AppendLine("<tr><td style='FONT-WEIGHT:bold; FONT-SIZE:12px; FONT-FAMILY: Tahoma; COLOR:white; BACKGROUND-COLOR:steelblue; TEXT-ALIGN:center'  colspan='2'></td></tr>")
                sHTML.AppendLine("<tr><td colspan='2' style='FONT-SIZE:10px'>" + "Por favor, no responda a este mensaje. Este correo fue generado de manera automática y es incapaz de recibir respuestas." + "</td></tr>")
                sHTML.AppendLine("<tr><td colspan='2' style='FONT-SIZE:10px'>" + "Para cualquier duda o aclaración favor de contactar al siguiente correo electrónico <a href='mailTo:info@eltavo.com'>info@eltavo</a>" + "</td></tr>")
                sHTML.AppendLine("</table>")

            End If
        End If

        If String.IsNullOrEmpty(respuesta) Then
            If nuevoUsuario Then
                '--Crear Usuario
                If Not Me.DataAccess.insUsuarioRecepcionServicioPersonalizada(bdId, appId, tmpCadena, params, usuarioPassword, usuarioId) Then
                    respuesta = "{ success:false, msg:'• Error al crear el nuevo usuario.<br>• Detalles:<br>" & Me.DataAccess._daError.ToString & "'}"
                Else
                    '-- Guarda los Permisos de Recepcion.
                    If Not Me.DataAccess.insPermisoRecepcion(usuarioId, tmpUsuarioBloqueado, tmpAplicaReglasComerciales, tmpUsrCargaPago) Then
                        respuesta = "{ success:false, msg:'• Error al guardar permisos del nuevo usuario.<br>• Detalles:<br>" & Me.DataAccess._daError.ToString & "'}"
                    Else
                        '-- Envia Notificacion de Alta
                        If Not Me.Mail.sendMail(sHTML.ToString, "Alta Usuario en Aplicacion : " + Asunto, params(5).ToString, params(6).ToString, params(7).ToString, "", "", "", False) Then
                            respuesta = "{ success:true, msg:'• Usuario creado correctamente con el id: " & usuarioId & ".<br>• No se envio el correo al usuario.'}"
                        Else
                            respuesta = "{ success:true, msg:'• Usuario creado correctamente con el id: " & usuarioId & ".<br>• Se envio Correo de notificacion al usuario.'}"
                        End If
                    End If
                End If
            Else
                'Ubdate Permisos
                If Not Me.DataAccess.updPermisosUsuarioRecepcionServicioPersonalizada(params) Then
                    respuesta = "{ success:false, msg:'• Error al actualizar los permisos del usuario.<br>• Detalles:<br>" & Me.DataAccess._daError.ToString & "'}"
                Else
                    Dim usuarioId1 As String = params(params.Length - 1).ToString()
                    If Not Me.DataAccess.updPermisoRecepcion(usuarioId1, tmpUsuarioBloqueado, tmpAplicaReglasComerciales, tmpUsrCargaPago) Then
                        respuesta = "{ success:false, msg:'• Error al actualizar los permisos recepcipon del usuario.<br>• Detalles:<br>" & Me.DataAccess._daError.ToString & "'}"
                    Else
                        respuesta = "{ success:true, msg:'• Permisos de Usuario actualizados correctamente.'}"
                    End If
                End If
            End If
        End If

        ' Clear discards anything already buffered, so the body is only the respuesta string.
        Response.Clear()
        Response.ContentType = "text/html"
        Response.Write(respuesta)
        Response.End()

    End Sub
#End Region

#Region "Estatus Comprobantes de Complemento de Pago NC JALROVAN"
#Region "Aceptado Comercial"
    ''' <summary>
    ''' Sets status "4" on each comprobante id in param1, with ids separated by "&amp;". On the
    ''' first failed update, Response.End ends the request with the error. Ids already updated stay
    ''' updated, and the success message is not written.
    ''' </summary>
    Public Sub aceptadoComercial()
        Dim cadena As String() = Split(Request.Params("param1").ToString, "&")
        Dim msg As String = String.Empty

        For index = 0 To cadena.Length - 1
            If Not Me.DataAccess.updEstatusComprobante("4", cadena(index)) Then
                msg = "{ success:false, msg:'" + HttpUtility.JavaScriptStringEncode(Me.DataAccess._daError) + "' }"
                Response.ContentType = "text/html"
                Response.Write(msg)
                Response.End()
            End If
        Next
        msg = "{ success:true, msg:'Comprobantes actualizados correctamente' }"
        Response.ContentType = "text/html"
        Response.Write(msg)
        Response.End()
    End Sub
#End Region
#Region "Pagado"
    ''' <summary>
    ''' Records the payment date in param2 on each comprobante id in param1, with ids separated by
    ''' "&amp;". It stops at the first failure, as aceptadoComercial does.
    ''' </summary>
    Public Sub Pagado()
        Dim cadena As String() = Split(Request.Params("param1").ToString, "&")
        ' param2 is parsed with the server culture. With a four-digit year, the "yyyMMdd" pattern
        ' yields an eight-digit year-month-day string such as the ones the listing methods later
        ' slice.
        Dim FechaPago As String = Convert.ToDateTime(Request.Params("param2").ToString).ToString("yyyMMdd")
        Dim msg As String = String.Empty

        For index = 0 To cadena.Length - 1
            If Not Me.DataAccess.updPago(FechaPago, cadena(index)) Then
                msg = "{ success:false, msg:'" + HttpUtility.JavaScriptStringEncode(Me.DataAccess._daError) + "' }"
                Response.ContentType = "text/html"
                Response.Write(msg)
                Response.End()
            End If
        Next
        msg = "{ success:true, msg:'Comprobantes actualizados correctamente' }"
        Response.ContentType = "text/html"
        Response.Write(msg)
        Response.End()
    End Sub
#End Region

    ''' <summary>
    ''' Serves one page of payment and NC comprobantes for a grid. The query returns every matching
    ''' row; totalCount is the full row count, and only rows start through start + limit - 1 are
    ''' written.
    ''' </summary>
    Public Sub loadCmpPagoNC()
        Dim startIndex As String = Request.Params("start").ToString.Trim
        Dim limit As String = Request.Params("limit").ToString.Trim
        Dim sortField As String = Request.Params("sort").ToString.Trim
        Dim sortDir As String = Request.Params("dir").ToString.Trim
        ' Slashes are removed, so a yyyy/MM/dd value from the client reaches the query in its
        ' eight-digit form.
        Dim FechaEmisionIni As String = Request.Params("fecha1NP").ToString.Trim.Replace("/", "")
        Dim FechaEmisionFin As String = Request.Params("fecha2NP").ToString.Trim.Replace("/", "")
        Dim serie As String = Request.Params("serieNP").ToString.ToUpper.Trim
        Dim Folio As String = Request.Params("folioNP").ToString.ToUpper.Trim
        Dim RfcEmisor As String = Request.Params("rfcENP").ToString.ToUpper.Trim
        Dim RfcReceptor As String = Request.Params("rfcRNP").ToString.ToUpper.Trim
        Dim tipoComprobante As String = Request.Params("tipoComprobante").ToString.ToUpper.Trim
        Dim estatus As String = Request.Params("estatusNP").ToString.ToUpper.Trim
        Dim voucher As String = Request.Params("voucher").ToString.Trim.ToUpper
        Dim dTemp As New DataTable
        ' The session check below reads host.Session from a new Start instance instead of this
        ' page's own Session.
        Dim host As Start = New Start
        Dim sw As New StringWriter
        Dim jsonWriter As New JsonTextWriter(sw)
        If Not (host.Session("usrId") Is Nothing Or Equals(host.Session("usrId"), String.Empty)) Then
            If Me.DataAccess.getNCPagos(serie, Folio, RfcEmisor, RfcReceptor, FechaEmisionIni, FechaEmisionFin, sortField, sortDir, tipoComprobante, estatus, voucher, dTemp) Then
                Using jsonWriter
                    With jsonWriter
                        .WriteStartObject()
                        .WriteMember("totalCount")
                        .WriteString(dTemp.Rows.Count.ToString)
                        .WriteMember("data")
                        .WriteStartArray()
                        If dTemp.Rows.Count > 0 Then
                            ' The last page is clipped to the rows that exist. Example: start 40,
                            ' limit 20 and 55 rows give ttl 60 > 55, so limit becomes 20 - 5 = 15
                            ' and rows 40 to 54 are written. If start is at or past the row count,
                            ' the limit goes to zero or below and the loop writes nothing.
                            Dim ttl As Integer = CInt(startIndex) + CInt(limit)
                            Dim rows As Integer = dTemp.Rows.Count
                            If ttl > rows Then
                                limit = limit - (ttl - rows)
                            End If
                            Dim tmpFecha As String = String.Empty
                            Dim tmpFecha2 As String = String.Empty
                            For index As Integer = CInt(startIndex) To CInt(startIndex) + CInt(limit) - 1
                                tmpFecha = dTemp.Rows(index).Item("FECHA").ToString.Trim
                                ' FechaEmisionFin is reused as scratch for FECHA_RECEPCION, since
                                ' its filter value has already been used by the query.
                                FechaEmisionFin = dTemp.Rows(index).Item("FECHA_RECEPCION").ToString.Trim
                                ' Both date columns must hold at least eight characters in
                                ' yyyyMMdd form; they are rewritten as yyyy/MM/dd by slicing at 4,
                                ' 2 and 2 characters.
                                tmpFecha = tmpFecha.Substring(0, 4) + "/" + tmpFecha.Substring(4, 2) + "/" + tmpFecha.Substring(6, 2)
                                tmpFecha2 = FechaEmisionFin.Substring(0, 4) + "/" + FechaEmisionFin.Substring(4, 2) + "/" + FechaEmisionFin.Substring(6, 2)
                                .WriteStartObject()
                                ' Debug.WriteLine produces output only in debug builds.
                                If dTemp.Rows(index).Item("ID").ToString.Trim.Equals("4336") Then
                                    Debug.WriteLine(dTemp.Rows(index).Item("SERIE").ToString.Trim())
                                    Debug.WriteLine(dTemp.Rows(index).Item("FOLIO").ToString.Trim())
                                End If
                                .WriteMember("ID")
                                .WriteNumber(dTemp.Rows(index).Item("ID").ToString.Trim())
                                .WriteMember("SERIE")
                                .WriteString(dTemp.Rows(index).Item("SERIE").ToString.Trim())
                                .WriteMember("FOLIO")
                                .WriteString(dTemp.Rows(index).Item("FOLIO").ToString.Trim())
                                .WriteMember("VERSION")
                                .WriteString(dTemp.Rows(index).Item("VERSION").ToString.Trim())
                                .WriteMember("NOMBRE")
                                .WriteString(dTemp.Rows(index).Item("NOMBRE_EMISOR").ToString.Trim())
                                .WriteMember("RFC")
                                .WriteString(dTemp.Rows(index).Item("RFC_EMISOR").ToString.Trim())
                                .WriteMember("NOMBRE2")
                                .WriteString(dTemp.Rows(index).Item("NOMBRE_RECEPTOR").ToString.Trim())
                                .WriteMember("RFC2")
                                .WriteString(dTemp.Rows(index).Item("RFC_RECEPTOR").ToString.Trim())
                                .WriteMember("FECHA")
                                .WriteString(tmpFecha)
                                .WriteMember("FECHA2")
                                .WriteString(tmpFecha2)
                                .WriteMember("TOTAL")
                                ' A comma is turned into a dot so WriteNumber gets a valid JSON
                                ' number. For example, "1234,50" becomes 1234.50.
                                .WriteNumber(dTemp.Rows(index).Item("TOTAL").ToString.Trim.Replace(",", "."))
                                .WriteMember("UUID")
                                .WriteString(dTemp.Rows(index).Item("UUID").ToString.Trim())
                                .WriteMember("USUARIO")
                                .WriteString(dTemp.Rows(index).Item("USUARIO").ToString.Trim())
                                .WriteMember("TIPOCOMPROBANTE")
                                .WriteString(dTemp.Rows(index).Item("TIPOCOMPROBANTE").ToString.Trim())
                                .WriteMember("MONEDA")
                                .WriteString(dTemp.Rows(index).Item("MONEDA").ToString.Trim())
                                .WriteMember("ESTATUS")
                                .WriteString(dTemp.Rows(index).Item("ESTATUS").ToString.Trim())
                                .WriteMember("ESTATUSID")
                                .WriteNumber(dTemp.Rows(index).Item("ESTATUSID").ToString.Trim())
                                .WriteMember("VOUCHER")
                                .WriteString(dTemp.Rows(index).Item("VOUCHER").ToString.Trim())
                                .WriteEndObject()
                            Next index
                        End If
                        .WriteEndArray()
                        .WriteEndObject()
                    End With
                End Using
            Else
                ' When the query fails, totalCount is "-1" and message carries the DataAccess
                ' error. The expired-session case below uses the same shape.
                Using jsonWriter
                    With jsonWriter
                        .WriteStartObject()
                        .WriteMember("totalCount")
                        .WriteString("-1")
                        .WriteMember("message")
                        .WriteString(Me.DataAccess._daError)
                        .WriteEndObject()
                    End With
                End Using
            End If
        Else
            Using jsonWriter
                With jsonWriter
                    .WriteStartObject()
                    .WriteMember("totalCount")
                    .WriteString("-1")
                    .WriteMember("message")
                    .WriteString("Sesi&oacute;n de usuario expirada")
                    .WriteEndObject()
                End With
            End Using
        End If
        ' Both the success and the error JSON end up in sw, so this single write sends whichever
        ' was built.
        Debug.WriteLine(sw.ToString())
        Response.ContentType = "text/html"
        Response.Write(sw.ToString())
        Response.End()
    End Sub

    ''' <summary>
    ''' Lists the payments related to the comprobante in cfdId, with the reported payment fields
    ''' (Monto, Fecha, Parcialidad) and the ...PP fields. Empty date fields stay empty instead of
    ''' being sliced, so rows without a payment still serialize.
    ''' </summary>
    Public Sub loadRelacionados()
        Dim cfdId As String = Request.Params("cfdId").ToString.Trim
        Dim dTemp As New DataTable
        Dim sw As New StringWriter
        Dim jsonWriter As New JsonTextWriter(sw)
        If Not (Session("usrId") Is Nothing Or Equals(Session("usrId"), String.Empty)) Then
            ' When loadRelacionados returns False, nothing is written into sw and the request
            ' falls through to the final write with an empty body.
            If Me.DataAccess.loadRelacionados(cfdId, dTemp) Then
                Using jsonWriter
                    With jsonWriter
                        .WriteStartObject()
                        .WriteMember("totalCount")
                        .WriteString(dTemp.Rows.Count.ToString)
                        .WriteMember("data")
                        .WriteStartArray()
                        If dTemp.Rows.Count > 0 Then
                            Dim tmpFecha As String = String.Empty
                            Dim tmpFecha2 As String = String.Empty
                            For Each row As DataRow In dTemp.Rows
                                tmpFecha = row.Item("FechaPago").ToString.Trim
                                If Not String.IsNullOrEmpty(tmpFecha) Then
                                    tmpFecha = tmpFecha.Substring(0, 4) + "/" + tmpFecha.Substring(4, 2) + "/" + tmpFecha.Substring(6, 2)
                                End If
                                tmpFecha2 = row.Item("FechaPP").ToString.Trim
                                If Not String.IsNullOrEmpty(tmpFecha2) Then
                                    tmpFecha2 = tmpFecha2.Substring(0, 4) + "/" + tmpFecha2.Substring(4, 2) + "/" + tmpFecha2.Substring(6, 2)
                                End If
                                .WriteStartObject()
                                .WriteMember("ImpPagado")
                                .WriteString(row.Item("ImpPagado").ToString.Trim)
                                .WriteMember("Moneda")
                                .WriteString(row.Item("Moneda").ToString.Trim)
                                .WriteMember("FechaPago")
                                .WriteString(tmpFecha)
                                .WriteMember("Parcialidad")
                                .WriteString(row.Item("Parcialidad").ToString.Trim)
                                .WriteMember("UsrCarga")
                                .WriteString(row.Item("UsrCarga").ToString.Trim)
                                .WriteMember("UUID")
                                .WriteString(row.Item("UUID").ToString.Trim)
                                .WriteMember("TipoComprobante")
                                .WriteString(row.Item("TipoComprobante").ToString.Trim)
                                .WriteMember("MontoPP")
                                .WriteString(row.Item("MontoPP").ToString.Trim)
                                .WriteMember("FechaPP")
                                .WriteString(tmpFecha2)
                                .WriteMember("ParcialidadPP")
                                .WriteString(row.Item("ParcialidadPP").ToString.Trim)
                                .WriteMember("EstatusPagoId")
                                .WriteString(row.Item("EstatusPagoId").ToString.Trim)
                                .WriteMember("EstatusPP")
                                .WriteString(row.Item("EstatusPP").ToString.Trim)
                                .WriteMember("UsrPP")
                                .WriteString(row.Item("UsrPP").ToString.Trim)
                                .WriteEndObject()
                            Next row
                        End If
                        .WriteEndArray()
                        .WriteEndObject()
                    End With
                End Using

                ' Response.End stops the request here, so the shared write at the end of the
                ' method runs only on the other paths.
                Response.ContentType = "text/html"
                Response.Write(sw.ToString())
                Response.End()
            End If

        Else
            Using jsonWriter
                With jsonWriter
                    .WriteStartObject()
                    .WriteMember("totalCount")
                    .WriteString("-1")
                    .WriteMember("message")
                    .WriteString("Sesion de usuario Expirada")
                    .WriteEndObject()
                End With
            End Using
        End If
        Debug.WriteLine(sw.ToString())
        Response.ContentType = "text/html"
        Response.Write(sw.ToString())
        Response.End()
    End Sub

    ''' <summary>
    ''' Returns every id and description row from loadEstatusPagoEnc. Unlike the other loaders, it
    ''' does not check the session.
    ''' </summary>
    Public Sub loadEstatusPagoEnc()
        Dim dTemp As New DataTable
        Dim sw As New StringWriter
        If Me.DataAccess.loadEstatusPagoEnc(dTemp) Then
            Using jsonWriter As New JsonTextWriter(sw)
                With jsonWriter
                    .WriteStartObject()
                    .WriteMember("totalCount")
                    .WriteString(dTemp.Rows.Count.ToString)
                    .WriteMember("data")
                    .WriteStartArray()
                    If dTemp.Rows.Count > 0 Then
                        For Each row As DataRow In dTemp.Rows
                            .WriteStartObject()
                            .WriteMember("estatusPagoEncId")
                            .WriteString(row.Item("estatusPagoEncId").ToString.Trim)
                            .WriteMember("estatusPagoEncDesc")
                            .WriteString(row.Item("estatusPagoEncDesc").ToString.Trim)
                            .WriteEndObject()
                        Next row
                    End If
                    .WriteEndArray()
                    .WriteEndObject()
                End With
            End Using

            Response.ContentType = "text/html"
            Response.Write(sw.ToString())
            Response.End()
        Else
            ' On failure the reply uses the same totalCount "-1" plus message shape as the other
            ' loaders.
            Using jsonWriter As New JsonTextWriter(sw)
                With jsonWriter
                    .WriteStartObject()
                    .WriteMember("totalCount")
                    .WriteString("-1")
                    .WriteMember("message")
                    .WriteString(Me.DataAccess._daError)
                    .WriteEndObject()
                End With
            End Using
            Response.ContentType = "text/html"
            Response.Write(sw.ToString())
            Response.End()
        End If


    End Sub


#End Region

#End Region

#End Region 'Metodos

End Class
