Imports System.Data
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports System.Text
Imports System.Data.SqlClient

Public Class DataAccess

    Private logE As New LogError
    Public _daError As String = String.Empty
    Public _sqlConexion As String = desencriptar(System.Configuration.ConfigurationManager.AppSettings("cadena"))
    Public strListasNegras As String = System.Configuration.ConfigurationManager.AppSettings("listasNegras").ToString().Trim()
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
            Dim llave As Byte() = Text.Encoding.UTF8.GetBytes(key.PadRight(32, "$"c))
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
            Dim desencrip() As Byte = Transformer.TransformFinalBlock(encriptado, 0, encriptado.Length)

            cadena = Text.Encoding.UTF8.GetString(desencrip)

            Return cadena
        Catch ex As Exception
            cadena = "false"
            Return cadena
        End Try
    End Function

    Public Function toByteArray(ByVal hexString As String) As Byte()

        Dim destination As Byte() = New Byte(hexString.Split("-"c).Length - 1) {}
        For i As Integer = 0 To hexString.Split("-"c).Length - 1
            destination(i) = Convert.ToByte(hexString.Split("-"c)(i), 16)
        Next
        Return destination
    End Function

    Public Function updateEstatusLN(ByVal rcfEmisor As String, ByVal estatusLN As String, ByVal idApp As String) As Boolean
        Dim strSqlCmd As New StringBuilder()

        _daError = String.Empty

        Try
            strSqlCmd.Append("UPDATE recepcion_usuario ")
            strSqlCmd.Append("SET  recepcion_usuario.[usrEstatusListasNegras] = '" & Replace(estatusLN, "'", "''") & "'")
            strSqlCmd.Append("FROM  recepcion_usuario ")
            strSqlCmd.Append("WHERE [usrRfc] like '%" & Replace(rcfEmisor, "'", "''") & "%'")

            If db.SqlExecuteQuery(_sqlConexion, strSqlCmd.ToString(), 30) Then
                Return True
            Else
                _daError = db._dbError.ToString().Replace("'", "").Replace("""", "").Replace(vbCr, "").Replace(vbLf, "").ToString().ToString().Replace("'", "").Replace("""", "").Replace(vbCr, "").Replace(vbLf, "").Replace("""", "").Replace(vbCr, "").Replace(vbLf, "")
                Return False
            End If

        Catch ex As Exception
            _daError = ex.Message.ToString().ToString().Replace("'", "").Replace("""", "").Replace(vbCr, "").Replace(vbLf, "").Replace("""", "").Replace(vbCr, "").Replace(vbLf, "")
            Return False
        End Try
    End Function
End Class
