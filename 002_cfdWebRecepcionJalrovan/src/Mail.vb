''' <summary>
''' Envia los correos del sitio (altas de usuario, contraseñas, resultado de validacion) con el
''' servidor SMTP de los appSettings SMTPdir, SMTPport, mailFrom, mailUserName, mailUserPass,
''' mailUserDom y mailSSL.
''' </summary>
Public Class Mail
    ''' <summary>
    ''' Reset at the start of each send and set only when an exception occurs, so after a True
    ''' result it is empty.
    ''' </summary>
    Public _mailError As String = String.Empty

    ''' <summary>
    ''' Solo se adjunta archivoAdjunto (los llamadores no usan los otros dos); con borrarAdjuntos se borra despues del envio.
    ''' </summary>
    Public Function sendMail(ByVal html As String, _
                             ByVal asunto As String, _
                             ByVal para As String, _
                             ByVal cc As String, _
                             ByVal cco As String, _
                             ByVal archivoAdjunto As String, _
                             ByVal archivoAdjunto2 As String, _
                             ByVal archivoAdjunto3 As String, _
                             ByVal borrarAdjuntos As Boolean) As Boolean

        ' Both are declared outside the Try so the Finally block can dispose them on every path.
        Dim cSmtpClient As System.Net.Mail.SmtpClient = Nothing
        Dim cMailMessaje As System.Net.Mail.MailMessage = Nothing
        Dim usrName As String = System.Configuration.ConfigurationManager.AppSettings("mailUserName")
        Dim usrPass As String = System.Configuration.ConfigurationManager.AppSettings("mailUserPass")
        Dim usrDo As String = System.Configuration.ConfigurationManager.AppSettings("mailUserDom")

        Try
            _mailError = String.Empty
            ' A missing or non-numeric SMTPport makes CInt throw inside the Try, so the send
            ' returns False with the message.
            cSmtpClient = New System.Net.Mail.SmtpClient(System.Configuration.ConfigurationManager.AppSettings("SMTPdir"), CInt(System.Configuration.ConfigurationManager.AppSettings("SMTPport")))
            cMailMessaje = New System.Net.Mail.MailMessage

            cMailMessaje.Subject = asunto
            cMailMessaje.IsBodyHtml = True
            cMailMessaje.From = New System.Net.Mail.MailAddress(System.Configuration.ConfigurationManager.AppSettings("mailFrom"))
            ' para may hold several comma-separated addresses. An empty para throws and ends in
            ' False.
            cMailMessaje.[To].Add(para)

            ' A blank or whitespace-only cc or cco is skipped rather than added.
            If Not String.IsNullOrEmpty(cc) AndAlso cc.Trim.Length > 0 Then cMailMessaje.CC.Add(cc)
            If Not String.IsNullOrEmpty(cco) AndAlso cco.Trim.Length > 0 Then cMailMessaje.Bcc.Add(cco)

            cMailMessaje.Body = html

            ' A Nothing archivoAdjunto throws here and ends in False. A path that does not exist
            ' sends the mail without an attachment.
            If archivoAdjunto.Length > 0 AndAlso System.IO.File.Exists(archivoAdjunto) Then
                cMailMessaje.Attachments.Add(New System.Net.Mail.Attachment(archivoAdjunto))
            End If

            ' The domain is used for the credential only when mailUserDom is set.
            If String.IsNullOrEmpty(usrDo) Then
                cSmtpClient.Credentials = New System.Net.NetworkCredential(usrName, usrPass)
            Else
                cSmtpClient.Credentials = New System.Net.NetworkCredential(usrName, usrPass, usrDo)
            End If
            cSmtpClient.EnableSsl = CBool(System.Configuration.ConfigurationManager.AppSettings("mailSSL"))

            cSmtpClient.Send(cMailMessaje)
            ' The attachments are disposed before the delete below so the file is no longer held
            ' open.
            cMailMessaje.Attachments.Dispose()

            ' The file is deleted only after a successful send; when Send throws, it stays on
            ' disk.
            If archivoAdjunto.Length > 0 AndAlso borrarAdjuntos Then System.IO.File.Delete(archivoAdjunto)

            Return True
        Catch ex As Exception
            _mailError = ex.Message
            Return False
        Finally
            If cMailMessaje IsNot Nothing Then cMailMessaje.Dispose()
            If cSmtpClient IsNot Nothing Then cSmtpClient.Dispose()
        End Try
    End Function
End Class
