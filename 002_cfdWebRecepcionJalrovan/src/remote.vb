Imports System.IO
Imports System.Web
Imports Jayrock.Json

Partial Public Class remote
    Inherits System.Web.UI.Page

#Region "Facturas"
    ''' <summary>
    ''' Serves one page of invoices as JSON. DataAccess.getFacturas fills dt1 with every row that
    ''' matches the filters and the session identity. The rows from start to start+limit-1 are then
    ''' written as {totalCount, data:[...]}. totalCount is the full row count, not the page size. If
    ''' getFacturas returns False, nothing is written and the response body is an empty string.
    ''' </summary>
    Public Sub loadFacturas()

        Dim objStart As Start
        ' Each parameter is read through ToString, so every key listed here must be present in the
        ' request. A missing key yields Nothing, and ToString on Nothing throws.
        Dim strStart As String = Request.Params("start").ToString.Trim
        Dim strLimit As String = Request.Params("limit").ToString.Trim
        Dim strSort As String = Request.Params("sort").ToString.Trim
        Dim strDir As String = Request.Params("dir").ToString.Trim

        ' Slashes are removed, so the date filters reach getFacturas as plain digit strings in the
        ' same slash-free form the rows carry.
        Dim fecha1 As String = Request.Params("fecha1").ToString.Trim.Replace("/", "")
        Dim fecha2 As String = Request.Params("fecha2").ToString.Trim.Replace("/", "")
        Dim strSerie As String = Request.Params("serie").ToString.ToUpper.Trim
        Dim strFolio As String = Request.Params("folio").ToString.ToUpper.Trim
        Dim strRfc1 As String = Request.Params("rfcE").ToString.ToUpper.Trim
        Dim strRfc2 As String = Request.Params("rfcR").ToString.ToUpper.Trim
        Dim strOc As String = Request.Params("oc").ToString.ToUpper.Trim


        Dim strEstatusPago As String = Request.Params("estatusPago").ToString.ToUpper.Trim
        Dim strEstatus As String = Request.Params("estatus").ToString.ToUpper.Trim
        Dim dt1 As New DataTable
        objStart = New Start
        Dim sw = New StringWriter()
        Dim jw = New JsonTextWriter(sw)

        ' The request is served only when usrId exists and is not an empty string. Or evaluates
        ' both sides, and Object.Equals tolerates Nothing, so a missing key does not throw here.
        If Not (Session("usrId") Is Nothing Or Object.Equals(Session("usrId"), String.Empty)) Then

            ' Besides the request filters, the session's RFC values, admin flag, user and accept
            ' flag are passed along. dt1 is filled by reference and the Boolean reports success.
            If (DataAccess.getFacturas(strSerie, strFolio, strRfc1, strRfc2, fecha1, fecha2, strSort, strDir, strOc, strEstatus, Session("usrRfc"), Session("usrRfc2"), Session("usrAdmin"), Session("usuario"), Session("usrAceptar"), strEstatusPago, dt1)) Then

                'Existen Datos

                Using jw
                With jw
                    'Si existen datos
                    .WriteStartObject()

                    .WriteMember("totalCount")
                    ' Counts the whole result set so the client pager can show the total page
                    ' count, while only the slice below is serialized.
                    .WriteString(dt1.Rows.Count.ToString)

                    .WriteMember("data")
                    .WriteStartArray()

                    If dt1.Rows.Count > 0 Then

                        ' Clamps the page to the rows that exist. With 23 rows, start 20 and limit
                        ' 10: fin is 30, limit becomes 10-(30-23)=3, and the loop runs i=20..22.
                        ' With start 30 on the same rows, limit becomes -7 and the loop runs zero
                        ' times.
                        Dim fin As Integer = (CInt(strStart) + CInt(strLimit))

                        If fin > dt1.Rows.Count Then
                            strLimit = CDbl(strLimit) - (fin - dt1.Rows.Count)
                        End If
                        Dim strFecha As String = String.Empty
                        Dim strFecha2 As String = String.Empty

                        ' The upper bound uses the clamped strLimit. It is converted back from the
                        ' Double stored above, so the index never passes the last row.
                        For i As Integer = CInt(strStart) To CInt(strStart) + CInt(strLimit) - 1

                            ' Both date columns are expected as at least eight digits, YYYYMMDD.
                            ' Substring throws on anything shorter, including an empty value.
                            strFecha = dt1.Rows(i)("FECHA_EMISION").ToString.Trim

                            strFecha2 = dt1.Rows(i)("FECHA_RECEPCION").ToString.Trim

                            ' Inserts slashes so YYYYMMDD is sent as YYYY/MM/DD.
                            strFecha = strFecha.Substring(0, 4) + "/" + strFecha.Substring(4, 2) + "/" + strFecha.Substring(6, 2)

                            strFecha2 = strFecha2.Substring(0, 4) + "/" + strFecha2.Substring(4, 2) + "/" + strFecha2.Substring(6, 2)
                            .WriteStartObject()

                            ' Debug.WriteLine is compiled only into debug builds, so this block
                            ' never changes the JSON output.
                            If dt1.Rows(i)("ID").ToString.Trim.Equals("4336") Then
                                Debug.WriteLine("Aqui es")
                                Debug.WriteLine(dt1.Rows(i)("SERIE").ToString.Trim)
                                Debug.WriteLine(dt1.Rows(i)("FOLIO").ToString.Trim)
                            End If

                            .WriteMember("ID")
                            ' WriteNumber receives the column text as is, so ID must already be
                            ' numeric text.
                            .WriteNumber(dt1.Rows(i)("ID").ToString.Trim)

                            .WriteMember("SERIE")
                            .WriteString(dt1.Rows(i)("SERIE").ToString.Trim)

                            .WriteMember("FOLIO")
                            .WriteString(dt1.Rows(i)("FOLIO").ToString.Trim)

                            .WriteMember("VERSION")
                            .WriteString(dt1.Rows(i)("VERSION").ToString.Trim)

                            .WriteMember("NOMBRE")
                            .WriteString(dt1.Rows(i)("NOMBRE_EMISOR").ToString.Trim)

                            .WriteMember("RFC")
                            .WriteString(dt1.Rows(i)("RFC_EMISOR").ToString.Trim)

                            .WriteMember("NOMBRE2")
                            .WriteString(dt1.Rows(i)("NOMBRE_RECEPTOR").ToString.Trim)

                            .WriteMember("RFC2")
                            .WriteString(dt1.Rows(i)("RFC_RECEPTOR").ToString.Trim)

                            .WriteMember("FECHA")

                            .WriteString(strFecha)


                            .WriteMember("FECHA2")
                            .WriteString(strFecha2)

                            .WriteMember("TOTAL")
                            ' A comma decimal separator is turned into a period so the value is a
                            ' valid JSON number, for example "1234,50" becomes 1234.50.
                            .WriteNumber(dt1.Rows(i)("TOTAL").ToString.Trim.Replace(",", "."))

                            .WriteMember("USUARIO")
                            .WriteString(dt1.Rows(i)("USUARIO").ToString.Trim)

                            .WriteMember("ESTATUS")
                            .WriteString(dt1.Rows(i)("ESTATUS").ToString.Trim)

                            .WriteMember("VOUCHER")
                            .WriteString(dt1.Rows(i)("CFDVOUCHER").ToString.Trim)

                            .WriteMember("FECHA_PAGO")
                            .WriteString(dt1.Rows(i)("FECHA_PAGO").ToString.Trim)

                            .WriteMember("advertenciaDES")
                            ' The raw warning text always goes out as advertenciaDES. The coded
                            ' ADVERTENCIA member below is written only in some cases.
                            .WriteString(dt1.Rows(i)("ADVERTENCIA").ToString.Trim)

                            ' With no warning text, code 11 is sent for "Pendiente de Pago" and
                            ' code 12 for "Pagado". With warning text, code 2 is sent only for "No
                            ' Valido Fiscal". Every other combination omits ADVERTENCIA entirely,
                            ' so the client must handle its absence.
                            If dt1.Rows(i)("ADVERTENCIA").ToString.Trim = "" Then

                                If dt1.Rows(i)("ESTATUS").ToString.Trim = "Pendiente de Pago" Then
                                    .WriteMember("ADVERTENCIA")
                                    .WriteString("11")
                                End If

                                If dt1.Rows(i)("ESTATUS").ToString.Trim = "Pagado" Then
                                    .WriteMember("ADVERTENCIA")
                                    .WriteString("12")
                                End If
                            Else
                                If dt1.Rows(i)("ESTATUS").ToString.Trim = "No Valido Fiscal" Then
                                    .WriteMember("ADVERTENCIA")
                                    .WriteString("2")
                                End If
                            End If

                            .WriteMember("ESTATUSID")
                            ' ESTATUSID and the three pe* totals also go through WriteNumber with
                            ' the raw column text, so they must hold numeric text.
                            .WriteNumber(dt1.Rows(i)("ESTATUSID").ToString.Trim)

                            .WriteMember("TIPOCOMPROBANTE")
                            .WriteString(dt1.Rows(i)("TIPOCOMPROBANTE").ToString.Trim)

                            .WriteMember("UUID")
                            .WriteString(dt1.Rows(i)("UUID").ToString.Trim)

                            .WriteMember("estatusPagoEncId")
                            .WriteString(dt1.Rows(i)("estatusPagoEncId").ToString.Trim)

                            .WriteMember("estatusPagoEncDesc")
                            .WriteString(dt1.Rows(i)("estatusPagoEncDesc").ToString.Trim)

                            .WriteMember("peTotalAcumulado")
                            .WriteNumber(dt1.Rows(i)("peTotalAcumulado").ToString.Trim)

                            .WriteMember("peTotalCompensado")
                            .WriteNumber(dt1.Rows(i)("peTotalCompensado").ToString.Trim)

                            .WriteMember("peTotalInsoluto")
                            .WriteNumber(dt1.Rows(i)("peTotalInsoluto").ToString.Trim)
                            .WriteEndObject()

                        Next
                    End If

                    ' Closes the data array and the root object, matching the two opens at the top
                    ' of the block.
                    .WriteEndArray()
                    .WriteEndObject()

                End With
                End Using
            End If

        Else

            'Sesion de usuario Expirada
            Using jw
            With jw
                .WriteStartObject()

                .WriteMember("totalCount")
                ' -1 serves as the totalCount value the client can test to detect an expired
                ' session instead of a page of data.
                .WriteString("-1")

                .WriteMember("message")
                .WriteString("Sesion de usuario Expirada")
                .WriteEndObject()
            End With
            End Using
        End If
        Debug.WriteLine(sw.ToString())


        ' The body is JSON but is labelled text/html. Response.End stops the rest of page
        ' processing after the write.
        Response.ContentType = "text/html"
        Response.Write(sw.ToString)
        Response.End()
    End Sub


    ''' <summary>
    ''' Validates one uploaded CFD XML. The raw multipart body is read and cut by string search into
    ''' a file name and the XML text. Funciones.obtenerTipoCmp then reads the voucher type, which
    ''' must equal the section's cmp parameter before ValidarCFD.validarXML runs. The reply is a
    ''' JavaScript-style object with single quotes. The table of individual validation results is
    ''' kept in Session("validacion") for a later request.
    ''' </summary>
    Public Sub uploadField()
        Dim objStart As Start
        Dim sMsg As String = String.Empty
        ' The request must carry at least one posted file. Only its FileName is used, for the
        ' extension check; the XML content is taken from the raw body below.
        Dim hpfP As HttpPostedFile = Request.Files(0)
        Dim strVoucherCFD As String = Request.Params("voucherCFD")

        objStart = New Start
        'Validador
        Dim usuario = Session("usuario")
        Dim dt1 As New DataTable
        Dim dValidacion As ValidarCFD
        dValidacion = New ValidarCFD
        If Not (Session("usrId") Is Nothing Or Object.Equals(Session("usrId"), String.Empty)) Then

            ' Reads the whole raw request body, multipart boundaries and part headers included.
            ' That is why the filename and the XML are cut out by string search further down.
            Dim Fbinary As Byte() = Request.BinaryRead(Request.TotalBytes)

            Dim bytesIS As Byte() = Fbinary
            Dim strXml As String = String.Empty
            Dim tipoXML As String = String.Empty
            Dim rutaXML As String = String.Empty
            Dim result As String = String.Empty
            Dim boolValida As Boolean = False
            Dim boolEnviaCorreo As Boolean = False

            Dim ms As MemoryStream = New MemoryStream(bytesIS)
            Dim sr As StreamReader = New StreamReader(ms)
            Dim sw = New StringWriter()
            Dim jw = New JsonTextWriter(sw)

            ' The validator gets the session's RFC, user, mail recipients and the voucher
            ' parameter before any validation call.
            dValidacion.Rfc2 = Session("usrRfc2")
            dValidacion.usuario = Session("usuario")
            dValidacion.Correo = Session("correo")
            dValidacion.Cc = Session("cc")
            dValidacion.Cco = Session("cco")
            dValidacion.Voucher = strVoucherCFD

            tipoXML = "0"
            ' cmp must be present. Only I, E and P get a description for the mismatch message; any
            ' other value leaves descTipo_cmp empty.
            Dim cmp = Request.Params("cmp").ToString.Trim
            Dim descTipo_cmp As String = String.Empty


            boolValida = False
            Dim tipo_cmp As String = String.Empty

            Select Case cmp
                Case "I"
                    descTipo_cmp = "ingresos, traslados y nómina"
                Case "E"
                    descTipo_cmp = "notas de crédito"
                Case "P"
                    descTipo_cmp = "pagos"
            End Select

            If Not usuario Is Nothing Then
                Dim ext As String = Path.GetExtension(hpfP.FileName).Replace(".", "")

                ' Only an .xml extension (any case) continues; anything else answers "Comprobante
                ' no valido".
                If ext.ToLower.Equals("xml") Then
                    ms.Seek(0, SeekOrigin.Begin)
                    strXml = sr.ReadToEnd
                    ' The part header must contain "Content-Type: text/xml" after the start of the
                    ' body; otherwise the upload is answered as "Documento invalido".
                    If strXml.IndexOf("Content-Type: text/xml") > 0 Then
                        ' The name starts 10 characters after "filename", skipping `filename="`.
                        ' It ends 3 characters before "Content-Type", which drops the closing
                        ' quote and the CRLF. From `filename="C:\dir\a.xml"` followed by CRLF and
                        ' Content-Type, this yields C:\dir\a.xml.
                        rutaXML = strXml.Substring(strXml.IndexOf("filename") + 10, (strXml.IndexOf("Content-Type") - 3) - (strXml.IndexOf("filename") + 10))
                        ' Keeps only the text after the last backslash, so C:\dir\a.xml becomes
                        ' a.xml. With no backslash, LastIndexOf gives -1 and the whole name is
                        ' kept.
                        rutaXML = rutaXML.Substring(rutaXML.LastIndexOf("\") + 1, rutaXML.Length - (rutaXML.LastIndexOf("\") + 1))

                        ' Keeps the text from the first "<" through the last ">". This drops the
                        ' multipart headers in front and anything after the closing tag.
                        strXml = strXml.Substring(strXml.IndexOf("<"), (strXml.LastIndexOf(">") + 1) - strXml.IndexOf("<")).Trim()

                        If strXml.Trim.Length > 0 Then
                            ' Returns False when no type can be read, and sets tipo_cmp by
                            ' reference when it succeeds.
                            boolValida = Funciones.obtenerTipoCmp(strXml, tipo_cmp)
                            
                            If Not boolValida Then
                                sMsg = "{ success:false, msg:'" & "No fue posible obtener el tipo de comprobante para la validación del xml. Favor de intentar nuevamente." & "'}"
                            Else
                                If tipo_cmp <> cmp Then
                                    sMsg = "{ success:false, msg:'" & "En este apartado sólo es posible validar " & descTipo_cmp & ". Favor de verificar." & "'}"
                                Else
                                    ' The third argument is False here, while uploadMultipleFiles
                                    ' passes True. dt1 is filled by the validator.
                                    boolValida = dValidacion.validarXML(strXml, rutaXML, False, dt1, tipo_cmp)

                                    If boolValida Then

                                        ' When amounts must be captured, the related CFDIs are
                                        ' serialized into sw as {totalE, data:[{cfdiRel}]}. That
                                        ' text is then embedded as the single-quoted jsonRel
                                        ' string of the reply; otherwise jsonRel is ''.
                                        If dValidacion._boolCapturaMontosE Then
                                            Using jw
                                            With jw
                                                .WriteStartObject()
                                                .WriteMember("totalE")
                                                .WriteNumber(dValidacion.intTotalE)

                                                .WriteMember("data")
                                                .WriteStartArray()

                                                For i As Integer = 0 To dValidacion.listEgresos.Count - 1
                                                    .WriteStartObject()

                                                    .WriteMember("cfdiRel")
                                                    .WriteString(dValidacion.listEgresos(i).CfdiRelacionado)
                                                    .WriteEndObject()
                                                Next
                                                .WriteEndArray()
                                                .WriteEndObject()

                                            End With
                                            End Using
                                        End If

                                        ' The Boolean is lower-cased so True becomes the literal
                                        ' true in the reply.
                                        sMsg = "{ success:true, msg:'" & dValidacion._resultado & "', capturaMontosE:" & dValidacion._boolCapturaMontosE.ToString.ToLower & ", jsonRel:'" & sw.ToString & "' }"
                                        result = "Comprobante Valido"
                                    Else

                                        ' Statuses 6 and 9 set by the validator are kept. Every
                                        ' other failed validation is recorded as status 2 before
                                        ' insCfd stores it.
                                        If Not dValidacion._strEstatus = "6" Then
                                            If Not dValidacion._strEstatus = 9 Then
                                                dValidacion._strEstatus = "2" 'Invalido por que las validaciones del xml
                                            End If
                                        End If

                                        ' insCfd is called only on the failure path here. A False
                                        ' result is logged with code "1", and the invalid reply is
                                        ' still sent.
                                        If Not dValidacion.insCfd(dt1) Then
                                            escribirLog("1")
                                        End If

                                        sMsg = "{ success:false, msg:'" & "Comprobante Invalido <br><br>" & dValidacion._resultado & "'}"
                                        result = "Comprobante Invalido <br><br>" & dValidacion._resultado

                                    End If

                                    ' Mail is sent for both outcomes, with result carrying either
                                    ' "Comprobante Valido" or the invalid text with the
                                    ' validator's details.
                                    boolEnviaCorreo = dValidacion.enviaCorreo(result)

                                    Session.Add("xmlVal", String.Empty)
                                    Session("xmlVal") = dValidacion._strXMLCorreo
                                    ' The stored id is column index 2 of the first dt1 row, or
                                    ' empty when dt1 has no rows. insXmlVal then stores the XML
                                    ' text under that id.
                                    Session("cfdId") = If(dt1.Rows.Count > 0, dt1.Rows(0).Item(2).ToString.Trim, String.Empty)

                                    If Not DataAccess.insXmlVal(Session.Item("cfdId").ToString.Trim, Session.Item("xmlVal").ToString.Trim) Then
                                        escribirLog("1")
                                    End If

                                    'reset variable de sesion del xml validado, si es que debera de cargarse otro
                                    dValidacion._strXMLCorreo = String.Empty
                                    Session.Item("xmlVal") = String.Empty
                                    Session("cfdid") = String.Empty

                                End If
                            End If

                        Else
                            sMsg = "{ success:false, msg:'" & "Documento vacio" & "'}"
                        End If
                    Else

                        sMsg = "{ success:false, msg:'" & "Documento invalido" & "'}"

                    End If
                Else

                    sMsg = "{ success:false, msg:'" & "Comprobante no valido" & "'}"

                End If
            Else

                sMsg = "{ success:false, msg:'" & "Sesion de usuario Expirada" & "'}"

            End If
        Else
            sMsg = "{ success:false, msg:'" & "Sesion de usuario Expirada" & "'}"

        End If
        ' The results array is 3 rows by n columns: (0,i) id, (1,i) check name, (2,i) outcome. A
        ' 3×12 array has Length 36, so numval is 12. The array is loaded here when no validation
        ' ran, so the table is produced for every branch.
        Dim numval As Integer
        If dValidacion._arrValidacion Is Nothing Then
            dValidacion.CargaArrayValidacion()
            numval = dValidacion._arrValidacion.Length / 3  ' 3 columnas
        Else
            numval = dValidacion._arrValidacion.Length / 3  ' 3 columnas
        End If

        Dim sw2 = New StringWriter()
        Using jw2 As New JsonTextWriter(sw2)
        With jw2
            .WriteStartObject()

            .WriteMember("totalCount")
            .WriteString(numval.ToString)

            .WriteMember("data")
            .WriteStartArray()
            For i As Integer = 0 To numval - 1
                .WriteStartObject()

                .WriteMember("id")
                .WriteNumber(dValidacion._arrValidacion(0, i).ToString)

                .WriteMember("validacion")
                .WriteString(dValidacion._arrValidacion(1, i).ToString)
                .WriteMember("resultado")
                .WriteString(dValidacion._arrValidacion(2, i).ToString)
                .WriteEndObject()

            Next
            .WriteEndArray()
            .WriteEndObject()

        End With
        End Using
        ' The table is not part of the reply. It is kept in the session as a JSON string for
        ' another request to read.
        Session.Add("validacion", sw2.ToString)
        Response.ContentType = "text/html"
        ' Only sMsg is written; the validation table stays in the session.
        Response.Write(sMsg)
        Response.End()

    End Sub

    ''' <summary>
    ''' Multiple-file variant of uploadField, run once per file request. It skips the extension and
    ''' text/xml checks and takes the XML after an application/octet-stream part header. It passes
    ''' True to validarXML and always sets status 2 on failure. It answers in strict JSON with an
    ''' "error" member and does not store the validation table.
    ''' </summary>
    Public Sub uploadMultipleFiles()
        Dim objStart As Start
        Dim sMsg As String = String.Empty
        Dim strVoucherCFD As String = String.Empty
        ' The request must carry at least one posted file even though the content is read from the
        ' raw body.
        Dim hpfP As HttpPostedFile = Request.Files(0)


        objStart = New Start
        'Validador
        Dim dValidacion As New ValidarCFD
        dValidacion.Rfc2 = Session("usrRfc2")
        dValidacion.usuario = Session("usuario")
        Dim usuario = Session("usuario")
        dValidacion.Correo = Session("correo")
        dValidacion.Cc = Session("cc")
        dValidacion.Cco = Session("cco")

        Dim dt1 As New DataTable
        Dim cmp = Request.Params("cmp").ToString.Trim
        Dim descTipo_cmp As String = String.Empty
        Dim boolValida As Boolean = False
        Dim tipo_cmp As String = String.Empty

        Select Case cmp
            Case "I"
                descTipo_cmp = "ingresos, traslados y nómina"
            Case "E"
                descTipo_cmp = "notas de crédito"
            Case "P"
                descTipo_cmp = "pagos"
        End Select


        If Not (Session("usrId") Is Nothing Or Object.Equals(Session("usrId"), String.Empty)) Then

            Dim Fbinary As Byte() = Request.BinaryRead(Request.TotalBytes)

            Dim bytesIS As Byte() = Fbinary
            Dim strXml As String = String.Empty
            Dim tipoXML As String = "0"
            Dim rutaXML As String = String.Empty
            Dim result As String = String.Empty

            Dim boolEnviaCorreo As Boolean = False

            Dim ms As MemoryStream = New MemoryStream(bytesIS)
            Dim sr As StreamReader = New StreamReader(ms)

            If Not usuario Is Nothing Then

                ms.Seek(0, SeekOrigin.Begin)
                strXml = sr.ReadToEnd
                ' Same arithmetic as in uploadField. Here nothing checks that "filename" and
                ' "Content-Type" are present, and Substring throws if they are not.
                rutaXML = strXml.Substring(strXml.IndexOf("filename") + 10, (strXml.IndexOf("Content-Type") - 3) - (strXml.IndexOf("filename") + 10))
                rutaXML = rutaXML.Substring(rutaXML.LastIndexOf("\") + 1, rutaXML.Length - (rutaXML.LastIndexOf("\") + 1))

                ' 38 is the length of "Content-Type: application/octet-stream", so the slice
                ' starts right after that header and runs through the last ">". Trim removes the
                ' blank line between header and content.
                strXml = strXml.Substring(strXml.IndexOf("Content-Type: application/octet-stream") + 38, (strXml.LastIndexOf(">") + 1) - (strXml.IndexOf("Content-Type: application/octet-stream") + 38)).Trim()

                If strXml.Trim.Length > 0 Then

                    boolValida = Funciones.obtenerTipoCmp(strXml, tipo_cmp)

                    If Not boolValida Then
                        sMsg = "{ success:false, msg:'" & "No fue posible obtener el tipo de comprobante para la validación del xml. Favor de intentar nuevamente." & "'}"
                    Else
                        If tipo_cmp <> cmp Then
                            sMsg = "{ success:false, msg:'" & "En este apartado sólo es posible validar " & descTipo_cmp & ". Favor de verificar." & "'}"
                        Else

                            boolValida = dValidacion.validarXML(strXml, rutaXML, True, dt1, tipo_cmp)

                            If boolValida Then
                                sMsg = "{""success"":true}"
                                result = "Comprobante Valido"

                                ' On success the CFD id is taken from column index 2 of the first
                                ' dt1 row, if there is one.
                                Session.Add("cfdid", String.Empty)

                                If dt1.Rows.Count > 0 Then
                                    Session("cfdid") = dt1.Rows(0).Item(2).ToString.Trim
                                End If

                            Else
                                ' Unlike uploadField, every failure is stored as status 2 here,
                                ' with no exception for 6 or 9.
                                dValidacion._strEstatus = "2" 'Invalido por que las validaciones del xml

                                If Not dValidacion.insCfd(dt1) Then
                                    escribirLog("1")
                                Else
                                    Session.Add("cfdid", String.Empty)
                                    ' Reading row 0 here relies on dt1 holding a row after insCfd
                                    ' returns True.
                                    Session("cfdid") = dt1.Rows(0).Item(2).ToString.Trim
                                End If

                                ' The validator's message is placed directly inside the JSON
                                ' string as the error value.
                                sMsg = "{""success"":false,""error"":""" & dValidacion._resultado & """}"
                                result = "Comprobante Invalido <br><br>" & dValidacion._resultado

                            End If

                            ' Mail and XML persistence happen only when dt1 has rows, whereas
                            ' uploadField always sends mail.
                            If dt1.Rows.Count > 0 Then
                                boolEnviaCorreo = dValidacion.enviaCorreo(result)

                                Session.Add("xmlVal", String.Empty)
                                Session("xmlVal") = dValidacion._strXMLCorreo
                                'reset variable de sesion del xml validado, si es que debera de cargarse otro
                                dValidacion._strXMLCorreo = String.Empty

                                ' ASP.NET session keys are case-insensitive, so "cfdId" reads the
                                ' same entry that was set as "cfdid" above.
                                If Not DataAccess.insXmlVal(Session.Item("cfdId").ToString.Trim, Session.Item("xmlVal").ToString.Trim) Then
                                    escribirLog("1")
                                End If

                                ' Both session values are cleared so the next file's request
                                ' starts without the previous XML or id.
                                Session.Item("xmlVal") = String.Empty
                                Session("cfdid") = String.Empty
                            End If
                        End If
                    End If
                Else
                    sMsg = "{""success"":false,""error"":""Documento vacio""}"
                End If
            Else
                sMsg = "{""success"":false,""error"":""Sesion de usuario Expirada""}"
            End If
        Else
            sMsg = "{""success"":false,""error"":""Sesion de usuario Expirada""}"
        End If

        Response.ContentType = "text/html"
        Response.Write(sMsg)
        Response.End()

    End Sub

#End Region

End Class
