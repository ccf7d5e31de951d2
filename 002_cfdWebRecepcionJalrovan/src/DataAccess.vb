' Writes user, permission, audit and receipt records to SQL Server, either by building SQL text
' with values quoted through EscaparValorSql or by calling the sp_othCfd procedure with an @opcion
' value that selects the operation. Every public method returns True on success and False on
' failure, leaving the reason in _daError taken from the dataBase helper's _dbError or from the
' caught exception. User and permission tables (T201, T204) go through the licence connection
' string, while receipt, XML, logo and audit tables go through the main one. Callers should read
' _daError only right after a False return, since not every method clears it first.
Imports dataBase
Imports System.Data.SqlClient
Imports System.Text

Partial Public Class DataAccess
    ''' <summary>
    ''' Shared error slot for all methods. Some methods reset it on entry and others do not, so
    ''' after a True return it may still hold text from an earlier failure.
    ''' </summary>
    Public _daError As String = String.Empty
    ''' <summary>
    ''' Each connection string is read from appSettings ("cadena", "cadenaLic", "cadenaSat") and
    ''' passed through Funciones.desencriptar when the instance is built, so a missing key or a
    ''' failure there surfaces on construction.
    ''' </summary>
    Public _sqlConexion As String = Funciones.desencriptar(System.Configuration.ConfigurationManager.AppSettings("cadena"))
    Public _sqlConexionLic As String = Funciones.desencriptar(System.Configuration.ConfigurationManager.AppSettings("cadenaLic"))
    Public _sqlConexionSat As String = Funciones.desencriptar(System.Configuration.ConfigurationManager.AppSettings("cadenaSat"))
    ''' <summary>
    ''' Instance-level helper used by most methods. A few methods declare their own local db, and
    ''' for those the error is read from that local instance instead.
    ''' </summary>
    Dim db As New dataBase.dataBase

    ''' <summary>
    ''' Overwrites the name, both surnames, mail and both copy addresses of one T201_Usuario row
    ''' matched by id. A Nothing argument is stored as an empty string rather than NULL, because
    ''' EscaparValorSql maps Nothing to "".
    ''' </summary>
    Public Function updUsuario(ByVal id As String, ByVal nombre As String, ByVal app As String, ByVal apm As String, ByVal correo As String, ByVal cc As String, ByVal cco As String) As Boolean

        Dim strQuery As New System.Text.StringBuilder
        Dim strFolioFiscal As New System.Text.StringBuilder
        Dim dtDatos As New DataTable

        _daError = String.Empty

        Try

            strQuery.Append("Update T201_Usuario SET ")
            strQuery.Append("[201NOMBRE] = '" & EscaparValorSql(nombre) & "', ")
            strQuery.Append("[201APELLIDOP] = '" & EscaparValorSql(app) & "', ")
            strQuery.Append("[201APELLIDOM] = '" & EscaparValorSql(apm) & "', ")
            strQuery.Append("[201CORREOELECTRONICO] = '" & EscaparValorSql(correo) & "', ")
            strQuery.Append("[201CC] = '" & EscaparValorSql(cc) & "', ")
            strQuery.Append("[201CCO] = '" & EscaparValorSql(cco) & "' ")
            strQuery.Append("Where [201ID]  = '" & EscaparValorSql(id) & "'")

            ' On failure, the helper's own error text is copied unchanged. Only exceptions caught
            ' below get their apostrophes stripped.
            If db.SqlExecuteQuery(_sqlConexionLic, strQuery.ToString(), 30) Then

                Return True
            Else
                _daError = db._dbError
                Return False
            End If

        Catch ex As Exception
            _daError = ex.Message.Replace("'", "")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Sets the session status of one user to 0 on the licence database. No other column is
    ''' touched.
    ''' </summary>
    Public Function updUsuarioSesion(ByVal usrId As String) As Boolean
        _daError = String.Empty
        Dim strQuery As String = String.Empty

        Try
            strQuery = "UPDATE T201_Usuario SET [201ESTATUSSESION] = 0 WHERE [201ID] = '" & EscaparValorSql(usrId) & "'"

            If db.SqlExecuteQuery(_sqlConexionLic, strQuery, 30) Then
                Return True
            Else
                _daError = db._dbError
                Return False
            End If
        Catch ex As Exception
            _daError = ex.Message.Replace("'", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Upserts a user's reception permissions by first checking with permisosUsuario whether a T204
    ''' row exists for usrId. If one exists, it is updated. Otherwise one is inserted.
    ''' </summary>
    Public Function updPermisosUsr(ByVal usrId As String, ByVal usrFRFC As String, ByVal usrPCarga As String, ByVal usrPDescarga As String, ByVal usrPVer As String, ByVal usrPAceptar As String, ByVal usrCargaPago As String, ByVal usrBloqueado As String, ByVal usrAplicarReglaC As String) As Boolean
        Dim stQuery As New StringBuilder
        Dim strFolioFiscal As New StringBuilder
        Dim dtDatos As New DataTable

        Try
            ' permisosUsuario fills dtDatos. If it reports failure, the method stops with False
            ' and sets no error text of its own here.
            If Not permisosUsuario(usrId, dtDatos) Then
                Return False
            End If

            ' The update path lowercases the flag values and uppercases the RFC filter, e.g.
            ' usrPCarga "True" is stored as 'true'. The insert path below stores every value
            ' exactly as passed.
            If dtDatos.Rows.Count > 0 Then
                strFolioFiscal.Append("UPDATE T204_UsuarioPermisoRecepcion SET ")
                ' ToLower/ToUpper run before EscaparValorSql, so a Nothing argument throws here.
                ' The Catch turns that into False rather than an empty value.
                strFolioFiscal.Append("[204pCarga] = '" + EscaparValorSql(usrPCarga.ToLower()) + "', ")
                strFolioFiscal.Append("[204pDescarga] = '" + EscaparValorSql(usrPDescarga.ToLower()) + "', ")
                strFolioFiscal.Append("[204pVer] = '" + EscaparValorSql(usrPVer.ToLower()) + "', ")
                strFolioFiscal.Append("[204pAceptar] = '" + EscaparValorSql(usrPAceptar.ToLower()) + "', ")
                strFolioFiscal.Append("[204fRfcEmisor] = '" + EscaparValorSql(usrFRFC.ToUpper()) + "', ")
                strFolioFiscal.Append("[204pBloqueado] = '" + EscaparValorSql(usrBloqueado.ToLower()) + "', ")
                strFolioFiscal.Append("[204pBloqueoAutomatico] = '" + EscaparValorSql(usrAplicarReglaC.ToLower()) + "', ")
                strFolioFiscal.Append("[204pConciliaPagos] = '" + EscaparValorSql(usrCargaPago.ToLower()) + "' ")
                strFolioFiscal.Append("WHERE [204usuarioId]= '" + EscaparValorSql(usrId) + "';")
            Else
                ' Column order in this INSERT differs from the parameter order. usrCargaPago goes
                ' to 204pConciliaPagos before usrBloqueado and usrAplicarReglaC, and the VALUES
                ' list follows the column list, not the signature.
                strFolioFiscal.Append("INSERT INTO T204_UsuarioPermisoRecepcion([204usuarioId],[204pCarga],[204pDescarga],[204pVer], [204pAceptar], [204fRfcEmisor], [204pConciliaPagos], [204pBloqueado], [204pBloqueoAutomatico]) ")
                strFolioFiscal.Append("VALUES ('" + EscaparValorSql(usrId) + "', '" + EscaparValorSql(usrPCarga) + "', '" + EscaparValorSql(usrPDescarga) + "', '" + EscaparValorSql(usrPVer) + "', '" + EscaparValorSql(usrPAceptar) + "', '" + EscaparValorSql(usrFRFC) + "', '" + EscaparValorSql(usrCargaPago) + "', '" + EscaparValorSql(usrBloqueado) + "', '" + EscaparValorSql(usrAplicarReglaC) + "' )")
            End If

            If Not db.SqlExecuteQuery(_sqlConexionLic, strFolioFiscal.ToString(), 30) Then
                _daError = db._dbError
                Return False
            End If

            Return True

        Catch ex As Exception
            _daError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends the validation XML for one receipt to sp_othCfd under the "insXmlVal" option.
    ''' </summary>
    Public Function insXmlVal(ByVal strCfdid As String, ByVal xmlVal As String) As Boolean
        Dim objParameter(2) As SqlClient.SqlParameter
        _daError = String.Empty

        Try
            objParameter(0) = New SqlClient.SqlParameter("@opcion", SqlDbType.NVarChar)
            objParameter(0).Value = "insXmlVal"
            objParameter(1) = New SqlClient.SqlParameter("@cfdId", SqlDbType.BigInt)
            ' CInt throws for text that is not a whole number in Int32 range (e.g. "12a"). That
            ' exception lands in the Catch, so the procedure is never called.
            objParameter(1).Value = CInt(strCfdid)
            objParameter(2) = New SqlClient.SqlParameter("@xmlVal", SqlDbType.NVarChar)
            objParameter(2).Value = xmlVal

            If db.SqlExecuteSp(_sqlConexion, "sp_othCfd", objParameter, 30) Then
                Return True
            Else
                _daError = db._dbError
                Return False
            End If
        Catch ex As Exception
            _daError = ex.Message.Replace("'", "")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Changes the status of one recepcion_cfd row with direct SQL. updEstatusComprobante does the
    ''' same through sp_othCfd instead.
    ''' </summary>
    Public Function updEstatus(ByVal cfdId As String, ByVal estatus As String) As Boolean
        'CAMBIAR STATUS 
        Dim strQuery As New StringBuilder
        Try
            strQuery.Append("UPDATE [dbo].[recepcion_cfd] SET [cfdEstatusId] = '" & EscaparValorSql(estatus) & "' WHERE [cfdId] = '" & EscaparValorSql(cfdId) & "'")

            If Not db.SqlExecuteQuery(_sqlConexion, strQuery.ToString().Trim(), 30) Then
                ' LF and CR are replaced one at a time before CRLF, so a CRLF pair has already
                ' become two spaces by the last Replace, e.g. "a" & vbCrLf & "b" becomes "a  b".
                ' Apostrophes are removed entirely.
                _daError = db._dbError.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace(vbCrLf, " ")
                Return False
            End If

            Return True
        Catch ex As Exception
            _daError = ex.Message.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ").Replace(vbCrLf, " ")
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Passes the status and receipt id as text to the "updEstatusComprobante" branch of sp_othCfd.
    ''' </summary>
    Public Function updEstatusComprobante(ByVal estatusId As String, ByVal cfdId As String) As Boolean
        ' A local instance shadows the field, so db._dbError below refers to this call's helper
        ' only.
        Dim db As New dataBase.dataBase
        Dim objParameter(2) As SqlClient.SqlParameter

        Try
            objParameter(0) = New SqlClient.SqlParameter("@opcion", SqlDbType.VarChar)
            objParameter(0).Value = "updEstatusComprobante"
            objParameter(1) = New SqlClient.SqlParameter("@estatusId", SqlDbType.VarChar)
            objParameter(1).Value = estatusId
            objParameter(2) = New SqlClient.SqlParameter("@cfdId", SqlDbType.VarChar)
            objParameter(2).Value = cfdId

            If Not db.SqlExecuteSp(_sqlConexion, "[dbo].[sp_othCfd]", objParameter, 30) Then
                _daError = db._dbError
                Return False
            End If

            Return True
        Catch ex As Exception
            _daError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The date is passed as text, unchanged, so its format must match what the pagoVoucherCfd
    ''' branch of sp_othCfd expects.
    ''' </summary>
    Public Function updPago(ByVal fecha As String, ByVal cfdId As String) As Boolean
        Dim db As New dataBase.dataBase
        Dim objParameter(2) As SqlClient.SqlParameter

        Try
            objParameter(0) = New SqlClient.SqlParameter("@opcion", SqlDbType.VarChar)
            objParameter(0).Value = "pagoVoucherCfd"
            objParameter(1) = New SqlClient.SqlParameter("@fecha", SqlDbType.VarChar)
            objParameter(1).Value = fecha
            objParameter(2) = New SqlClient.SqlParameter("@cfdId", SqlDbType.VarChar)
            objParameter(2).Value = cfdId

            If Not db.SqlExecuteSp(_sqlConexion, "[dbo].[sp_othCfd]", objParameter, 30) Then
                _daError = db._dbError
                Return False
            End If

            Return True
        Catch ex As Exception
            _daError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Appends one audit row stamped with the current local date and time and with the user taken
    ''' from Start's Session entry "usuario".
    ''' </summary>
    Public Function AuditoriaUser(ByVal Tipo As String, ByVal descripcionOld As String, descripcionNew As String) As Boolean

        Try
            Dim Start As New Start
            Dim usuario As String = Start.Session("usuario")
            Dim fecha As String = String.Empty
            Dim hora As String = String.Empty

            ' yyyyMMdd always gives eight digits and HHmmss six, e.g. 3:05:09 PM becomes "150509".
            fecha = DateTime.Now.ToString("yyyyMMdd")
            hora = DateTime.Now.ToString("HHmmss")

            Dim consulta As New StringBuilder
            ' The INSERT has no column list, so values must follow the table's own column order.
            ' Here that order is date, time, type, then the new description before the old one,
            ' which is the reverse of the parameter order.
            consulta.Append("INSERT INTO  recepcion_logAuditoriaUsuarios VALUES(")
            consulta.Append("'" & fecha & "',")
            consulta.Append("'" & hora & "',")
            consulta.Append("'" & EscaparValorSql(Tipo) & "',")
            consulta.Append("'" & EscaparValorSql(descripcionNew) & "',")
            consulta.Append("'" & EscaparValorSql(descripcionOld) & "',")
            consulta.Append("'" & EscaparValorSql(usuario) & "'")
            consulta.Append(")")


            If db.SqlExecuteQuery(_sqlConexion, consulta.ToString, 30) Then
                Return True
            Else
                _daError = db._dbError
                Return False
            End If

        Catch ex As Exception
            _daError = ex.Message.Replace("'", "")
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Deletes every recepcion_Logotipos row whose fileId equals id, using its own local dataBase
    ''' instance.
    ''' </summary>
    Public Function dellogo(ByVal id As String) As Boolean

        Dim db As New dataBase.dataBase
        Dim strQuery As New StringBuilder
        Dim strFolioFiscal As New StringBuilder
        Dim dtDatos As New DataTable

        Try
            strFolioFiscal.Append("delete from recepcion_Logotipos ")
            strFolioFiscal.Append("WHERE fileId= '" + EscaparValorSql(id) + "'")

            If Not db.SqlExecuteQuery(_sqlConexion, strFolioFiscal.ToString(), 30) Then
                _daError = db._dbError
                Return False
            End If

            Return True

        Catch ex As Exception
            _daError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stores addenda data (version, supplier number, currency, order, mail) for one receipt
    ''' through the "insAddenda" option of sp_othCfd. The seven-slot array matches the seven
    ''' parameters filled below.
    ''' </summary>
    Public Function insAddenda(ByVal cfdid As String, ByVal version As String, ByVal noproveedor As String, ByVal moneda As String, ByVal oc As String, ByVal correo As String) As Boolean
        Dim objParameter(6) As SqlClient.SqlParameter
        _daError = String.Empty
        Try
            objParameter(0) = New SqlClient.SqlParameter("@opcion", SqlDbType.NVarChar)
            objParameter(0).Value = "insAddenda"
            objParameter(1) = New SqlClient.SqlParameter("@cfdid", SqlDbType.BigInt)
            ' The id is passed as a string into a BigInt parameter, so SqlClient converts it only
            ' when the command runs. Non-numeric text fails at execution rather than here.
            objParameter(1).Value = cfdid
            objParameter(2) = New SqlClient.SqlParameter("@addversion", SqlDbType.NVarChar)
            objParameter(2).Value = version
            objParameter(3) = New SqlClient.SqlParameter("@addnoproveedor", SqlDbType.NVarChar)
            objParameter(3).Value = noproveedor
            objParameter(4) = New SqlClient.SqlParameter("@addmoneda", SqlDbType.NVarChar)
            objParameter(4).Value = moneda
            objParameter(5) = New SqlClient.SqlParameter("@addoc", SqlDbType.NVarChar)
            objParameter(5).Value = oc
            objParameter(6) = New SqlClient.SqlParameter("@addcorreo", SqlDbType.NVarChar)
            objParameter(6).Value = correo

            If Not db.SqlExecuteSp(_sqlConexion, "sp_othCfd", objParameter, 30) Then
                _daError = db._dbError
                Return False
            End If
            Return True
        Catch ex As Exception
            _daError = ex.Message.Replace("'", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces the stored XML document of a receipt, e.g. after an addenda has been added. The
    ''' whole XML is inlined as one quoted literal, with its apostrophes doubled.
    ''' </summary>
    Public Function updxmladd(ByVal cfdid As String, ByVal xml As String) As Boolean

        Dim strQuery As New StringBuilder
        _daError = String.Empty
        Try
            strQuery.Append("update recepcion_xml ")
            strQuery.Append("set xmlDoc ='" + EscaparValorSql(xml) + "'")
            strQuery.Append("where xmlCfdId='" + EscaparValorSql(cfdid) + "'")

            If db.SqlExecuteQuery(_sqlConexion, strQuery.ToString().Trim(), 30) Then
                Return True
            Else
                _daError = db._dbError
                Return False
            End If
        Catch ex As Exception
            _daError = ex.Message.Replace("'", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets a receipt's status and at the same time restamps its reception date and time with the
    ''' application server's current local clock.
    ''' </summary>
    Public Function updEstatusAfterAddenda(ByVal cfdid As String, ByVal estatus As String) As Boolean

        Dim strQuery As New StringBuilder
        _daError = String.Empty
        Try
            strQuery.Append("update recepcion_cfd ")
            strQuery.Append("set cfdEstatusId ='" + EscaparValorSql(estatus) + "', ")
            ' Date and time use the same eight- and six-digit text formats as the audit log.
            strQuery.Append("cfdFechaRecepcion ='" + DateTime.Now.ToString("yyyyMMdd") + "', ")
            strQuery.Append("cfdHoraRecepcion ='" + DateTime.Now.ToString("HHmmss") + "' ")
            strQuery.Append("where cfdId='" + EscaparValorSql(cfdid) + "'")

            If db.SqlExecuteQuery(_sqlConexion, strQuery.ToString().Trim(), 30) Then
                Return True
            Else
                _daError = db._dbError
                Return False
            End If
        Catch ex As Exception
            _daError = ex.Message.Replace("'", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends the new and previous voucher values together with the receipt id to the
    ''' "updCFDVoucher" option of sp_othCfd.
    ''' </summary>
    Public Function updCFDVoucher(ByVal voucher As String, ByVal prevVoucher As String, ByVal cfdId As String) As Boolean
        Dim db As New dataBase.dataBase
        Dim objParameter(3) As SqlClient.SqlParameter

        Try
            objParameter(0) = New SqlClient.SqlParameter("@opcion", SqlDbType.VarChar)
            objParameter(0).Value = "updCFDVoucher"
            objParameter(1) = New SqlClient.SqlParameter("@voucher", SqlDbType.VarChar)
            objParameter(1).Value = voucher
            objParameter(2) = New SqlClient.SqlParameter("@prevVoucher", SqlDbType.VarChar)
            objParameter(2).Value = prevVoucher
            objParameter(3) = New SqlClient.SqlParameter("@cfdId", SqlDbType.VarChar)
            objParameter(3).Value = cfdId

            If Not db.SqlExecuteSp(_sqlConexion, "[dbo].[sp_othCfd]", objParameter, 30) Then
                _daError = db._dbError
                Return False
            End If

            Return True
        Catch ex As Exception
            _daError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates a T204 row with load, download, view and accept set to 0. Only the blocked,
    ''' automatic-rule and payment flags come from the caller, and the RFC filter is left out of the
    ''' column list.
    ''' </summary>
    Public Function insPermisoRecepcion(ByVal usrId As String, ByVal bloqueado As String, ByVal aplicarReglas As String, ByVal cargarPago As String) As Boolean
        Dim strQuery As New StringBuilder
        _daError = String.Empty

        strQuery.Append("INSERT INTO T204_UsuarioPermisoRecepcion ([204usuarioId],[204pCarga],[204pDescarga],[204pVer],[204pAceptar],[204pBloqueado],[204pBloqueoAutomatico],[204pConciliaPagos]) ")
        ' The SQL is built outside the Try, but EscaparValorSql turns Nothing into "", so this
        ' step does not throw on missing arguments.
        strQuery.Append("VALUES ('" & EscaparValorSql(usrId) & "',0,0,0,0,'" & EscaparValorSql(bloqueado) & "','" & EscaparValorSql(aplicarReglas) & "','" & EscaparValorSql(cargarPago) & "') ")

        Try
            If Not db.SqlExecuteQuery(_sqlConexionLic, strQuery.ToString().Trim(), 30) Then
                ' Apostrophes, double quotes, CR and LF are removed rather than replaced by
                ' spaces, so "a" & vbCrLf & "b" becomes "ab".
                _daError = db._dbError.ToString().Replace("'", "").Replace(Chr(34), "").Replace(vbCr, "").Replace(vbLf, "")
                Return False
            End If

            Return True
        Catch ex As Exception
            _daError = ex.Message.ToString().Replace("'", "").Replace(Chr(34), "").Replace(vbCr, "").Replace(vbLf, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Counterpart of insPermisoRecepcion that rewrites only the blocked, automatic-rule and
    ''' payment flags. The four permission flags and the RFC filter keep their stored values.
    ''' </summary>
    Public Function updPermisoRecepcion(ByVal usrId As String, ByVal bloqueado As String, ByVal aplicarReglas As String, ByVal cargarPago As String) As Boolean
        Dim strQuery As New StringBuilder
        _daError = String.Empty

        strQuery.Append("UPDATE T204_UsuarioPermisoRecepcion SET [204pBloqueado] = '" & EscaparValorSql(bloqueado) & "', [204pBloqueoAutomatico] = '" & EscaparValorSql(aplicarReglas) & "', [204pConciliaPagos] = '" & EscaparValorSql(cargarPago) & "' ")
        strQuery.Append("WHERE [204usuarioId] ='" & EscaparValorSql(usrId) & "'")

        Try
            If Not db.SqlExecuteQuery(_sqlConexionLic, strQuery.ToString().Trim(), 30) Then
                _daError = db._dbError.ToString().Replace("'", "").Replace(Chr(34), "").Replace(vbCr, "").Replace(vbLf, "")
                Return False
            End If

            Return True
        Catch ex As Exception
            _daError = ex.Message.ToString().Replace("'", "").Replace(Chr(34), "").Replace(vbCr, "").Replace(vbLf, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Quotes a value for a single-quoted SQL literal by doubling each apostrophe, e.g. O'Brien
    ''' becomes O''Brien, which the server reads back as O'Brien.
    ''' </summary>
    Private Shared Function EscaparValorSql(ByVal valor As String) As String
        If valor Is Nothing Then Return String.Empty
        ' Only apostrophes are altered. Every other character, including line breaks, passes
        ' through unchanged.
        Return valor.Replace("'", "''")
    End Function
End Class
