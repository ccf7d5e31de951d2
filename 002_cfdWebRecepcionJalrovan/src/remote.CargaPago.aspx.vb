Imports System
Imports System.IO
Imports System.Web
Imports System.Data
Imports System.Xml
Imports System.Text
Imports System.Linq
Imports System.Web.UI
Imports System.Data.SqlClient
Imports System.Xml.Serialization
Imports System.Configuration
Imports System.Collections.Generic
Imports System.Web.UI.WebControls
Imports System.Security.Cryptography
Imports CfdiConciliacion

Partial Public Class remote
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Handles a payment-file upload. It reads the posted file, parses it by extension into a list
    ''' of ClassPago through Funciones, and passes that list and the file content to
    ''' Conciliacion.CargarPago. It then writes a JSON-like result string and ends the request.
    ''' </summary>
    Public Sub cargarPago()
        Dim MyData() As Byte
        Dim objConcilia As New Clases.Conciliacion
        Dim objFunc As New Funciones
        Dim arrPagos As List(Of Clases.ClassPago)
        Dim msLegacy, msXML As MemoryStream
        Dim MyFile As HttpPostedFile
        Dim outPut As String
        Dim Resultado As String = String.Empty
        outPut = String.Empty
        ' Request.Files(0) is read without checking Files.Count, so the request must carry at
        ' least one file. Its name chooses the branch, and its stream is read only for xlsx.
        MyFile = Request.Files(0)
        ' This is the whole raw request body, with multipart boundaries and part headers. The xml
        ' and txt branches search it for the part's Content-Type header to find where the file
        ' text begins.
        MyData = Request.BinaryRead(Request.TotalBytes)

        msXML = New MemoryStream
        msLegacy = New MemoryStream
        Dim Contenido As String
        Dim MailTo As String = String.Empty
        Dim Err As String = String.Empty
        Contenido = String.Empty

        arrPagos = New List(Of Clases.ClassPago)

        ' Continues only when the session holds a non-empty usrId; otherwise the reply is the
        ' expired-session message.
        If Not (Session("usrId") Is Nothing Or Object.Equals(Session("usrId"), String.Empty)) Then
            ' The extension without its dot, in lower case. For example, "Pagos.XLSX" gives
            ' "xlsx", which picks both the source stream and the parser branch below.
            Dim strFileName As String = Path.GetExtension(MyFile.FileName).Replace(".", "").ToLower

            ' Excel content is binary, so it is read from the posted file's own stream; every
            ' other extension is read from the raw body copied into msXML.
            If strFileName = "xlsx" Then
                Using objUpload As New BinaryReader(MyFile.InputStream)
                    msLegacy = New IO.MemoryStream(objUpload.ReadBytes(MyFile.ContentLength))
                    msLegacy.Position = 0
                End Using
            Else
                msXML = New MemoryStream(MyData)
                msXML.Position = 0
            End If

            Select Case strFileName
                Case "xml"
                    Using fileReader As New StreamReader(msXML)

                        Contenido = fileReader.ReadToEnd
                        If Contenido.IndexOf("Content-Type: text/xml") > 0 Then
                            ' Keeps the text from just after the 22-character header
                            ' "Content-Type: text/xml" through the last ">", which drops the
                            ' closing boundary. Example: header at 100 and last ">" at 500 give
                            ' start 122 and length 501 - 122 = 379.
                            Contenido = Contenido.Substring(Contenido.IndexOf("Content-Type: text/xml") + 22, (Contenido.LastIndexOf(">") + 1) - (Contenido.IndexOf("Content-Type: text/xml") + 22)).Trim

                            If Contenido.Trim.Length > 0 Then
                                If Not objFunc.LeerXml(Contenido, outPut, arrPagos) Then
                                    Err = Funciones.ErrorDescripcion
                                End If
                            End If

                            ' msLegacy is replaced by the extracted XML text only when the header
                            ' was found. This stream is what Conciliacion receives as MsFile.
                            msLegacy = New MemoryStream(System.Text.Encoding.UTF8.GetBytes(Contenido))
                            msLegacy.Position = 0
                        End If
                    End Using
                Case "txt"
                    Dim txtLines As New List(Of String)
                    Using fileReader As New StreamReader(msXML)

                        Contenido = fileReader.ReadToEnd
                        If Contenido.IndexOf("Content-Type: text/plain") > 0 Then
                            ' Skips the 24-character "Content-Type: text/plain" header and the two
                            ' characters that follow it.
                            Contenido = Contenido.Substring(Contenido.IndexOf("Content-Type: text/plain") + 26)

                            If Contenido.IndexOf("FECHA DE PAGO") > 0 Then
                                ' Text before the "FECHA DE PAGO" header line is dropped, so that
                                ' header becomes the first entry of txtLines. The next line cuts
                                ' everything after the last "|", removing the closing boundary.
                                Contenido = Contenido.Substring(Contenido.IndexOf("FECHA DE PAGO"))
                                Contenido = Contenido.Substring(0, Contenido.LastIndexOf("|") + 1).TrimEnd()
                                ' Splitting on both CRLF and LF accepts either line ending.
                                ' StringSplitOptions.None keeps empty lines, so LeerTxt receives
                                ' them too.
                                txtLines.AddRange(Contenido.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.None))

                                If txtLines.Count > 0 Then
                                    If Not objFunc.LeerTxt(txtLines, outPut, arrPagos) Then
                                        Err = Funciones.ErrorDescripcion
                                    End If
                                End If

                                msLegacy = New MemoryStream(System.Text.Encoding.UTF8.GetBytes(Contenido))
                                msLegacy.Position = 0
                            Else
                                ' When the header is missing, arrPagos stays empty and this
                                ' message reaches the client through the read-error branch below.
                                Err = "El archivo txt no tiene la estructura correcta. Favor de descargar el layout de ejemplo."
                            End If
                        End If
                    End Using
                Case "xlsx"
                    ' An empty Excel upload is not parsed, which leaves arrPagos empty.
                    If msLegacy.Length > 0 Then
                        If Not objFunc.LeerExcel(msLegacy, outPut, arrPagos) Then
                            Err = Funciones.ErrorDescripcion
                        End If
                    End If
            End Select

            ' Runs whenever at least one payment was parsed, even if the parser also wrote
            ' rejected payments into outPut.
            If arrPagos.Count > 0 Then
                objConcilia.MsFile = msLegacy
                objConcilia.FileNameWithExt = MyFile.FileName
                objConcilia.Usuario = CType(Session("usuario"), String)
                ' The connection string is stored encrypted in the "cadena" app setting and is
                ' decrypted before being handed to Conciliacion.
                objConcilia.Conexion = Funciones.desencriptar(ConfigurationManager.AppSettings("cadena").ToString().Trim())
                objConcilia.Pagos = arrPagos.ToArray

                Dim ErrMail As String

                ' There are three outcomes. The load itself can fail; it can succeed while outPut
                ' lists rejected payments, giving a partial result with the count of correct
                ' UUIDs; or it can succeed completely.
                If Not objConcilia.CargarPago() Then
                    ErrMail = "Error al procesar los siguientes pagos<br><br>" + outPut + objConcilia.UuidsError
                    Resultado = "{ success:false, msg:'" + objConcilia.Resultado + "', detalle:'" + ErrMail + "' }"
                ElseIf outPut.Length > 0 Then
                    ErrMail = "Error al procesar los siguientes pagos<br><br>" + outPut + objConcilia.UuidsError
                    Resultado = "{ success:false, msg:'El documento contiene pagos con errores.<br>Total correctos: " + objConcilia.UuidsCorrecto.Count.ToString() + ". Favor de revisar el log de error.', detalle:'" + ErrMail + "' }"
                Else
                    Resultado = "{ success:true, msg:'" + objConcilia.Resultado + "'}"
                End If
            Else
                Dim ErrMail As String
                ' Err is passed through JavaScriptStringEncode so quotes in the parser message
                ' don't end the single-quoted detalle value.
                ErrMail = "Error al leer el documento del pago.<br><br>" + HttpUtility.JavaScriptStringEncode(Err)
                Resultado = "{ success:false, msg:'Error al leer el documento del pago. Favor de revisar el log de error.', detalle:'" + ErrMail + "' }"
            End If
        Else
            Resultado = "{ success:false, msg:'Sesion de usuario expirada'}"
        End If

        Response.ContentType = "text/html"
        Response.Write(Resultado)
        Response.End()

    End Sub

End Class
