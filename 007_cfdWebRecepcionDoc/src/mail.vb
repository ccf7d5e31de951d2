Imports System.Configuration
Imports System.Net.Mail
Imports System.Data

''' <summary>
''' Sends HTML mail using a receptor's SMTP settings from the database, or the appSettings values
''' when the receptor has no row.
''' </summary>
Public Class Mail
    ''' <summary>
    ''' A private DataAccess instance whose _daError is copied into _mailError when the settings
    ''' query fails.
    ''' </summary>
    Private DataAccess As New DataAccess
    Public _mailError As String = String.Empty

    ''' <summary>
    ''' Every failure, including exceptions, returns False with the reason in _mailError instead of
    ''' throwing.
    ''' </summary>
    Public Function sendMail(ByVal rfcReceptor As String, _
                             ByVal html As String, _
                             ByVal asunto As String, _
                             ByVal para As String, _
                             ByVal cc As String, _
                             ByVal cco As String, _
                             Optional ByVal archivoAdjunto As String = "", _
                             Optional ByVal borrarAdjunto As Boolean = False) As Boolean

        Dim host As String = String.Empty
        Dim port As String = String.Empty
        Dim mailFrom As String = String.Empty
        Dim mailPass As String = String.Empty
        Dim usrName As String = String.Empty
        Dim usrPass As String = String.Empty
        Dim usrDo As String = String.Empty
        Dim usrSsl As Boolean = False
        Dim dtsSmtp As DataTable
        Dim cSmtpClient As SmtpClient = Nothing
        Dim cMailMessaje As MailMessage = Nothing
        Dim cMailAttachment As Attachment

        Try

            ' Only the first RFC of a comma-separated list is used, so "AAA111,BBB222" looks up
            ' "AAA111".
            rfcReceptor = rfcReceptor.Split(","c)(0)
            dtsSmtp = New DataTable

            If Not DataAccess.getReceptorCorreo(rfcReceptor, dtsSmtp) Then
                _mailError = DataAccess._daError
                Return False
            End If

            If dtsSmtp.Rows.Count > 0 Then
                'for each verifica que ningun dato este vacio

                For Each col As DataColumn In dtsSmtp.Columns
                    ' Every column of the first row must be non-blank except the four credential
                    ' and domain columns, which may be empty. The message names the first blank
                    ' column found. Caption is what gets compared, and it equals ColumnName unless
                    ' a caption was set.
                    If dtsSmtp.Rows(0)(col).ToString.Trim.Length = 0 AndAlso _
                        col.Caption.Trim <> "recMailPass" And _
                        col.Caption.Trim <> "recMailUserName" And _
                        col.Caption.Trim <> "recMailUserPass" And _
                        col.Caption.Trim <> "recMailDominio" Then
                        _mailError = "Los datos de correo estan incompletos, favor de validarlos [" & col.ColumnName & "]"
                        Return False
                    End If
                Next

                host = dtsSmtp.Rows(0)("recSmtpDir").ToString
                port = dtsSmtp.Rows(0)("recSmtpPort").ToString
                mailFrom = dtsSmtp.Rows(0)("recMailFrom").ToString
                mailPass = dtsSmtp.Rows(0)("recMailPass").ToString
                usrName = dtsSmtp.Rows(0)("recMailUserName").ToString
                usrPass = dtsSmtp.Rows(0)("recMailUserPass").ToString
                usrDo = dtsSmtp.Rows(0)("recMailDominio").ToString
                ' CBool needs text such as "True" or "False". Anything else throws and ends up in
                ' _mailError.
                usrSsl = CBool(dtsSmtp.Rows(0)("recMailSsl").ToString)
            Else
                host = ConfigurationManager.AppSettings("SMTPdir")
                port = ConfigurationManager.AppSettings("SMTPport")
                mailFrom = ConfigurationManager.AppSettings("mailFrom")
                mailPass = ConfigurationManager.AppSettings("mailPass")
                usrName = ConfigurationManager.AppSettings("mailUserName")
                usrPass = ConfigurationManager.AppSettings("mailUserPass")
                usrDo = ConfigurationManager.AppSettings("mailUserDom")
                usrSsl = CBool(ConfigurationManager.AppSettings("mailSSL"))

            End If

            cSmtpClient = New SmtpClient(host, CInt(port))
            cMailMessaje = New MailMessage

            _mailError = String.Empty

            cMailMessaje.Subject = asunto
            cMailMessaje.IsBodyHtml = True
            cMailMessaje.From = New MailAddress(mailFrom)
            ' A string given to Add may hold several comma-separated addresses. cc and cco are
            ' added only when not blank.
            cMailMessaje.[To].Add(para)

            If Not cc.Trim().Equals(String.Empty) Then cMailMessaje.CC.Add(cc)
            If Not cco.Trim().Equals(String.Empty) Then cMailMessaje.Bcc.Add(cco)

            cMailMessaje.Body = html

            If archivoAdjunto.Length > 0 Then
                ' A missing attachment file is skipped silently and the mail is still sent.
                If System.IO.File.Exists(archivoAdjunto) Then
                    cMailAttachment = New Attachment(archivoAdjunto)
                    cMailMessaje.Attachments.Add(cMailAttachment)
                End If
            End If

            ' The domain is included in the credential only when one is configured.
            If usrDo.Equals(String.Empty) Then
                cSmtpClient.Credentials = New System.Net.NetworkCredential(usrName, usrPass)
            Else
                cSmtpClient.Credentials = New System.Net.NetworkCredential(usrName, usrPass, usrDo)
            End If
            cSmtpClient.EnableSsl = usrSsl

            cSmtpClient.Send(cMailMessaje)
            ' Disposing the attachments releases their open file before it is deleted below.
            ' Deletion happens only after a successful send, because an exception skips it.
            cMailMessaje.Attachments.Dispose()

            If archivoAdjunto.Length > 0 Then
                If borrarAdjunto = True Then
                    System.IO.File.Delete(archivoAdjunto)
                End If
            End If

            Return True
        Catch ex As Exception
            _mailError = ex.Message
            Return False
        Finally
            ' Runs on every exit, including the early returns before either object exists, which
            ' is why both checks for Nothing are needed.
            If cMailMessaje IsNot Nothing Then cMailMessaje.Dispose()
            If cSmtpClient IsNot Nothing Then cSmtpClient.Dispose()
        End Try
    End Function
End Class
