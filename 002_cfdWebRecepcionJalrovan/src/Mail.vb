''' <summary>
''' Envia los correos del sitio (altas de usuario, contraseñas, resultado de validacion) con el
''' servidor SMTP de los appSettings SMTPdir, SMTPport, mailFrom, mailUserName, mailUserPass,
''' mailUserDom y mailSSL.
''' </summary>
Public Class Mail
    Public _mailError As String = String.Empty

    ''' <summary>
    ''' Los adjuntos vacios se omiten; con borrarAdjuntos los archivos adjuntos se borran despues del envio.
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

        Dim cSmtpClient As System.Net.Mail.SmtpClient
        Dim cMailMessaje As System.Net.Mail.MailMessage
        Dim adjuntos() As String = {archivoAdjunto, archivoAdjunto2, archivoAdjunto3}
        Dim usrName As String = System.Configuration.ConfigurationManager.AppSettings("mailUserName")
        Dim usrPass As String = System.Configuration.ConfigurationManager.AppSettings("mailUserPass")
        Dim usrDo As String = System.Configuration.ConfigurationManager.AppSettings("mailUserDom")

        Try
            _mailError = String.Empty
            cSmtpClient = New System.Net.Mail.SmtpClient(System.Configuration.ConfigurationManager.AppSettings("SMTPdir"), CInt(System.Configuration.ConfigurationManager.AppSettings("SMTPport")))
            cMailMessaje = New System.Net.Mail.MailMessage

            cMailMessaje.Subject = asunto
            cMailMessaje.IsBodyHtml = True
            cMailMessaje.From = New System.Net.Mail.MailAddress(System.Configuration.ConfigurationManager.AppSettings("mailFrom"))
            cMailMessaje.[To].Add(para)

            If Not String.IsNullOrEmpty(cc) AndAlso cc.Trim.Length > 0 Then cMailMessaje.CC.Add(cc)
            If Not String.IsNullOrEmpty(cco) AndAlso cco.Trim.Length > 0 Then cMailMessaje.Bcc.Add(cco)

            cMailMessaje.Body = html

            For Each adjunto As String In adjuntos
                If Not String.IsNullOrEmpty(adjunto) AndAlso System.IO.File.Exists(adjunto) Then
                    cMailMessaje.Attachments.Add(New System.Net.Mail.Attachment(adjunto))
                End If
            Next

            ' Sin usuario configurado el servidor se usa sin autenticacion.
            If Not String.IsNullOrEmpty(usrName) Then
                If String.IsNullOrEmpty(usrDo) Then
                    cSmtpClient.Credentials = New System.Net.NetworkCredential(usrName, usrPass)
                Else
                    cSmtpClient.Credentials = New System.Net.NetworkCredential(usrName, usrPass, usrDo)
                End If
            End If
            cSmtpClient.EnableSsl = CBool(System.Configuration.ConfigurationManager.AppSettings("mailSSL"))

            cSmtpClient.Send(cMailMessaje)
            cMailMessaje.Attachments.Dispose()

            If borrarAdjuntos Then
                For Each adjunto As String In adjuntos
                    If Not String.IsNullOrEmpty(adjunto) AndAlso System.IO.File.Exists(adjunto) Then System.IO.File.Delete(adjunto)
                Next
            End If

            Return True
        Catch ex As Exception
            _mailError = ex.Message
            Return False
        End Try
    End Function
End Class
