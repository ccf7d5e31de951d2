Imports System
Imports System.Configuration
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Script.Serialization
Imports System.IO
Imports System.Text
Imports Jayrock.Json.Conversion
Imports Jayrock.Json
Imports System.Xml
Imports System.Data
Imports System.Security.Cryptography
Imports dataBase
Imports cleanXml
Imports utilerias
Imports CfdiConciliacion
Imports GenPass

Imports CfdiEltavo.XmlCFD.v32
Imports CfdiEltavo.XmlCFD.v40
Imports CfdiEltavo
Imports Ionic.Zip


Partial Public Class remote
    Inherits System.Web.UI.Page

#Region "PERMISOS DE USUARIO"
    ''' <summary>
    ''' Serves the user-administration requests of the remote page: updating, creating and deleting
    ''' users, reading and saving permission flags, checking that the session still holds a user,
    ''' and listing credit packages. Each public handler reads Request.Params and session values
    ''' such as idLic and usrId. It then makes one DataAccess call that returns True or False and
    ''' leaves its error text in _daError. Finally it writes one JavaScript object literal with
    ''' unquoted keys as text/html, and Response.End stops the page. Error text has single quotes
    ''' stripped before it goes into msg:'...'. insUsuario also generates a password and mails it to
    ''' the new user.
    ''' </summary>
    Public Sub updUsuario()
        ' All seven parameters (id, nombre, app, apm, correo, cc, cco) must be present, because
        ' Trim is called on each value directly and this handler has no Try block to turn a
        ' failure into a JSON reply.
        Dim _usrId As String = Request.Params("id").Trim
        Dim _usrName As String = Request.Params("nombre").Trim
        Dim _usrApP As String = Request.Params("app").Trim
        Dim _usrApM As String = Request.Params("apm").Trim
        Dim _usrCorreo As String = Request.Params("correo").Trim
        Dim _usrCC As String = Request.Params("cc").Trim
        Dim _usrCCO As String = Request.Params("cco").Trim
        Dim _response As String = String.Empty

        Dim _dtOldU As New DataTable
        Dim _datosAu As String = String.Empty
        Dim _rfcEmisor As String = String.Empty
        Dim _usrName2 As String = String.Empty
        Dim _xmlUsr As New XmlDocument
        Dim _cadAu As String

        ' Reads the stored user under the license in Session("idLic") before updating. This
        ' captures the user name and RFC, which the update does not touch. It also builds
        ' _datosAu, a pipe-joined snapshot of the old values in the order
        ' user|RFC|name|surnames|mail|CC|CCO.
        If Me.DataAccess.getUsrbyId(Session("idLic"), _usrId, _dtOldU) Then
            If _dtOldU.Rows.Count > 0 Then
                For Each _rowOU As DataRow In _dtOldU.Rows
                    _rfcEmisor = _dtOldU.Rows(0)("201RFC")
                    _usrName2 = _dtOldU.Rows(0)("201USUARIO")
                    _datosAu = _usrName2 & "|" & _rfcEmisor & "|" & _dtOldU.Rows(0)("201NOMBRE") & "|" & _
                               _dtOldU.Rows(0)("201APELLIDOP") & "|" & _dtOldU.Rows(0)("201APELLIDOM") & "|" & _
                               _dtOldU.Rows(0)("201CORREOELECTRONICO") & "|" & _dtOldU.Rows(0)("201CC") & "|" & _dtOldU.Rows(0)("201CCO")
                Next
            End If
        End If

        ' Only the editable fields are sent to the update. _cadAu is then laid out like _datosAu
        ' but prefixed with "new|", taking the user name and RFC from the row read above and the
        ' rest from the request.
        If Me.DataAccess.updUsuario(_usrId, _usrName, _usrApP, _usrApM, _usrCorreo, _usrCC, _usrCCO) Then
            _response = "{ success:true, msg:'Usuario Actualizado Correctamente'}"
            _cadAu = String.Empty
            _cadAu = "new|" & _usrName2 & "|" & _rfcEmisor & "|" & _usrName & "|" & _usrApP & "|" & _
                     _usrApM & "|" & _usrCorreo & "|" & _usrCC & "|" & _usrCCO
        Else
            ' Single quotes are removed and CR LF pairs become spaces so the database message fits
            ' inside msg:'...' on one line. For example "Can't" CR LF "save" becomes "Cant save".
            _response = "{ success:false, msg:'" & Me.DataAccess._daError.Replace("'", String.Empty).Replace(Chr(13) & Chr(10), " ") & "'}"
        End If

        ' Response.End stops page processing right after the write, so no page markup follows the
        ' literal.
        Response.ContentType = "text/html"
        Response.Write(_response)
        Response.End()
    End Sub

    ''' <summary>
    ''' Creates a user under the session license and the site id from config, generates its password
    ''' on the server and mails the credentials. Unlike updUsuario, the parameters are not trimmed,
    ''' and a missing one reaches DataAccess.insUsuario as Nothing.
    ''' </summary>
    Public Sub insUsuario()
        Dim _licencia As String = Session("idLic")
        ' The idAp setting must exist, because ToString is called on it before the Try block
        ' starts.
        Dim _sitioId As String = ConfigurationManager.AppSettings("idAp").ToString
        ' The RFC comes from Session("usrRfc2"), not from the request, so a new user is tied to
        ' the RFC of the signed-in session.
        Dim _usrRfc As String = Session("usrRfc2")
        Dim _usrName As String = Request.Params("usrName")
        Dim _usrNombre As String = Request.Params("usrNombre")
        Dim _usrApP As String = Request.Params("usrApP")
        Dim _usrApM As String = Request.Params("usrApM")
        Dim _usrCorreo As String = Request.Params("usrCorreo")
        Dim _usrFrfc As String = Request.Params("usrFRFC")
        Dim _usrFrfcR As String = Request.Params("usrFRFCR")
        Dim _usrPC As String = Request.Params("usrPCarga")
        Dim _usrPD As String = Request.Params("usrPDescarga")
        Dim _usrPV As String = Request.Params("usrPVer")
        Dim _usrPA As String = Request.Params("usrPAceptar")
        ' Fixed application name shown in the mail header and used in the mail subject.
        Dim _sitio As String = "CFD WebRecepcion Servicio Jalrovan"
        Dim _usrCC As String = Request.Params("usrCC")
        Dim _usrCCO As String = Request.Params("usrCCO")
        Dim _usuarioCP As String = Request.Params("usrCargaPago")
        Dim _usuarioB As String = Request.Params("usrBloqueado")
        Dim _usuarioRC As String = Request.Params("usrAplicarReglaC")
        Dim _usuarioP As String = Session("usuario")
        Dim _response As String = String.Empty
        Dim _password As String = String.Empty
        Dim _body As New StringBuilder
        Dim _cadAu As String

        Try
            Dim _dtOldU As New DataTable

            ' Generador de Passwords
            Dim GenPassword As New GeneradorPassword
            ' The password is ten characters long with 30 percent upper case. The plain-text
            ' result is both stored through insUsuario and written into the mail body below.
            GenPassword.LongitudPassword = 10
            GenPassword.PorcentajeMayusculas = 30
            GenPassword.PorcentajeNumeros = 20
            GenPassword.PorcentajeNumeros = 10
            _password = GenPassword.GetNewPassword

            ' Sends profile data, the RFC filter usrFRFC and the permission flags for load,
            ' download, view, accept, payment reconciliation, blocking and the automatic rule,
            ' each as the raw string received.
            If Me.DataAccess.insUsuario(_licencia, _sitioId, _usrRfc, _usrName, _password, _
                                        _usrNombre, _usrApP, _usrApM, _usrCorreo, _usrCC, _
                                        _usrCCO, _usrFrfc, _usrPC, _usrPD, _usrPV, _usrPA, _usuarioCP, _usuarioB, _usuarioRC) Then
                _response = "{ success:true, msg:'Usuario Almacenado Correctamente'}"

                _cadAu = String.Empty

                _cadAu = "new|" & _usrName & "|" & _usrRfc & "|" & _usrNombre & "|" & _usrApP & "|" & _
                         _usrApM & "|" & _usrCorreo & "|" & _usrCC & "|" & _usrCCO

                ' Enviar Correo
                _body.Append("<table style='FONT-SIZE: 10pt; WIDTH: 850px; FONT-FAMILY: Tahoma;' cellpadding='1' cellspacing='1' border='0'>")
                ' The mail is an HTML table with the application name, the Grupo setting, the user
                ' name, the generated password and the urlRecepcion setting. If Grupo or
                ' urlRecepcion is missing, ToString throws here; the catch then answers
                ' success:false even though the user row was already inserted.
                _body.Append("<tr><td style='FONT-WEIGHT: bold; FONT-SIZE: 12px; COLOR: white; BACKGROUND-COLOR: steelblue; TEXT-ALIGN: center'  colspan='2'>Aplicacion: " & _sitio & "</td></tr>")
                _body.Append("<tr><td colspan='2'>&nbsp;</td></tr>")
                _body.Append("<tr><td colspan='2'><b><u>Se ha registrado un Nuevo Usuario en el Sistema</u></b></td></tr>")
                _body.Append("<tr><td colspan='2'>&nbsp;</td></tr>")
                _body.Append("<tr><td width='25%'><b>Grupo</b></td><td>" + ConfigurationManager.AppSettings("Grupo").ToString + "</td></tr>")
                _body.Append("<tr><td width='25%'><b>Nombre Usuario</b></td><td>" + _usrName + "</td></tr>")
                _body.Append("<tr><td width='25%'><b>Password</b></td><td>" + _password + "</td></tr>")
                _body.Append("<tr><td colspan='2'>&nbsp;</td></tr>")
                _body.Append("<tr><td width='25%'><b>Para ingresar de Clic en la siguiente direccion</b></td><td>" + ConfigurationManager.AppSettings("urlRecepcion").ToString + "</td></tr>")
                _body.Append("</table>")
                ' _response was set to success before this call, and the sendMail result is not
                ' checked, so the reply does not depend on whether the mail went out.
                Me.Mail.sendMail(_body.ToString, "Alta Usuario en Aplicacion : " & _sitio, _usrCorreo, "", "", "", "", "", False)
            Else
                _response = "{ success:false, msg:'" & Me.DataAccess._daError.Replace("'", String.Empty).Replace(Chr(13) & Chr(10), " ") & "' }"
            End If
        Catch ex As Exception
            ' Any exception from password generation, insertion or mail building becomes
            ' success:false, with its message cleaned the same way as _daError.
            _response = "{ success:false, msg:'" & ex.Message.Replace("'", String.Empty).Replace(Chr(13) & Chr(10), " ") & "' }"
        End Try

        ' Clear discards anything already buffered, so only the literal reaches the client.
        Response.Clear()
        Response.ContentType = "text/html"
        Response.Write(_response)
        Response.End()
    End Sub

    ''' <summary>
    ''' Deletes the user given by usrId, except the user of the current session.
    ''' </summary>
    Public Sub delUsuario()
        Dim _usrId As String = Request.Params("usrId")
        Dim _response As String = String.Empty

        Try
            ' If the session has expired, Session("usrId") is Nothing and ToString throws; the
            ' catch turns that into success:false. The comparison is plain string equality, so "7"
            ' and "07" count as different users.
            If Session("usrId").ToString = _usrId Then
                _response = "{ success:false, msg:'No es posible eliminar al usuario con sesión activa' }"
            Else
                Dim DtGrid As New DataTable

                If Me.DataAccess.delUsuario(_usrId) Then
                    _response = "{ success:true, msg:'Usuario Eliminado Correctamente'}"
                Else
                    _response = "{ success:false, msg:'" & Me.DataAccess._daError.Replace("'", String.Empty).Replace(Chr(13) & Chr(10), " ") & "' }"
                End If
            End If
        Catch ex As Exception
            ' Here only single quotes are removed; CR LF in the exception message is left in
            ' place.
            _response = "{ success:false, msg:'" & ex.Message.Replace("'", String.Empty) & "' }"
        End Try

        Response.Clear()
        Response.ContentType = "text/html"
        Response.Write(_response)
        Response.End()
    End Sub

    ''' <summary>
    ''' Returns one user's permission flags as a literal that the client reads as booleans, plus the
    ''' RFC filter as a string.
    ''' </summary>
    Public Sub permisosUsr()
        Dim _usrId As String = Request.Params("usrId")
        Dim _response As String = String.Empty
        Dim _sB As New StringBuilder
        Dim _xmlUsr As New XmlDocument

        Try
            Dim _dtPermisos As New DataTable

            If Me.DataAccess.permisosUsuario(_usrId, _dtPermisos) Then
                If _dtPermisos.Rows.Count > 0 Then
                    _sB.Append("{ success:true, msg:'Correcto', ")
                    ' Flag columns are written unquoted after Trim and ToLower, so a stored True
                    ' becomes the JavaScript literal true. The RFC filter is the only quoted
                    ' value, and it is upper-cased.
                    _sB.Append("usrCargar:" & _dtPermisos.Rows(0)("204pCarga").ToString.Trim.ToLower & ", ")
                    _sB.Append("usrDescargar:" & _dtPermisos.Rows(0)("204pDescarga").ToString.Trim.ToLower & ", ")
                    _sB.Append("usrVer:" & _dtPermisos.Rows(0)("204pVer").ToString.Trim.ToLower & ", ")
                    _sB.Append("usrAceptar:" & _dtPermisos.Rows(0)("204pAceptar").ToString.Trim.ToLower & ", ")
                    _sB.Append("usrFRFC:'" & _dtPermisos.Rows(0)("204fRfcEmisor").ToString.Trim.ToUpper & "', ")
                    ' For the last three columns an empty value (DBNull gives an empty string)
                    ' falls back to false, which keeps the literal valid. The first four columns
                    ' have no such fallback.
                    _sB.Append("usrCargaPago:" + If(String.IsNullOrEmpty(_dtPermisos.Rows(0)("204pConciliaPagos").ToString), "false", _dtPermisos.Rows(0)("204pConciliaPagos").ToString.Trim.ToLower) + ", ")
                    _sB.Append("usrBloqueado:" + If(String.IsNullOrEmpty(_dtPermisos.Rows(0)("204pBloqueado").ToString), "false", _dtPermisos.Rows(0)("204pBloqueado").ToString.Trim.ToLower) + ", ")
                    _sB.Append("usrAplicarReglaC:" + If(String.IsNullOrEmpty(_dtPermisos.Rows(0)("204pBloqueoAutomatico").ToString), "false", _dtPermisos.Rows(0)("204pBloqueoAutomatico").ToString.Trim.ToLower))
                    _sB.Append("}")
                Else
                    _sB.Append("{ success:true, msg:'Correcto', ")
                    _sB.Append("usrCargar:false, ")
                    _sB.Append("usrDescargar:false, ")
                    _sB.Append("usrVer:false, ")
                    _sB.Append("usrAceptar:false, ")
                    _sB.Append("usrFRFC:'filtro', ")
                    _sB.Append("usrCargaPago:false, ")
                    _sB.Append("usrBloqueado:false, ")
                    _sB.Append("usrAplicarReglaC:false ")
                    _sB.Append("}")
                End If
                _response = _sB.ToString
            Else
                _response = "{ success:false, msg:'" & Me.DataAccess._daError.Replace("'", String.Empty).Replace(Chr(13) & Chr(10), " ") & "' }"
            End If
        Catch ex As Exception
            _response = "{ success:false, msg:'" & ex.Message.Replace("'", String.Empty).Replace(Chr(13) & Chr(10), " ") & "' }"
        End Try

        Response.Clear()
        Response.ContentType = "text/html"
        Response.Write(_response)
        Response.End()
    End Sub

    ''' <summary>
    ''' Saves the RFC filter and the seven flags for usrId as the strings received, without
    ''' conversion. The reply only reports whether DataAccess.updPermisosUsr succeeded.
    ''' </summary>
    Public Sub updPermisosUsr()
        Dim _usrId As String = Request.Params("usrId")
        Dim _usrRfc As String = Request.Params("usrFRFC")
        Dim _usrPC As String = Request.Params("usrPCarga")
        Dim _usrPD As String = Request.Params("usrPDescarga")
        Dim _usrPV As String = Request.Params("usrPVer")
        Dim _usrPA As String = Request.Params("usrPAceptar")
        Dim _usrRg As String = Request.Params("usrCargaPago")
        Dim _usrBl As String = Request.Params("usrBloqueado")
        Dim _usrRC As String = Request.Params("usrAplicarReglaC")
        Dim _response As String = String.Empty

        Try
            Dim _dtPermisosU As New DataTable

            If Me.DataAccess.updPermisosUsr(_usrId, _usrRfc, _usrPC, _usrPD, _usrPV, _usrPA, _usrRg, _usrBl, _usrRC) Then
                _response = "{ success:true, msg:'Permisos Actualizados Correctamente'}"
            Else
                _response = "{ success:false, msg:'" & Me.DataAccess._daError.Replace("'", String.Empty).Replace(Chr(13) & Chr(10), " ") & "' }"
            End If
        Catch ex As Exception
            _response = "{ success:false, msg:'" & ex.Message.Replace("'", String.Empty).Replace(Chr(13) & Chr(10), " ") & "' }"
        End Try

        Response.Clear()
        Response.ContentType = "text/html"
        Response.Write(_response)
        Response.End()
    End Sub

    ''' <summary>
    ''' Returns the first cell of the user-count query for Session("idLic") as text, or "0" when the
    ''' query fails or returns no rows.
    ''' </summary>
    Private Function cantidadUsr() As String
        Dim DtGrid As New DataTable
        Dim s As New Start

        If Me.DataAccess.cantidadUsr(Session("idLic"), DtGrid) Then
            If DtGrid.Rows.Count > 0 Then
                Return DtGrid.Rows(0)(0).ToString
            End If
        End If

        Return "0"
    End Function

    ''' <summary>
    ''' Tells the client whether the session still holds a user id, reading it through a new Start
    ''' instance's Session.
    ''' </summary>
    Public Sub ValidaUsuario()
        Dim s As New Start
        Dim _response As String = String.Empty

        Try
            ' Both a missing value (Nothing) and a stored empty string count as an ended session;
            ' Or evaluates both tests.
            If Not (s.Session("usrId") Is Nothing Or Object.Equals(s.Session("usrId"), String.Empty)) Then
                _response = "{ success:true}"
            Else
                _response = "{ success:false, msg:'La Session del Usuario ha finalizado por falta de actividad' }"
            End If
        Catch ex As Exception
            ' Unlike the other handlers, this sends the whole exception text, including type and
            ' stack, with only the sequence "'," removed.
            _response = "{ success:false, msg:'" + ex.ToString.Replace("',", "") + "' }"
        End Try

        Response.ContentType = "text/html"
        Response.Write(_response)
        Response.End()
    End Sub

    ''' <summary>
    ''' Lists the license's credit packages as a document built with JsonTextWriter, shaped {
    ''' totalCount, data:[...] }.
    ''' </summary>
    Public Sub loadCreditos()
        Dim DtGrid As New DataTable
        Dim s As New Start
        Dim x As Integer

        Dim sw As New StringWriter()
        Dim w As New JsonTextWriter(sw)

        ' With no session user, or a failed query, nothing is written, so the client receives an
        ' empty body rather than an error object.
        If Not (s.Session("usrId") Is Nothing Or Object.Equals(s.Session("usrId"), String.Empty)) Then
            If Me.DataAccess.getCreditos(s.Session("idLic"), DtGrid) Then
                ' Using disposes the writer only after WriteEndObject has closed the document; sw
                ' is still read afterwards.
                Using w
                    With w
                        .WriteStartObject()

                        .WriteMember("totalCount")
                        ' totalCount is written as a string holding the row count, for example "3"
                        ' for three rows.
                        .WriteString(DtGrid.Rows.Count.ToString)

                        .WriteMember("data")
                        .WriteStartArray()

                        If DtGrid.Rows.Count > 0 Then
                            For x = 0 To DtGrid.Rows.Count - 1
                                .WriteStartObject()
                                .WriteMember("002id")
                                ' WriteNumber gets the trimmed column text, so ids and the start,
                                ' end and alert credit values appear as JSON numbers.
                                .WriteNumber(DtGrid.Rows(x)("002id").ToString.Trim)
                                .WriteMember("101nombre")
                                .WriteString(DtGrid.Rows(x)("101nombre").ToString.Trim)
                                .WriteMember("002creditoInicio")
                                .WriteNumber(DtGrid.Rows(x)("002creditoInicio").ToString.Trim)
                                .WriteMember("002creditoFin")
                                .WriteNumber(DtGrid.Rows(x)("002creditoFin").ToString.Trim)

                                ' The current credit is shown only when the status id is exactly
                                ' "1"; any other status shows "-" instead.
                                If String.Equals(DtGrid.Rows(x)("002estatusId").ToString.Trim, "1") Then
                                    .WriteMember("002creditoActual")
                                    .WriteString(DtGrid.Rows(x)("002creditoActual").ToString.Trim)
                                Else
                                    .WriteMember("002creditoActual")
                                    .WriteString("-")
                                End If

                                .WriteMember("fechaUltimoConsumo")
                                .WriteString(DtGrid.Rows(x)("002fechaUltimoConsumo").ToString.Trim)
                                .WriteMember("002creditoAlerta")
                                .WriteNumber(DtGrid.Rows(x)("002creditoAlerta").ToString.Trim)
                                .WriteMember("fechaRegistro")
                                .WriteString(DtGrid.Rows(x)("002fechaRegistro").ToString.Trim)
                                .WriteMember("002usuario")
                                .WriteString(DtGrid.Rows(x)("002usuario").ToString.Trim)
                                ' The status is still sent, so the client can tell why
                                ' 002creditoActual shows "-".
                                .WriteMember("estatusId")
                                .WriteString(DtGrid.Rows(x)("002estatusId").ToString.Trim)
                                .WriteEndObject()
                            Next
                        End If

                        .WriteEndArray()
                        .WriteEndObject()
                    End With
                End Using
            End If
        End If

        Response.ContentType = "text/html"
        Response.Write(sw.ToString)
        Response.End()
    End Sub
#End Region

End Class
