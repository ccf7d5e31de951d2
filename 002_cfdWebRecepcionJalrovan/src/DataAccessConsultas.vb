''' <summary>
''' Consultas de remote, Viewer, ExcelProcessor y ValidarCFD. Cada una ejecuta su @opcion (el nombre
''' del metodo) de sp_othCfd en la base de sus datos: usuarios, permisos, licencias y creditos en
''' cadenaLic; comprobantes, vouchers, comentarios y logotipos en cadena.
''' </summary>
Partial Public Class DataAccess

    ''' <summary>
    ''' Ejecuta una opcion de sp_othCfd; valores son pares nombre, valor de los parametros (Nothing
    ''' se envia como cadena vacia). dt recibe el resultado.
    ''' </summary>
    Private Function ejecutarOpcion(ByVal conexion As String, ByVal opcion As String, ByRef dt As DataTable, ByVal ParamArray valores() As Object) As Boolean
        ' The upper bound `valores.Length \ 2` gives one slot per name/value pair plus slot 0 for
        ' @opcion. For example, three pairs make valores.Length 6, so the array has indexes 0 to
        ' 3. With no pairs, only @opcion is sent. With an odd count such as 5, the array gets 3
        ' slots and the trailing name is never read.
        Dim objParameter(valores.Length \ 2) As SqlClient.SqlParameter
        ' The error is cleared first, so a message left by an earlier failed call is not reported
        ' after a call that succeeds.
        _daError = String.Empty

        Try
            ' @opcion always takes slot 0 because it selects which branch of sp_othCfd runs; the
            ' pairs fill slots 1 onward.
            objParameter(0) = New SqlClient.SqlParameter("@opcion", SqlDbType.VarChar)
            objParameter(0).Value = opcion
            ' The loop stops at Length - 2, so valores(i + 1) is always in range. Pair i/2 lands
            ' in slot i/2 + 1: for example, i = 4 fills slot 3.
            For i As Integer = 0 To valores.Length - 2 Step 2
                ' A value of Nothing is sent as an empty string, never as a database null. Any
                ' other value keeps its runtime type, so the SqlParameter(name, value) constructor
                ' infers the SQL type: Byte() becomes binary, Boolean becomes bit, and String
                ' becomes a character type.
                objParameter(i \ 2 + 1) = New SqlClient.SqlParameter(CStr(valores(i)), If(valores(i + 1), String.Empty))
            Next

            ' dt is passed ByRef and receives the procedure's result. Callers that do not need
            ' rows pass Nothing. The value 30 is passed as the timeout.
            If Not db.SqlExecuteSp(conexion, "[dbo].[sp_othCfd]", objParameter, dt, 30) Then
                ' Single quotes are removed from the database error text and line breaks become
                ' spaces, so the message stays on one line. The Catch below only removes quotes.
                _daError = db._dbError.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace(vbCrLf, " ")
                Return False
            End If

            ' True means the procedure ran, not that it returned rows; callers that read rows must
            ' check the row count themselves.
            Return True
        Catch ex As Exception
            ' Exceptions thrown while building parameters or executing also end in False, with the
            ' message kept in _daError.
            _daError = ex.Message.Replace("'", "")
            Return False
        End Try
    End Function

#Region "Login y usuarios (cadenaLic)"

    ''' <summary>
    ''' Sin renglon el usuario o el password no corresponden. El renglon trae Descripcion (vacia si
    ''' la licencia permite entrar), RfcEmisor y en la columna 3 el id del usuario.
    ''' </summary>
    Public Function loginLic(ByVal grupo As String, ByVal usuario As String, ByVal password As String, ByRef strDes As String, ByRef blnExiste As Boolean, ByRef blnComplementoLic As Boolean, ByRef strRfcEmisor As String, ByRef dt As DataTable) As Boolean
        ' On a database failure strDes carries _daError and blnExiste keeps the value the caller
        ' passed in.
        If Not ejecutarOpcion(_sqlConexionLic, "loginLic", dt, "@grupo", grupo, "@usuario", usuario, "@password", password) Then
            strDes = _daError
            Return False
        End If
        ' No row means the grupo, usuario and password combination did not match. blnExiste is not
        ' changed here.
        If dt.Rows.Count = 0 Then
            strDes = "Usuario o password incorrecto"
            Return False
        End If
        ' blnExiste becomes True whenever a row comes back, even when the licence then refuses
        ' entry.
        blnExiste = True
        strRfcEmisor = dt.Rows(0)("RfcEmisor").ToString.Trim
        strDes = dt.Rows(0)("Descripcion").ToString.Trim
        ' The method succeeds only when Descripcion is blank after trimming. A row whose
        ' Descripcion holds any text returns False, with blnExiste True and that text in strDes,
        ' so callers can tell a licence refusal from a wrong password.
        Return strDes.Length = 0
    End Function

    ''' <summary>
    ''' Prueba que la base de comprobantes responde.
    ''' </summary>
    Public Function TestBDLogin(ByRef dt As DataTable) As Boolean
        ' Unlike the other members, this runs a plain query against the comprobantes connection,
        ' not the licensing one. The error is copied without removing quotes.
        If Not db.SqlExecuteQuery(_sqlConexion, "SELECT 1", dt, 30) Then
            _daError = db._dbError
            Return False
        End If
        Return True
    End Function

    Public Function permisosExtraUsuario(ByVal usrId As String, ByRef dt As DataTable) As Boolean
        ' This and the wrappers below send each argument under the parameter name shown. Each
        ' returns whatever ejecutarOpcion returns.
        Return ejecutarOpcion(_sqlConexionLic, "permisosExtraUsuario", dt, "@usrId", usrId)
    End Function

    Public Function permisosLic(ByVal usrId As String, ByRef dt As DataTable) As Boolean
        Return ejecutarOpcion(_sqlConexionLic, "permisosLic", dt, "@usrId", usrId)
    End Function

    Public Function permisosUsuario(ByVal usrId As String, ByRef dt As DataTable) As Boolean
        Return ejecutarOpcion(_sqlConexionLic, "permisosUsuario", dt, "@usrId", usrId)
    End Function

    Public Function cambioPass(ByVal usrId As String, ByVal passActual As String, ByVal passNuevo As String, ByRef dt As DataTable) As Boolean
        Return ejecutarOpcion(_sqlConexionLic, "cambioPass", dt, "@usrId", usrId, "@passActual", passActual, "@passNuevo", passNuevo)
    End Function

    Public Function logout(ByVal usrId As String) As Boolean
        ' Nothing is passed for dt because this option's result is not read.
        Return ejecutarOpcion(_sqlConexionLic, "logout", Nothing, "@usrId", usrId)
    End Function

    Public Function validaUsuario(ByVal grupo As String, ByVal usuario As String, ByVal password As String, ByRef dt As DataTable) As Boolean
        Return ejecutarOpcion(_sqlConexionLic, "validaUsuario", dt, "@grupo", grupo, "@usuario", usuario, "@password", password)
    End Function

    Public Function loadUsr(ByVal idLic As String, ByRef dt As DataTable) As Boolean
        Return ejecutarOpcion(_sqlConexionLic, "loadUsr", dt, "@idLic", idLic)
    End Function

    Public Function getUsr(ByVal idLic As String, ByVal usuario As String, ByRef dt As DataTable) As Boolean
        Return ejecutarOpcion(_sqlConexionLic, "getUsr", dt, "@idLic", idLic, "@usuario", usuario)
    End Function

    ''' <summary>
    ''' Usuario por grupo y aplicacion: columna 0 el id, columna 6 el correo.
    ''' </summary>
    Public Function getUsr(ByVal grupo As String, ByVal idAp As String, ByVal usuario As String, ByRef dt As DataTable) As Boolean
        ' This overload runs the option getUsrGrupo, not getUsr, and adds @grupo and @idAp to the
        ' lookup.
        Return ejecutarOpcion(_sqlConexionLic, "getUsrGrupo", dt, "@grupo", grupo, "@idAp", idAp, "@usuario", usuario)
    End Function

    Public Function getUsrbyId(ByVal idLic As String, ByVal usrId As String, ByRef dt As DataTable) As Boolean
        Return ejecutarOpcion(_sqlConexionLic, "getUsrbyId", dt, "@idLic", idLic, "@usrId", usrId)
    End Function

    Public Function insUsuario(ByVal licencia As String, ByVal sitioId As String, ByVal usrRfc As String, ByVal usrName As String, ByVal password As String, ByVal nombre As String, ByVal apP As String, ByVal apM As String, ByVal correo As String, ByVal cc As String, ByVal cco As String, ByVal fRfc As String, ByVal pCarga As String, ByVal pDescarga As String, ByVal pVer As String, ByVal pAceptar As String, ByVal cargaPago As String, ByVal bloqueado As String, ByVal reglaC As String) As Boolean
        ' Several argument names differ from the parameter names they feed: sitioId goes to @idAp,
        ' cargaPago to @pConciliaPagos, bloqueado to @pBloqueado and reglaC to
        ' @pBloqueoAutomatico. Keep the pairs aligned when editing.
        Return ejecutarOpcion(_sqlConexionLic, "insUsuario", Nothing, "@idLic", licencia, "@idAp", sitioId, "@rfc", usrRfc, "@usuario", usrName, "@password", password, "@nombre", nombre, "@apellidoP", apP, "@apellidoM", apM, "@correo", correo, "@cc", cc, "@cco", cco, "@fRfcEmisor", fRfc, "@pCarga", pCarga, "@pDescarga", pDescarga, "@pVer", pVer, "@pAceptar", pAceptar, "@pConciliaPagos", cargaPago, "@pBloqueado", bloqueado, "@pBloqueoAutomatico", reglaC)
    End Function

    Public Function delUsuario(ByVal usrId As String) As Boolean
        Return ejecutarOpcion(_sqlConexionLic, "delUsuario", Nothing, "@usrId", usrId)
    End Function

    Public Function cantidadUsr(ByVal idLic As String, ByRef dt As DataTable) As Boolean
        Return ejecutarOpcion(_sqlConexionLic, "cantidadUsr", dt, "@idLic", idLic)
    End Function

    Public Function getCreditos(ByVal idLic As String, ByRef dt As DataTable) As Boolean
        Return ejecutarOpcion(_sqlConexionLic, "getCreditos", dt, "@idLic", idLic)
    End Function

    ''' <summary>
    ''' params son los valores del formulario personalizado en el orden de sus controles
    ''' (loadPermisosExtraUsuario_AppId_Alta): 0 la operacion, 1 usuario, 2 nombre, 3 y 4 apellidos,
    ''' 5 correo, 6 cc, 7 cco, 8 rfc (cadena), 9 administrador, 10 a 12 permisos extra; al cambiar,
    ''' el ultimo es el id del usuario. usuarioId recibe el id creado.
    ''' </summary>
    Public Function insUsuarioRecepcionServicioPersonalizada(ByVal bdId As String, ByVal appId As String, ByVal cadena As String, ByVal params() As String, ByVal password As String, ByRef usuarioId As String) As Boolean
        ' A local table is used because only the new id is handed back to the caller, through
        ' usuarioId.
        Dim dt As New DataTable
        ' The fixed pairs go first and the form fields are appended after them. The order of pairs
        ' does not matter to ejecutarOpcion, only their alternation of name and value.
        Dim valores As New List(Of Object) From {"@idLic", bdId, "@idAp", appId, "@rfc", cadena, "@password", password}
        valores.AddRange(camposPersonalizados(params))
        ' On failure usuarioId is left as the caller passed it.
        If Not ejecutarOpcion(_sqlConexionLic, "insUsuarioRecepcionServicioPersonalizada", dt, valores.ToArray()) Then Return False
        ' The procedure is expected to return at least one row. With none, Rows(0) throws out of
        ' this method, because only ejecutarOpcion catches exceptions.
        usuarioId = dt.Rows(0)(0).ToString.Trim
        Return True
    End Function

    Public Function updPermisosUsuarioRecepcionServicioPersonalizada(ByVal params() As String) As Boolean
        ' The id is read from the last element and the rfc from index 8. With 14 entries,
        ' params(13) is @usrId while params(12) still feeds @pExtra3.
        Dim valores As New List(Of Object) From {"@usrId", params(params.Length - 1), "@rfc", params(8)}
        valores.AddRange(camposPersonalizados(params))
        ' The result table is discarded; only success or failure reaches the caller.
        Return ejecutarOpcion(_sqlConexionLic, "updPermisosUsuarioRecepcionServicioPersonalizada", Nothing, valores.ToArray())
    End Function

    Private Shared Function camposPersonalizados(ByVal params() As String) As Object()
        ' The array alternates name and value, the layout ejecutarOpcion's ParamArray expects.
        Return {"@usuario", params(1), "@nombre", params(2), "@apellidoP", params(3), "@apellidoM", params(4), "@correo", params(5), "@cc", params(6), "@cco", params(7),
                "@pAdministrador", params(9), "@pExtra1", params(10), "@pExtra2", params(11), "@pExtra3", params(12)}
    End Function

    Public Function updUsuarioIdPorPassGenerico(ByVal usrId As String, ByVal password As String, ByRef dt As DataTable) As Boolean
        Return ejecutarOpcion(_sqlConexionLic, "updUsuarioIdPorPassGenerico", dt, "@usrId", usrId, "@password", password)
    End Function

    Public Function loadPermisosExtraUsuario_AppId_Alta(ByVal idAp As String, ByRef dt As DataTable) As Boolean
        Return ejecutarOpcion(_sqlConexionLic, "loadPermisosExtraUsuario_AppId_Alta", dt, "@idAp", idAp)
    End Function

    Public Function loadPermisosExtraUsuario_AppId_Edit(ByVal usrId As String, ByRef dt As DataTable) As Boolean
        Return ejecutarOpcion(_sqlConexionLic, "loadPermisosExtraUsuario_AppId_Edit", dt, "@usrId", usrId)
    End Function

    Public Function getImgBienvenida(ByVal idLic As String, ByRef dt As DataTable) As Boolean
        Return ejecutarOpcion(_sqlConexionLic, "getImgBienvenida", dt, "@idLic", idLic)
    End Function

    Public Function insImgBienvenida(ByVal idLic As String, ByVal imagen() As Byte) As Boolean
        ' The image bytes go through as Byte(), so the parameter is typed as binary. A Nothing
        ' array is sent as an empty string instead.
        Return ejecutarOpcion(_sqlConexionLic, "insImgBienvenida", Nothing, "@idLic", idLic, "@imagen", imagen)
    End Function

#End Region

#Region "Comprobantes (cadena)"

    ''' <summary>
    ''' Guarda el comprobante validado; dt recibe el registro guardado, con el cfdId en la columna 2.
    ''' </summary>
    Public Function insCfd(ByVal cfd As Global.CfdiEltavo.Clases.Eltavo, ByVal xml As String, ByVal estatus As String, ByVal voucher As String, ByVal usuario As String, ByVal archivo As String, ByRef dt As DataTable) As Boolean
        ' Only the date part of cfd.Fecha is sent, as yyyyMMdd, so the time is lost. Total is sent
        ' as "0" when it is empty; because VB's = treats Nothing as "", a Nothing Total also
        ' becomes "0". Other Nothing properties reach the database as empty strings.
        Return ejecutarOpcion(_sqlConexion, "insCfd", dt, "@xmlDoc", xml, "@cadenaOriginal", cfd.CadenaOriginal, "@estatusId", estatus, "@version", cfd.Version, "@tipoComprobante", cfd.TipoComprobante, "@serie", cfd.Serie, "@folio", cfd.Folio, "@fecha", cfd.Fecha.ToString("yyyyMMdd"), "@uuid", cfd.Uuid, "@rfcEmisor", cfd.RfcEmisor, "@nombreEmisor", cfd.NombreEmisor, "@rfcReceptor", cfd.RfcReceptor, "@nombreReceptor", cfd.NombreReceptor, "@total", If(cfd.Total = "", "0", cfd.Total), "@moneda", cfd.Moneda, "@voucher", voucher, "@usuario", usuario, "@archivo", archivo)
    End Function

    Public Function getFacturas(ByVal serie As String, ByVal folio As String, ByVal rfcE As String, ByVal rfcR As String, ByVal fecha1 As String, ByVal fecha2 As String, ByVal sort As String, ByVal dir As String, ByVal oc As String, ByVal estatus As String, ByVal usrRfc As String, ByVal usrRfc2 As String, ByVal usrAdmin As String, ByVal usuario As String, ByVal usrAceptar As String, ByVal estatusPago As String, ByRef dt As DataTable) As Boolean
        ' All 16 filters are always sent; this list is identical to getFacturasImpuestos, and only
        ' the option name differs.
        Return ejecutarOpcion(_sqlConexion, "getFacturas", dt, "@serie", serie, "@folio", folio, "@rfcE", rfcE, "@rfcR", rfcR, "@fecha1", fecha1, "@fecha2", fecha2, "@sort", sort, "@dir", dir, "@oc", oc, "@estatus", estatus, "@usrRfc", usrRfc, "@usrRfc2", usrRfc2, "@usrAdmin", usrAdmin, "@usuario", usuario, "@usrAceptar", usrAceptar, "@estatusPago", estatusPago)
    End Function

    Public Function getFacturasImpuestos(ByVal serie As String, ByVal folio As String, ByVal rfcE As String, ByVal rfcR As String, ByVal fecha1 As String, ByVal fecha2 As String, ByVal sort As String, ByVal dir As String, ByVal oc As String, ByVal estatus As String, ByVal usrRfc As String, ByVal usrRfc2 As String, ByVal usrAdmin As String, ByVal usuario As String, ByVal usrAceptar As String, ByVal estatusPago As String, ByRef dt As DataTable) As Boolean
        Return ejecutarOpcion(_sqlConexion, "getFacturasImpuestos", dt, "@serie", serie, "@folio", folio, "@rfcE", rfcE, "@rfcR", rfcR, "@fecha1", fecha1, "@fecha2", fecha2, "@sort", sort, "@dir", dir, "@oc", oc, "@estatus", estatus, "@usrRfc", usrRfc, "@usrRfc2", usrRfc2, "@usrAdmin", usrAdmin, "@usuario", usuario, "@usrAceptar", usrAceptar, "@estatusPago", estatusPago)
    End Function

    Public Function getNCPagos(ByVal serie As String, ByVal folio As String, ByVal rfcE As String, ByVal rfcR As String, ByVal fecha1 As String, ByVal fecha2 As String, ByVal sort As String, ByVal dir As String, ByVal tipoComprobante As String, ByVal estatus As String, ByVal voucher As String, ByRef dt As DataTable) As Boolean
        ' Same eleven filters as getNCPagosImpuestos; here @tipoComprobante replaces the @oc and
        ' user filters used by getFacturas.
        Return ejecutarOpcion(_sqlConexion, "getNCPagos", dt, "@serie", serie, "@folio", folio, "@rfcE", rfcE, "@rfcR", rfcR, "@fecha1", fecha1, "@fecha2", fecha2, "@sort", sort, "@dir", dir, "@tipoComprobante", tipoComprobante, "@estatus", estatus, "@voucher", voucher)
    End Function

    Public Function getNCPagosImpuestos(ByVal serie As String, ByVal folio As String, ByVal rfcE As String, ByVal rfcR As String, ByVal fecha1 As String, ByVal fecha2 As String, ByVal sort As String, ByVal dir As String, ByVal tipoComprobante As String, ByVal estatus As String, ByVal voucher As String, ByRef dt As DataTable) As Boolean
        Return ejecutarOpcion(_sqlConexion, "getNCPagosImpuestos", dt, "@serie", serie, "@folio", folio, "@rfcE", rfcE, "@rfcR", rfcR, "@fecha1", fecha1, "@fecha2", fecha2, "@sort", sort, "@dir", dir, "@tipoComprobante", tipoComprobante, "@estatus", estatus, "@voucher", voucher)
    End Function

    Public Function loadRelacionados(ByVal cfdId As String, ByRef dt As DataTable) As Boolean
        Return ejecutarOpcion(_sqlConexion, "loadRelacionados", dt, "@cfdId", cfdId)
    End Function

    Public Function loadEstatusPagoEnc(ByRef dt As DataTable) As Boolean
        ' With no pairs, only @opcion is sent.
        Return ejecutarOpcion(_sqlConexion, "loadEstatusPagoEnc", dt)
    End Function

    Public Function loadEstatus(ByRef dt As DataTable) As Boolean
        Return ejecutarOpcion(_sqlConexion, "loadEstatus", dt)
    End Function

    Public Function getReceptores(ByRef dt As DataTable) As Boolean
        Return ejecutarOpcion(_sqlConexion, "getReceptores", dt)
    End Function

    Public Function getdatosfiscales(ByVal fechaI As String, ByVal fechaF As String, ByRef dt As DataTable) As Boolean
        Return ejecutarOpcion(_sqlConexion, "getdatosfiscales", dt, "@fechaI", fechaI, "@fechaF", fechaF)
    End Function

    Public Function getdatosComerciales(ByVal fechaI As String, ByVal fechaF As String, ByRef dt As DataTable) As Boolean
        Return ejecutarOpcion(_sqlConexion, "getdatosComerciales", dt, "@fechaI", fechaI, "@fechaF", fechaF)
    End Function

    Public Function selCfd(ByVal cfdId As String, ByRef dt As DataTable) As Boolean
        Return ejecutarOpcion(_sqlConexion, "selCfd", dt, "@cfdId", cfdId)
    End Function

    Public Function insPdfOc(ByVal cfdId As String, ByVal pdf() As Byte, ByVal oc() As Byte) As Boolean
        ' Both documents are sent as binary. If either array is Nothing, that parameter becomes an
        ' empty string, not a null.
        Return ejecutarOpcion(_sqlConexion, "insPdfOc", Nothing, "@cfdId", cfdId, "@pdf", pdf, "@pdfOc", oc)
    End Function

    Public Function insComment(ByVal cfdId As String, ByVal usuario As String, ByVal comentario As String) As Boolean
        Return ejecutarOpcion(_sqlConexion, "insComment", Nothing, "@cfdId", cfdId, "@usuario", usuario, "@comentario", comentario)
    End Function

    Public Function getComments(ByRef dt As DataTable, ByVal cfdId As String) As Boolean
        ' dt comes first in this signature, unlike the other readers; callers must pass arguments
        ' in this order.
        Return ejecutarOpcion(_sqlConexion, "getComments", dt, "@cfdId", cfdId)
    End Function

    Public Function aceptarDoc(ByVal cfdId As String, ByVal usuario As String, ByRef dt As DataTable) As Boolean
        ' dt receives whatever the procedure returns after accepting the document.
        Return ejecutarOpcion(_sqlConexion, "aceptarDoc", dt, "@cfdId", cfdId, "@usuario", usuario)
    End Function

    Public Function getLogotipos(ByRef dt As DataTable) As Boolean
        Return ejecutarOpcion(_sqlConexion, "getLogotipos", dt)
    End Function

    Public Function insLogo(ByVal rfc As String, ByVal nombre As String, ByVal logo() As Byte) As Boolean
        ' The logo is stored under rfc and nombre as binary.
        Return ejecutarOpcion(_sqlConexion, "insLogo", Nothing, "@rfc", rfc, "@nombre", nombre, "@logo", logo)
    End Function

    Public Function getlogo(ByVal rfc As String, ByRef dt As DataTable) As Boolean
        Return ejecutarOpcion(_sqlConexion, "getlogo", dt, "@rfc", rfc)
    End Function

    Public Function getPdfFile(ByVal cfdId As String, ByRef dt As DataTable) As Boolean
        Return ejecutarOpcion(_sqlConexion, "getPdfFile", dt, "@cfdId", cfdId)
    End Function

    Public Function getPdf(ByVal cfdId As String, ByRef dt As DataTable) As Boolean
        Return ejecutarOpcion(_sqlConexion, "getPdf", dt, "@cfdId", cfdId)
    End Function

    Public Function getOcFile(ByVal cfdId As String, ByRef dt As DataTable) As Boolean
        Return ejecutarOpcion(_sqlConexion, "getOcFile", dt, "@cfdId", cfdId)
    End Function

    Public Function getXml(ByVal cfdId As String, ByRef dt As DataTable) As Boolean
        Return ejecutarOpcion(_sqlConexion, "getXml", dt, "@cfdId", cfdId)
    End Function

    Public Function getXmlVal(ByVal cfdId As String, ByRef dt As DataTable) As Boolean
        Return ejecutarOpcion(_sqlConexion, "getXmlVal", dt, "@cfdId", cfdId)
    End Function

    Public Function setXmlVal(ByVal cfdId As String, ByRef dt As DataTable) As Boolean
        ' Despite its name, this option also fills dt with the procedure's result.
        Return ejecutarOpcion(_sqlConexion, "setXmlVal", dt, "@cfdId", cfdId)
    End Function

#End Region

#Region "Vouchers (cadena)"

    Public Function getVouchersByStatusId(ByVal estatus As String, ByRef dt As DataTable) As Boolean
        Return ejecutarOpcion(_sqlConexion, "getVouchersByStatusId", dt, "@estatus", estatus)
    End Function

    Public Function getVouchersByRFC(ByVal rfc As String, ByVal admin As Boolean, ByRef dt As DataTable) As Boolean
        ' admin stays a Boolean, so @admin is sent as a bit, not as text.
        Return ejecutarOpcion(_sqlConexion, "getVouchersByRFC", dt, "@rfc", rfc, "@admin", admin)
    End Function

    Public Function getVouchersByRFCNC(ByVal rfc As String, ByVal admin As Boolean, ByRef dt As DataTable) As Boolean
        ' Same inputs as getVouchersByRFC; only the option name differs.
        Return ejecutarOpcion(_sqlConexion, "getVouchersByRFCNC", dt, "@rfc", rfc, "@admin", admin)
    End Function

    Public Function selVoucher(ByVal voucher As String, ByRef dt As DataTable) As Boolean
        Return ejecutarOpcion(_sqlConexion, "selVoucher", dt, "@voucher", voucher)
    End Function

    Public Function getVouchersByIdProceso(ByVal idProceso As String, ByRef dt As DataTable) As Boolean
        Return ejecutarOpcion(_sqlConexion, "getVouchersByIdProceso", dt, "@idProceso", idProceso)
    End Function

    ''' <summary>
    ''' modo: estatus del voucher; 1: cargado, 2: asignado a una factura, 3: pagado.
    ''' </summary>
    Public Function getVouchersByID(ByVal voucher As String, ByRef dt As DataTable, ByVal modo As String) As Boolean
        ' modo is text ("1", "2" or "3" per the summary), not a number.
        Return ejecutarOpcion(_sqlConexion, "getVouchersByID", dt, "@voucher", voucher, "@modo", modo)
    End Function

    Public Function delVouchers(ByVal voucher As String) As Boolean
        Return ejecutarOpcion(_sqlConexion, "delVouchers", Nothing, "@voucher", voucher)
    End Function

    Public Function insVouchersInd(ByVal voucher As String, ByVal factura As String, ByVal fechaFactura As String, ByVal ihsupno As String, ByVal rfc As String, ByVal montoTotal As String, ByVal moneda As String, ByVal terminosPago As String, ByVal fechaVencimiento As String, ByVal estatus As String, ByVal idProceso As String, ByVal ihtype As String) As Boolean
        ' Every value, including amounts and dates, is sent as text; conversion is left to the
        ' procedure.
        Return ejecutarOpcion(_sqlConexion, "insVouchersInd", Nothing, "@voucher", voucher, "@factura", factura, "@fechaFactura", fechaFactura, "@ihsupno", ihsupno, "@rfc", rfc, "@montoTotal", montoTotal, "@moneda", moneda, "@terminosPago", terminosPago, "@fechaVencimiento", fechaVencimiento, "@estatus", estatus, "@idProceso", idProceso, "@ihtype", ihtype)
    End Function

    Public Function updVoucherIdProceso(ByVal voucher As String, ByVal idProceso As String) As Boolean
        Return ejecutarOpcion(_sqlConexion, "updVoucherIdProceso", Nothing, "@voucher", voucher, "@idProceso", idProceso)
    End Function

    Public Function updCFDVoucherEstatusPagado(ByVal voucher As String, ByVal fechaPago As String, ByVal idProceso As String) As Boolean
        ' The payment date travels as text alongside the process id that marks the change.
        Return ejecutarOpcion(_sqlConexion, "updCFDVoucherEstatusPagado", Nothing, "@voucher", voucher, "@fechaPago", fechaPago, "@idProceso", idProceso)
    End Function

    Public Function updVoucherEstatus(ByVal voucher As String, ByVal estatus As String, ByVal idProceso As String) As Boolean
        ' No result is read; only success or failure reaches the caller.
        Return ejecutarOpcion(_sqlConexion, "updVoucherEstatus", Nothing, "@voucher", voucher, "@estatus", estatus, "@idProceso", idProceso)
    End Function

#End Region

End Class
