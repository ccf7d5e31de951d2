Imports Jayrock.Json
Imports dataBase.metCatalogo
Imports System.Text
Imports System.IO
Imports System.Data
Imports System.Data.OleDb
Imports System.Configuration
Imports SpreadsheetGear
Imports cleanXml
Imports cfdWebRecepcion_Jalrovan.CFDiXSD32
Imports CrystalDecisions.CrystalReports.Engine

Partial Public Class remote
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Serves the application's AJAX calls: Page_Load reads the "opcion" request value and runs the
    ''' matching handler. Each handler reads request parameters and session values, calls
    ''' DataAccess, and writes a JSON-like text reply as "text/html" before ending the response. The
    ''' handlers share state through the ASP.NET session. login stores the user id ("usrId"),
    ''' license id ("idLic"), user name ("usuario") and permission flags. cambioPass, logout,
    ''' loadUsr and getUsr read those keys later, so login must succeed before they can return user
    ''' data.
    ''' </summary>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    ''' <summary>
    ''' One DataAccess per page instance; after a failed call, handlers put its _daError text into
    ''' the reply's msg.
    ''' </summary>
    Private DataAccess As New DataAccess
    Private Mail As New Mail
    ''' <summary>
    ''' Read from app settings when the page object is built, so every request gets the current
    ''' configured value.
    ''' </summary>
    Public productId As String = ConfigurationManager.AppSettings("ProductId")
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Request.Params looks in the query string, form, cookies and server variables, in that
        ' order. The value is trimmed so stray spaces still match a Case. A value that matches no
        ' Case calls no handler.
        Dim opcion As String = Request.Params("opcion").Trim
        Select Case opcion
            Case "login" : login()
            Case "logout" : logout()
            Case "logoutUser" : logoutUsuario()
            Case "cambioPass" : cambioPass()
            Case "loadUsr" : loadUsr()
            Case "updUsuario" : updUsuario()
            Case "insUsuario" : insUsuario()
            Case "delUsuario" : delUsuario()
            Case "permisosUsr" : permisosUsr()
            Case "updPermisosUsr" : updPermisosUsr()
            Case "loadCreditos" : loadCreditos()
            Case "loadFacturas" : loadFacturas()
            ' Some keys differ from their handler names; the key "uploadFile" runs uploadField and
            ' "LoadValidacion" runs uploadFileJson.
            Case "uploadFile" : uploadField()
            Case "uploadFiles" : uploadMultipleFiles()
            Case "uploadPDF_OC" : uploadPDF_OC()
            Case "encriptarParams" : encriptarParams()
            Case "insComment" : insComment()
            Case "loadComments" : loadComments()
            Case "aceptarDoc" : aceptarDoc()
            Case "loadEstatus" : loadEstatus()
            Case "LoadValidacion" : uploadFileJson()
            Case "loadImgBienvenida" : loadImgBienvenida()
            Case "uploadImgBienvenida" : uploadImgBienvenida()
            Case "sendUsuario" : sendUsuario()
            Case "getUsr" : getUsr()
            Case "loadCboRFC" : loadCboRFC()
            Case "loadLogotipos" : loadLogotipos()
            Case "uploadLogo" : uploadLogo()
            Case "loadgraffiscales" : loadgraffiscales()
            Case "loadgrafComercial" : loadgrafComercial()
            Case "ValidaUsuario" : ValidaUsuario()
            Case "uploadVoucherFile" : uploadVoucherFile()
            Case "loadInfoVoucher" : loadInfoVoucher()
            Case "loadFindInfoVoucher" : loadFindInfoVoucher()
            Case "loadFindInfoVoucherNC" : loadFindInfoVoucherNC()
            Case "loadEstatusVoucher" : loadEstatusVoucher()
            Case "loadEstatusVoucherFromFile" : loadEstatusVoucherFromFile()
            Case "updateVoucher" : updateCFDVoucher()
            Case "deleteVoucher" : deleteVoucher()
            Case "loadPermisosUsrRecepcionServicioPersonalizadas" : loadPermisosUsrRecepcionServicioPersonalizadas()
            Case "insUpdUsuarioPermisosExtraRecepcionServicioPersonalizada" : insUpdUsuarioPermisosExtraRecepcionServicioPersonalizada()
            Case "aceptadoComercial" : aceptadoComercial()
            Case "pagado" : Pagado()
            Case "insMontosE" : insMontosE()
            Case "loadCmpPagoNC" : loadCmpPagoNC()
            Case "loadRelacionados" : loadRelacionados()
            Case "loadEstatusPagoEnc" : loadEstatusPagoEnc()
            Case "cargarPago" : cargarPago()
            Case "recuperacionPass" : crearPassGenericoDeRecuperacionPassword()
            Case "checkCaptcha" : checkCaptcha()
            Case "loadCaptcha" : loadCaptcha()
            Case "generaTicketZoho" : generaTicketZoho()
        End Select

    End Sub
#Region "Login"
    ''' <summary>
    ''' Checks credentials with DataAccess.loginLic, then loads permissions and copies them into the
    ''' session. The reply's msg has the form "existe|text", where existe is blnExiste. The reply is
    ''' built by concatenation, so it is an object literal with unquoted keys, not strict JSON.
    ''' </summary>
    Public Sub login()
        Dim grupo As String = ConfigurationManager.AppSettings("Grupo").ToString()
        Dim usuario As String = Request.Params("user").Trim()
        Dim password As String = Request.Params("pass").Trim()
        Dim strDes As String = String.Empty
        Dim blnExiste As Boolean = False
        Dim blnComplementoLic As Boolean = False
        Dim strReponse As String = String.Empty
        Dim dtDatos As New DataTable
        Dim dtPermisos As New DataTable
        Dim dtPermisosAdicionales As New DataTable
        Dim dtPermisosExtra As New DataTable
        Dim objStart As New Start
        Dim strRfcEmisor As String = String.Empty

        ' loginLic fills strDes, blnExiste, strRfcEmisor and dtDatos through ByRef arguments;
        ' strDes becomes the failure text used below.
        If DataAccess.loginLic(grupo, usuario, password, strDes, blnExiste, blnComplementoLic, strRfcEmisor, dtDatos) Then
            strReponse = "{ success:true, msg:'" & blnExiste.ToString & "|Correcto'}"

            ' The fourth column of the first dtDatos row is taken as the user id; it keys both
            ' permission lookups and the "usrId" session value.
            If Not DataAccess.permisosExtraUsuario(dtDatos.Rows(0).Item(3).ToString.Trim, dtPermisos) Then
                strReponse = "{ success:false, msg:'false|• Resultado de Licenciamiento:<br>Permisos:<br>" & DataAccess._daError & "'}"
            Else
                'write usuario y password
                Session("usrId") = dtDatos.Rows(0).Item(3).ToString
                Session("idLic") = dtPermisos.Rows(0)("201idLic").ToString.Trim
                Session("usuario") = usuario
                Session("nombre") = dtPermisos.Rows(0)("NombreUser").ToString.Trim
                Session("correo") = dtPermisos.Rows(0)("201CorreoElectronico").ToString.Trim
                Session("cc") = dtPermisos.Rows(0)("201CC").ToString.Trim
                Session("cco") = dtPermisos.Rows(0)("201CCO").ToString.Trim
                ' The flag values are lowercased so later string checks see one spelling; for
                ' example "True" is stored as "true".
                Session("usrCargar") = dtPermisos.Rows(0)("207pCarga").ToString.Trim.ToLower
                Session("usrDescargar") = dtPermisos.Rows(0)("207pDescarga").ToString.Trim.ToLower
                Session("usrBuscar") = dtPermisos.Rows(0)("207pBuscar").ToString.Trim.ToLower
                Session("usrAceptar") = dtPermisos.Rows(0)("207pAceptar").ToString.Trim.ToLower
                ' Two RFC values are kept: "usrRfc" from the permissions row and "usrRfc2" from
                ' what loginLic returned.
                Session("usrRfc") = dtPermisos.Rows(0)("207fRfcEmisor").ToString.Trim
                Session("usrRfc2") = strRfcEmisor
                Session("usrAdmin") = dtPermisos.Rows(0)("207pAdministrador").ToString.Trim.ToLower
                'permisigs extras agregadors
                Session("strCantUsr") = cantidadUsr()
                ' Each extra flag maps an empty value or "0" to "false" and any other value to
                ' "true"; for example "1" gives "true". Or evaluates both sides here, which is
                ' harmless because neither side has side effects.
                If String.IsNullOrEmpty(dtPermisos.Rows(0)("207pExtra1").ToString.Trim.ToLower) Or String.Equals(dtPermisos.Rows(0)("207pExtra1").ToString.Trim.ToLower, "0") Then
                    Session("usrAceptarComercial") = "false"
                Else
                    Session("usrAceptarComercial") = "true"
                End If
                If String.IsNullOrEmpty(dtPermisos.Rows(0)("207pExtra2").ToString.Trim.ToLower) Or String.Equals(dtPermisos.Rows(0)("207pExtra2").ToString.Trim.ToLower, "0") Then
                    Session("usrPagar") = "false"
                Else
                    Session("usrPagar") = "true"
                End If
                If String.IsNullOrEmpty(dtPermisos.Rows(0)("207pExtra3").ToString.Trim.ToLower) Or String.Equals(dtPermisos.Rows(0)("207pExtra3").ToString.Trim.ToLower, "0") Then
                    Session("usrCargaNC") = "false"
                Else
                    Session("usrCargaNC") = "true"
                End If

                'Agregado mobile paso 3
                If Not DataAccess.permisosLic(dtDatos.Rows(0).Item(3).ToString(), dtPermisosAdicionales) Then
                    strReponse = "{ success:false, msg:'false|" & DataAccess._daError & "'}"
                Else
                    If dtPermisosAdicionales.Rows.Count > 0 Then
                        ' These three values are written through objStart.Session, not the page's
                        ' Session. An empty column becomes "false"; otherwise the trimmed,
                        ' lowercased value is stored.
                        objStart.Session("usrCargaPago") = If(String.IsNullOrEmpty(dtPermisosAdicionales.Rows(0)("204pConciliaPagos").ToString), "false", dtPermisosAdicionales.Rows(0)("204pConciliaPagos").ToString.Trim().ToLower())
                        objStart.Session("usrBloqueado") = If(String.IsNullOrEmpty(dtPermisosAdicionales.Rows(0)("204pBloqueado").ToString), "false", dtPermisosAdicionales.Rows(0)("204pBloqueado").ToString.Trim().ToLower())
                        objStart.Session("usrAplicarReglaC") = If(String.IsNullOrEmpty(dtPermisosAdicionales.Rows(0)("204pBloqueoAutomatico").ToString), "false", dtPermisosAdicionales.Rows(0)("204pBloqueoAutomatico").ToString.Trim().ToLower())
                    Else
                        ' With no additional-permission row, all three flags default to "false".
                        objStart.Session("usrCargaPago") = "false"
                        objStart.Session("usrBloqueado") = "false"
                        objStart.Session("usrAplicarReglaC") = "false"
                    End If
                End If

            End If

        Else
            strReponse = "{ success:false, msg:'" & blnExiste.ToString & "|" & strDes & "' }"
        End If


        ' This database check runs whatever the login outcome was. If it fails, its message
        ' replaces any earlier reply, with existe set to 0.
        If Not DataAccess.TestBDLogin(dtPermisosExtra) Then
            strReponse = "{ success:false, msg:'0|La Base de Datos no se encuentra disponible' }"
        End If

        ' Response.End stops page processing right after the write, so the reply is the whole
        ' response body.
        Response.ContentType = "text/html"
        Response.Write(strReponse)
        Response.End()
    End Sub
    ''' <summary>
    ''' Checks run in order: the two new passwords must match, then Funciones.validarPass must
    ''' accept the format, then DataAccess.cambioPass checks the current password for the session
    ''' user. The first failing check decides the message.
    ''' </summary>
    Public Sub cambioPass()
        Dim passActual As String = Request.Params("passActual").ToString.Trim
        Dim passNuevo1 As String = Request.Params("passNuevo1").ToString.Trim
        Dim passNuevo2 As String = Request.Params("passNuevo2").ToString.Trim
        Dim strDes As String = String.Empty
        Dim strReponse As String = String.Empty
        Dim dtResponse As New DataTable
        Dim objStart As New Start

        If String.Equals(passNuevo1, passNuevo2) Then
            If Funciones.validarPass(passNuevo1) Then

                If DataAccess.cambioPass(Session("usrId"), passActual, passNuevo1, dtResponse) Then

                    ' The database reply's "Error" column tells the outcome: "0" means success and
                    ' "1" brings an ErrorMessage. Any other value leaves strReponse empty, so an
                    ' empty body is written.
                    If dtResponse.Rows(0)("Error").ToString.Equals("0") Then
                        strReponse = "{ success:true, msg:'Password actualizado correctamente'}"
                    End If

                    If dtResponse.Rows(0)("Error").ToString.Equals("1") Then
                        strReponse = "{ success:false, msg:'" & dtResponse.Rows(0)("ErrorMessage").ToString & "'}"
                    End If

                Else
                    strReponse = "{ success:false, msg:'" & DataAccess._daError & "'}"
                End If

            Else
                ' The message lists the password rules shown to the user: at least 8 characters,
                ' one special character from @#$%^&+=, one uppercase letter and one digit.
                strReponse = "{ success:false, msg:'La estructura del Password es Incorrecta<br><br>Debe incluir:<br>- Minimo 8 caraceres<br>- Al menos un caracter especial(@#$%^&+=)<br>- Al menos una letra mayuscula<br>- Al menos un numero (0-9)'}"
            End If
        Else
            strReponse = "{ success:false, msg:'El password nuevo y su confirmacion son diferentes'}"
        End If

        Response.ContentType = "text/html"
        Response.Write(strReponse)
        Response.End()
    End Sub
    ''' <summary>
    ''' Ends the user's session. The database logout runs only when "usrId" holds a non-empty value;
    ''' otherwise success is reported without calling it.
    ''' </summary>
    Public Sub logout()
        Dim objStart As New Start
        Dim strResponse As String = String.Empty

        ' "usuario" is blanked before anything else, so it is already empty while the database
        ' logout runs.
        Session("usuario") = String.Empty

        ' Object.Equals accepts a Nothing argument, so this test does not throw when the session
        ' has no user id.
        If Not (Session("usrId") Is Nothing Or Object.Equals(Session("usrId"), String.Empty)) Then
            If Session("usrId") Is Nothing Then
                strResponse = "{ success:true, msg:'Correcto'}"
            Else
                If DataAccess.logout(Session("usrId")) Then
                    strResponse = "{ success:true, msg:'Correcto'}"
                Else
                    strResponse = "{ success:false, msg:'" & DataAccess._daError & "'}"
                End If
            End If
        Else
            strResponse = "{ success:true, msg:'Correcto'}"
        End If

        ' The session is cleared and abandoned in every case, even when DataAccess.logout fails
        ' and the reply reports an error.
        Session.Clear()
        Session.Abandon()

        Response.ContentType = "text/html"
        Response.Write(strResponse)
        Response.End()
    End Sub
#End Region

#Region "Usuarios"

    ''' <summary>
    ''' Lists the users of the session's license ("idLic") as {totalCount, data[]}, the paged-store
    ''' shape the grid reads. If DataAccess.loadUsr fails, nothing is written and the response is
    ''' not ended here.
    ''' </summary>
    Public Sub loadUsr()
        Dim dtInfo As New DataTable
        Dim objStart As New Start
        Dim intCount As Integer = 0

        If DataAccess.loadUsr(Session("idLic"), dtInfo) Then
            Dim oWrite As New StringWriter
            Dim oJson As New JsonTextWriter(oWrite)
            ' The Using block disposes the JSON writer when the With block ends; oWrite is read
            ' afterwards to get the finished text.
            Using oJson
                With oJson
                    .WriteStartObject()
                    .WriteMember("totalCount")
                    ' totalCount is written as a string of the row count; for example, 3 rows give
                    ' "3".
                    .WriteString(dtInfo.Rows.Count.ToString)
                    .WriteMember("data")
                    .WriteStartArray()

                    If dtInfo.Rows.Count > 0 Then
                        For Each row As DataRow In dtInfo.Rows
                            .WriteStartObject()
                            .WriteMember("Id")
                            ' The id goes out as a JSON number built from the column's trimmed
                            ' text.
                            .WriteNumber(row("201ID").ToString.Trim)
                            .WriteMember("Usuario")
                            .WriteString(row("201USUARIO").ToString.Trim)
                            .WriteMember("Nombre")
                            .WriteString(row("201NOMBRE").ToString.Trim)
                            .WriteMember("ApellidoP")
                            .WriteString(row("201APELLIDOP").ToString.Trim)
                            .WriteMember("ApellidoM")
                            .WriteString(row("201APELLIDOM").ToString.Trim)
                            .WriteMember("Correo")
                            .WriteString(row("201CORREOELECTRONICO").ToString.Trim)
                            .WriteMember("Estatus")
                            .WriteString(row("102NOMBRE").ToString.Trim)
                            .WriteMember("CC")
                            .WriteString(row("201CC").ToString.Trim)
                            .WriteMember("CCO")
                            .WriteString(row("201CCO").ToString.Trim)
                            .WriteMember("Password")
                            ' Password is always sent as an empty string, so no stored password
                            ' value leaves the server in this list.
                            .WriteString(String.Empty)

                            .WriteEndObject()
                        Next
                    End If

                    .WriteEndArray()
                    .WriteEndObject()
                End With
            End Using

            Response.ContentType = "text/html"
            Response.Write(oWrite.ToString())
            Response.End()
        End If
    End Sub

    ''' <summary>
    ''' Returns the profile of the logged-in user, looked up by license id and the trimmed session
    ''' user name. The reply is a single-quoted object literal with success, msg and the profile
    ''' fields.
    ''' </summary>
    Public Sub getUsr()
        Dim dtInfo As New DataTable
        Dim objStart As New Start
        Dim strReponse As String = String.Empty
        Dim strJson As New StringBuilder
        Dim xmlDoc As New System.Xml.XmlDocument

        If DataAccess.getUsr(Session("idLic"), Session("usuario").Trim, dtInfo) Then
            If dtInfo.Rows.Count > 0 Then
                For Each row As DataRow In dtInfo.Rows
                    ' Every field is taken from the first row and escaped with
                    ' JavaScriptStringEncode, so quotes in names or emails cannot end the
                    ' single-quoted values early.
                    strJson.Append("{ success:true, msg:'Correcto', ")
                    strJson.Append("usrId:'" & HttpUtility.JavaScriptStringEncode(dtInfo.Rows(0)("201ID").ToString) & "', ")
                    strJson.Append("usrNombre:'" & HttpUtility.JavaScriptStringEncode(dtInfo.Rows(0)("201NOMBRE").ToString) & "', ")
                    strJson.Append("usrUsuario:'" & HttpUtility.JavaScriptStringEncode(dtInfo.Rows(0)("201USUARIO").ToString) & "', ")
                    strJson.Append("usrApP:'" & HttpUtility.JavaScriptStringEncode(dtInfo.Rows(0)("201APELLIDOP").ToString) & "', ")
                    strJson.Append("usrApM:'" & HttpUtility.JavaScriptStringEncode(dtInfo.Rows(0)("201APELLIDOM").ToString) & "', ")
                    strJson.Append("usrCorreo:'" & HttpUtility.JavaScriptStringEncode(dtInfo.Rows(0)("201CORREOELECTRONICO").ToString) & "', ")
                    strJson.Append("usrCc:'" & HttpUtility.JavaScriptStringEncode(dtInfo.Rows(0)("201CC").ToString) & "', ")
                    strJson.Append("usrCco:'" & HttpUtility.JavaScriptStringEncode(dtInfo.Rows(0)("201CCO").ToString) & "' ")
                    strJson.Append("}")

                Next
            End If

            ' If the lookup succeeds but finds no rows, strJson is empty and the response body is
            ' empty.
            Dim value As String = strJson.ToString()
            Response.ContentType = "text/html"
            Response.Write(strJson.ToString())
            Response.End()
        Else
            ' A failed DataAccess.getUsr call is reported as "no data found"; _daError is not sent
            ' to the client.
            strReponse = "{ success:false, msg:'No se encontraron datos'}"
            Response.ContentType = "text/html"
            Response.Write(strReponse)
            Response.End()
        End If

    End Sub

#End Region


End Class
