Imports System.Data
Imports System.Data.SqlClient
Imports Jayrock.Json
Imports System.Text
Imports CfdiEltavo
Imports System.IO
Imports System.Web.Script.Serialization
Imports System.Security.Cryptography

#Disable Warning BC42016 ' La conversion de tipo matricial 'Object' a 'Byte()' no es posible.
#Disable Warning BC42016 ' La conversion de tipo matricial 'Object' a 'Byte()' no es posible.

Partial Public Class remote
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Handles a two-file post: Request.Files(0) is the CFD/CFDi PDF and Request.Files(1) is the
    ''' complementary document, and both must be present in the request. Each file is checked
    ''' separately and its messages are joined with "&lt;br&gt;&lt;br&gt;". The database is skipped
    ''' only when both files fail. If just one passes, the other is still sent to insPdfOc, either
    ''' as a one-byte {0} array or, when its extension is empty, as its original bytes.
    ''' </summary>
    Public Sub uploadPDF_OC()
        Dim msg As String = String.Empty
        Dim msg2 As String = String.Empty
        Dim ext As String
        Dim ext2 As String
        Dim uploadOk As Boolean
        Dim uploadOk2 As Boolean
        Dim uploadOk3 As Boolean
        Dim buffer As Byte()
        Dim pdfLength As Integer
        Dim buffer2 As Byte()
        Dim pdfLength2 As Integer
        Dim file As HttpPostedFile
        Dim inStream As System.IO.Stream
        Dim file2 As HttpPostedFile
        Dim inStream2 As System.IO.Stream


        ' Only ContentLength bytes are requested from the stream, so the buffer is sized to
        ' exactly that. A zero-length post gives New Byte(-1), which is an empty array.
        file = Request.Files(0)
        buffer = New Byte(file.ContentLength - 1) {}

        inStream = file.InputStream
        inStream.Read(buffer, 0, file.ContentLength)

        file2 = Request.Files(1)
        buffer2 = New Byte(file2.ContentLength - 1) {}

        inStream2 = file2.InputStream
        inStream2.Read(buffer2, 0, file2.ContentLength)

        ' The "/" operator divides as floating point and the result is rounded when stored in the
        ' Integer. For example, 512,600 bytes gives 500.58, which becomes 501 and is over the
        ' limit, while 512,500 bytes gives 500.49, which becomes 500 and is allowed.
        pdfLength = buffer.Length / 1024
        pdfLength2 = buffer2.Length / 1024

        Dim cfdId As String = Request.Params("cfdId").ToString.Trim
        Dim responseData As String = String.Empty
        Dim msgPdf As String = String.Empty
        Dim msgOc As String = String.Empty

        uploadOk2 = True
        uploadOk3 = True

        ' GetExtension keeps the leading dot, so it is removed here. A file name with no extension
        ' yields an empty string, and the code treats that as "no file selected".
        ext = System.IO.Path.GetExtension(file.FileName).Replace(".", "")
        ext2 = System.IO.Path.GetExtension(file2.FileName).Replace(".", "")

        uploadOk = True

        ' When the CFDi is rejected for type or size, its buffer is replaced by a single zero
        ' byte, so a later insPdfOc call never receives the rejected content. The missing-file
        ' branch leaves the buffer unchanged.
        If Not String.Equals(ext.ToLower, String.Empty) Then
            If Not String.Equals(ext.ToLower, "pdf") Then
                responseData = "El archivo que esta intentando cargar en CFD - CFDi no es un archivo PDF<br>Favor de Validar"
                uploadOk2 = False
                buffer = New Byte() {0}
            ElseIf pdfLength > 500 Then
                responseData = "Archivo CFD - CFDi excede el Tamaño Permitido<br>Tamaño Maximo 500KB"
                uploadOk2 = False
                buffer = New Byte() {0}
            Else
                msgPdf = "Archivo CFD - CFDi Almacenado Correctamente"
            End If

        Else
            uploadOk2 = False
            responseData = "No ha Seleccionado Archivo CFD - CFDi"
        End If

        ' The second file follows the same rules as the first. Each message is appended after any
        ' earlier one, or starts responseData when it is still empty.
        If Not String.Equals(ext2.ToLower, String.Empty) Then
            If Not String.Equals(ext2.ToLower, "pdf") Then
                If String.Equals(responseData, String.Empty) Then
                    responseData = "El archivo que esta intentando cargar en Documento Complementario no es un archivo PDF<br>Favor de Validar"
                    uploadOk3 = False
                Else
                    responseData = responseData & "<br><br>" & "El archivo que esta intentando cargar en Documento Complementario no es un archivo PDF<br>Favor de Validar"
                    uploadOk3 = False
                End If
                buffer2 = New Byte() {0}
            ElseIf pdfLength2 > 500 Then
                uploadOk3 = False
                buffer2 = New Byte() {0}
                If responseData.Length > 1 Then
                    responseData = responseData & "<br><br>" & "Archivo Documento Complementario excede el Tamaño Permitido<br>Tamaño Maximo 500KB"
                Else
                    responseData = "Archivo Documento Complementario excede el Tamaño Permitido<br>Tamaño Maximo 500KB"
                End If

            Else
                msgOc = "Archivo Documento Complementario Almacenado Correctamente"
            End If

        Else
            uploadOk3 = False
            If responseData.Length > 1 Then
                responseData = responseData & "<br><br>" & "No ha Seleccionado Archivo Documento Complementario"
            Else
                responseData = "No ha Seleccionado Archivo Documento Complementario"
            End If

        End If

        ' The reply is a JavaScript-style literal with unquoted keys and a single-quoted msg. The
        ' client reads success and shows msg as HTML.
        If uploadOk2 = False And uploadOk3 = False Then
            msg = "{ success:false, msg:'" & responseData & "'}"
        Else
            If Me.DataAccess.insPdfOc(cfdId, buffer, buffer2) Then
                ' On a partial success, the errors for the rejected file are shown together with
                ' the success note for the accepted one. The note for the rejected file is empty,
                ' so it adds nothing.
                If uploadOk2 = False Or uploadOk3 = False Then
                    msg = "{ success:true, msg:'" & responseData & "<br><br>" & msgPdf & "<br>" & msgOc & "'}"
                Else
                    msg = "{ success:true, msg:'" & "Archivo Almacenado Correctamente" & "'}"
                End If

            Else
                ' insPdfOc reports a failure through DataAccess._daError, which is trimmed and
                ' sent back as the message.
                msg = "{ success:false, msg:'" & Me.DataAccess._daError.ToString.Trim & "'}"
            End If
        End If

        Response.ContentType = "text/html"
        Response.Write(msg)
        ' Response.End stops the page here, so only this literal reaches the client. Every handler
        ' below finishes the same way.
        Response.End()

    End Sub


    ''' <summary>
    ''' Writes back whatever text is stored in the session under "validacion" without changing it. A
    ''' missing entry makes ToString throw, and this method does not catch it.
    ''' </summary>
    Public Sub uploadFileJson()
        Dim responseData As String = String.Empty
        Dim cfd As New Start

        responseData = Session.Item("validacion").ToString

        Response.ContentType = "text/html"
        Response.Write(responseData)
        Response.End()
    End Sub

    ''' <summary>
    ''' Stores an image logo for the receiver identified by the "rfc" parameter, along with its
    ''' original file name. Allowed extensions are jpg, jpeg, png and tif, compared in lowercase,
    ''' and the size limit is 500 KB, rounded as in uploadPDF_OC.
    ''' </summary>
    Public Sub uploadLogo()
        Dim msg As String = String.Empty
        Dim responseData As String = String.Empty
        Dim uploadOk As Boolean
        Dim ext As String

        Dim uploadOk2 As Boolean
#Disable Warning BC42105 ' La función 'filename' no devuelve un valor en todas las rutas de acceso de código
        Dim fileName As String
#Enable Warning BC42105 ' La función 'filename' no devuelve un valor en todas las rutas de acceso de código
        Dim buffer As Byte()
        Dim pdfLength As Integer

        Dim errNomArch As String = String.Empty
        Dim Ok As String = String.Empty

        Dim codigo As String = Request.Params("rfc").ToString.Trim
        Dim file As HttpPostedFile

        file = Request.Files(0)
        buffer = New Byte(file.ContentLength - 1) {}

        Dim inStream As System.IO.Stream
        inStream = file.InputStream
        inStream.Read(buffer, 0, file.ContentLength)
        fileName = file.FileName
        pdfLength = buffer.Length / 1024

        errNomArch = String.Empty
        Ok = String.Empty
        uploadOk2 = False

        ext = System.IO.Path.GetExtension(file.FileName).Replace(".", "")
        uploadOk = True
        If Not String.Equals(ext.ToLower, String.Empty) Then
            ext = ext.ToLower
            ' uploadOk2 is the single pass flag. It starts False, and only a listed extension sets
            ' it True.
            Select Case ext
                Case "jpg"
                    uploadOk2 = True
                Case "jpeg"
                    uploadOk2 = True
                Case "png"
                    uploadOk2 = True
                Case "tif"
                    uploadOk2 = True
            End Select
            If uploadOk2 = False Then errNomArch = "El archivo que esta intentando cargar no es un archivo valido<br>Favor de Validar <br>" & _
            "Archivos Validos (jpg,png,tif)"

            ' The size check runs even after an extension failure and replaces the error message.
            ' An oversized file therefore reports its size even when its type is also wrong, and
            ' it is rejected either way.
            If pdfLength > 500 Then
                errNomArch = "Archivo excede el Tamaño Permitido<br>Tamaño Maximo 500KB"
                uploadOk2 = False
                buffer = New Byte() {0}
            Else
                Ok = "Archivo Almacenado Correctamente"
            End If
        Else
            uploadOk2 = False
            errNomArch = "No ha Seleccionado Archivo"
        End If


        ' Only files with an allowed type and size reach insLogo. A failure returns just the last
        ' error text that was set.
        If uploadOk2 = False Then
            responseData = "{ success:false, msg:'" & errNomArch & "'}"

        Else
            If Me.DataAccess.insLogo(codigo, fileName, buffer) Then
                If uploadOk2 = False Then
                    responseData = "{ success:true, msg:'" & errNomArch & "<br><br>" & Ok & "'}"
                Else
                    responseData = "{ success:true, msg:'" & "Archivo Almacenado Correctamente" & "'}"
                End If

            Else
                responseData = "{ success:false, msg:'" & Me.DataAccess._daError.ToString.Trim & "'}"
            End If

        End If

        Response.ContentType = "text/html"
        Response.Write(responseData)
        Response.End()

    End Sub

    ''' <summary>
    ''' Receives a credit-note total and a list of related CFDi amounts. Their sum must equal the
    ''' total exactly before the conciliation component loads them. After that, the document's
    ''' status is set to "1".
    ''' </summary>
    Public Sub insMontosE()
        Dim idEgreso As String = Request.Params("cfdIdE").Trim
        Dim total As Decimal = Decimal.Parse(Request.Params("totalE").Trim)
        Dim montos As String = Request.Params("montosE").Trim
        Dim msg As String = String.Empty
        Dim responseData As String = String.Empty
        Dim cfdEgreso As New CfdiConciliacion.Clases.Conciliacion
        Dim arrRelacionados As New List(Of CfdiConciliacion.Clases.ClassCfdiRelacionados)
        Dim ok As Boolean = True
        Dim rel As CfdiConciliacion.Clases.ClassCfdiRelacionados
        Dim totalrelacion As Decimal

        Try
            ' Expects montosE in the form "{A:10,B:5.5}". Removing the braces and splitting on
            ' commas and colons gives the pairs (A, 10) and (B, 5.5), and their sum of 15.5 must
            ' match totalE.
            montos = montos.Replace("}", "").Replace("{", "")
            Dim Montoscol() As String = montos.Split(",")

            For i As Integer = 0 To Montoscol.Count - 1
                rel = New CfdiConciliacion.Clases.ClassCfdiRelacionados
                Dim MontoFila() As String = Montoscol(i).Split(":")
                rel.CfdiRelacionado = MontoFila(0)
                ' A pair with no colon, or an amount that is not a number, throws. The catch then
                ' sets ok to False and reports the exception text, with quotes and line breaks
                ' removed so the literal stays on one line.
                rel.Monto = Decimal.Parse(MontoFila(1))
                arrRelacionados.Add(rel)
            Next
        Catch ex As Exception
            msg = "Error al leer los montos asignados. Descripcion: " & ex.Message.Replace("'", "").Replace(Chr(10), " ").Replace(Chr(13), " ").Replace(vbCrLf, " ")
            ok = False
        End Try

        ' The sum is taken over whatever pairs were parsed. If parsing stopped partway, a mismatch
        ' message here can replace the parse error, and ok stays False in both cases.
        Dim sumaMontos As Decimal = arrRelacionados.Sum(Function(s) s.Monto)
        If total <> sumaMontos Then
            msg = "El total del egreso no es igual a los montos asignados"
            ok = False
        End If


        If ok Then
            cfdEgreso.CfdiRelacionados = arrRelacionados.ToArray
            cfdEgreso.TotalEgreso = total
            ' The connection string is read from the "cadena" app setting and decrypted before it
            ' is given to the conciliation object.
            cfdEgreso.Conexion = Funciones.desencriptar(Configuration.ConfigurationManager.AppSettings("cadena").ToString().Trim())
            ' CargarArrEgreso reports a failure through Resultado. The version of the conciliation
            ' component is added to the message.
            If Not cfdEgreso.CargarArrEgreso() Then
                msg = cfdEgreso.Resultado.Replace("'", "").Replace(Chr(10), " ").Replace(Chr(13), " ").Replace(vbCrLf, " ")
                msg &= "<br> Version conciliacion: " & cfdEgreso.Version
                ok = False
            End If
        End If

        If ok Then
            ' The status update runs only after the amounts have loaded, so a document is marked
            ' "1" only when its amounts were stored.
            If Not Me.DataAccess.updEstatus(idEgreso, "1") Then
                msg = Me.DataAccess._daError
                ok = False
            Else
                msg = "Montos cargados correctamente"
            End If
        End If

        responseData = "{ success:" & ok.ToString().ToLower() & ", msg:'" & msg & "'}"
        Response.ContentType = "text/html"
        Response.Write(responseData)
        Response.End()
    End Sub

    ''' <summary>
    ''' Joins param1 and param2 as "param1|param2" and encrypts the result with fixed arguments. The
    ''' ciphertext is returned as msg.
    ''' </summary>
    Public Sub encriptarParams()

        Dim parametro1 As String
        Dim parametro2 As String
        Dim paramCripto As String = String.Empty
        Dim encriptado As String = String.Empty
        Dim responseData As String = String.Empty

        parametro1 = Request.Params("param1").Trim
        parametro2 = Request.Params("param2").Trim
        paramCripto = parametro1 & "|" & parametro2

        encriptado = encrypt.encryption.Encrypt(paramCripto, "PASSPHRASE_PLACEHOLDER", "SALT_PLACEHOLDER", "SHA1", 2, "IV16_PLACEHOLDER", 256)
        ' Every "+" in the ciphertext is turned into "-", so whatever decrypts this value must
        ' turn them back first.
        encriptado = encriptado.Replace("+", "-")

        responseData = "{ success:true, msg:'" & encriptado & "'}"
        Response.ContentType = "text/html"
        Response.Write(responseData)
        Response.End()
    End Sub

    ''' <summary>
    ''' Saves a comment for a document, attributed to the session user as usrRfc2 + "\" + usuario.
    ''' The success reply tells the client the document was rejected.
    ''' </summary>
    Public Sub insComment()
        Dim msg As String
        Dim cfd As New Start
        Dim cfdId As String = Request.Params("cfdid").Trim
        Dim usuario As String = Session.Item("usrRfc2") + "\" + Session.Item("usuario")
        Dim comment As String = Request.Params("comment").Trim

        If Me.DataAccess.insComment(cfdId, usuario, comment) Then
            msg = "{ success:true, msg:'Documento Rechazado Correctamente'}"
        Else
            msg = "{ success:false, msg:'" & Me.DataAccess._daError & "'}"
        End If

        Response.ContentType = "text/html"
        Response.Write(msg)
        Response.End()
    End Sub

    ''' <summary>
    ''' Returns the comments for the document named by "id" as {totalCount, data[]}. totalCount is
    ''' written as a string and cmtID as a number. If getComments fails, nothing is written here.
    ''' </summary>
    Public Sub loadComments()
        Dim cfd As New Start
        Dim idCfd As String = Request.Params("id").Trim
        Dim json As String
        Dim fecha As String
        Dim hora As String
        Dim dtComments As New DataTable
        Dim sw As IO.StringWriter
        Dim jsonWriter As JsonTextWriter
        If Me.DataAccess.getComments(dtComments, idCfd) Then
            sw = New IO.StringWriter
            jsonWriter = New JsonTextWriter(sw)
            Using jsonWriter
                With jsonWriter
                    .WriteStartObject()
                    .WriteMember("totalCount")
                    .WriteString(dtComments.Rows.Count.ToString)
                    .WriteMember("data")
                    .WriteStartArray()

                    If dtComments.Rows.Count > 0 Then
                        For Each row As DataRow In dtComments.Rows
                            fecha = row("cmtFecha").ToString.Trim
                            hora = row("cmtHora").ToString.Trim
                            ' Dates are expected to be eight characters in the order year, month,
                            ' day, and times six digits. For example, the time "093015" becomes
                            ' "09:30:15". Shorter values make Substring throw.
                            fecha = fecha.Substring(0, 4) & "/" & fecha.Substring(4, 2) & "/" & fecha.Substring(6, 2)
                            hora = hora.Substring(0, 2) & ":" & hora.Substring(2, 2) & ":" & hora.Substring(4, 2)
                            fecha = fecha & " " & hora
                            .WriteStartObject()
                            .WriteMember("cmtID")
                            .WriteNumber(row("cmtID").ToString.Trim)
                            .WriteMember("cmtComentario")
                            .WriteString(row("cmtComentario").ToString.Trim)
                            .WriteMember("cmtCfdId")
                            .WriteString(row("cmtCfdId").ToString.Trim)
                            .WriteMember("cmtFecha")
                            .WriteString(fecha)
                            .WriteMember("cmtUser")
                            .WriteString(row("cmtUser").ToString.Trim)
                            .WriteEndObject()
                        Next
                    End If

                    .WriteEndArray()
                    .WriteEndObject()

                End With
            End Using


            Response.ContentType = "text/html"
            Response.Write(sw.ToString)
            Debug.WriteLine(sw.ToString)
            json = sw.ToString
            Response.End()

        End If

    End Sub

    ''' <summary>
    ''' Marks a document as accepted for the session user. The first cell of the first returned row
    ''' tells whether this call accepted it.
    ''' </summary>
    Public Sub aceptarDoc()
        Dim msg As String
        Dim cfd As New Start
        Dim cfdId As String = Request.Params("cfdid").Trim
        Dim usuario As String = Session.Item("usrRfc2") + "\" + Session.Item("usuario")
        Dim dt As New DataTable
        msg = String.Empty

        If Me.DataAccess.aceptarDoc(cfdId, usuario, dt) Then
            If dt.Rows.Count > 0 Then
                'Bloque en el que se revisa si esta aceptado el documento
                Select Case dt.Rows(0).Item(0).ToString
                    ' "0" means it was already accepted and "1" means it was accepted now. Any
                    ' other value, or an empty table, leaves msg empty, so the response body is
                    ' empty.
                    Case "0"
                        msg = "{ success:true, msg:'Documento Aceptado Previamente'}"
                    Case "1"
                        msg = "{ success:true, msg:'Documento Aceptado Correctamente'}"
                End Select
            End If

        Else
            msg = "{ success:false, msg:'" & Me.DataAccess._daError & "'}"
        End If

        Response.ContentType = "text/html"
        Response.Write(msg)
        Response.End()
    End Sub
    ''' <summary>
    ''' Lists the status catalog as {totalCount, data[{estatusId, descripcion}]}. If loadEstatus
    ''' fails, nothing is written and Response.End is not called here.
    ''' </summary>
    Public Sub loadEstatus()
        Dim dt As New DataTable
        Dim sw As New IO.StringWriter
        Dim jsonWriter As JsonTextWriter

        If Me.DataAccess.loadEstatus(dt) Then
            jsonWriter = New JsonTextWriter(sw)
            Using jsonWriter
                With jsonWriter
                    .WriteStartObject()
                    .WriteMember("totalCount")
                    .WriteString(dt.Rows.Count.ToString)
                    .WriteMember("data")
                    .WriteStartArray()
                    If dt.Rows.Count > 0 Then
                        For Each row As DataRow In dt.Rows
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
        End If
    End Sub

    ''' <summary>
    ''' Creates a captcha image and returns it as a base64 PNG. The text it shows is kept in the
    ''' session under "strCaptcha" so logoutUsuario can compare it.
    ''' </summary>
    Public Sub loadCaptcha()
        Dim strCaptcha As String = String.Empty
        Dim ctp As MSCaptcha.CaptchaImage
        Dim img As System.Drawing.Bitmap
        Dim strImagen As String
        Dim ms As MemoryStream
        Dim bytepic() As Byte
        Dim responseData As String = String.Empty

        Try

            ms = New MemoryStream()
            ctp = New MSCaptcha.CaptchaImage()
            strCaptcha = String.Empty
            ' This placeholder bitmap is replaced by RenderImage below, so only the rendered image
            ' is saved.
            img = New Bitmap(16, 16)
            strImagen = String.Empty

            ctp.TextChars = "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRESTUVWXYZ0123456789"
            ctp.BackColor = Color.White
            ctp.FontColor = Color.DarkBlue
            strCaptcha = ctp.Text
            img = ctp.RenderImage()
            img.Save(ms, System.Drawing.Imaging.ImageFormat.Png)

            ' GetBuffer returns the stream's underlying array, and that whole array is
            ' base64-encoded.
            bytepic = ms.GetBuffer()
            strImagen = Convert.ToBase64String(bytepic)
            img.Dispose()
            ms.Close()
            Session.Item("strCaptcha") = strCaptcha

            responseData = "{ success:true, bytes:'" & strImagen & "'}"

        Catch ex As Exception

            ' The error text has only the sequence "'," removed. Other quotes or line breaks in
            ' the exception pass into the msg literal unchanged.
            responseData = "{ success:false, msg:'" & ex.ToString.Replace("',", "") & "' }"

        End Try

        Response.ContentType = "text/html"
        Response.Write(responseData)
        Response.End()

    End Sub

    ''' <summary>
    ''' Ends a user's session after three checks in order: the captcha must equal the text stored by
    ''' loadCaptcha, the credentials must match a user in the configured group, and then that user's
    ''' session record is updated. Each step runs only if the previous one set nothing to False.
    ''' </summary>
    Public Sub logoutUsuario()

        Dim responseData As String = String.Empty
        Dim grupo As String = Configuration.ConfigurationManager.AppSettings("Grupo").ToString
        Dim user As String = Request.Params("user").Trim
        Dim pwd As String = Request.Params("pass").Trim
        Dim pwd2 As String = Request.Params("pass2").Trim
        Dim captcha As String = Request.Params("captcha").Trim
        Dim sesionCaptcha As String = Session.Item("strCaptcha")
        Dim usrId As String = String.Empty
        Dim dtUser As New DataTable
        Dim ok = True

        Try
            ' The success message is set first and replaced by any failure, so reaching the end
            ' without errors returns this text. The user name is HTML-encoded because it is shown
            ' as HTML.
            responseData = "{ success:true, msg:'La sesion del usuario " & HttpUtility.HtmlEncode(user) & " ha sido finalizada correctamente'}"

            ' The comparison is exact and case-sensitive. If no captcha was ever loaded, the
            ' session value is Nothing, and String.Equals then returns False for any non-null
            ' input.
            If Not String.Equals(captcha, sesionCaptcha) Then
                responseData = "{ success:false, msg:'Caracteres capturados no son iguales a la imagen.'}"
                ok = False
            End If

            If ok Then

                If Me.DataAccess.validaUsuario(grupo, user, pwd, dtUser) Then
                    If dtUser.Rows.Count > 0 Then
                        ' The user id is read from the "201Id" column of the first matching row.
                        ' An empty result means the credentials were wrong.
                        usrId = dtUser.Rows(0).Item("201Id").ToString.Trim
                    Else
                        responseData = "{ success:false, msg:'Las credenciales proporcionadas para el usuario son incorrectas<br>Favor de validar'}"
                        ok = False
                    End If
                Else
                    responseData = "{ success:false, msg:'" & Me.DataAccess._daError.Replace("'", "") & "'}"
                    ok = False
                End If

            End If

            If ok Then
                If Not Me.DataAccess.updUsuarioSesion(usrId) Then
                    responseData = "{ success:false, msg:'" & Me.DataAccess._daError.Replace("'", "") & "'}"
                    ok = False
                End If
            End If

            
        Catch ex As Exception
            responseData = "{ success:false, msg:'" & ex.Message.Replace("'", "") & "'}"

        End Try

        Response.ContentType = "text/html"
        Response.Write(responseData)
        Response.End()

    End Sub

    ''' <summary>
    ''' Returns the welcome image for the session's license as base64. With no logged-in user, or
    ''' when no row is found, it returns an empty string as a success.
    ''' </summary>
    Public Sub loadImgBienvenida()
        Dim responseData As String = String.Empty
        Dim licencia As String = String.Empty
        Dim dtImg As New DataTable
        Dim imgByte() As Byte = New [Byte]() {}
        Dim strImagen As String
        Dim imgNothing As Byte
        imgNothing = Nothing
        strImagen = imgNothing
        Try
            If Not (Session.Item("usrId") Is Nothing Or Equals(Session.Item("usrId"), String.Empty)) Then

                licencia = Session.Item("idLic").ToString.Trim

                If Me.DataAccess.getImgBienvenida(licencia, dtImg) Then
                    If dtImg.Rows.Count > 0 Then
                        ' The column value is assigned straight to Byte(). A value that is not a
                        ' byte array throws, and the catch below still reports success:true.
                        imgByte = dtImg.Rows(0).Item("003imagen1")
                    Else
                        imgByte = New Byte() {}
                    End If

                End If

            End If

            ' Convert.ToBase64String of an empty array gives "", so bytes:'' tells the client
            ' there is no image.
            strImagen = Convert.ToBase64String(imgByte)
            responseData = "{ success:true, bytes:'" & strImagen & "'}"

        Catch ex As Exception
            responseData = "{ success:true, bytes:'" & strImagen & "'}"

        End Try

        Response.ContentType = "text/html"
        Response.Write(responseData)
        Response.End()

    End Sub

    ''' <summary>
    ''' Stores a welcome image for the session's license. It checks size first (up to 5120 KB, which
    ''' is 5 MB), then extension (png, jpg, jpeg, gif), then the session. The first failure stops
    ''' the later steps.
    ''' </summary>
    Public Sub uploadImgBienvenida()
        Dim result As Boolean = True
        Dim responseData As String = String.Empty
        Dim finalMsg As String = String.Empty
        Dim licencia As String = String.Empty

        Dim buffer As Byte()
        Dim pdfLength As Integer
        Dim file As HttpPostedFile
        Dim inStream As System.IO.Stream

        file = Request.Files(0)
        buffer = New Byte(file.ContentLength - 1) {}
        ' The length is taken from the newly allocated buffer, which already equals ContentLength,
        ' so it is correct before the read.
        pdfLength = buffer.Length / 1024

        inStream = file.InputStream
        inStream.Read(buffer, 0, file.ContentLength)
        Dim ext As String = System.IO.Path.GetExtension(file.FileName).Replace(".", "").ToLower

        If pdfLength > 5120 Then
            finalMsg = "El archivo excede el tamaño permitido<br>Tamaño Maximo 5 Mb"
            result = False
        End If
        If result Then
            If ext.Equals("png") = False And ext.Equals("jpg") = False And ext.Equals("jpeg") = False And ext.Equals("gif") = False Then
                finalMsg = "El archivo tiene una extension incorrecta<br>Extensiones permitidas PNG, JPG, JPEG, GIF"
                result = False
            End If
        End If
        If result Then
            ' A usrId that is absent or empty counts as an expired session, and then nothing is
            ' stored.
            If Not (Session.Item("usrId") Is Nothing Or Equals(Session.Item("usrId"), String.Empty)) Then
                licencia = Session.Item("idLic").ToString.Trim
                If Me.DataAccess.insImgBienvenida(licencia, buffer) Then
                    finalMsg = "Archivo Almacenado Correctamente"
                Else
                    finalMsg = Me.DataAccess._daError.ToString.Trim
                    result = False
                End If
            Else
                finalMsg = "Sesion de usuario expirada"
                result = False
            End If
        End If


        responseData = "{ success:" & result.ToString.ToLower & ", msg:'" & finalMsg & "'}"
        Response.ContentType = "text/html"
        Response.Write(responseData)
        Response.End()

    End Sub
    ''' <summary>
    ''' Emails a user's group, user name, password and the recepcion URL, taken from the request and
    ''' app settings, to the address in usrCorreo as an HTML table.
    ''' </summary>
    Public Sub sendUsuario()
        Dim responseData As String = String.Empty
        Dim usuario As String = Request.Params("usrName").Trim
        Dim pass As String = Request.Params("usrPass").Trim
        Dim correo As String = Request.Params("usrCorreo").Trim

        Try
            Dim strb As New System.Text.StringBuilder
            strb.Append("<table style='FONT-SIZE: 10pt; WIDTH: 850px; FONT-FAMILY: Tahoma;' cellpadding='1' cellspacing='1' border='0'>")
            strb.Append("<tr><td style='FONT-WEIGHT: bold; FONT-SIZE: 12px; COLOR: white; BACKGROUND-COLOR: steelblue; TEXT-ALIGN: center'  colspan='2'>Aplicacion:  CFD WebRecepcion  </td></tr>")
            strb.Append("<tr><td colspan='2'>&nbsp;</td></tr>")
            strb.Append("<tr><td colspan='2'><b><u>Reenvio Datos de Usuario</u></b></td></tr>")
            strb.Append("<tr><td colspan='2'>&nbsp;</td></tr>")
            strb.Append("<tr><td width='25%'><b>Grupo</b></td><td>" & Configuration.ConfigurationManager.AppSettings("Grupo").ToString & "</td></tr>")
            strb.Append("<tr><td width='25%'><b>Nombre Usuario</b></td><td>" & usuario & "</td></tr>")
            strb.Append("<tr><td width='25%'><b>Password</b></td><td>" & pass & "</td></tr>")
            strb.Append("<tr><td colspan='2'>&nbsp;</td></tr>")
            strb.Append("<tr><td width='25%'><b>Para ingresar de Clic en la siguiente direccion</b></td><td>" & Configuration.ConfigurationManager.AppSettings("urlRecepcion").ToString & "</td></tr>")
            strb.Append("</table>")

            ' sendMail reports failure through _mailError. Quotes and CRLFs are removed before the
            ' text goes into the msg literal.
            If Me.Mail.sendMail(strb.ToString, "Reenvio Datos de Usuario para la Aplicacion : CFD WebRecepcion Servicio Jalrovan", correo, "", "", "", "", "", False) Then
                responseData = "{ success:true, msg:'Los datos del usuario han sido enviados por correo'}"
            Else
                responseData = "{ success:false, msg:'" & Me.Mail._mailError.Replace("'", "").Replace(Chr(13) & Chr(10), " ") & "'}"
            End If

        Catch ex As Exception
            responseData = "{ success:false, msg:'" & ex.ToString.Replace("',", "") & "' }"

        End Try

        Response.ContentType = "text/html"
        Response.Write(responseData)
        Response.End()

    End Sub

    ''' <summary>
    ''' Lists stored logos as {totalCount, data[{ID, RFC}]} for a logged-in user. Without a session,
    ''' or if the query fails, the writer has written nothing, so the body is empty.
    ''' </summary>
    Public Sub loadLogotipos()
        Dim dtLogo As New DataTable
        Dim cfd As New Start

        Dim sw As New IO.StringWriter
        ' The writer is created up front so sw exists on every path. The Using block disposes it
        ' only when data is written.
        Dim jsonWriter As New JsonTextWriter(sw)

        If Not (Session.Item("usrId") Is Nothing Or Equals(Session.Item("usrId"), String.Empty)) Then

            If Me.DataAccess.getLogotipos(dtLogo) Then

                Using jsonWriter
                    With jsonWriter
                        .WriteStartObject()
                        .WriteMember("totalCount")
                        .WriteString(dtLogo.Rows.Count.ToString)
                        .WriteMember("data")
                        .WriteStartArray()
                        If dtLogo.Rows.Count > 0 Then
                            For row As Integer = 0 To dtLogo.Rows.Count - 1
                                .WriteStartObject()
                                .WriteMember("ID")
                                .WriteString(dtLogo.Rows(row).Item("fileId").ToString.Trim)
                                .WriteMember("RFC")
                                .WriteString(dtLogo.Rows(row).Item("fileRfcReceptor").ToString.Trim)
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

    ''' <summary>
    ''' Deletes the logo identified by the "usrId" request parameter, which is passed to dellogo as
    ''' the rfc. A database error or an exception is returned with its quotes removed.
    ''' </summary>
    Public Sub delLogo()
        Dim rfc As String = Request.Params("usrId")
        Dim responseData As String = String.Empty

        Try
            Dim dtUsuario As New DataTable

            If Me.DataAccess.dellogo(rfc) Then
                responseData = "{ success:true, msg:'Logotipo Eliminado Correctamente'}"
            Else
                responseData = "{ success:false, msg:'" & Me.DataAccess._daError.Replace("'", String.Empty).Replace(Chr(13) & Chr(10), " ") & "' }"
            End If

        Catch ex As Exception
            responseData = "{ success:false, msg:'" & ex.Message.Replace("'", String.Empty) & "' }"

        End Try

        ' Clear drops any output already buffered for the page, so the client receives only the
        ' JSON-like literal.
        Response.Clear()
        Response.ContentType = "text/html"
        Response.Write(responseData)
        Response.End()
    End Sub

End Class
