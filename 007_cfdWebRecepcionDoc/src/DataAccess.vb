Imports System.Data
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports System.Text
Imports System.Data.SqlClient

Public Class DataAccess

    Private logE As New LogError
    ''' <summary>
    ''' Each data method clears this at its start and fills it only when that call fails. It is
    ''' meaningful just after a False result, and the next call overwrites it.
    ''' </summary>
    Public _daError As String = String.Empty
    ''' <summary>
    ''' Decrypted once, when the object is built. If decryption fails in any way, desencriptar
    ''' returns the text "false", and that text becomes the connection string every call uses.
    ''' </summary>
    Public _sqlConexion As String = desencriptar(System.Configuration.ConfigurationManager.AppSettings("cadena"))
    ''' <summary>
    ''' Read with ToString().Trim(), so the "listasNegras" setting must exist or building a
    ''' DataAccess throws a NullReferenceException.
    ''' </summary>
    Public strListasNegras As String = System.Configuration.ConfigurationManager.AppSettings("listasNegras").ToString().Trim()
    ''' <summary>
    ''' Every method goes through this one instance and reads its _dbError right after a False
    ''' result, so the text read belongs to the most recent call.
    ''' </summary>
    Private db As New dataBase.dataBase

    Public Function updatePermisos(ByVal id As String, ByVal buscar As Boolean, ByVal cargar As Boolean, ByVal vPdf As Boolean, ByVal vXml As Boolean, ByVal dPdf As Boolean, ByVal dXml As Boolean, ByVal admin As Boolean, ByVal usrrb As Boolean) As Boolean
        Dim params(9) As SqlParameter

        _daError = String.Empty

        Try
            params(0) = New SqlParameter("@opcion", "updPermisos")
            params(1) = New SqlParameter("@usrId", id)
            params(2) = New SqlParameter("@usrBuscar", buscar)
            params(3) = New SqlParameter("@usrCargar", cargar)
            params(4) = New SqlParameter("@usrVpdf", vPdf)
            params(5) = New SqlParameter("@usrVxml", vXml)
            params(6) = New SqlParameter("@usrDpdf", dPdf)
            params(7) = New SqlParameter("@usrDxml", dXml)
            params(8) = New SqlParameter("@usrAdmin", admin)
            params(9) = New SqlParameter("@usrBuscarT", usrrb)

            ' Uses the db overload without a DataTable, so only success or failure comes back. On
            ' False the reason is copied from db._dbError unchanged, while exception messages in
            ' the Catch lose their single quotes.
            If db.SqlExecuteSp(_sqlConexion, "sp_othCfd", params, 30) Then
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

    Public Function delUsuario(ByVal id As String) As Boolean
        Dim params(1) As SqlParameter
        _daError = String.Empty

        Try
            params(0) = New SqlParameter("@opcion", "delUsuario")
            params(1) = New SqlParameter("@usrId", id)

            If db.SqlExecuteSp(_sqlConexion, "sp_othCfd", params, 30) Then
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
    ''' The password is passed to the procedure exactly as given, with no transformation in this
    ''' method.
    ''' </summary>
    Public Function updPassword(ByVal id As String, ByVal password As String) As Boolean
        Dim params(2) As SqlParameter
        _daError = String.Empty

        Try
            params(0) = New SqlParameter("@opcion", "updPassword")
            params(1) = New SqlParameter("@usrId", id)
            params(2) = New SqlParameter("@usrPass", password)

            If db.SqlExecuteSp(_sqlConexion, "sp_othCfd", params, 30) Then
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
    ''' The parameters are untyped (Object), so each SqlParameter infers its SQL type from the
    ''' runtime value. The twelve slots hold the option plus the eleven receptor fields in declared
    ''' order.
    ''' </summary>
    Public Function updReceptor(ByVal rfc, _
                                ByVal razonS, _
                                ByVal licencia, _
                                ByVal smtpD, _
                                ByVal smtpP, _
                                ByVal mail, _
                                ByVal mailP, _
                                ByVal mailA, _
                                ByVal mailUser, _
                                ByVal mailPass, _
                                ByVal mailDominio) As Boolean
        Dim params(11) As SqlParameter
        Dim dts As New DataTable
        _daError = String.Empty

        Try
            params(0) = New SqlParameter("@opcion", "updReceptor")
            params(1) = New SqlParameter("@recRfc", rfc)
            params(2) = New SqlParameter("@recRazonS", razonS)
            params(3) = New SqlParameter("@recLicencia", licencia)
            params(4) = New SqlParameter("@recSmtpD", smtpD)
            params(5) = New SqlParameter("@recSmtpP", smtpP)
            params(6) = New SqlParameter("@recMail", mail)
            params(7) = New SqlParameter("@recMailP", mailP)
            params(8) = New SqlParameter("@recMailA", mailA)
            params(9) = New SqlParameter("@recMailUser", mailUser)
            params(10) = New SqlParameter("@recMailPass", mailPass)
            params(11) = New SqlParameter("@recMailDominio", mailDominio)

            If db.SqlExecuteSp(_sqlConexion, "sp_othCfd", params, 30) Then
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

    Public Function delReceptor(ByVal rfc) As Boolean
        Dim params(1) As SqlParameter
        Dim dts As New DataTable
        _daError = String.Empty

        Try
            params(0) = New SqlParameter("@opcion", "delReceptor")
            params(1) = New SqlParameter("@recRfc", rfc)

            If db.SqlExecuteSp(_sqlConexion, "sp_othCfd", params, 30) Then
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
    ''' Calls a different procedure, sp_insFtpSat, with option "2" and a timeout argument of 1000
    ''' instead of the 30 used elsewhere. insFtpCertificados is the same except for option "1".
    ''' </summary>
    Public Function insFtpFolios(ByVal archivo) As Boolean
        Dim params(1) As SqlParameter
        Dim dts As New DataTable
        _daError = String.Empty

        Try
            params(0) = New SqlParameter("@opcion", "2")
            params(1) = New SqlParameter("@archivo", archivo)

            If db.SqlExecuteSp(_sqlConexion, "sp_insFtpSat", params, 1000) Then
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

    Public Function insFtpCertificados(ByVal archivo) As Boolean
        Dim params(1) As SqlParameter
        Dim dts As New DataTable
        _daError = String.Empty

        Try
            params(0) = New SqlParameter("@opcion", "1")
            params(1) = New SqlParameter("@archivo", archivo)

            If db.SqlExecuteSp(_sqlConexion, "sp_insFtpSat", params, 1000) Then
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
    ''' Reverses AES encryption of a Base64 string. The input is Base64-decoded, the key text is
    ''' derived from a fixed string by the replacements below, and the data is decrypted in CBC mode
    ''' with PKCS7 padding and a fixed IV. Any exception (invalid Base64, a key of the wrong size,
    ''' bad padding) is swallowed and the text "false" is returned instead.
    ''' </summary>
    Public Function desencriptar(ByVal cadena) As String

        Try
            Dim aes As Security.Cryptography.AesCryptoServiceProvider  'Objeto para desencriptar

            Dim encriptado() As Byte = Convert.FromBase64String(cadena)
            Dim key As String = "KEY PLACEHOLDER"
            key = key.Replace(" ", "")
            key = key.Replace("CFDWeb", "")
            key = key.Replace("A", "4")
            key = key.Replace("E", "3")
            key = key.Replace("I", "1")
            key = key.Replace("O", "0")
            key = key.Replace("a", "4")
            key = key.Replace("e", "3")
            key = key.Replace("i", "1")
            key = key.Replace("o", "0")
            ' PadRight only lengthens, so a derived key shorter than 32 characters is filled with
            ' "$" up to 32. With single-byte characters this yields the 32 bytes a 256-bit AES key
            ' needs.
            Dim llave As Byte() = Text.Encoding.UTF8.GetBytes(key.PadRight(32, "$"c))
            ' The IV is written as 16 dash-separated hex pairs and turned into 16 bytes by
            ' toByteArray, matching the AES block size.
            Dim iv() As Byte = toByteArray("8A-82-D9-8B-EC-A5-96-5B-1B-9F-5C-84-4A-BD-A2-CD")

            'Valores del encriptado
            aes = New Security.Cryptography.AesCryptoServiceProvider
            aes.Mode = Security.Cryptography.CipherMode.CBC             'Modo de encriptado
            aes.Padding = Security.Cryptography.PaddingMode.PKCS7       'Modo de relleno
            aes.KeySize = 256                                           'Tamaño de la llave
            aes.Key = llave                     'Llave usada
            aes.IV = iv                         'Vector usado

            Dim Transformer As Security.Cryptography.ICryptoTransform = _
                aes.CreateDecryptor()              'Objeto para desencriptar
            ' TransformFinalBlock decrypts the whole buffer in one call and removes the PKCS7
            ' padding. The resulting bytes are then read as UTF-8 text.
            Dim desencrip() As Byte = Transformer.TransformFinalBlock(encriptado, 0, encriptado.Length)

            cadena = Text.Encoding.UTF8.GetString(desencrip)

            Return cadena
        Catch ex As Exception
            cadena = "false"
            Return cadena
        End Try
    End Function

    ''' <summary>
    ''' Parses text such as "0A-FF" into {10, 255}. The string is split on "-" and each piece is
    ''' read as a base-16 byte, so each piece must be a hex value no larger than FF or
    ''' Convert.ToByte throws.
    ''' </summary>
    Public Function toByteArray(ByVal hexString As String) As Byte()

        ' The array length equals the number of pieces, so three dashes give four bytes. The split
        ' is recomputed at each use rather than stored.
        Dim destination As Byte() = New Byte(hexString.Split("-"c).Length - 1) {}
        For i As Integer = 0 To hexString.Split("-"c).Length - 1
            destination(i) = Convert.ToByte(hexString.Split("-"c)(i), 16)
        Next
        Return destination
    End Function

    ''' <summary>
    ''' Unlike the other methods, this one builds a literal UPDATE statement and runs it through
    ''' db.SqlExecuteQuery. It sets usrEstatusListasNegras on every recepcion_usuario row whose RFC
    ''' list contains rcfEmisor.
    ''' </summary>
    Public Function updateEstatusLN(ByVal rcfEmisor As String, ByVal estatusLN As String, ByVal idApp As String) As Boolean
        Dim strSqlCmd As New StringBuilder()

        _daError = String.Empty

        Try
            strSqlCmd.Append("UPDATE recepcion_usuario ")
            ' Single quotes in the value are doubled so the text stays inside its SQL string
            ' literal. The same is done for the RFC below.
            strSqlCmd.Append("SET  recepcion_usuario.[usrEstatusListasNegras] = '" & Replace(estatusLN, "'", "''") & "'")
            strSqlCmd.Append("FROM  recepcion_usuario ")
            ' usrRfc may hold several RFCs separated by commas. Spaces are stripped and the list
            ' is wrapped in commas so that only a complete entry matches. Example: "AAA111,
            ' BBB222" becomes ",AAA111,BBB222,", which matches '%,BBB222,%' but not '%,BBB22,%'.
            strSqlCmd.Append("WHERE ',' + REPLACE([usrRfc], ' ', '') + ',' like '%," & Replace(rcfEmisor, "'", "''") & ",%'")

            If db.SqlExecuteQuery(_sqlConexion, strSqlCmd.ToString(), 30) Then
                Return True
            Else
                ' Single quotes, double quotes and line breaks are stripped from the error text,
                ' here and in the Catch, leaving a one-line message with no quote characters.
                _daError = db._dbError.Replace("'", "").Replace("""", "").Replace(vbCr, "").Replace(vbLf, "")
                Return False
            End If

        Catch ex As Exception
            _daError = ex.Message.Replace("'", "").Replace("""", "").Replace(vbCr, "").Replace(vbLf, "")
            Return False
        End Try
    End Function

    'Ejecuta una opcion de sp_othCfd con los pares nombre/valor dados y deja su resultado en dt.
    Private Function othCfd(ByVal opcion As String, ByRef dt As DataTable, ByVal ParamArray valores() As Object) As Boolean
        ' Arguments arrive as name/value pairs after the option, so n values need n \ 2 + 1 slots:
        ' slot 0 for "@opcion" and one per pair. Example: six values (three pairs) give params(3),
        ' which is four slots. An unpaired trailing value is ignored, and no values leave only the
        ' option.
        Dim params(valores.Length \ 2) As SqlParameter
        _daError = String.Empty

        Try
            params(0) = New SqlParameter("@opcion", opcion)
            ' Step 2 walks the names, so pair k (counting from 0) lands in slot k + 1. For
            ' example, valores(4) and valores(5) fill params(3).
            For i As Integer = 0 To valores.Length - 2 Step 2
                params(i \ 2 + 1) = New SqlParameter(CStr(valores(i)), CObj(valores(i + 1)))
            Next

            If db.SqlExecuteSp(_sqlConexion, "sp_othCfd", params, dt, 30) Then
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
    ''' Each wrapper from here on only names the option and its pairs for othCfd. The pair names are
    ''' the SQL parameter names sent to sp_othCfd.
    ''' </summary>
    Public Function login(ByVal usuario As String, ByRef dt As DataTable) As Boolean
        Return othCfd("login", dt, "@usrUsuario", usuario)
    End Function

    Public Function getPermisos(ByVal usuario As String, ByRef dt As DataTable) As Boolean
        Return othCfd("getPermisos", dt, "@usrUsuario", usuario)
    End Function

    Public Function getUsuarios(ByRef dt As DataTable) As Boolean
        Return othCfd("getUsuarios", dt)
    End Function

    Public Function getUsuario(ByVal usuario As String, ByRef dt As DataTable) As Boolean
        Return othCfd("getUsuario", dt, "@usrUsuario", usuario)
    End Function

    Public Function insUsuario(ByVal usuario As String, ByVal nombre As String, ByVal password As String, ByVal correo As String, ByVal cc As String, ByVal cco As String, ByVal rfcE As String, ByVal rfcR As String, ByVal buscar As Boolean, ByVal cargar As Boolean, ByVal vPdf As Boolean, ByVal vXml As Boolean, ByVal dPdf As Boolean, ByVal dXml As Boolean, ByVal admin As Boolean, ByVal estatus As String) As Boolean
        Return othCfd("insUsuario", New DataTable, "@usrUsuario", usuario, "@usrNombre", nombre, "@usrPass", password, "@usrCorreo", correo, "@usrCc", cc, "@usrCco", cco, "@usrRfc", rfcE, "@usrRfc2", rfcR, _
                      "@usrBuscar", buscar, "@usrCargar", cargar, "@usrVpdf", vPdf, "@usrVxml", vXml, "@usrDpdf", dPdf, "@usrDxml", dXml, "@usrAdmin", admin, "@usrEstatusListasNegras", estatus)
    End Function

    Public Function updUsuario(ByVal id As String, ByVal usuario As String, ByVal nombre As String, ByVal correo As String, ByVal cc As String, ByVal cco As String, ByVal rfcE As String, ByVal rfcR As String) As Boolean
        Return othCfd("updUsuario", New DataTable, "@usrId", id, "@usrUsuario", usuario, "@usrNombre", nombre, "@usrCorreo", correo, "@usrCc", cc, "@usrCco", cco, "@usrRfc", rfcE, "@usrRfc2", rfcR)
    End Function

    Public Function getUsuarioFiltroRfc(ByVal id As String, ByRef dt As DataTable) As Boolean
        Return othCfd("getUsuarioFiltroRfc", dt, "@usrId", id)
    End Function

    Public Function getUsuarioFiltroRfc2(ByVal id As String, ByRef dt As DataTable) As Boolean
        Return othCfd("getUsuarioFiltroRfc2", dt, "@usrId", id)
    End Function

    Public Function buscarFiltroRFC(ByVal idUsuario As String, ByRef dt As DataTable) As Boolean
        Return othCfd("buscarFiltroRFC", dt, "@usrId", idUsuario)
    End Function

    Public Function getFacturas(ByVal serie As String, ByVal folio As String, ByVal rfcE As String, ByVal rfcR As String, ByVal fecha1 As String, ByVal fecha2 As String, ByVal orden As String, ByVal dir As String, ByRef dt As DataTable, ByVal estatusLN As String) As Boolean
        Return othCfd("getFacturas", dt, "@cfdSerie", serie, "@cfdFolio", folio, "@cfdEmisorRfc", rfcE, "@cfdReceptorRfc", rfcR, "@fecha1", fecha1, "@fecha2", fecha2, "@orden", orden, "@dir", dir, "@estatusLN", estatusLN)
    End Function

    'Reporte de Excel (Viewer generarXLS)
    Public Function getFacturas(ByVal anio As String, ByVal mes As String, ByVal fec_ini As String, ByVal fec_fin As String, ByVal id_acepta As String, ByVal id_empresa As String, ByRef dt As DataTable) As Boolean
        Return othCfd("getFacturasXls", dt, "@anio", anio, "@mes", mes, "@fecha1", fec_ini, "@fecha2", fec_fin, "@idAcepta", id_acepta, "@idEmpresa", id_empresa)
    End Function

    'Guarda el comprobante con los datos de su XML que muestran las consultas y deja su id en Session("cfdid")
    Public Function insCfd(ByVal cadenaOriginal As String, ByVal xml As String, ByVal estatus As String, ByVal version As String, ByVal estatusLN As String) As Boolean
        Dim doc As New System.Xml.XmlDocument
        Dim dt As New DataTable
        Dim st As New Start

        Try
            ' The XML is parsed first. If it is not well formed, the method returns False with the
            ' parser's message and nothing is sent to the database.
            doc.LoadXml(xml)
        Catch ex As Exception
            _daError = ex.Message.Replace("'", "")
            Return False
        End Try

        If Not othCfd("insCfd", dt, "@coDetalle", cadenaOriginal, "@xmlDoc", xml, "@cfdEstatusId", estatus, "@cfdVersion", version, "@cfdEstatusLN", estatusLN, "@usrUsuario", st.Session("usuario"), _
                      "@cfdSerie", atributo(doc, "/*", "serie"), "@cfdFolio", atributo(doc, "/*", "folio"), "@cfdFecha", atributo(doc, "/*", "fecha"), "@cfdTotal", atributo(doc, "/*", "total"), _
                      "@cfdMetodoPago", atributo(doc, "/*", "MetodoPago", "metodoDePago"), "@cfdNoCertificado", atributo(doc, "/*", "noCertificado"), "@cfdSello", atributo(doc, "/*", "sello"), _
                      "@cfdEmisorRfc", atributo(doc, "/*/*[local-name()='Emisor']", "rfc"), "@cfdEmisorNombre", atributo(doc, "/*/*[local-name()='Emisor']", "nombre"), _
                      "@cfdReceptorRfc", atributo(doc, "/*/*[local-name()='Receptor']", "rfc"), "@cfdReceptorNombre", atributo(doc, "/*/*[local-name()='Receptor']", "nombre"), _
                      "@cfdUUID", atributo(doc, "//*[local-name()='TimbreFiscalDigital']", "UUID"), "@cfdFechaTimbrado", atributo(doc, "//*[local-name()='TimbreFiscalDigital']", "FechaTimbrado"), _
                      "@cfdNoCertificadoSat", atributo(doc, "//*[local-name()='TimbreFiscalDigital']", "noCertificadoSAT"), "@sesatDetalle", atributo(doc, "//*[local-name()='TimbreFiscalDigital']", "selloSAT")) Then
            Return False
        End If

        ' Only the first returned row is read. If the procedure returns no rows, Session("cfdid")
        ' is not written and the method still returns True.
        If dt.Rows.Count > 0 Then st.Session("cfdid") = dt.Rows(0)("cfdId").ToString
        Return True
    End Function

    'Valor del primer atributo nombrado (sin distinguir mayusculas) del nodo de la ruta, o vacio
    Private Shared Function atributo(ByVal doc As System.Xml.XmlDocument, ByVal ruta As String, ByVal ParamArray nombres() As String) As String
        Dim nodo As System.Xml.XmlNode = doc.SelectSingleNode(ruta)

        If nodo IsNot Nothing Then
            ' Names are tried in the order given, and for each name all attributes are scanned, so
            ' an earlier name wins even when a later one appears first on the node. LocalName is
            ' compared, so any namespace prefix is ignored.
            For Each nombre As String In nombres
                For Each a As System.Xml.XmlAttribute In nodo.Attributes
                    If a.LocalName.Equals(nombre, StringComparison.OrdinalIgnoreCase) Then Return a.Value
                Next
            Next
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' The two PDF byte arrays are passed as values, so SqlParameter infers a binary type from
    ''' Byte().
    ''' </summary>
    Public Function insPdfExtra(ByVal cfdId As String, ByVal pdfCfd As Byte(), ByVal pdfExtra As Byte()) As Boolean
        Return othCfd("insPdfExtra", New DataTable, "@cfdId", cfdId, "@pdfCfd", pdfCfd, "@pdfExtra", pdfExtra)
    End Function

    Public Function getPdfFile(ByVal id As String, ByRef dt As DataTable) As Boolean
        Return othCfd("getPdfFile", dt, "@cfdId", id)
    End Function

    Public Function getPdf(ByVal id As String, ByRef dt As DataTable) As Boolean
        Return othCfd("getPdf", dt, "@cfdId", id)
    End Function

    Public Function getOcFile(ByVal id As String, ByRef dt As DataTable) As Boolean
        Return othCfd("getOcFile", dt, "@cfdId", id)
    End Function

    Public Function getXml(ByVal id As String, ByRef dt As DataTable) As Boolean
        Return othCfd("getXml", dt, "@cfdId", id)
    End Function

    Public Function getQueryxmlcorreo(ByVal id As String, ByRef dt As DataTable) As Boolean
        Return othCfd("getQueryxmlcorreo", dt, "@cfdId", id)
    End Function

    Public Function getReceptores(ByRef dt As DataTable) As Boolean
        Return othCfd("getReceptores", dt)
    End Function

    ''' <summary>
    ''' Same fields and parameter names as updReceptor, but sent through othCfd with the option
    ''' "insReceptor" and the result rows discarded.
    ''' </summary>
    Public Function insReceptor(ByVal rfc, ByVal razonS, ByVal licencia, ByVal smtpD, ByVal smtpP, ByVal mail, ByVal mailP, ByVal mailA, ByVal mailUser, ByVal mailPass, ByVal mailDominio) As Boolean
        Return othCfd("insReceptor", New DataTable, "@recRfc", rfc, "@recRazonS", razonS, "@recLicencia", licencia, "@recSmtpD", smtpD, "@recSmtpP", smtpP, "@recMail", mail, "@recMailP", mailP, "@recMailA", mailA, "@recMailUser", mailUser, "@recMailPass", mailPass, "@recMailDominio", mailDominio)
    End Function

    Public Function getReceptorCorreo(ByVal rfc As String, ByRef dt As DataTable) As Boolean
        Return othCfd("getReceptorCorreo", dt, "@recRfc", rfc)
    End Function

    Public Function getLiencia(ByVal rfc As String, ByRef dt As DataTable) As Boolean
        Return othCfd("getLiencia", dt, "@recRfc", rfc)
    End Function

    Public Function getdatosfiscales(ByVal rfc As String, ByRef dt As DataTable) As Boolean
        ' This option filters by "@cfdEmisorRfc", not by the "@recRfc" name that the receptor
        ' options above use.
        Return othCfd("getdatosfiscales", dt, "@cfdEmisorRfc", rfc)
    End Function

    Public Function getdatosfiscalesMes(ByVal year As String, ByVal rfc As String, ByRef dt As DataTable) As Boolean
        Return othCfd("getdatosfiscalesMes", dt, "@anio", year, "@cfdEmisorRfc", rfc)
    End Function

    Public Function getdatosfiscalesYear(ByRef dt As DataTable) As Boolean
        Return othCfd("getdatosfiscalesYear", dt)
    End Function

    Public Function loadRfcEmisor(ByRef dt As DataTable) As Boolean
        Return othCfd("loadRfcEmisor", dt)
    End Function

    Public Function loadYears(ByRef dt As DataTable) As Boolean
        Return othCfd("loadYears", dt)
    End Function

    Public Function loadEstatusLN(ByRef dt As DataTable) As Boolean
        Return othCfd("loadEstatusLN", dt)
    End Function
End Class
