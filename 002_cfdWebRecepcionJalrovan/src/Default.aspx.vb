Imports System.IO
Imports Jayrock.Json
Imports Ionic.Zip
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports GenPass
Imports System.Web.Configuration
Imports WebExample
Imports MSCaptcha


Partial Public Class remote
    Inherits System.Web.UI.Page


#Region "PLATAFORMA"
    ''' <summary>
    ''' Reads the receptor table and answers with a JSON list for a combo box, shaped as
    ''' {"totalCount":"n","data":[{"ID":..,"DESC":..}]}; when getReceptores returns False nothing is
    ''' written here and the method returns without ending the response.
    ''' </summary>
    Public Sub loadCboRFC()
        Dim dtRfc As New DataTable()

        If DataAccess.getReceptores(dtRfc) Then
            Dim sw As New StringWriter()
            Using writer As New JsonTextWriter(sw)
                With writer
                    .WriteStartObject()
                    .WriteMember("totalCount")

                    ' totalCount goes out as a string, unlike the voucher methods below, which
                    ' write it as a number.
                    .WriteString(dtRfc.Rows.Count.ToString())
                    .WriteMember("data")
                    .WriteStartArray()

                    If dtRfc.Rows.Count > 0 Then
                        For i As Integer = 0 To dtRfc.Rows.Count - 1

                            .WriteStartObject()
                            .WriteMember("ID")
                            ' The ID is the row's position, not a database key, so three rows give
                            ' IDs 0, 1 and 2 in query order; a client that stores an ID only keeps
                            ' its meaning while the query returns rows in the same order.
                            .WriteString(i)
                            .WriteMember("DESC")
                            ' recRfc is trimmed so padded values from fixed-width columns show
                            ' without trailing spaces.
                            .WriteString(dtRfc.Rows(i)("recRfc").ToString.Trim())
                            .WriteEndObject()
                        Next
                    End If
                    .WriteEndArray()
                    .WriteEndObject()
                End With
            End Using
            ' Response.End stops the page at this point, so no page markup is appended after the
            ' JSON.
            Response.ContentType = "text/html"
            Response.Write(sw.ToString())
            Response.End()
        End If
    End Sub

    ''' <summary>
    ''' Builds chart data of receipt counts per fiscal status between fechaI and fechaF; the slashes
    ''' are removed from the dates before they go to getdatosfiscales, so a date sent as 01/02/2024
    ''' reaches the query as 01022024.
    ''' </summary>
    Public Sub loadgraffiscales()
        Dim dtdatosfiscales As New DataTable()
        ' Request.Params returns Nothing for a missing key, so both date parameters must be
        ' present before ToString is called.
        Dim strFechaI As String = Request.Params("fechaI").ToString.Trim
        strFechaI = strFechaI.Replace("/", "")
        Dim strFechaF As String = Request.Params("fechaF").ToString.Trim
        strFechaF = strFechaF.Replace("/", "")
        Dim start As New Start()
        Dim sw As New StringWriter()
        Dim writer As New JsonTextWriter(sw)

        ' The writer is only filled when the query succeeds; on failure sw stays empty and the
        ' response below goes out with an empty body.
        If DataAccess.getdatosfiscales(strFechaI, strFechaF, dtdatosfiscales) Then
            Using writer

                With writer
                    .WriteStartObject()
                    .WriteMember("totalCount")

                    .WriteString(dtdatosfiscales.Rows.Count.ToString())
                    .WriteMember("data")
                    .WriteStartArray()

                    If dtdatosfiscales.Rows.Count > 0 Then
                        For i As Integer = 0 To dtdatosfiscales.Rows.Count - 1

                            .WriteStartObject()
                            .WriteMember("ESTATUS")
                            .WriteString(dtdatosfiscales.Rows(i)("descripcion").ToString().Trim())
                            .WriteMember("CANTIDAD_COMPROBANTES")
                            ' The count is passed to WriteNumber as trimmed text, so the column
                            ' value must already look like a number for the output to be valid
                            ' JSON.
                            .WriteNumber(dtdatosfiscales.Rows(i)("CANTIDAD_COMPROBANTES").ToString().Trim())
                            .WriteEndObject()
                        Next
                    End If

                    .WriteEndArray()
                    .WriteEndObject()
                End With

            End Using
        End If
        ' The response is written whether or not the query succeeded, unlike loadCboRFC.
        Response.ContentType = "text/html"
        Response.Write(sw.ToString())
        Response.End()

    End Sub

    ''' <summary>
    ''' Same output shape as loadgraffiscales, so the same chart code can read it, but counts come
    ''' from getdatosComerciales and the label is taken from cmtcomentario instead of descripcion.
    ''' </summary>
    Public Sub loadgrafComercial()
        Dim dtdatosfiscales As New DataTable()
        Dim strFechaI As String = Request.Params("fechaI").ToString.Trim
        strFechaI = strFechaI.Replace("/", "")
        Dim strFechaF As String = Request.Params("fechaF").ToString.Trim
        strFechaF = strFechaF.Replace("/", "")
        Dim start As New Start()
        Dim sw As New StringWriter()
        Dim writer As New JsonTextWriter(sw)

        If DataAccess.getdatosComerciales(strFechaI, strFechaF, dtdatosfiscales) Then
            Using writer

                With writer
                    .WriteStartObject()
                    .WriteMember("totalCount")

                    .WriteString(dtdatosfiscales.Rows.Count.ToString())
                    .WriteMember("data")
                    .WriteStartArray()

                    If dtdatosfiscales.Rows.Count > 0 Then
                        For i As Integer = 0 To dtdatosfiscales.Rows.Count - 1

                            .WriteStartObject()
                            .WriteMember("ESTATUS")
                            .WriteString(dtdatosfiscales.Rows(i)("cmtcomentario").ToString().Trim())
                            .WriteMember("CANTIDAD_COMPROBANTES")
                            .WriteNumber(dtdatosfiscales.Rows(i)("CANTIDAD_COMPROBANTES").ToString().Trim())
                            .WriteEndObject()
                        Next
                    End If

                    .WriteEndArray()
                    .WriteEndObject()
                End With

            End Using
        End If
        Response.ContentType = "text/html"
        Response.Write(sw.ToString())
        Response.End()

    End Sub

    ''' <summary>
    ''' Writes one log file per call built from a fresh ValidarCFD instance, taking its
    ''' _strRfcEmisor, _resultado and _dbError fields; returns True when the file was written and
    ''' False after any exception.
    ''' </summary>
    Public Shared Function escribirLog(Optional ByVal tipo As String = "1") As Boolean
        Dim validate As New ValidarCFD()

        Dim logFile As String = String.Empty
        Dim fecha As String = String.Empty
        Dim hora As String = String.Empty

        Try
            fecha = DateTime.Now.ToString("yyyyMMdd")
            hora = DateTime.Now().ToString("HHmmss")

            If tipo = "1" Then
                ' The name is PathLogs followed by RFC_yyyyMMdd_HHmmss.txt, so PathLogs must end
                ' with a path separator; an RFC ABC010101AAA at 14:05:09 on 2 March 2024 gives
                ' ABC010101AAA_20240302_140509.txt.
                logFile = System.Configuration.ConfigurationManager.AppSettings("PathLogs") & validate._strRfcEmisor & "_" & fecha & "_" & hora & ".txt"
            End If
            If tipo = "2" Then
                ' Type "2" uses the same pattern with a "correo_" prefix, keeping mail-related
                ' logs separate from the others.
                logFile = System.Configuration.ConfigurationManager.AppSettings("PathLogs") & "correo_" & validate._strRfcEmisor & "_" & fecha & "_" & hora & ".txt"
            End If


            Dim writer As New System.IO.StreamWriter(logFile)
            writer.WriteLine(vbLf & "--------------------------------------------------------------------")
            writer.WriteLine(" Fecha:" & vbTab & DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss"))
            writer.WriteLine(vbLf & "--------------------------------------------------------------------" & vbCrLf)
            ' _resultado carries <br> breaks meant for HTML, so they are turned into CRLF line
            ' breaks for the text file.
            writer.Write(validate._resultado.Replace("<br>", vbCrLf) & vbCrLf)
            If validate._dbError.Trim.Length > 0 Then
                writer.Write(validate._dbError)
            End If

            writer.Flush()
            writer.Close()

            Return True
        Catch ex As Exception
            ' The exception text is kept on the instance with apostrophes removed, the same
            ' escaping used when such messages end up inside single-quoted response strings.
            validate._resultado = "Modulo:Validar XSD<br><br>Descripcion:<br>" & ex.Message.Replace("'", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Answers grid requests selected by proceso: InformacionVouchers lists stored vouchers with
    ''' status "1", and InformacionVouchersFile reads the pipe-delimited .txt that ExcelProcessor
    ''' produced during uploadVoucherFile. Any other proceso writes nothing, so the body is empty.
    ''' </summary>
    Public Sub loadInfoVoucher()
        Dim archivo As String = Request.Params("archivo")
        Dim proceso As String = Request.Params("proceso")
        Dim archivoCSV As String = String.Empty
        Dim sw As New StringWriter()
        Dim writer As New JsonTextWriter(sw)

        Select Case proceso
            Case "InformacionVouchers"
                Dim dt As DataTable = New DataTable()
                If DataAccess.getVouchersByStatusId("1", dt) Then
                    If dt.Rows.Count > 0 Then
                        With writer
                            .WriteStartObject()
                            .WriteMember("data")
                            .WriteStartArray()
                            For i = 0 To dt.Rows.Count - 1
                                .WriteStartObject()
                                ' Columns are read by position, so the query must return its
                                ' columns in the same order as headersInfoVouchers and at least as
                                ' many of them.
                                For c = 0 To ExcelProcessor.headersInfoVouchers.Count - 1
                                    .WriteMember(ExcelProcessor.headersInfoVouchers(c))
                                    .WriteString(dt.Rows(i)(c).ToString())
                                Next
                                .WriteEndObject()
                            Next
                            .WriteEndArray()
                            .WriteMember("totalCount")
                            .WriteNumber(dt.Rows.Count)
                            .WriteEndObject()
                        End With
                    Else
                        ' An empty result and a failed query both answer with an empty data array
                        ' and totalCount 0, so the grid cannot tell them apart.
                        With writer
                            .WriteStartObject()
                            .WriteMember("data")
                            .WriteStartArray()
                            .WriteEndArray()
                            .WriteMember("totalCount")
                            .WriteNumber(dt.Rows.Count)
                            .WriteEndObject()
                        End With
                    End If

                Else
                    With writer
                        .WriteStartObject()
                        .WriteMember("data")
                        .WriteStartArray()
                        .WriteEndArray()
                        .WriteMember("totalCount")
                        .WriteNumber(dt.Rows.Count)
                        .WriteEndObject()
                    End With
                End If

            Case "InformacionVouchersFile"
                ' archivo has to be a bare file name: Path.GetFileName strips any directory part,
                ' so a value such as ..\x.xlsx no longer equals itself and falls to the empty
                ' answer.
                If Not String.IsNullOrEmpty(archivo) AndAlso String.Equals(Path.GetFileName(archivo), archivo) Then
                    Dim extencion As String = Path.GetExtension(archivo)
                    ' The client sends the Excel name returned by uploadVoucherFile, and the text
                    ' file ExcelProcessor left under PathTemporal has the same name with .txt, so
                    ' a.xlsx becomes a.txt.
                    archivoCSV = archivo.Replace(extencion, ".txt")
                    Dim row_int As Integer
                    Dim lectorCSV As New Microsoft.VisualBasic.FileIO.TextFieldParser(System.Configuration.ConfigurationManager.AppSettings("PathTemporal") & archivoCSV)
                    lectorCSV.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited
                    lectorCSV.SetDelimiters("|")
                    row_int = 0
                    writer.WriteStartObject()
                    writer.WriteMember("data")
                    writer.WriteStartArray()
                    While Not lectorCSV.EndOfData
                        Try
                            Dim currentRow() As String = lectorCSV.ReadFields()
                            ' GetUpperBound is the last index, and the loop below stops three
                            ' below it, so a 10-field line (indices 0 to 9) outputs fields 0 to 6
                            ' and drops the last three.
                            Dim fieldCounter As Integer = currentRow.GetUpperBound(0)
                            ' The counter rises before the null check, but a malformed line throws
                            ' in ReadFields before reaching it, so totalCount counts only lines
                            ' that parsed.
                            row_int += 1
                            If Not currentRow Is Nothing Then
                                writer.WriteStartObject()
                                For currentField_int = 0 To (fieldCounter - 3)
                                    writer.WriteMember(ExcelProcessor.headersInfoVouchers(currentField_int))
                                    writer.WriteString(currentRow(currentField_int).ToString)
                                Next
                                writer.WriteEndObject()
                            End If
                        Catch fileExc As Microsoft.VisualBasic.FileIO.MalformedLineException
                            ' A bad line is logged and skipped, letting the rest of the file still
                            ' reach the grid.
                            Funciones.escribirLog("Error de archivo CSV: " & fileExc.Message)
                        End Try
                    End While
                    writer.WriteEndArray()
                    writer.WriteMember("totalCount")
                    writer.WriteNumber(row_int)
                    writer.WriteEndObject()

                    ' The parser is disposed before the delete because it still holds the file
                    ' open; the .txt is removed after one read, so a second request for the same
                    ' file gets nothing.
                    lectorCSV.Dispose()
                    System.IO.File.Delete(System.Configuration.ConfigurationManager.AppSettings("PathTemporal") & archivoCSV)
                Else
                    With writer
                        .WriteStartObject()
                        .WriteMember("data")
                        .WriteStartArray()
                        .WriteEndArray()
                        .WriteMember("totalCount")
                        .WriteNumber(0)
                        .WriteEndObject()
                    End With

                End If
        End Select

        Response.ContentType = "text/html"
        Response.Write(sw.ToString())
        Response.End()

    End Sub

    ''' <summary>
    ''' Lists vouchers for the RFC held in the session, with the usrAdmin flag passed to
    ''' getVouchersByRFC, and answers with success plus either the rows or a message.
    ''' </summary>
    Public Sub loadFindInfoVoucher()
        Dim start As New Start()
        Dim rfc As String = CType(start.Session("usrRfc"), String)
        ' usrAdmin is stored as text and Boolean.Parse accepts only True or False (any case), so
        ' the session value must be set in that form before this runs.
        Dim admin As Boolean = Boolean.Parse(CType(start.Session("usrAdmin"), String))

        Dim dt As DataTable = New DataTable()
        Dim msgLog As String = String.Empty
        Dim sw As New StringWriter()
        Dim writer As New JsonTextWriter(sw)

        ' The RFC is trimmed and upper-cased so the lookup does not depend on how the session
        ' value was typed.
        If DataAccess.getVouchersByRFC(rfc.Trim.ToUpper, admin, dt) Then
            If (dt.Rows.Count > 0) Then
                With writer
                    .WriteStartObject()
                    .WriteMember("data")
                    .WriteStartArray()
                    For i = 0 To dt.Rows.Count - 1
                        .WriteStartObject()
                        For c = 0 To ExcelProcessor.headersInfoVouchers.Length - 1
                            .WriteMember(ExcelProcessor.headersInfoVouchers(c))
                            .WriteString(dt.Rows(i)(c).ToString())
                        Next
                        .WriteEndObject()
                    Next
                    .WriteEndArray()
                    .WriteMember("totalCount")
                    .WriteNumber(dt.Rows.Count)
                    .WriteMember("success")
                    .WriteBoolean(True)
                    .WriteEndObject()
                End With
            Else
                With writer
                    .WriteStartObject()
                    .WriteMember("success")
                    .WriteBoolean(False)
                    .WriteMember("msg")
                    .WriteString("No existen vouchers registrados para este RFC.")
                    .WriteEndObject()
                End With
            End If
        Else
            With writer
                .WriteStartObject()
                .WriteMember("success")
                .WriteBoolean(False)
                .WriteMember("msg")
                .WriteString("Error al consutlar base de datos.")
                .WriteEndObject()
            End With
            ' The log holds the JSON just sent to the client together with the data-access error
            ' text from DataAccess._daError.
            Funciones.escribirLog("Error al consutlar base de datos. Data:" & sw.ToString() & " Detalles:" & DataAccess._daError)
        End If
        Response.ContentType = "text/html"
        Response.Write(sw.ToString())
        Response.End()
    End Sub

    ''' <summary>
    ''' Saves the first posted file under PathTemporal, runs ExcelProcessor on it, deletes the
    ''' uploaded Excel copy, and answers with a JavaScript object literal (unquoted keys,
    ''' single-quoted strings); on success the name in archivo is what loadInfoVoucher needs to find
    ''' the generated .txt.
    ''' </summary>
    Public Sub uploadVoucherFile()
        Dim resultado As String = "{ success:false, msg:'Ocurrió un Error en la aplicación.'}"
        Dim uploadedFile As HttpPostedFile = Request.Files(0)
        Dim extension As String = Path.GetExtension(uploadedFile.FileName)
        Dim tipo As String = Request.Params("tipo")
        Dim archivoExcel As String = String.Empty
        ' A file with no extension is turned away with the same message as a wrong extension.
        If Not String.Equals(extension.ToLower, String.Empty) Then
            If Not (String.Equals(extension.ToLower, ".xls") Or String.Equals(extension.ToLower, ".xlsx")) Then
                resultado = "{ success:false, msg:'Extensión de archivo inválida. debe selecionar un archivo Excel.'}"
            Else
                ' The stored name joins today's date, the time in 12-hour hhmmss form and eight
                ' hex digits of a new GUID, so two uploads in the same second, or at the same time
                ' morning and afternoon, still get different names.
                archivoExcel = "InfVou" & System.DateTime.Today.ToString("yyyyMMdd") & "_" & System.DateTime.Now.ToString("hhmmss") & "_" & Guid.NewGuid().ToString("N").Substring(0, 8) & extension
                Request.Files(0).SaveAs(System.Configuration.ConfigurationManager.AppSettings("PathTemporal") & archivoExcel)
                ' ExcelProcessor reports through shared fields (TIPO_ARCHIVO, ID_PROCESO,
                ' ExcelProcessorError); the lock keeps another request from running Main until
                ' these have been read for this upload.
                SyncLock GetType(ExcelProcessor)
                    If ExcelProcessor.Main(System.Configuration.ConfigurationManager.AppSettings("PathTemporal") & archivoExcel, tipo) Then
                        ' Only type 1 files return vouIDProceso, the process id ExcelProcessor set
                        ' for that run.
                        If ExcelProcessor.TIPO_ARCHIVO = 1 Then
                            resultado = "{ success:true, msg:'Archivo Procesado Correctamente', archivo:'" & archivoExcel & "', vouIDProceso:'" & ExcelProcessor.ID_PROCESO & "'}"
                        Else
                            resultado = "{ success:true, msg:'Archivo Procesado Correctamente', archivo:'" & archivoExcel & "'}"
                        End If
                    Else
                        resultado = "{ success:false, msg:'Error durante el procesamiento del archivo. " & ExcelProcessor.ExcelProcessorError & "...'}"

                        ' On failure the partial .txt is deleted here, because no later
                        ' loadInfoVoucher call will clean it up.
                        System.IO.File.Delete(System.Configuration.ConfigurationManager.AppSettings("PathTemporal") & archivoExcel.Replace(extension, ".txt"))
                    End If
                End SyncLock
                ' The Excel copy is deleted in every path that saved it; the .txt stays only after
                ' success.
                System.IO.File.Delete(System.Configuration.ConfigurationManager.AppSettings("PathTemporal") & archivoExcel)
            End If
        Else
            resultado = "{ success:false, msg:'Extensión de archivo inválida. debe selecionar un archivo Excel.'}"
        End If
        Response.ContentType = "text/html"
        ' Line breaks are stripped so a multi-line error message cannot split the single-quoted
        ' msg string on the client.
        Response.Write(resultado.Replace(vbCr, "").Replace(vbLf, ""))
        Response.End()
    End Sub

    ''' <summary>
    ''' Links a CFD to a voucher after checking in order that the CFD's cfdUUID matches the
    ''' voucher's vouFactura and that the totals agree; updCFDVoucher runs only when both checks
    ''' pass.
    ''' </summary>
    Public Sub updateCFDVoucher()
        Dim resultado As String
        Dim cfdId As String
        Dim voucherId As String = Request.Params("prevVoucher")
        Dim numVoucher As String = Request.Params("voucher")
        cfdId = Request.Params("cfdId")
        Dim dtCFD As New DataTable()
        Dim dtVoucher As New DataTable()

        If Not DataAccess.selVoucher(numVoucher, dtVoucher) Then
            Funciones.escribirLog("Error en la aplicación: " & DataAccess._daError)
            resultado = "{ success:false, msg:'Ocurrió un Error en la aplicación al momento de realizar la actualización.'}"
        Else
            If Not DataAccess.selCfd(cfdId, dtCFD) Then
                Funciones.escribirLog("Error en la aplicación: " & DataAccess._daError)
                resultado = "{ success:false, msg:'Ocurrió un Error en la aplicación al momento de realizar la actualización.'}"
            Else
                ' Both lookups are expected to return at least one row, because Rows(0) is read
                ' without checking the count; the comparison is case-insensitive and ignores
                ' surrounding spaces.
                If Not Equals(dtCFD.Rows(0)("cfdUUID").ToUpper.Trim, dtVoucher.Rows(0)("vouFactura").ToString.ToUpper.Trim) Then
                    resultado = "{ success:false, msg:'Los utlimos 7 carácteres del UUID no coincide con la del voucher" _
                                & "<br>Numero de voucher seleccionado: " & numVoucher.Replace(" ", "") _
                                & ", Factura: " & dtVoucher.Rows(0)("vouFactura").ToString.ToUpper.Trim _
                                & "<br>Ultimos 7 caracteres del UUID cargado: " + dtCFD.Rows(0)("cfdUUID").ToUpper.Trim _
                                + "'}"
                Else
                    ' The CFD total is stored as text and parsed to Decimal before comparing with
                    ' vouMontoTotal, so "1160.00" and 1160 count as equal.
                    If Not Decimal.Parse(dtCFD.Rows(0)("cfdTotal").ToString.Trim) = dtVoucher.Rows(0)("vouMontoTotal") Then
                        resultado = "{ success:false, msg:'El monto total del comprobante no coincide con el monto del voucher" _
                                & "<br>Numero de voucher seleccionado: " & numVoucher _
                                & ", Monto del voucher: " & dtVoucher.Rows(0)("vouMontoTotal").ToString() _
                                & "<br>Monto total cargado: " & dtCFD.Rows(0)("cfdTotal").ToString.Trim _
                                & "'}"
                    Else
                        ' The new voucher number, the previous voucher id from prevVoucher and the
                        ' CFD id are passed together so the data layer can move the CFD from the
                        ' old voucher to the new one.
                        If DataAccess.updCFDVoucher(numVoucher, voucherId, cfdId) Then
                            resultado = "{ success:true, msg:'Voucher actualizado correctamente.'}"
                        Else
                            resultado = "{ success:false, msg:'Ocurrió un Error en la aplicación al momento de realizar la actualización.'}"
                            Funciones.escribirLog("Error en la aplicación al momento de actualiza la tabla. respuesta: " & resultado & " Detalles: " & DataAccess._daError)
                        End If
                    End If

                End If
            End If
        End If

        Response.ContentType = "text/html"
        ' As in uploadVoucherFile, line breaks are removed so the <br>-formatted messages stay on
        ' one line inside the literal.
        Response.Write(resultado.Replace(vbCr, "").Replace(vbLf, ""))
        Response.End()
    End Sub

#End Region


End Class
