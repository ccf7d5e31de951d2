Imports System.IO
Imports System.Data
Imports System.Text
Imports System.Web
Imports Jayrock.Json
Imports System.Collections.Generic

''' <summary>
''' Acts as a single AJAX endpoint. Page_Load reads the "opcion" request parameter and hands off to
''' one handler. Each handler builds its whole reply, sets the content type and calls Response.End.
''' Response.End stops the request by aborting the thread, so nothing after it runs. A handler that
''' skips Response.End after a failed query lets the page continue its normal processing.
''' </summary>
Public Class remote
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' One DataAccess instance serves the request. Every handler calls a Boolean method on it. On
    ''' False, its _daError text is copied into the log entry, or into the reply for the insUsuario
    ''' duplicate case.
    ''' </summary>
    Dim DataAccess As New DataAccess
    ''' <summary>
    ''' Each failure branch sets all five Error* fields, including an empty ErrorCodigo, and then
    ''' calls logTxt("1") to write the entry.
    ''' </summary>
    Dim logE As New LogError
    ''' <summary>
    ''' Configuration flags are read as strings when the page is created and converted with CBool
    ''' only where they are used. The setting must be text that CBool accepts, such as "true",
    ''' "False" or a number where 0 means False.
    ''' </summary>
    Public boolSoporte As String = System.Configuration.ConfigurationManager.AppSettings("btnSoporte")
    ''' <summary>
    ''' Copied unchanged into every support ticket built by generaTicketZoho.
    ''' </summary>
    Public productId As String = System.Configuration.ConfigurationManager.AppSettings("ProductId")
    ''' <summary>
    ''' When CBool of this setting is True, loadUsuarios and loadFacturas add blacklist-status
    ''' members to each row, and insUsuario checks each issuer RFC before inserting. When False,
    ''' those members are absent and no check runs.
    ''' </summary>
    Public boolListasNegras As String = System.Configuration.ConfigurationManager.AppSettings("listasNegras")
    ''' <summary>
    ''' validaListaNegra returns a pass/fail Boolean and leaves EstatusListasNegras and
    ''' RegistroListasNegras set on this object. Callers read those right after the call. The same
    ''' instance serves every check in a loop, so each result is read before the next call replaces
    ''' it.
    ''' </summary>
    Dim _dllValidacion As New CfdiEltavo.Clases.Eltavo

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' "opcion" is required. Request.Params searches the query string, form, cookies and server
        ' variables, and returns Nothing when the key is absent, which makes .Trim throw. CR and
        ' LF are stripped so a value posted with a trailing line break still matches a Case below.
        Dim opcion As String = Request.Params("opcion").Trim.Replace(vbCr, "").Replace(vbLf, "")
        '1.- Login
        '2.- Salir
        '3.- loadUsuarios
        '4.- Facturas
        '5.- cargarFacturaWeb
        '6.- encriptar parametros GET
        '7.- getUsuario
        '8.- insUsuario
        '9.- delUsuario
        '10.- updUsuario
        '11.- updPassword
        '12.- getPermisos
        '13.- updPermisos

        Select Case opcion
            ' Action names are compared as sent after trimming. A value that matches no Case runs
            ' no handler and writes no reply.
            Case Is = "login"
                login()
            Case Is = "logout"
                logout()
            Case Is = "loadUsuarios"
                loadUsuarios()
            Case Is = "loadFacturas"
                loadFacturas()
            ' The action name "uploadFile" is served by the method uploadField.
            Case Is = "uploadFile"
                uploadField()
            Case Is = "uploadPdfExtra"
                uploadPdfExtra()
            Case Is = "encriptarParams" 'PARA DESCARGAR ARCHIVOS 
                encriptarParams()
            Case Is = "getUsuario"
                getUsuario()
            Case Is = "insUsuario"
                insUsuario()
            Case Is = "delUsuario"
                delUsuario()
            Case Is = "updUsuario"
                updUsuario()
            Case Is = "updPassword"
                updPassword()
            Case Is = "getPermisos"
                getPermisos()
            Case Is = "updPermisos"
                updPermisos()
            Case Is = "loadRfcE1"
                loadRfcE1()
            Case Is = "loadRfcE2"
                loadRfcE2()
            Case Is = "loadRfcR1"
                loadRfcR1()
            Case Is = "loadRfcR2"
                loadRfcR2()
            Case Is = "loadValidacion"
                loadValidacion()
            Case Is = "loadReceptores"
                loadReceptores()
            Case Is = "insReceptor"
                insReceptor()
            Case Is = "updReceptor"
                updReceptor()
            Case Is = "delReceptor"
                delReceptor()
            Case Is = "uploadFtpF"
                uploadFtpF()
            Case Is = "uploadFtpC"
                uploadFtpC()
            Case Is = "updPassMenu"
                updPassMenu()
            Case Is = "btnSoporte"
                btnSoporte()
            Case Is = "generaTicketZoho"
                generaTicketZoho()
            Case Is = "loadgraffiscales"
                loadgraffiscales()
            Case Is = "loadgraffiscalesMes"
                loadgraffiscalesMes()
            Case Is = "loadgraffiscalesYear"
                loadgraffiscalesYear()
            Case Is = "loadRfcEmisor"
                loadRfcEmisor()
            Case Is = "loadYears"
                loadYears()
            Case Is = "loadEstatusLN"
                loadEstatusLN()
            Case Is = "loadBitacoraLN"
                loadBitacoraLN()
            Case Is = "loadBitacoraLNUsuarios"
                loadBitacoraLNUsuarios()
        End Select

    End Sub

    ''' <summary>
    ''' Authenticates against the stored user row by decrypting the stored password and comparing it
    ''' with the typed one. The Decrypt parameters here must stay identical to the Encrypt calls in
    ''' insUsuario, updPassword and updPassMenu, or every login fails.
    ''' </summary>
    Public Sub login()
        Dim Usuario As String = Request.Params("user").Trim()
        Dim Pass As String = Request.Params("pass").Trim()
        Dim Resultado As String = String.Empty
        Dim DtDatos As New DataTable
        ' Start exposes the session store this page uses for the logged-in user. updPassMenu reads
        ' back id, usuario, nombre, correo, cc and cco through it. uploadField and the password
        ' mails read usuario and usrRfc2 through Page.Session.
        Dim LcSession As New Start
        Dim ClVersion As New version

        ' There are three outcomes. A data error (False) gives the internal-error reply and a log
        ' entry with code 101. An unknown user (no rows) and a wrong password both get the same
        ' message, so the client cannot tell which part was wrong.
        If DataAccess.login(Usuario, DtDatos) Then
            If DtDatos.Rows.Count > 0 Then
                ' String.Compare returns 0 only for an exact, case-sensitive match. Only the typed
                ' side is trimmed, so "abc " is accepted when "abc" was stored.
                If String.Compare(Pass, encrypt.encryption.Decrypt(DtDatos.Rows(0)("usrPassword"), "PASSPHRASE_PLACEHOLDER", "SALT_PLACEHOLDER", "SHA1", 2, "IV16_PLACEHOLDER", 256)) = 0 Then

                    'cargar variables de session
                    LcSession.Session("id") = DtDatos.Rows(0)("usrId").ToString.Trim
                    ' Only the first returned row is used, so the user name is expected to
                    ' identify a single row.
                    LcSession.Session("usuario") = DtDatos.Rows(0)("usrUsuario").ToString.Trim
                    LcSession.Session("nombre") = DtDatos.Rows(0)("usrNombre").ToString.Trim
                    LcSession.Session("correo") = DtDatos.Rows(0)("usrCorreo").ToString.Trim
                    LcSession.Session("cc") = DtDatos.Rows(0)("usrCc").ToString.Trim
                    LcSession.Session("cco") = DtDatos.Rows(0)("usrCco").ToString.Trim
                    ' Permission flags are stored as lowercase text. A Boolean column holding True
                    ' becomes "True" via ToString and then "true", the same form getPermisos
                    ' emits. The RFC columns below keep their case.
                    LcSession.Session("usrBuscar") = DtDatos.Rows(0)("usrBuscar").ToString.Trim.ToLower
                    LcSession.Session("usrCargar") = DtDatos.Rows(0)("usrCargar").ToString.Trim.ToLower
                    LcSession.Session("usrVpdf") = DtDatos.Rows(0)("usrVpdf").ToString.Trim.ToLower
                    LcSession.Session("usrVxml") = DtDatos.Rows(0)("usrVxml").ToString.Trim.ToLower
                    LcSession.Session("usrDpdf") = DtDatos.Rows(0)("usrDpdf").ToString.Trim.ToLower
                    LcSession.Session("usrDxml") = DtDatos.Rows(0)("usrDxml").ToString.Trim.ToLower
                    LcSession.Session("usrAdmin") = DtDatos.Rows(0)("usrAdmin").ToString.Trim.ToLower
                    LcSession.Session("usrBuscarT") = DtDatos.Rows(0)("usrBuscarT").ToString.Trim.ToLower
                    LcSession.Session("usrRfc") = DtDatos.Rows(0)("usrRfc").ToString.Trim
                    LcSession.Session("usrRfc2") = DtDatos.Rows(0)("usrRfc2").ToString.Trim
                    ' The version string is captured once per login, alongside the user data.
                    LcSession.Session("version") = ClVersion.Version
                    ' Hand-built replies in this page are JavaScript object literals with unquoted
                    ' keys and single-quoted strings, not strict JSON, so the client has to parse
                    ' them leniently.
                    Resultado = "{ success:true, msg:'Correcto'}"
                Else
                    Resultado = "{ success:false, msg:'Usuario y/o contraseña incorrectos'}"
                End If
            Else
                Resultado = "{ success:false, msg:'Usuario y/o contraseña incorrectos'}"
            End If
        Else
            Resultado = "{ success:false, msg:'Error Interno de sistema, Favor de intentar mas tarde y/o contacte al equipo de soporte tecnico'}"
            ' "101" is the only non-empty ErrorCodigo used in this page; every other failure
            ' branch logs an empty code.
            logE.ErrorProceso = "Login"
            logE.ErrorModulo = "DataAccess"
            logE.ErrorMetodo = "login"
            logE.ErrorCodigo = "101"
            logE.ErrorDesc = DataAccess._daError
            logE.logTxt("1")
        End If

        ' Write then End is the closing step of most handlers. Buffered output is flushed and the
        ' request stops here.
        Response.ContentType = "application/json; charset=utf-8"
        Response.Write(Resultado)
        Response.End()
    End Sub

    ''' <summary>
    ''' Logout only blanks the "usuario" key. Every other key written at login, including the
    ''' permission flags, stays in the session until it expires or the next login overwrites it.
    ''' </summary>
    Public Sub logout()
        Dim LcSession As New Start
        Dim Resultado As String = String.Empty
        LcSession.Session("usuario") = String.Empty
        Resultado = "{ success:true, msg:'Correcto'}"

        Response.ContentType = "application/json; charset=utf-8"
        Response.Write(Resultado)
        Response.End()
    End Sub

    ''' <summary>
    ''' Returns the permission flags for the user named in the "usuario" request parameter, not the
    ''' session user. Flags are lowercased and written unquoted, so a stored True reaches the client
    ''' as the literal true, e.g. "usrBuscar:true, ".
    ''' </summary>
    Public Sub getPermisos()
        Dim usuario As String = Request.Params("usuario").Trim
        Dim Resultado As String = String.Empty
        Dim sb As New StringBuilder
        Dim DtDatos As New DataTable

        If DataAccess.getPermisos(usuario, DtDatos) Then
            If DtDatos.Rows.Count > 0 Then
                sb.Append("{ success:true, msg:'Correcto', ")
                sb.Append("usrBuscar:" & DtDatos.Rows(0)("usrBuscar").ToString.Trim.ToLower & ", ")
                sb.Append("usrCargar:" & DtDatos.Rows(0)("usrCargar").ToString.Trim.ToLower & ", ")
                sb.Append("usrVpdf:" & DtDatos.Rows(0)("usrVpdf").ToString.Trim.ToLower & ", ")
                sb.Append("usrVxml:" & DtDatos.Rows(0)("usrVxml").ToString.Trim.ToLower & ", ")
                sb.Append("usrDpdf:" & DtDatos.Rows(0)("usrDpdf").ToString.Trim.ToLower & ", ")
                sb.Append("usrDxml:" & DtDatos.Rows(0)("usrDxml").ToString.Trim.ToLower & ", ")
                sb.Append("usrAdmin:" & DtDatos.Rows(0)("usrAdmin").ToString.Trim.ToLower & ", ")
                sb.Append("usrBuscarT:" & DtDatos.Rows(0)("usrBuscarT").ToString.Trim.ToLower & " ")
                sb.Append("}")
            Else
                sb.Append("{ success:false, msg:'No se encontraron datos'}")
            End If

            ' On a successful query the reply is written and Response.End aborts the request here.
            ' The Return and the closing block below therefore run only for the failure branch.
            Response.Write(sb.ToString)
            Response.ContentType = "application/json; charset=utf-8"
            Response.End()
            Return
        Else
            Resultado = "{ success:false, msg:'Error Interno de sistema, Favor de intentar mas tarde y/o contacte al equipo de soporte tecnico'}"
            logE.ErrorProceso = "Permisos"
            logE.ErrorModulo = "DataAccess"
            logE.ErrorMetodo = "getPermisos"
            logE.ErrorCodigo = ""
            logE.ErrorDesc = DataAccess._daError
            logE.logTxt("1")
        End If
        Response.ContentType = "application/json; charset=utf-8"
        Response.Write(Resultado)
        Response.End()
    End Sub

    ''' <summary>
    ''' Every parameter must be present, since .Trim is called on each. Each flag is converted by
    ''' CBool, which accepts "true"/"false" in any case or a number where 0 is False. Anything else,
    ''' including an empty value, raises InvalidCastException before updatePermisos is reached, and
    ''' no reply is written.
    ''' </summary>
    Public Sub updPermisos()
        Dim id As String = Request.Params("id").Trim

        Dim buscar As String = Request.Params("buscar").Trim
        Dim cargar As String = Request.Params("cargar").Trim
        Dim vPdf As String = Request.Params("vPdf").Trim
        Dim vXml As String = Request.Params("vXml").Trim
        Dim dPdf As String = Request.Params("dPdf").Trim
        Dim dXml As String = Request.Params("dXml").Trim
        Dim admin As String = Request.Params("admin").Trim
        Dim usrrb As String = Request.Params("usrrb").Trim

        Dim Resultado As String = String.Empty

        ' The eight converted flags are passed positionally after id, so their order must match
        ' the parameter order of DataAccess.updatePermisos.
        If DataAccess.updatePermisos(id, CBool(buscar), CBool(cargar), CBool(vPdf), CBool(vXml), CBool(dPdf), CBool(dXml), CBool(admin), CBool(usrrb)) Then
            Resultado = "{ success:true, msg:'Usuario actualizado correctamente'}"
        Else
            Resultado = "{ success:false, msg:'Error Interno de sistema, Favor de intentar mas tarde y/o contacte al equipo de soporte tecnico'}"
            logE.ErrorProceso = "Permisos"
            logE.ErrorModulo = "DataAccess"
            logE.ErrorMetodo = "updatePermisos"
            logE.ErrorCodigo = ""
            logE.ErrorDesc = DataAccess._daError
            logE.logTxt("1")
        End If

        Response.ContentType = "application/json; charset=utf-8"
        Response.Write(Resultado)
        Response.End()
    End Sub

    ''' <summary>
    ''' Lists every user for the admin grid. totalCount is the row count written as a JSON string,
    ''' not a number. usrId goes through WriteNumber, which emits the column text as a bare number.
    ''' </summary>
    Public Sub loadUsuarios()
        Dim DtUsuarios As New DataTable
        ' When getUsuarios returns False, nothing is written, nothing is logged and Response.End
        ' is not called, so the request falls through to normal page processing.
        If DataAccess.getUsuarios(DtUsuarios) Then
            Dim sw As New StringWriter
            Dim writer As New JsonTextWriter(sw)

            Dim strJson As String

            Using writer
                With writer
                    .WriteStartObject()
                    .WriteMember("totalCount")
                    .WriteString(DtUsuarios.Rows.Count.ToString)
                    .WriteMember("data")
                    .WriteStartArray()

                    If DtUsuarios.Rows.Count > 0 Then
                        For Each row As DataRow In DtUsuarios.Rows
                            .WriteStartObject()
                            .WriteMember("usrId")
                            .WriteNumber(row("usrId").ToString.Trim)
                            .WriteMember("usrUsuario")
                            .WriteString(row("usrUsuario").ToString.Trim)
                            .WriteMember("usrNombre")
                            .WriteString(row("usrNombre").ToString.Trim)
                            .WriteMember("usrCorreo")
                            .WriteString(row("usrCorreo").ToString.Trim)
                            .WriteMember("usrCc")
                            .WriteString(row("usrCc").ToString.Trim)
                            .WriteMember("usrCco")
                            .WriteString(row("usrCco").ToString.Trim)
                            .WriteMember("usrRfc")
                            .WriteString(row("usrRfc").ToString.Trim)
                            .WriteMember("usrRfc2")
                            .WriteString(row("usrRfc2").ToString.Trim)

                            ' EstatusLN is emitted only while the blacklist setting is on. In that
                            ' case the query result must include the usrEstatusListasNegras
                            ' column, since DataRow indexing by a missing column name throws.
                            If CBool(boolListasNegras) Then
                                .WriteMember("EstatusLN")
                                .WriteString(row("usrEstatusListasNegras").ToString.Trim)
                            End If

                            .WriteEndObject()
                        Next
                    End If

                    .WriteEndArray()
                    .WriteEndObject()
                End With
            End Using

            Response.ContentType = "application/json; charset=utf-8"
            Response.Write(sw.ToString)
            strJson = sw.ToString()
            Response.End()

            Return
        End If
    End Sub

    ''' <summary>
    ''' Returns the profile fields of one user by name. Permission flags are not included here;
    ''' getPermisos supplies them. Each value is appended with + straight from the DataRow rather
    ''' than through ToString.Trim as in loadUsuarios.
    ''' </summary>
    Public Sub getUsuario()
        Dim usuario As String = Request.Params("usuario").Trim
        Dim Resultado As String = String.Empty
        Dim sb As New StringBuilder
        Dim DtDatos As New DataTable

        If DataAccess.getUsuario(usuario, DtDatos) Then
            If DtDatos.Rows.Count > 0 Then
                sb.Append("{ success:true, msg:'Correcto', ")
                ' Profile values are wrapped in single quotes, unlike the unquoted flags in
                ' getPermisos.
                sb.Append("usrUsuario:'" + DtDatos.Rows(0)("usrUsuario") + "', ")
                sb.Append("usrNombre:'" + DtDatos.Rows(0)("usrNombre") + "', ")
                sb.Append("usrCorreo:'" + DtDatos.Rows(0)("usrCorreo") + "', ")
                sb.Append("usrCc:'" + DtDatos.Rows(0)("usrCc") + "', ")
                sb.Append("usrCco:'" + DtDatos.Rows(0)("usrCco") + "', ")
                sb.Append("usrRfc:'" + DtDatos.Rows(0)("usrRfc") + "', ")
                sb.Append("usrRfc2:'" + DtDatos.Rows(0)("usrRfc2") + "' ")
                sb.Append("}")
            Else
                sb.Append("{ success:false, msg:'No se encontraron datos'}")
            End If

            Dim result As String = sb.ToString

            Response.ContentType = "application/json; charset=utf-8"
            Response.Write(sb.ToString)
            Response.End()
            Return
        Else
            Resultado = "{ success:false, msg:'Error Interno de sistema, Favor de intentar mas tarde y/o contacte al equipo de soporte tecnico'}"
            logE.ErrorProceso = "Usuarios"
            logE.ErrorModulo = "DataAccess"
            logE.ErrorMetodo = "getUsuario"
            logE.ErrorCodigo = ""
            logE.ErrorDesc = DataAccess._daError
            logE.logTxt("1")
        End If
        Response.ContentType = "application/json; charset=utf-8"
        Response.Write(Resultado)
        Response.End()
    End Sub

    ''' <summary>
    ''' Creates a user. Flags are lowercased before CBool, which accepts either case anyway. The
    ''' password is encrypted at once with the parameters login decrypts with, so only ciphertext
    ''' reaches DataAccess.
    ''' </summary>
    Public Sub insUsuario()
        Dim usuario As String = Request.Params("usuario").Trim
        Dim nombre As String = Request.Params("nombre").Trim
        Dim pass As String = Request.Params("pass").Trim
        Dim correo As String = Request.Params("correo").Trim
        Dim cc As String = Request.Params("cc").Trim
        Dim cco As String = Request.Params("cco").Trim
        Dim rfcE As String = Request.Params("rfcE").Trim
        Dim rfcR As String = Request.Params("rfcR").Trim
        Dim buscar As String = Request.Params("buscar").Trim.ToLower
        Dim cargar As String = Request.Params("cargar").Trim.ToLower
        Dim vPdf As String = Request.Params("vPdf").Trim.ToLower
        Dim vXml As String = Request.Params("vXml").Trim.ToLower
        Dim dPdf As String = Request.Params("dPdf").Trim.ToLower
        Dim dXml As String = Request.Params("dXml").Trim.ToLower
        Dim admin As String = Request.Params("admin").Trim.ToLower

        pass = encrypt.encryption.Encrypt(pass, "PASSPHRASE_PLACEHOLDER", "SALT_PLACEHOLDER", "SHA1", 2, "IV16_PLACEHOLDER", 256)


        Dim Resultado As String = String.Empty
        Dim validacionListasNegras As Boolean = True


        Dim mensajeListasNegras As String = String.Empty
        Dim estatus As String = "Confiable"
        ' The check runs only when the blacklist setting is on. rfcE is split on commas without
        ' trimming, so "AAA, BBB" checks " BBB" with its leading space. An empty rfcE still yields
        ' one empty entry, which is checked. rfcR is not checked.
        If CBool(boolListasNegras) Then
            For i As Integer = 0 To rfcE.Split(",").Count - 1 'RFC EMISIOR
                ' A failing RFC adds a message and blocks the insert, but the loop continues, so
                ' all failing RFCs are reported together. A passing RFC whose status is not
                ' "confiable" (compared lowercased) overwrites estatus, so the last such status
                ' wins. With "A,B", if A passes as Confiable and B passes with another status, B's
                ' status is stored.
                If Not _dllValidacion.validaListaNegra(rfcE.Split(",")(i).ToString) Then
                    mensajeListasNegras &= "El usuario no se puede dar de alta <br>"
                    mensajeListasNegras &= "Descripcion:El siguiente RFC " & rfcE.Split(",")(i).ToString & " se encuentra con estatus de " & _dllValidacion.EstatusListasNegras & " en las Listas Negras del SAT" & "<br>"
                    validacionListasNegras = False
                Else
                    If Not _dllValidacion.EstatusListasNegras.ToLower.ToString.Equals("confiable") Then
                        estatus = _dllValidacion.EstatusListasNegras.ToString
                    End If
                End If
            Next
        End If

        ' estatus stays "Confiable" when the check is off or when each passing RFC reported
        ' Confiable. It is stored with the new user.
        If validacionListasNegras Then
            If DataAccess.insUsuario(usuario, nombre, pass, correo, cc, cco, rfcE, rfcR, CBool(buscar), CBool(cargar), CBool(vPdf), CBool(vXml), CBool(dPdf), CBool(dXml), CBool(admin), estatus) Then
                Resultado = "{ success:true, msg:'Usuario actualizado correctamente'}"
            Else
                ' A DataAccess error containing "ya existe" (a duplicate user) is shown to the
                ' client as is and not logged. Any other failure gets the generic reply and a log
                ' entry.
                If DataAccess._daError.Contains("ya existe") Then
                    Resultado = "{ success:false, msg:'" + DataAccess._daError + "'}"
                Else
                    Resultado = "{ success:false, msg:'Error Interno de sistema, Favor de intentar mas tarde y/o contacte al equipo de soporte tecnico'}"
                    logE.ErrorProceso = "Usuarios"
                    logE.ErrorModulo = "DataAccess"
                    logE.ErrorMetodo = "insUsuario"
                    logE.ErrorCodigo = ""
                    logE.ErrorDesc = DataAccess._daError
                    logE.logTxt("1")
                End If
            End If
        Else
            ' The collected blacklist messages, already separated with <br> tags, become the reply
            ' text, which the client displays as HTML.
            Resultado = "{ success:false, msg:'" + mensajeListasNegras + "' }"
        End If

        Response.ContentType = "application/json; charset=utf-8"
        Response.Write(Resultado)
        Response.End()
    End Sub

    ''' <summary>
    ''' Updates profile fields only; password and permission flags have their own handlers. Unlike
    ''' insUsuario, the RFC lists are passed on with no blacklist check in this handler.
    ''' </summary>
    Public Sub updUsuario()
        Dim id As String = Request.Params("id").Trim
        Dim usuario As String = Request.Params("usuario").Trim
        Dim nombre As String = Request.Params("nombre").Trim
        Dim correo As String = Request.Params("correo").Trim
        Dim cc As String = Request.Params("cc").Trim
        Dim cco As String = Request.Params("cco").Trim
        Dim rfcE As String = Request.Params("rfcE").Trim
        Dim rfcR As String = Request.Params("rfcR").Trim

        Dim Resultado As String = String.Empty

        If DataAccess.updUsuario(id, usuario, nombre, correo, cc, cco, rfcE, rfcR) Then
            Resultado = "{ success:true, msg:'Usuario actualizado correctamente'}"
        Else
            Resultado = "{ success:false, msg:'Error Interno de sistema, Favor de intentar mas tarde y/o contacte al equipo de soporte tecnico'}"
            logE.ErrorProceso = "Usuarios"
            logE.ErrorModulo = "DataAccess"
            logE.ErrorMetodo = "updUsuario"
            logE.ErrorCodigo = ""
            logE.ErrorDesc = DataAccess._daError
            logE.logTxt("1")
        End If

        Response.ContentType = "application/json; charset=utf-8"
        Response.Write(Resultado)
        Response.End()
    End Sub

    ''' <summary>
    ''' Deletes by id. The reply depends only on the Boolean returned by DataAccess.delUsuario.
    ''' </summary>
    Public Sub delUsuario()
        Dim id As String = Request.Params("id").Trim
        Dim Resultado As String = String.Empty

        If DataAccess.delUsuario(id) Then
            Resultado = "{ success:true, msg:'Usuario eliminado correctamente'}"
        Else
            Resultado = "{ success:false, msg:'Error Interno de sistema, Favor de intentar mas tarde y/o contacte al equipo de soporte tecnico'}"
            logE.ErrorProceso = "Usuarios"
            logE.ErrorModulo = "DataAccess"
            logE.ErrorMetodo = "delUsuario"
            logE.ErrorCodigo = ""
            logE.ErrorDesc = DataAccess._daError
            logE.logTxt("1")
        End If

        Response.ContentType = "application/json; charset=utf-8"
        Response.Write(Resultado)
        Response.End()
    End Sub

    ''' <summary>
    ''' Admin-side password reset for the user given by "id". The "pass" parameter is read twice.
    ''' pass keeps the typed text for the notification mail, and real_password is encrypted for
    ''' storage with the same parameters login decrypts with.
    ''' </summary>
    Public Sub updPassword()
        Dim id As String = Request.Params("id").Trim
        Dim usuario As String = Request.Params("usuario").Trim
        Dim nombre As String = Request.Params("nombre").Trim
        Dim correo As String = Request.Params("correo").Trim
        Dim cc As String = Request.Params("cc").Trim
        Dim cco As String = Request.Params("cco").Trim
        Dim pass As String = Request.Params("pass").Trim
        Dim real_password As String = Request.Params("pass").Trim

        Dim msg As New StringBuilder
        Dim mail As New Mail

        msg.Append("<table style='FONT-SIZE: 8pt; WIDTH: 850px; FONT-FAMILY: Tahoma' cellpadding='1' cellspacing='1' border='0'>")
        msg.Append("<tr>")
        msg.Append("<td><b>El password del usuario " & nombre & " a sido cambiado</b></td>")
        msg.Append("</tr>")
        msg.Append("</table>")

        msg.Append("<br />")

        msg.Append("<table style='FONT-SIZE: 8pt; WIDTH: 850px; FONT-FAMILY: Tahoma' cellpadding='1' cellspacing='1' border='0'>")
        msg.Append("<tr>")
        msg.Append("<td width='150'><b>Fecha</b></td>")
        ' In a custom format string "/" is the culture's date separator, not a literal slash. The
        ' Fecha cell therefore shows, for example, "-" on a server whose culture uses that
        ' separator.
        msg.Append("<td>" & Date.Now.ToString("yyyy/MM/dd HH:mm:ss") & "</td>")
        msg.Append("</tr>")
        msg.Append("<tr>")
        msg.Append("<td width='150'><b>Nombre</b></td>")
        msg.Append("<td>" & nombre & "</td>")
        msg.Append("</tr>")
        msg.Append("<tr>")
        msg.Append("<td width='150'><b>Usuario</b></td>")
        msg.Append("<td>" & usuario & "</td>")
        msg.Append("</tr>")
        msg.Append("<tr>")
        msg.Append("<td width='150'><b>Nuevo Password</b></td>")
        msg.Append("<td>" & pass & "</td>")
        msg.Append("</tr>")
        msg.Append("</table>")

        Dim Resultado As String = String.Empty
        ' Encryption happens only after the mail body is built, so the message carries the
        ' password as typed.
        real_password = encrypt.encryption.Encrypt(real_password, "PASSPHRASE_PLACEHOLDER", "SALT_PLACEHOLDER", "SHA1", 2, "IV16_PLACEHOLDER", 256)

        ' Mail is sent only after the database update succeeds. Because the stored password has
        ' already changed, a mail failure still returns success:true with a notice appended. The
        ' first sendMail argument is usrRfc2 from the caller's own session, not from the target
        ' user.
        If DataAccess.updPassword(id, real_password) Then
            Resultado = "{ success:true, msg:'Usuario actualizado correctamente'}"

            'enviar correo
            If Not mail.sendMail(Session("usrRfc2"), msg.ToString, "CFD Manager Recepcion Cambio Password", correo, cc, cco, "", False) Then
                Resultado = "{ success:true, msg:'Usuario actualizado correctamente<br>Fallo de Envio por Correo<br><br>Favor de verificar la conexion de red e intentar mas tarde y/o contacte al equipo de soporte tecnico'}"
                logE.ErrorProceso = "Actualizar password usuario"
                logE.ErrorModulo = "Mail"
                logE.ErrorMetodo = "sendMail"
                logE.ErrorCodigo = ""
                logE.ErrorDesc = mail._mailError
                logE.logTxt("1")
            End If
        Else
            Resultado = "{ success:false, msg:'Error Interno de sistema, Favor de intentar mas tarde y/o contacte al equipo de soporte tecnico'}"
            logE.ErrorProceso = "Usuarios"
            logE.ErrorModulo = "DataAccess"
            logE.ErrorMetodo = "updPassword"
            logE.ErrorCodigo = ""
            logE.ErrorDesc = DataAccess._daError
            logE.logTxt("1")
        End If

        Response.ContentType = "application/json; charset=utf-8"
        Response.Write(Resultado)
        Response.End()
    End Sub

    ''' <summary>
    ''' Always returns an empty store (totalCount "0" and an empty data array) without reading any
    ''' parameter or data.
    ''' </summary>
    Public Sub loadRfcE1()
        Dim sw As New StringWriter
        Dim writer As New JsonTextWriter(sw)

        Using writer
            With writer
                .WriteStartObject()
                .WriteMember("totalCount")
                .WriteString("0")
                .WriteMember("data")
                .WriteStartArray()

                .WriteEndArray()
                .WriteEndObject()
            End With
        End Using

        Response.ContentType = "application/json; charset=utf-8"
        Response.Write(sw.ToString)
        Response.End()

        Return
    End Sub

    ''' <summary>
    ''' Lists the issuer RFCs assigned to user "id". The comma-separated usrRfc of the first
    ''' returned row is expanded into one object per RFC. totalCount is the number of rows, not of
    ''' RFCs: "AAA,,BBB" yields two objects with totalCount "1".
    ''' </summary>
    Public Sub loadRfcE2()
        Dim id As String = Request.Params("id").Trim
        Dim dtRfc As New DataTable
        If DataAccess.getUsuarioFiltroRfc(id, dtRfc) Then
            Dim sw As New StringWriter
            Dim writer As New JsonTextWriter(sw)

            Dim strJson As String

            Using writer
                With writer
                    .WriteStartObject()
                    .WriteMember("totalCount")
                    .WriteString(dtRfc.Rows.Count.ToString)
                    .WriteMember("data")
                    .WriteStartArray()

                    If dtRfc.Rows.Count > 0 Then
                        For i As Integer = 0 To dtRfc.Rows(0)("usrRfc").ToString.Trim.Split(",").Length - 1
                            ' Blank entries are detected on the trimmed piece, but the piece is
                            ' written untrimmed, so "AAA, BBB" emits " BBB" with its space.
                            If Not dtRfc.Rows(0)("usrRfc").ToString.Trim.Split(",")(i).Trim.Equals(String.Empty) Then
                                .WriteStartObject()
                                .WriteMember("usrRfc")
                                .WriteString(dtRfc.Rows(0)("usrRfc").ToString.Trim.Split(",")(i))
                                .WriteEndObject()
                            End If
                        Next
                    End If

                    .WriteEndArray()
                    .WriteEndObject()
                End With
            End Using

            Response.ContentType = "application/json; charset=utf-8"
            Response.Write(sw.ToString)
            strJson = sw.ToString()
            Response.End()

            Return
        End If
    End Sub

    ''' <summary>
    ''' Returns the same fixed empty store as loadRfcE1.
    ''' </summary>
    Public Sub loadRfcR1()
        Dim sw As New StringWriter
        Dim writer As New JsonTextWriter(sw)

        Using writer
            With writer
                .WriteStartObject()
                .WriteMember("totalCount")
                .WriteString("0")
                .WriteMember("data")
                .WriteStartArray()

                .WriteEndArray()
                .WriteEndObject()
            End With
        End Using

        Response.ContentType = "application/json; charset=utf-8"
        Response.Write(sw.ToString)
        Response.End()

        Return
    End Sub

    ''' <summary>
    ''' Same expansion as loadRfcE2, but over usrRfc2 from getUsuarioFiltroRfc2. Items still use the
    ''' member name usrRfc, matching loadRfcE2's output.
    ''' </summary>
    Public Sub loadRfcR2()
        Dim id As String = Request.Params("id").Trim
        Dim dtRfc As New DataTable
        If DataAccess.getUsuarioFiltroRfc2(id, dtRfc) Then
            Dim sw As New StringWriter
            Dim writer As New JsonTextWriter(sw)

            Dim strJson As String

            Using writer
                With writer
                    .WriteStartObject()
                    .WriteMember("totalCount")
                    .WriteString(dtRfc.Rows.Count.ToString)
                    .WriteMember("data")
                    .WriteStartArray()

                    If dtRfc.Rows.Count > 0 Then
                        For i As Integer = 0 To dtRfc.Rows(0)("usrRfc2").ToString.Trim.Split(",").Length - 1
                            If Not dtRfc.Rows(0)("usrRfc2").ToString.Trim.Split(",")(i).Trim.Equals(String.Empty) Then
                                .WriteStartObject()
                                .WriteMember("usrRfc")
                                .WriteString(dtRfc.Rows(0)("usrRfc2").ToString.Trim.Split(",")(i))
                                .WriteEndObject()
                            End If
                        Next
                    End If

                    .WriteEndArray()
                    .WriteEndObject()
                End With
            End Using

            Response.ContentType = "application/json; charset=utf-8"
            Response.Write(sw.ToString)
            strJson = sw.ToString()
            Response.End()

            Return
        End If
    End Sub

    ''' <summary>
    ''' Invoice search with paging done in memory. getFacturas receives the filters and sort/dir and
    ''' fills DtDatos with every matching row. totalCount is that full count, and only the window
    ''' from start to start+limit-1 is written. fecha1/fecha2 have "/" removed, so a client
    ''' "yyyy/MM/dd" reaches the query as "yyyyMMdd".
    ''' </summary>
    Public Sub loadFacturas()
        ' Every parameter here must be present, because Request.Params returns Nothing for a
        ' missing key and .ToString on it throws. start and limit must also be numeric for CInt
        ' below.
        Dim start As String = Request.Params("start").ToString.Trim
        Dim limit As String = Request.Params("limit").ToString.Trim
        Dim order As String = Request.Params("sort").ToString.Trim
        Dim dir As String = Request.Params("dir").ToString.Trim
        Dim fecha1 As String = Request.Params("fecha1").ToString.Trim.Replace("/", "")
        Dim fecha2 As String = Request.Params("fecha2").ToString.Trim.Replace("/", "")
        Dim serie As String = Request.Params("serie").ToString.ToUpper().Trim
        Dim folio As String = Request.Params("folio").ToString.ToUpper().Trim
        Dim rfcE As String = Request.Params("rfcE").ToString.ToUpper().Trim
        Dim rfcR As String = Request.Params("rfcR").ToString.ToUpper().Trim
        Dim estatusLN As String = Request.Params("estatusLN").ToString.Trim()
        Dim DtDatos As New DataTable

        If DataAccess.getFacturas(serie, folio, rfcE, rfcR, fecha1, fecha2, order, dir, DtDatos, estatusLN) Then
            Dim sw As New StringWriter
            Dim writer As New JsonTextWriter(sw)

            Using writer
                With writer
                    .WriteStartObject()
                    .WriteMember("totalCount")
                    .WriteString(DtDatos.Rows.Count.ToString)
                    .WriteMember("data")
                    .WriteStartArray()

                    If DtDatos.Rows.Count > 0 Then
                        ' Clamps the page to the rows available. With 45 rows, start 40 and limit
                        ' 20, rowsTotal is 60 and limit becomes 20-15=5, so rows 40 to 44 are
                        ' written. If start is past the end, e.g. 50, limit becomes -5 and the
                        ' loop writes nothing. limit is a String, so the subtraction uses implicit
                        ' numeric conversion and stores the result back as text.
                        Dim rowsTotal As Integer = CInt(start) + CInt(limit)
                        Dim totalDatos As Integer = DtDatos.Rows.Count
                        If rowsTotal > totalDatos Then
                            limit = limit - (rowsTotal - totalDatos)
                        End If

                        Dim fechaF As String = String.Empty
                        Dim fechaC As String = String.Empty
                        For i As Integer = CInt(start) To CInt(start) + CInt(limit) - 1
                            ' FECHA and FECHA2 must be at least eight characters in yyyyMMdd form;
                            ' they are rewritten as yyyy/MM/dd. The request's fecha2 is no longer
                            ' needed after getFacturas, so the variable is reused for the row
                            ' value.
                            fechaF = DtDatos.Rows(i)("FECHA").ToString.Trim
                            fecha2 = DtDatos.Rows(i)("FECHA2").ToString.Trim
                            fechaF = fechaF.Substring(0, 4) + "/" + fechaF.Substring(4, 2) + "/" + fechaF.Substring(6, 2)
                            fecha2 = fecha2.Substring(0, 4) + "/" + fecha2.Substring(4, 2) + "/" + fecha2.Substring(6, 2)

                            .WriteStartObject()
                            .WriteMember("ID")
                            .WriteString(DtDatos.Rows(i)("ID").ToString.Trim)
                            .WriteMember("SERIE")
                            .WriteString(DtDatos.Rows(i)("SERIE").ToString.Trim)
                            .WriteMember("FOLIO")
                            .WriteString(DtDatos.Rows(i)("FOLIO").ToString.Trim)
                            .WriteMember("VERSION")
                            .WriteString(DtDatos.Rows(i)("VERSION").ToString.Trim)
                            .WriteMember("NOMBRE")
                            .WriteString(DtDatos.Rows(i)("NOMBRE").ToString.Trim)
                            .WriteMember("RFC")
                            .WriteString(DtDatos.Rows(i)("RFC").ToString.Trim)
                            .WriteMember("NOMBRE2")
                            .WriteString(DtDatos.Rows(i)("NOMBRE2").ToString.Trim)
                            .WriteMember("RFC2")
                            .WriteString(DtDatos.Rows(i)("RFC2").ToString.Trim)
                            .WriteMember("FECHA")
                            .WriteString(fechaF)
                            .WriteMember("FECHA2")
                            .WriteString(fecha2)
                            .WriteMember("TOTAL")
                            .WriteString(DtDatos.Rows(i)("TOTAL").ToString.Trim)
                            .WriteMember("METODOPAGO")
                            .WriteString(DtDatos.Rows(i)("METODOPAGO").ToString.Trim)
                            .WriteMember("UUID")
                            .WriteString(DtDatos.Rows(i)("UUID").ToString.Trim)
                            .WriteMember("USUARIO")
                            .WriteString(DtDatos.Rows(i)("USUARIO").ToString.Trim)

                            ' With the blacklist setting on, each row also carries ESTATUSIDLN and
                            ' FECHALN. FECHALN holds the same formatted FECHA2 value.
                            If CBool(boolListasNegras) Then
                                .WriteMember("ESTATUSIDLN")
                                .WriteString(DtDatos.Rows(i)("ESTATUSIDLN").ToString.Trim)
                                .WriteMember("FECHALN")
                                .WriteString(fecha2)
                            End If


                            .WriteEndObject()
                        Next
                    End If


                    .WriteEndArray()
                    .WriteEndObject()
                End With
            End Using

            Response.ContentType = "application/json; charset=utf-8"
            Response.Write(sw.ToString)
            Response.End()
            Return
        End If
    End Sub

    ''' <summary>
    ''' Receives one XML comprobante as a raw multipart body and parses it by hand rather than
    ''' through Request.Files. The body is read whole and decoded as text, then the file name and
    ''' XML are cut out by searching for header strings. A session "usuario" value is required.
    ''' </summary>
    Public Sub uploadField()
        Dim datapost As Byte() = Request.BinaryRead(Request.TotalBytes)
        Dim Resultado As String = String.Empty
        Dim xmlData As String = String.Empty
        Dim nmFile As String = String.Empty
        Dim Resultado2 As String = String.Empty
        Dim valida As Boolean = False
        Dim existe As Integer
        Dim strm As New MemoryStream(datapost)
        Dim xml As New StreamReader(strm)
        Dim validar As New ValidarCFD
        Dim LcSession As New Start


        Dim usuario = Session("usuario")
        If Not usuario Is Nothing Then
            strm.Seek(0, SeekOrigin.Begin)
            xmlData = xml.ReadToEnd
            ' The part must contain "Content-Type: text/xml" at a position above 0. Anything else
            ' is rejected as not XML.
            If xmlData.IndexOf("Content-Type: text/xml") > 0 Then
                ' IndexOf("filename")+10 skips the eight letters plus the = and opening quote. The
                ' end is three characters before the first "Content-Type", dropping the closing
                ' quote and CR LF. For filename="C:\dir\f.xml" this yields C:\dir\f.xml, and the
                ' next line keeps only f.xml after the last backslash.
                nmFile = xmlData.Substring(xmlData.IndexOf("filename") + 10, xmlData.IndexOf("Content-Type") - 3 - (xmlData.IndexOf("filename") + 10))
                nmFile = nmFile.Substring(nmFile.LastIndexOf("\") + 1, nmFile.Length - (nmFile.LastIndexOf("\") + 1))

                ' 22 is the length of "Content-Type: text/xml". The text after it is then cut at
                ' its last ">", so the closing multipart boundary is dropped.
                xmlData = xmlData.Substring(xmlData.IndexOf("Content-Type: text/xml") + 22)
                xmlData = xmlData.Substring(0, xmlData.LastIndexOf(">") + 1).Trim

                If xmlData.Trim.Length > 0 Then
                    xmlData = xmlData.Substring(xmlData.IndexOf("<"), (xmlData.LastIndexOf(">") + 1) - xmlData.IndexOf("<")).Trim
                    ' Keeps everything up to and including the last "Comprobante>" (12
                    ' characters). Anything after the closing root element is discarded before
                    ' validation.
                    xmlData = xmlData.Substring(0, xmlData.LastIndexOf("Comprobante>") + 12)
                    ' validarXML returns pass/fail and leaves its message in _resultado and its
                    ' per-check rows in _arrValidacion. A success reply carries the id held in
                    ' session key "cfdid".
                    valida = validar.validarXML(xmlData, nmFile)
                    If valida Then
                        Resultado = "{ success:true, msg:'" + validar._resultado + "' , id:'" + LcSession.Session("cfdid") + "'}"
                        Resultado2 = "Comprobante Valido"
                    Else
                        Resultado = "{ success:false, msg:'Comprobante Invalido <br><br>" + validar._resultado + "'}"
                        Resultado2 = "Comprobante Invalido <br><br>" + validar._resultado
                    End If
                    ' A notification mail is sent for valid and invalid documents alike. Its
                    ' result does not change the reply.
                    valida = validar.enviaCorreo(Resultado2)
                Else
                    Resultado = "{ success:false, msg:'Documento vacio'}"
                End If
            Else
                Resultado = "{ success:false, msg:'Documento invalido<br><br>Se espera un archivo XML'}"
            End If
        Else
            Resultado = "{ success:false, msg:'Sesion de usuario Expirada'}"
        End If


        ' _arrValidacion is a 3-by-N array whose first index selects id, check name and result, so
        ' Length/3 gives N; for example, Length 30 gives 10 rows. When no validation ran (expired
        ' session, non-XML or empty document), CargaArrayValidacion fills it first, so a grid is
        ' still stored.
        If validar._arrValidacion Is Nothing Then
            validar.CargaArrayValidacion()
            existe = validar._arrValidacion.Length / 3
        Else
            existe = validar._arrValidacion.Length / 3
        End If

        Dim sw As New StringWriter

        Using writer As New JsonTextWriter(sw)
            ' Begin writing the object.
            With writer
                .WriteStartObject()
                .WriteMember("totalCount")
                .WriteString(existe.ToString)
                .WriteMember("data")
                .WriteStartArray()
                For i = 0 To existe - 1
                    .WriteStartObject()
                    .WriteMember("id")
                    .WriteNumber(validar._arrValidacion(0, i).ToString)
                    .WriteMember("validacion")
                    .WriteString(validar._arrValidacion(1, i).ToString)
                    .WriteMember("resultado")
                    .WriteString(validar._arrValidacion(2, i).ToString)
                    .WriteEndObject()
                Next
                .WriteEndArray()
                .WriteEndObject()

            End With

        End Using
        ' The validation grid JSON is kept in session under "validacion", and loadValidacion
        ' returns it in a later request. The reply to this upload itself carries only success, msg
        ' and, on success, id.
        Session.Add("validacion", sw.ToString)

        Response.ContentType = "text/html; charset=utf-8"

        Response.Write(Resultado)

        Response.End()


    End Sub

    ''' <summary>
    ''' Returns the grid stored by the last upload in this session. It has to follow an upload,
    ''' because an absent "validacion" key makes .ToString throw.
    ''' </summary>
    Public Sub loadValidacion()
        Dim Resultado As String = String.Empty
        Dim LcSession As New Start
        Resultado = LcSession.Session("validacion").ToString

        Response.ContentType = "application/json; charset=utf-8"
        Response.Write(Resultado)
        Response.End()
    End Sub

    ''' <summary>
    ''' Builds an encrypted token for a download link from an action name (param1) and its argument
    ''' (param2), joined as "action|argument".
    ''' </summary>
    Public Sub encriptarParams() 'PARA DESCARGAR 
        Dim str, str2 As String
        Dim encript As String = String.Empty
        Dim resultado As String = String.Empty
        str = Request.Params("param1").Trim.Replace(vbCr, "").Replace(vbLf, "")
        str2 = Request.Params("param2").Trim.Replace(vbCr, "").Replace(vbLf, "")
        Dim idGuid As String = String.Empty

        ' For the user Excel export, the argument is stored in
        ' descargaExcelUsuarios.idExcelUsusarios under a fresh GUID. The token then carries only
        ' that GUID, which is the key to the stored value.
        If str = "generarXLSUsuarios" Then
            idGuid = Guid.NewGuid().ToString()
            descargaExcelUsuarios.idExcelUsusarios.Add(idGuid, str2)
            str2 = idGuid
        End If

        encript = str + "|" + str2
        ' The token is encrypted with the same parameters as passwords. Every "+" is then changed
        ' to "-", because a "+" in a query string decodes as a space. The swap must be reversed
        ' before the value can be decrypted.
        encript = encrypt.encryption.Encrypt(encript, "PASSPHRASE_PLACEHOLDER", "SALT_PLACEHOLDER", "SHA1", 2, "IV16_PLACEHOLDER", 256)
        encript = encript.Replace("+", "-")
        resultado = "{ success:true, msg:'" + encript + "'}"
        Response.ContentType = "application/json; charset=utf-8"
        Response.Write(resultado)
        Response.End()
    End Sub

    ''' <summary>
    ''' Stores two PDFs for invoice cfdId in one call. Request.Files(0) is the invoice PDF and
    ''' Request.Files(1) the extra PDF, so the form must post both file fields even if one is left
    ''' empty. An empty field has ContentLength 0, and New Byte(-1) gives an empty array.
    ''' </summary>
    Public Sub uploadPdfExtra()
        Dim Resultado As String = String.Empty
        Dim rutaBase As String = String.Empty
        Dim LcSession As New Start

        Dim fExt1, fExt2 As String


        Dim File1 As HttpPostedFile = Request.Files(0)
        Dim bCfd(File1.ContentLength - 1) As Byte
        Dim s1 As Stream = File1.InputStream
        s1.Read(bCfd, 0, File1.ContentLength)

        Dim File2 As HttpPostedFile = Request.Files(1)
        Dim bExtra(File2.ContentLength - 1) As Byte
        Dim s2 As Stream = File2.InputStream
        s2.Read(bExtra, 0, File2.ContentLength)

        'validar tamaño de archivos
        Dim TamanoCfd As Integer = bCfd.Length / 1024
        ' Sizes are whole KB. The Double quotient is rounded to Integer with banker's rounding, so
        ' 1,049,088 bytes (1024.5) becomes 1024 and passes, while 1,049,089 bytes becomes 1025 and
        ' is rejected as over 1 MB.
        Dim TamanoExtra As Integer = bExtra.Length / 1024

        Dim cfdId As String = Request.Params("cfdId").ToString.Trim
        Dim Errores As New System.Text.StringBuilder
        Dim Resultado4 As New System.Text.StringBuilder

        Dim file1valido As Boolean = True
        Dim file2valido As Boolean = True
        Dim file3valido As Boolean = True


        'VALIDAR EXTENSION
        fExt1 = IO.Path.GetExtension(File1.FileName).Replace(".", "")
        ' GetExtension includes the dot, which is removed here; the comparison below lowercases
        ' the result.
        fExt2 = IO.Path.GetExtension(File2.FileName).Replace(".", "")

        ' An oversized file fails the whole request, and its buffer is replaced by a one-element
        ' array (New Byte(0) holds one byte). file1valido is the single flag checked for both
        ' files from here on.
        If TamanoCfd > 1024 Then
            file1valido = False
            bCfd = New Byte(0) {}
            Errores.Append("Archivo PDF CFD excede el Tamaño Permitido<br>Tamaño Maximo 1MB<br><br>")
        End If

        If TamanoExtra > 1024 Then
            file1valido = False
            bExtra = New Byte(0) {}
            Errores.Append("Archivo PDF Extra excede el Tamaño Permitido<br>Tamaño Maximo 1MB<br><br>")
        End If

        If file1valido Then
            ' Both files empty is an error, but one empty file is allowed and is stored as an
            ' empty array. The extension test applies only to a non-empty file and ignores case,
            ' so "scan.PDF" passes.
            If bCfd.Length = 0 And bExtra.Length = 0 Then
                file1valido = False
                Errores.Append("No se selecciono Archivo PDF Cfd para su Almacenamiento<br>Favor de Seleccionar<br><br>")
                Errores.Append("No se selecciono Archivo PDF Extra para su Almacenamiento<br>Favor de Seleccionar<br><br>")
            Else
                If bCfd.Length > 0 AndAlso Not fExt1.ToLower.Equals("pdf") Then
                    file1valido = False
                    Errores.Append("El archivo que esta intentando cargar en PDF Cfd no es un archivo PDF<br>Favor de Validar")
                End If
                If bExtra.Length > 0 AndAlso Not fExt2.ToLower.Equals("pdf") Then
                    file1valido = False
                    Errores.Append("El archivo que esta intentando cargar en PDF Extra no es un archivo PDF<br>Favor de Validar")
                End If
            End If
        End If

        If file1valido Then
            'Funcion que almacena archivo pdf
            If Not DataAccess.insPdfExtra(cfdId, bCfd, bExtra) Then
                file1valido = False
                Errores.Append(DataAccess._daError.Replace("'", ""))
            End If
        End If

        ' Size, extension, empty-selection and storage failures all produce the same generic
        ' reply. The log entry takes its description from DataAccess._daError in each case.
        If file1valido Then
            Resultado = "{ success:true, msg:'Archivos almacenados correctamente'}"
        Else
            Resultado = "{ success:false, msg:'Error Interno de sistema, Favor de intentar mas tarde y/o contacte al equipo de soporte tecnico'}"
            logE.ErrorProceso = "Cargar pdf extra"
            logE.ErrorModulo = "DataAccess"
            logE.ErrorMetodo = "insPdfExtra"
            logE.ErrorCodigo = ""
            logE.ErrorDesc = DataAccess._daError
            logE.logTxt("1")
        End If
        ' The reply is sent as text/html, as in uploadField.
        Response.ContentType = "text/html; charset=utf-8"
        Response.Write(Resultado)
        Response.End()
    End Sub

    ''' <summary>
    ''' Lists receptor configurations. recMailPass and recMailUserPass are always written as empty
    ''' strings, so stored mail passwords are not sent in this list.
    ''' </summary>
    Public Sub loadReceptores()
        Dim DtUsuarios As New DataTable
        If DataAccess.getReceptores(DtUsuarios) Then
            Dim sw As New StringWriter
            Dim writer As New JsonTextWriter(sw)

            Dim strJson As String

            Using writer
                With writer
                    .WriteStartObject()
                    .WriteMember("totalCount")
                    .WriteString(DtUsuarios.Rows.Count.ToString)
                    .WriteMember("data")
                    .WriteStartArray()

                    If DtUsuarios.Rows.Count > 0 Then
                        For Each row As DataRow In DtUsuarios.Rows
                            .WriteStartObject()
                            .WriteMember("recRfc")
                            .WriteString(row("recRfc").ToString.Trim)
                            .WriteMember("recNombre")
                            .WriteString(row("recNombre").ToString.Trim)
                            .WriteMember("recLicencia")
                            .WriteString(row("recLicencia").ToString.Trim)
                            .WriteMember("recSmtpDir")
                            .WriteString(row("recSmtpDir").ToString.Trim)
                            .WriteMember("recSmtpPort")
                            .WriteString(row("recSmtpPort").ToString.Trim)
                            .WriteMember("recMailFrom")
                            .WriteString(row("recMailFrom").ToString.Trim)
                            .WriteMember("recMailPass")
                            .WriteString(String.Empty)
                            .WriteMember("recMailSsl")
                            .WriteString(row("recMailSsl").ToString.Trim)
                            .WriteMember("recMailUserName")
                            .WriteString(row("recMailUserName").ToString.Trim)
                            .WriteMember("recMailUserPass")
                            .WriteString(String.Empty)
                            .WriteMember("recMailDominio")
                            .WriteString(row("recMailDominio").ToString.Trim)
                            .WriteEndObject()
                        Next
                    End If

                    .WriteEndArray()
                    .WriteEndObject()
                End With
            End Using

            Response.ContentType = "application/json; charset=utf-8"
            Response.Write(sw.ToString)
            strJson = sw.ToString()
            Response.End()

            Return
        End If
    End Sub

    ''' <summary>
    ''' Registers a receptor with its SMTP settings. All eleven parameters must be present, and each
    ''' is passed to DataAccess.insReceptor as trimmed text; port and SSL are not converted here.
    ''' </summary>
    Public Sub insReceptor()
        Dim rfc As String = Request.Params("rfc").Trim
        Dim razonS As String = Request.Params("razonS").Trim
        Dim licencia As String = Request.Params("licencia").Trim
        Dim smtpD As String = Request.Params("smtpD").Trim
        Dim smtpP As String = Request.Params("smtpP").Trim
        Dim mail As String = Request.Params("mail").Trim
        Dim mailP As String = Request.Params("mailP").Trim
        Dim mailA As String = Request.Params("mailA").Trim
        Dim mailUser As String = Request.Params("mailUser").Trim
        Dim mailPass As String = Request.Params("mailPass").Trim
        Dim mailDominio As String = Request.Params("mailDominio").Trim

        Dim Resultado As String = String.Empty

        If DataAccess.insReceptor(rfc, razonS, licencia, smtpD, smtpP, mail, mailP, mailA, mailUser, mailPass, mailDominio) Then
            Resultado = "{ success:true, msg:'Receptor registrado correctamente'}"
        Else
            Resultado = "{ success:false, msg:'Error Interno de sistema, Favor de intentar mas tarde y/o contacte al equipo de soporte tecnico'}"
            logE.ErrorProceso = "Receptores"
            logE.ErrorModulo = "DataAccess"
            logE.ErrorMetodo = "insReceptor"
            logE.ErrorCodigo = ""
            logE.ErrorDesc = DataAccess._daError
            logE.logTxt("1")
        End If

        Response.ContentType = "application/json; charset=utf-8"
        Response.Write(Resultado)
        Response.End()
    End Sub

    ''' <summary>
    ''' Takes the same parameters as insReceptor. loadReceptores sends the two password fields
    ''' empty, so an edit posted without retyping them sends empty mailP and mailPass. How
    ''' DataAccess.updReceptor treats an empty value decides what happens to the stored password.
    ''' </summary>
    Public Sub updReceptor()
        Dim rfc As String = Request.Params("rfc").Trim
        Dim razonS As String = Request.Params("razonS").Trim
        Dim licencia As String = Request.Params("licencia").Trim
        Dim smtpD As String = Request.Params("smtpD").Trim
        Dim smtpP As String = Request.Params("smtpP").Trim
        Dim mail As String = Request.Params("mail").Trim
        Dim mailP As String = Request.Params("mailP").Trim
        Dim mailA As String = Request.Params("mailA").Trim
        Dim mailUser As String = Request.Params("mailUser").Trim
        Dim mailPass As String = Request.Params("mailPass").Trim
        Dim mailDominio As String = Request.Params("mailDominio").Trim

        Dim Resultado As String = String.Empty

        If DataAccess.updReceptor(rfc, razonS, licencia, smtpD, smtpP, mail, mailP, mailA, mailUser, mailPass, mailDominio) Then
            Resultado = "{ success:true, msg:'Receptor actualizado correctamente'}"
        Else
            Resultado = "{ success:false, msg:'Error Interno de sistema, Favor de intentar mas tarde y/o contacte al equipo de soporte tecnico'}"
            logE.ErrorProceso = "Receptores"
            logE.ErrorModulo = "DataAccess"
            logE.ErrorMetodo = "updReceptor"
            logE.ErrorCodigo = ""
            logE.ErrorDesc = DataAccess._daError
            logE.logTxt("1")
        End If

        Response.ContentType = "application/json; charset=utf-8"
        Response.Write(Resultado)
        Response.End()
    End Sub

    ''' <summary>
    ''' Deletes the receptor identified by its RFC.
    ''' </summary>
    Public Sub delReceptor()
        Dim rfc As String = Request.Params("rfc").Trim
        Dim Resultado As String = String.Empty

        If DataAccess.delReceptor(rfc) Then
            Resultado = "{ success:true, msg:'Receptor actualizado correctamente'}"
        Else
            Resultado = "{ success:false, msg:'Error Interno de sistema, Favor de intentar mas tarde y/o contacte al equipo de soporte tecnico'}"
            logE.ErrorProceso = "Receptores"
            logE.ErrorModulo = "DataAccess"
            logE.ErrorMetodo = "delReceptor"
            logE.ErrorCodigo = ""
            logE.ErrorDesc = DataAccess._daError
            logE.logTxt("1")
        End If

        Response.ContentType = "application/json; charset=utf-8"
        Response.Write(Resultado)
        Response.End()
    End Sub

    ''' <summary>
    ''' Records an uploaded folios file name through insFtpFolios. The Try also catches exceptions
    ''' thrown by DataAccess and logs them under module "Remote". Response.End sits outside the Try,
    ''' so its thread abort is not caught here.
    ''' </summary>
    Public Sub uploadFtpF()
        Dim Resultado As String = String.Empty
        Dim file As String = Request.Params("file").Trim

        Try
            If DataAccess.insFtpFolios(file) Then
                Resultado = "{ success:true, msg:'Registro guardado correctamente'}"
            Else
                Resultado = "{ success:false, msg:'Error Interno de sistema, Favor de intentar mas tarde y/o contacte al equipo de soporte tecnico'}"
                logE.ErrorProceso = "FTP"
                logE.ErrorModulo = "DataAccess"
                logE.ErrorMetodo = "insFtpFolios"
                logE.ErrorCodigo = ""
                logE.ErrorDesc = DataAccess._daError
                logE.logTxt("1")
            End If
        Catch ex As Exception
            Resultado = "{ success:false, msg:'Error Interno de sistema, Favor de intentar mas tarde y/o contacte al equipo de soporte tecnico'}"
            logE.ErrorProceso = "FTP"
            logE.ErrorModulo = "Remote"
            logE.ErrorMetodo = "uploadFtpF"
            logE.ErrorCodigo = ""
            logE.ErrorDesc = ex.Message
            logE.logTxt("1")
        End Try

        Response.ContentType = "application/json; charset=utf-8"
        Response.Write(Resultado)
        Response.End()
    End Sub

    ''' <summary>
    ''' Same flow as uploadFtpF, for certificate files through insFtpCertificados.
    ''' </summary>
    Public Sub uploadFtpC()
        Dim Resultado As String = String.Empty
        Dim file As String = Request.Params("file").Trim

        Try
            If DataAccess.insFtpCertificados(file) Then
                Resultado = "{ success:true, msg:'Registro guardado correctamente'}"
            Else
                Resultado = "{ success:false, msg:'Error Interno de sistema, Favor de intentar mas tarde y/o contacte al equipo de soporte tecnico'}"
                logE.ErrorProceso = "FTP"
                logE.ErrorModulo = "DataAccess"
                logE.ErrorMetodo = "insFtpCertificados"
                logE.ErrorCodigo = ""
                logE.ErrorDesc = DataAccess._daError
                logE.logTxt("1")
            End If
        Catch ex As Exception
            Resultado = "{ success:false, msg:'Error Interno de sistema, Favor de intentar mas tarde y/o contacte al equipo de soporte tecnico'}"
            logE.ErrorProceso = "FTP"
            logE.ErrorModulo = "Remote"
            logE.ErrorMetodo = "uploadFtpC"
            logE.ErrorCodigo = ""
            logE.ErrorDesc = ex.Message
            logE.logTxt("1")
        End Try

        Response.ContentType = "application/json; charset=utf-8"
        Response.Write(Resultado)
        Response.End()
    End Sub

    ''' <summary>
    ''' Lets the logged-in user change their own password. Identity and mail addresses come from the
    ''' session written at login, not from the request, so only "pass" is read from the client.
    ''' </summary>
    Public Sub updPassMenu()
        Dim pass As String = Request.Params("pass").Trim
        Dim LcSession As New Start

        'obtener variables de usuario
        Dim id As String = LcSession.Session("id")
        Dim usuario As String = LcSession.Session("usuario")
        Dim nombre As String = LcSession.Session("nombre")
        Dim correo As String = LcSession.Session("correo")
        Dim cc As String = LcSession.Session("cc")
        Dim cco As String = LcSession.Session("cco")

        Dim mail As New Mail
        Dim msg As New StringBuilder

        msg.Append("<table style='FONT-SIZE: 8pt; WIDTH: 850px; FONT-FAMILY: Tahoma' cellpadding='1' cellspacing='1' border='0'>")
        msg.Append("<tr>")
        msg.Append("<td><b>El password del usuario " & nombre & " a sido cambiado</b></td>")
        msg.Append("</tr>")
        msg.Append("</table>")

        msg.Append("<br />")

        msg.Append("<table style='FONT-SIZE: 8pt; WIDTH: 850px; FONT-FAMILY: Tahoma' cellpadding='1' cellspacing='1' border='0'>")
        msg.Append("<tr>")
        msg.Append("<td width='150'><b>Fecha</b></td>")
        msg.Append("<td>" & Date.Now.ToString("yyyy/MM/dd HH:mm:ss") & "</td>")
        msg.Append("</tr>")
        msg.Append("<tr>")
        msg.Append("<td width='150'><b>Nombre</b></td>")
        msg.Append("<td>" & nombre & "</td>")
        msg.Append("</tr>")
        msg.Append("<tr>")
        msg.Append("<td width='150'><b>Usuario</b></td>")
        msg.Append("<td>" & usuario & "</td>")
        msg.Append("</tr>")
        msg.Append("<tr>")
        msg.Append("<td width='150'><b>Password</b></td>")
        ' The mail shows the password as typed. It is encrypted afterward for storage, with the
        ' parameters login decrypts with.
        msg.Append("<td>" & pass & "</td>")
        msg.Append("</tr>")
        msg.Append("</table>")

        Dim Resultado As String = String.Empty
        pass = encrypt.encryption.Encrypt(pass, "PASSPHRASE_PLACEHOLDER", "SALT_PLACEHOLDER", "SHA1", 2, "IV16_PLACEHOLDER", 256)

        ' As in updPassword, a mail failure after a successful update still returns success:true
        ' with a notice appended.
        If DataAccess.updPassword(id, pass) Then
            Resultado = "{ success:true, msg:'Usuario actualizado correctamente'}"

            'enviar correo
            If Not mail.sendMail(Session("usrRfc2"), msg.ToString, "CFD Manager Recepcion Cambio Password", correo, cc, cco, "", False) Then
                Resultado = "{ success:true, msg:'Usuario actualizado correctamente<br>Fallo de Envio por Correo<br><br>Favor de verificar la conexion de red e intentar mas tarde y/o contacte al equipo de soporte tecnico'}"
                logE.ErrorProceso = "Actualizar password menu"
                logE.ErrorModulo = "Mail"
                logE.ErrorMetodo = "sendMail"
                logE.ErrorCodigo = ""
                logE.ErrorDesc = mail._mailError
                logE.logTxt("1")
            End If
        Else
            Resultado = "{ success:false, msg:'Error Interno de sistema, Favor de intentar mas tarde y/o contacte al equipo de soporte tecnico'}"
            logE.ErrorProceso = "Actualizar password menu"
            logE.ErrorModulo = "DataAccess"
            logE.ErrorMetodo = "updPassword"
            logE.ErrorCodigo = ""
            logE.ErrorDesc = DataAccess._daError
            logE.logTxt("1")
        End If

        Response.ContentType = "application/json; charset=utf-8"
        Response.Write(Resultado)
        Response.End()
    End Sub

    ''' <summary>
    ''' Muestra el texto del botón para la ayuda del usuario
    ''' </summary>
    ''' <remarks>Última modificación 23/06/2017 15:19</remarks>
    Public Sub btnSoporte()
        ' With the setting off, resultado stays empty and the reply body is empty. With it on, the
        ' reply is { success:true, msg:'1'}.
        Dim resultado As String = String.Empty

        If CBool(boolSoporte) Then
            resultado = "{ success:true, msg:'1'}"
        End If

        Response.ContentType = "application/json; charset=utf-8"
        Response.Write(resultado)
        Response.End()
    End Sub

    ''' <summary>
    ''' Genera un ticket de soporte en Zoho con los datos parametrizados
    ''' </summary>
    ''' <remarks>Última modificación 07/09/2017 13:00</remarks>
    Public Sub generaTicketZoho()
        ' Every ticket form parameter must be present, since .Trim is called on each.
        Dim result As String

        Dim subject As String = Request.Params("txtSubjectZoho").Trim
        Dim description As String = Request.Params("txtDescripciponTicketZoho").Trim
        Dim priority As String = Request.Params("cmbPrioridad").Trim
        Dim email As String = Request.Params("txtCorreoZoho").Trim
        Dim phone As String = Request.Params("txtTelefonoZoho").Trim


        result = "{ success:true, msg:'Correcto'}"

        ' subCategory, classification, departmentId, contactId and status are fixed here. Only the
        ' five form fields and the configured productId vary per request. In the dueDate pattern,
        ' T and Z are not custom format specifiers, so they are copied literally around the
        ' current server time.
        Dim ticket As New det_zoho_dll.Models.Ticket
        ticket.subCategory = "subcategoria"
        ticket.dueDate = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss.fffZ")
        ticket.classification = ""
        ticket.departmentId = "<department-id>"
        ticket.productId = productId
        ticket.contactId = "<contact-id>"
        ticket.status = "Open"
        ticket.description = description
        ticket.priority = priority
        ticket.subject = subject
        ticket.phone = phone
        ticket.email = email


        Dim zoho As New det_zoho_dll.ZohoService

        ' TrySendTicket returns False on failure and leaves the reason in ERROR_MESSAGE, which is
        ' embedded in the reply. In String.Format the doubled braces produce literal { and }.
        If zoho.TrySendTicket(ticket) Then
            result = "{ success:true, msg:'Correcto'}"
        Else
            result = String.Format("{{ success:false, msg:'Error al envíar el ticket. {0}'}}", zoho.ERROR_MESSAGE)
        End If

        Response.ContentType = "application/json; charset=utf-8"
        Response.Write(result)
        Response.End()
    End Sub

    ''' <summary>
    ''' Counts comprobantes per issuer RFC for a chart. The writer is created before the query, so
    ''' when getdatosfiscales fails, sw stays empty and an empty text/html body is still written and
    ''' the request ended.
    ''' </summary>
    Public Sub loadgraffiscales()
        Dim rfc As String = Request.Params("rfc").ToString.Trim
        Dim DtDatos As New DataTable
        Dim LcSession As New Start

        Dim sw As New StringWriter
        Dim writer As New JsonTextWriter(sw)

        If DataAccess.getdatosfiscales(rfc, DtDatos) Then

            Using writer
                With writer
                    .WriteStartObject()
                    .WriteMember("totalCount")
                    .WriteString(DtDatos.Rows.Count.ToString)
                    .WriteMember("data")
                    .WriteStartArray()

                    If DtDatos.Rows.Count > 0 Then
                        For i As Integer = 0 To DtDatos.Rows.Count - 1
                            .WriteStartObject()
                            .WriteMember("RFCEMISOR")
                            .WriteString(DtDatos.Rows(i)("cfdEmisorRfc").ToString.Trim)
                            .WriteMember("CANTIDAD_COMPROBANTES")
                            ' WriteNumber emits the count column's text unquoted, as a bare
                            ' number.
                            .WriteNumber(DtDatos.Rows(i)("CANTIDAD_COMPROBANTES").ToString.Trim)
                            .WriteEndObject()
                        Next
                    End If
                    .WriteEndArray()
                    .WriteEndObject()
                End With
            End Using
        End If
        Response.ContentType = "text/html"
        Response.Write(sw.ToString)
        Response.End()
    End Sub
    ''' <summary>
    ''' Monthly counts for one year and RFC. year arrives as text and is passed unchanged to
    ''' getdatosfiscalesMes.
    ''' </summary>
    Public Sub loadgraffiscalesMes()

        Dim year As String = Request.Params("year").ToString.Trim

        Dim rfc As String = Request.Params("rfc").ToString.Trim
        Dim DtDatos As New DataTable
        Dim LcSession As New Start

        Dim sw As New StringWriter
        Dim writer As New JsonTextWriter(sw)

        If DataAccess.getdatosfiscalesMes(year, rfc, DtDatos) Then

            Using writer
                With writer
                    .WriteStartObject()
                    .WriteMember("totalCount")
                    .WriteString(DtDatos.Rows.Count.ToString)
                    .WriteMember("data")
                    .WriteStartArray()

                    If DtDatos.Rows.Count > 0 Then
                        For i As Integer = 0 To DtDatos.Rows.Count - 1
                            .WriteStartObject()
                            .WriteMember("MES")
                            ' mes must be two digits with a leading zero. "03" is written as
                            ' "Marzo", while "3" matches no Case and leaves MES without a value.
                            Dim mes As String = DtDatos.Rows(i)("mes").ToString.Trim
                            Select Case mes
                                Case Is = "01"
                                    .WriteString("Enero")
                                Case Is = "02"
                                    .WriteString("Febrero")
                                Case Is = "03"
                                    .WriteString("Marzo")
                                Case Is = "04"
                                    .WriteString("Abril")
                                Case Is = "05"
                                    .WriteString("Mayo")
                                Case Is = "06"
                                    .WriteString("Junio")
                                Case Is = "07"
                                    .WriteString("Julio")
                                Case Is = "08"
                                    .WriteString("Agosto")
                                Case Is = "09"
                                    .WriteString("Septiembre")
                                Case Is = "10"
                                    .WriteString("Octubre")
                                Case Is = "11"
                                    .WriteString("Noviembre")
                                Case Is = "12"
                                    .WriteString("Diciembre")
                            End Select
                            .WriteMember("CANTIDAD_COMPROBANTES")
                            .WriteNumber(DtDatos.Rows(i)("CANTIDAD_COMPROBANTES").ToString.Trim)
                            .WriteEndObject()
                        Next
                    End If
                    .WriteEndArray()
                    .WriteEndObject()
                End With
            End Using
        End If
        Response.ContentType = "text/html"
        Response.Write(sw.ToString)
        Response.End()
    End Sub
    ''' <summary>
    ''' Yearly totals. The year column is named "año" and is written as a string.
    ''' </summary>
    Public Sub loadgraffiscalesYear()
        Dim DtDatos As New DataTable
        Dim LcSession As New Start

        Dim sw As New StringWriter
        Dim writer As New JsonTextWriter(sw)

        If DataAccess.getdatosfiscalesYear(DtDatos) Then

            Using writer
                With writer
                    .WriteStartObject()
                    .WriteMember("totalCount")
                    .WriteString(DtDatos.Rows.Count.ToString)
                    .WriteMember("data")
                    .WriteStartArray()

                    If DtDatos.Rows.Count > 0 Then
                        For i As Integer = 0 To DtDatos.Rows.Count - 1
                            .WriteStartObject()
                            .WriteMember("YEAR")
                            .WriteString(DtDatos.Rows(i)("año").ToString.Trim)
                            .WriteMember("CANTIDAD_COMPROBANTES")
                            .WriteNumber(DtDatos.Rows(i)("CANTIDAD_COMPROBANTES").ToString.Trim)
                            .WriteEndObject()
                        Next
                    End If
                    .WriteEndArray()
                    .WriteEndObject()
                End With
            End Using
        End If
        Response.ContentType = "text/html"
        Response.Write(sw.ToString)
        Response.End()
    End Sub

    ''' <summary>
    ''' Issuer RFCs for a filter list. On failure nothing is written and Response.End is not called
    ''' here.
    ''' </summary>
    Public Sub loadRfcEmisor()
        Dim DtDatos As New DataTable
        Dim sw As New StringWriter

        If DataAccess.loadRfcEmisor(DtDatos) Then

            Using writer As New JsonTextWriter(sw)

                With writer
                    .WriteStartObject()
                    .WriteMember("totalCount")
                    .WriteString(DtDatos.Rows.Count.ToString)
                    .WriteMember("data")
                    .WriteStartArray()

                    If DtDatos.Rows.Count > 0 Then
                        For Each row As DataRow In DtDatos.Rows
                            .WriteStartObject()
                            .WriteMember("cfdEmisorRfc")
                            .WriteString(row("cfdEmisorRfc").ToString.Trim)
                            .WriteEndObject()
                        Next
                    End If

                    .WriteEndArray()
                    .WriteEndObject()
                End With
            End Using
            Response.ContentType = "text/html"
            Response.Write(sw.ToString)
            Response.End()
            Return
        End If
    End Sub
    ''' <summary>
    ''' Years from column "año" for a year selector, written under member "year".
    ''' </summary>
    Public Sub loadYears()
        Dim DtDatos As New DataTable
        Dim sw As New StringWriter

        If DataAccess.loadYears(DtDatos) Then

            Using writer As New JsonTextWriter(sw)

                With writer
                    .WriteStartObject()
                    .WriteMember("totalCount")
                    .WriteString(DtDatos.Rows.Count.ToString)
                    .WriteMember("data")
                    .WriteStartArray()

                    If DtDatos.Rows.Count > 0 Then
                        For Each row As DataRow In DtDatos.Rows
                            .WriteStartObject()
                            .WriteMember("year")
                            .WriteString(row("año").ToString.Trim)
                            .WriteEndObject()
                        Next
                    End If

                    .WriteEndArray()
                    .WriteEndObject()
                End With
            End Using
            Response.ContentType = "text/html"
            Response.Write(sw.ToString)
            Response.End()
            Return
        End If
    End Sub

    ''' <summary>
    ''' Blacklist status catalogue as estatusId/descripcion pairs, both written as strings.
    ''' </summary>
    Public Sub loadEstatusLN()
        Dim DtDatos As New DataTable
        Dim sw As New StringWriter

        If DataAccess.loadEstatusLN(DtDatos) Then
            Using writer As New JsonTextWriter(sw)
                With writer
                    .WriteStartObject()
                    .WriteMember("totalCount")
                    .WriteString(DtDatos.Rows.Count.ToString)
                    .WriteMember("data")
                    .WriteStartArray()

                    If DtDatos.Rows.Count > 0 Then
                        For Each row As DataRow In DtDatos.Rows
                            .WriteStartObject()
                            .WriteMember("estatusId")
                            .WriteString(row("estatusId").ToString.Trim)
                            .WriteMember("descripcion")
                            .WriteString(row("descripcion").ToString.Trim)
                            .WriteEndObject()
                        Next
                    End If

                    .WriteEndArray()
                    .WriteEndObject()
                End With
            End Using
            Response.ContentType = "text/html"
            Response.Write(sw.ToString)
            Response.End()
            Return
        End If
    End Sub

    ''' <summary>
    ''' Looks up one RFC's blacklist records. The Boolean from validaListaNegra is ignored, and only
    ''' RegistroListasNegras, filled by that call, is read. A Nothing record gives an empty store.
    ''' </summary>
    Public Sub loadBitacoraLN()
        Dim respuesta As String = String.Empty
        Dim rfceEmisor As String = Request.Params("rfcEmisor").ToString.Trim()
        Dim DtDatos As New DataTable
        Dim sw As New StringWriter

        Using writer As New JsonTextWriter(sw)
            With writer
                _dllValidacion.validaListaNegra(rfceEmisor)

                If _dllValidacion.RegistroListasNegras IsNot Nothing Then
                    .WriteStartObject()
                    .WriteMember("totalCount")
                    ' WriteString receives the Integer count, which VB converts to text, so
                    ' totalCount is quoted like in the other handlers.
                    .WriteString(_dllValidacion.RegistroListasNegras.listRecords.Count)
                    .WriteMember("data")
                    .WriteStartArray()

                    Dim fechaDOF As String = String.Empty
                    Dim fechaSAT As String = String.Empty

                    For i As Integer = 0 To _dllValidacion.RegistroListasNegras.listRecords.Count - 1
                        fechaDOF = String.Empty
                        fechaSAT = String.Empty
                        respuesta = String.Empty

                        ' In VB, <> Nothing compares against the type's default value, and for a
                        ' String an empty string also counts as Nothing, so an unset date is
                        ' written as an empty string. The date text must start with a
                        ' ten-character yyyy-MM-dd part. Dashes are removed and slashes inserted,
                        ' giving yyyy/MM/dd.
                        If _dllValidacion.RegistroListasNegras.listRecords(i).dofPubDate <> Nothing Then
                            fechaDOF = _dllValidacion.RegistroListasNegras.listRecords(i).dofPubDate.ToString().Substring(0, 10).ToString().Replace("-", "")
                            fechaDOF = fechaDOF.Substring(0, 4) + "/" + fechaDOF.Substring(4, 2) + "/" + fechaDOF.Substring(6, 2)
                        End If

                        If _dllValidacion.RegistroListasNegras.listRecords(i).satPubDate <> Nothing Then
                            fechaSAT = _dllValidacion.RegistroListasNegras.listRecords(i).satPubDate.ToString().Substring(0, 10).ToString().Replace("-", "")
                            fechaSAT = fechaSAT.Substring(0, 4) + "/" + fechaSAT.Substring(4, 2) + "/" + fechaSAT.Substring(6, 2)
                        End If

                        ' The status and the RFC come from the record as a whole, not from each
                        ' listRecord, so every row repeats them. The status is lowercased and
                        ' mapped through Funciones.validarEstatusLN before display.
                        If _dllValidacion.RegistroListasNegras.status <> Nothing Then
                            respuesta = Funciones.validarEstatusLN(_dllValidacion.RegistroListasNegras.status.ToString().Trim().ToLower())
                        End If

                        .WriteStartObject()
                        .WriteMember("bitRfc")
                        .WriteString(_dllValidacion.RegistroListasNegras.rfc.ToString.Trim)
                        .WriteMember("bitFechaPublicacionDOF")
                        .WriteString(fechaDOF)
                        .WriteMember("bitFechaPublicacionSAT")
                        .WriteString(fechaSAT)

                        .WriteMember("bitEstatusListasNegras")
                        .WriteString(respuesta)

                        .WriteEndObject()
                    Next

                    .WriteEndArray()
                    .WriteEndObject()
                Else
                    .WriteStartObject()
                    .WriteMember("totalCount")
                    .WriteString("0")
                    .WriteMember("data")
                    .WriteStartArray()
                    .WriteEndArray()
                    .WriteEndObject()
                End If

            End With
        End Using
        Response.ContentType = "text/html"
        Response.Write(sw.ToString)
        Response.End()
    End Sub

    ''' <summary>
    ''' Builds the same record list as loadBitacoraLN, but for every issuer RFC assigned to user
    ''' IdUsuario. The comma-separated list is the first column of the first row from
    ''' buscarFiltroRFC. Each RFC is checked, and its record is kept in newDatos keyed by the RFC
    ''' text.
    ''' </summary>
    Public Sub loadBitacoraLNUsuarios()
        Dim respuesta = String.Empty
        Dim idUsuario As String = Request.Params("IdUsuario").ToString.Trim()
        Dim DtDatos As New DataTable
        Dim sw As New StringWriter

        Using writer As New JsonTextWriter(sw)

            Dim rfcEmisor As String = String.Empty
            Dim existeDatos As Integer = 0

            Dim newDtRfc As New DataTable
            Dim newDatos As New Dictionary(Of String, CfdiEltavo.Clases.ListasNegras)

            ' If the lookup fails or returns no rows, rfcEmisor stays empty. Split then yields one
            ' empty entry, so validaListaNegra is still called once with an empty RFC.
            If DataAccess.buscarFiltroRFC(idUsuario, newDtRfc) Then
                If newDtRfc.Rows.Count > 0 Then
                    rfcEmisor = newDtRfc.Rows(0)(0).ToString
                End If
            End If

            With writer
                For z = 0 To rfcEmisor.Split(",").Count - 1
                    _dllValidacion.validaListaNegra(rfcEmisor.Split(",")(z))

                    If _dllValidacion.RegistroListasNegras IsNot Nothing Then
                        ' existeDatos adds the record count for every occurrence of an RFC, while
                        ' newDatos keeps only the first occurrence; the output loop walks every
                        ' occurrence too. For "A,B,A" with two records for A and one for B,
                        ' totalCount is 5 and the rows are A's two, B's one, then A's two again.
                        existeDatos += _dllValidacion.RegistroListasNegras.listRecords.Count

                        If Not newDatos.ContainsKey(rfcEmisor.Split(",")(z)) Then
                            newDatos.Add(rfcEmisor.Split(",")(z).ToString, _dllValidacion.RegistroListasNegras)
                        End If
                    End If

                Next

                ' newDatos is empty only when every check left RegistroListasNegras as Nothing. In
                ' that case an empty store is written.
                If newDatos.Count > 0 Then
                    .WriteStartObject()
                    .WriteMember("totalCount")
                    .WriteString(existeDatos)
                    .WriteMember("data")
                    .WriteStartArray()

                    Dim fechaDOF As String = String.Empty
                    Dim fechaSAT As String = String.Empty
                    For e = 0 To rfcEmisor.Split(",").Count - 1
                        If newDatos.ContainsKey(rfcEmisor.Split(",")(e)) Then
                            For i As Integer = 0 To newDatos(rfcEmisor.Split(",")(e).ToString).listRecords.Count - 1
                                fechaDOF = String.Empty
                                fechaSAT = String.Empty
                                respuesta = String.Empty

                                If newDatos(rfcEmisor.Split(",")(e).ToString).listRecords(i).dofPubDate <> Nothing Then
                                    fechaDOF = newDatos(rfcEmisor.Split(",")(e).ToString).listRecords(i).dofPubDate.ToString().Substring(0, 10).ToString().Replace("-", "")
                                    fechaDOF = fechaDOF.Substring(0, 4) + "/" + fechaDOF.Substring(4, 2) + "/" + fechaDOF.Substring(6, 2)
                                End If

                                If newDatos(rfcEmisor.Split(",")(e).ToString).listRecords(i).satPubDate <> Nothing Then
                                    fechaSAT = newDatos(rfcEmisor.Split(",")(e).ToString).listRecords(i).satPubDate.ToString().Substring(0, 10).ToString().Replace("-", "")
                                    fechaSAT = fechaSAT.Substring(0, 4) + "/" + fechaSAT.Substring(4, 2) + "/" + fechaSAT.Substring(6, 2)
                                End If

                                If newDatos(rfcEmisor.Split(",")(e).ToString).status <> Nothing Then
                                    ' Unlike loadBitacoraLN, the status text here is only trimmed;
                                    ' it is neither lowercased nor mapped through
                                    ' Funciones.validarEstatusLN.
                                    respuesta = newDatos(rfcEmisor.Split(",")(e).ToString).status.ToString().Trim()
                                End If

                                .WriteStartObject()
                                .WriteMember("bitRfc")
                                .WriteString(newDatos(rfcEmisor.Split(",")(e).ToString).rfc.ToString.Trim)
                                .WriteMember("bitFechaPublicacionDOF")
                                .WriteString(fechaDOF)
                                .WriteMember("bitFechaPublicacionSAT")
                                .WriteString(fechaSAT)

                                .WriteMember("bitEstatusListasNegras")
                                .WriteString(respuesta)

                                .WriteEndObject()
                            Next
                        End If
                    Next

                    .WriteEndArray()
                    .WriteEndObject()
                Else
                    .WriteStartObject()
                    .WriteMember("totalCount")
                    .WriteString("0")
                    .WriteMember("data")
                    .WriteStartArray()
                    .WriteEndArray()
                    .WriteEndObject()
                End If
            End With
        End Using

        ' Response.End is reached here whether or not any records were found, and the reply is
        ' sent as text/html like the other chart and catalogue handlers.
        Response.ContentType = "text/html"
        Response.Write(sw.ToString)
        Response.End()
    End Sub
End Class
