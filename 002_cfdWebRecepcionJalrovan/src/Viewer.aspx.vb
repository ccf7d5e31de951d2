Imports System.Xml
Imports System.IO

Imports OfficeOpenXml
Imports System.Net.Mail
Imports Ionic.Zip
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared


Imports encrypt

''' <summary>
''' Serves invoice documents and reports picked by an encrypted "params" value. Page_Load decrypts
''' it, splits it into a type and an item, and hands the item to one handler per type. Each handler
''' clears and writes the Response itself. Most handlers build their working files under a per-user
''' folder taken from the "Descarga" app setting.
''' </summary>
Public Class Viewer
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Shared data access object used by the handlers. Each call returns True or False and fills
    ''' the DataTable passed to it. When a call fails, its _daError text is echoed to the client
    ''' with apostrophes removed.
    ''' </summary>
    Dim DataAccess As New DataAccess
    ''' <summary>
    ''' Only loadPdf uses this, to clean the coDetalle text before it is injected into the XML as an
    ''' attribute value.
    ''' </summary>
    Dim limpieza As New cleanXml.limpiezaXml

    ''' <summary>
    ''' Gatekeeper and dispatcher. No "usuario" in the session ends the request with the plain text
    ''' "Sesion expirada". An empty "usuario" transfers to AccessDenied. Any other value lets the
    ''' decrypted request through to a handler.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim type As String = String.Empty
        Dim params As String = String.Empty
        Dim item As String = String.Empty
        Dim start As New Start
        If Not (Session("usuario")) Is Nothing Then
            If (Session("usuario")).Equals(String.Empty) Then
                Server.Transfer("AccessDenied.aspx?usuario=Sin Usuario&pagina=MainPage.aspx", True)
            Else
                ' Request.Params searches the query string, form, cookies and server variables in
                ' turn. If "params" is absent, Trim is called on Nothing and throws, and nothing
                ' here catches it.
                params = Request.Params("params").Trim
                ' Restores '+' characters that arrive as '-', so the Base64 ciphertext is intact
                ' again before decryption.
                params = params.Replace("-", "+")
                ' The plaintext must have the form "type|item". For example, "pdf|123" gives type
                ' "pdf" and item "123". Text without a pipe makes Split("|")(1) throw
                ' IndexOutOfRangeException. The item keeps any further separators ("&", ",") that
                ' the chosen handler splits itself.
                params = encryption.Decrypt(params, "PASSPHRASE_PLACEHOLDER", "SALT_PLACEHOLDER", "SHA1", 2, "IV16_PLACEHOLDER", 256)
                type = params.Split("|")(0).Trim
                item = params.Split("|")(1).Trim

                ' A type matching no Case writes nothing extra here, and the page goes on with its
                ' normal rendering.
                Select Case type
                    Case "pdf"
                        loadPdf(item)

                    Case "logo"
                        loadLogo(item)

                    Case "xml"
                        loadXml(item)

                    Case "oc"
                        loadOcFile(item)

                    Case "val"
                        loadPdfVal(item)

                    Case "downloadPdf"
                        downloadPdf(item)

                    Case "downloadXml"
                        downloadXml(item)

                    Case "generarXLS"
                        generarXLS(item)

                    Case "generarXlsEP"
                        generarXlsEP(item)

                    Case "generarXLSImpuestos"
                        generarXlsImpuestos(item)

                    Case "generarXLSImpuestosCRP"
                        generarXlsImpuestosCRP(item)

                    Case "downloadDocs"
                        downloadDocs(item)
                End Select
            End If
        Else
            ' Response.End stops the request here, so none of the page markup follows the message.
            Response.ClearContent()
            Response.ClearHeaders()
            Response.ContentType = "text/html"
            Response.Write("Sesion expirada")
            Response.End()
        End If
    End Sub

    'Cargar Archivo PDf
    Sub loadPdf(ByVal id As String)
        ' Two strategies. First it asks getPdfFile for stored PDF bytes and sends them unchanged.
        ' If there is no row, or the stored value is exactly one byte, "blob" is set. getPdf then
        ' supplies the CFDI XML, chain text, version and logo, and the PDF is rendered through
        ' Crystal Reports.
        Dim exists As Boolean = False
        Dim xmlDoc As String = String.Empty
        Dim cadena As String = String.Empty
        Dim selloSat As String = String.Empty
        Dim version As String = String.Empty
        Dim bfLogo() As Byte = {}
        Dim ms As New MemoryStream
        Dim blob As Boolean = False

        Dim dt As New DataTable
        Dim btResult As Boolean
        Try
            btResult = DataAccess.getPdfFile(id, dt)
            If btResult Then
                If dt.Rows.Count > 0 Then
                    ' First column of the first row is cast to a byte array. A DBNull there throws
                    ' and ends in the Catch below, which writes the exception message.
                    Dim btData() As Byte = dt.Rows(0)(0)

                    ' A one-byte array marks "no stored PDF". Any longer array counts as a real
                    ' file. For example, a 1-byte value goes to rendering, while a 52,000-byte
                    ' value is streamed directly.
                    If btData.Length = 1 Then
                        blob = True
                    End If

                    If Not blob Then
                        ms.Write(btData, 0, btData.Length)
                        ' Stored-file path: blob stays False, so the rendering block below is
                        ' skipped and only these bytes are written.
                        Response.ContentType = "application/pdf"
                        Response.BinaryWrite(btData)
                    End If
                Else
                    blob = True
                End If

                ' Rendering path, reached either from the one-byte marker or from getPdfFile
                ' returning no row.
                If blob Then
                    btResult = DataAccess.getPdf(id, dt)
                    If btResult Then
                        If dt.Rows.Count > 0 Then
                            exists = True
                            xmlDoc = dt.Rows(0)("xmlDoc").ToString().Trim()
                            cadena = limpieza.limpiarAtributo(dt.Rows(0)("coDetalle").ToString().Trim())
                            ' Commas in the version become dots, so a stored "3,3" compares equal
                            ' to "3.3" in every version test below.
                            version = dt.Rows(0)("cfdVersion").ToString().Trim().Replace(",", ".")
                            ' A DBNull logo leaves bfLogo as the empty array from its declaration,
                            ' so the report still gets a Logo row, just with no image bytes.
                            If (dt.Rows(0)("fileLogotipo") Is DBNull.Value) Then
                            Else
                                bfLogo = dt.Rows(0)("fileLogotipo")
                            End If


                            ' sesatDetalle is read for 3.0 and 3.2, but only the 3.0 branch below
                            ' actually injects it.
                            If String.Equals(version, "3.0") Or String.Equals(version, "3.2") Then
                                selloSat = dt.Rows(0)("sesatDetalle").ToString().Trim()
                            End If

                            ' For 3.3 and 4.0 the signature attribute is searched as "Sello";
                            ' older versions use lowercase "sello". IndexOf here is
                            ' case-sensitive, so the wrong spelling would not match.
                            If version.Equals("3.3") Or version.Equals("4.0") Then
                                ' Tabs and line breaks are removed so the XML is one line before
                                ' the position-based inserts below, and before the addenda and
                                ' concept complements are stripped.
                                xmlDoc = xmlDoc.Replace(vbTab, "")
                                xmlDoc = xmlDoc.Replace(vbLf, "")
                                xmlDoc = xmlDoc.Replace(vbCr, "")
                                xmlDoc = Funciones.removeAddenda(xmlDoc)
                                xmlDoc = Funciones.removeComplementoConcepto(xmlDoc)
                                ' Inserts a cadena attribute just before the first "Sello".
                                ' IndexOf("Sello") - 1 is the space in front of it. For `<c
                                ' Sello="X"/>`, "Sello" is at 3, so the insert goes at 2 and gives
                                ' `<c cadena="..." Sello="X"/>`. Quotes in cadena become &quot; so
                                ' the attribute stays well formed. If "Sello" is absent,
                                ' Insert(-2) throws and the Catch reports it.
                                xmlDoc = xmlDoc.Insert(xmlDoc.IndexOf("Sello") - 1, " cadena=""" + cadena.Replace("""", "&quot;") + """")
                            Else
                                xmlDoc = xmlDoc.Replace(vbTab, "")
                                xmlDoc = xmlDoc.Replace(vbLf, "")
                                xmlDoc = xmlDoc.Replace(vbCr, "")
                                xmlDoc = Funciones.removeAddenda(xmlDoc)
                                xmlDoc = Funciones.removeComplementoConcepto(xmlDoc)
                                xmlDoc = xmlDoc.Insert(xmlDoc.IndexOf("sello") - 1, " cadena=""" + cadena.Replace("""", "&quot;") + """")
                                If version.Equals("3.0") Then
                                    ' Second insert, before the same "sello" after the cadena
                                    ' insert has shifted it. selloSat therefore lands between
                                    ' cadena and sello: `<c cadena=".." selloSat=".." sello=...`.
                                    xmlDoc = xmlDoc.Insert(xmlDoc.IndexOf("sello") - 1, " selloSat=""" + selloSat + """")
                                End If
                            End If
                        Else
                            ' exists stays False here, so the text branch below writes its own
                            ' not-found message. This xmlDoc value is never sent.
                            xmlDoc = "No se encontro el documento"
                        End If
                    Else
                        ' On a data access failure exists is also False. The client then receives
                        ' the generic not-found text rather than this _daError value.
                        xmlDoc = DataAccess._daError.Replace("'", "")
                    End If

                    If exists Then
                        Dim ds As New DataSet
                        Dim reportDocument As New ReportDocument

                        Dim xmlRead As XmlReader = XmlReader.Create(New StringReader(xmlDoc))

                        ' Picks the report template by version. 3.0, 3.2 and 3.3 use the "RptCfdi"
                        ' path. Every other value, including 4.0, uses "RptCfd".
                        If String.Equals(version, "3.0") Or String.Equals(version, "3.2") Or String.Equals(version, "3.3") Then
                            reportDocument.Load(System.Configuration.ConfigurationManager.AppSettings("RptCfdi"))
                        Else
                            reportDocument.Load(System.Configuration.ConfigurationManager.AppSettings("RptCfd"))
                        End If

                        ' DataSet.ReadXml infers tables from the flattened XML, one per repeating
                        ' element. These tables, plus the Logo table built next, are what the
                        ' report receives.
                        ds.ReadXml(xmlRead)

                        ' Builds a one-row "Logo" table with a byte-array column "logotipo" and a
                        ' string column "comprobante_id". This gives the report the issuer logo
                        ' beside the comprobante data.
                        Dim dt3 As New DataTable
                        Dim columns As DataColumnCollection = dt3.Columns
                        Dim idColumn As New DataColumn
                        Dim cadenaColumn As New DataColumn

                        Dim dr As DataRow = dt3.NewRow()

                        With cadenaColumn
                            .DataType = System.Type.GetType("System.Byte[]")
                            .ColumnName = "logotipo"
                        End With
                        columns.Add(cadenaColumn)

                        With idColumn
                            .DataType = System.Type.GetType("System.String")
                            .ColumnName = "comprobante_id"
                        End With
                        columns.Add(idColumn)

                        dr("logotipo") = bfLogo

                        dt3.Rows.Add(dr)
                        dt3.TableName = "Logo"
                        ds.Tables.Add(dt3)

                        ' Sets the row values again through the DataSet. The integer 0 is stored
                        ' as the string "0" because the column type is String.
                        ds.Tables("Logo").Rows(0).Item("comprobante_id") = 0
                        ds.Tables("Logo").Rows(0).Item("logotipo") = bfLogo

                        reportDocument.SetDataSource(ds)

                        ' The cast to MemoryStream works only if ExportToStream returns that type.
                        ' Otherwise an InvalidCastException goes to the Catch. The report is
                        ' closed and disposed right after export.
                        ms = CType(reportDocument.ExportToStream(ExportFormatType.PortableDocFormat), System.IO.MemoryStream)
                        reportDocument.Close()
                        reportDocument.Dispose()

                        ' Clearing content and headers drops anything written earlier in the
                        ' request, so the client gets only the PDF bytes.
                        Response.ClearContent()
                        Response.ClearHeaders()
                        Response.ContentType = "application/pdf"
                        Response.BinaryWrite(ms.ToArray())
                        Response.Flush()
                        Response.Close()
                    Else
                        Response.ClearContent()
                        Response.ClearHeaders()
                        Response.ContentType = "text/html"
                        Response.Write("No se encontro el documento")
                        Response.Flush()
                        Response.Close()
                    End If

                End If
            End If
        Catch ex As Exception
            ' Any failure, from data access, XML parsing or report export, ends up as the
            ' exception message in HTML with apostrophes removed.
            Response.ClearContent()
            Response.ClearHeaders()
            Response.ContentType = "text/html"
            Response.Write(ex.Message.Replace("'", ""))
            Response.Flush()
            Response.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Serves an attached PDF from getOcFile, with the same one-byte "not stored" marker as
    ''' loadPdf. There is no rendering fallback: a missing file only produces a plain-text message.
    ''' A False result from getOcFile writes nothing.
    ''' </summary>
    Sub loadOcFile(ByVal id As String)
        Dim exists As Boolean = False
        Dim xmlDoc As String = String.Empty
        Dim cadena As String = String.Empty
        Dim selloSat As String = String.Empty
        Dim version As String = String.Empty

        Dim ms As New MemoryStream
        Dim blob As Boolean = False

        Dim dt As New DataTable
        Try
            If DataAccess.getOcFile(id, dt) Then
                If dt.Rows.Count > 0 Then
                    Dim btData() As Byte = dt.Rows(0)(0)

                    If btData.Length = 1 Then
                        blob = True
                    End If

                    If Not blob Then
                        ms.Write(btData, 0, btData.Length)
                        ' Content-Length is the exact byte count. CompleteRequest then skips the
                        ' remaining pipeline events without the thread abort that Response.End
                        ' raises.
                        Response.AddHeader("Content-Length", CStr(btData.Length))
                        Response.ContentType = "application/pdf; charset=utf-8"
                        Response.BinaryWrite(btData)
                        Context.ApplicationInstance.CompleteRequest()
                    End If
                Else
                    blob = True
                End If

                ' Reached when the row is missing or holds the one-byte marker.
                If blob Then
                    Response.ClearContent()
                    Response.ClearHeaders()
                    Response.ContentType = "text/plain"
                    Response.Write("El Archivo PDF  Anexo no ha sido Almacenado en la Aplicacion")
                    Response.Flush()
                    Response.Close()
                End If

            End If
            blob = False
        Catch ex As Exception
            Response.ClearContent()
            Response.ClearHeaders()
            Response.ContentType = "text/plain"
            Response.Write(ex.Message.Replace("'", ""))
            Response.Flush()
            Response.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Renders the validation PDF from XML returned by getXmlVal, using the "RptMail" report. When
    ''' there is no row yet, setXmlVal is called. A first cell of "0" leads to insXmlVal storing the
    ''' returned cfdid and xmlValidacion, after which getXmlVal is tried once more.
    ''' </summary>
    Sub loadPdfVal(ByVal id As String)
        Dim ms As New MemoryStream
        Dim dt As New DataTable
        Dim btResult As Boolean

        Dim ds As New DataSet
        Dim reportDocument As New ReportDocument

        Dim bfLogo() As Byte = {}

        Try
            btResult = DataAccess.getXmlVal(id, dt)
            If btResult Then
                If dt.Rows.Count > 0 Then

                    If (dt.Rows(0)("fileLogotipo") Is DBNull.Value) Then
                    Else
                        bfLogo = dt.Rows(0)("fileLogotipo")
                    End If


                    ' The first column of the first row holds the validation XML text, which
                    ' ReadXml turns into the report's tables.
                    Dim xmlRead As XmlReader = XmlReader.Create(New StringReader(dt.Rows(0)(0).ToString))
                    reportDocument.Load(System.Configuration.ConfigurationManager.AppSettings("RptMail"))
                    ds.ReadXml(xmlRead)

                    Dim columns As DataColumnCollection = dt.Columns
                    Dim cadenaColumn As New DataColumn
                    Dim dr As DataRow = dt.NewRow()
                    With cadenaColumn
                        .DataType = System.Type.GetType("System.Byte[]")
                        .ColumnName = "logotipo"
                    End With
                    columns.Add(cadenaColumn)
                    dr("logotipo") = bfLogo
                    dt.Rows.Add(dr)
                    ' Renaming to "Logo" before adding the table to the DataSet is what lets
                    ' ds.Tables("Logo") find it on the next lines.
                    dt.TableName = "Logo"

                    ds.Tables.Add(dt)
                    ds.Tables("Logo").Rows(0).Item("logotipo") = bfLogo


                    reportDocument.SetDataSource(ds)
                    ms = CType(reportDocument.ExportToStream(ExportFormatType.PortableDocFormat), System.IO.MemoryStream)
                    reportDocument.Close()
                    reportDocument.Dispose()
                    ds.Dispose()

                    Response.ContentType = "application/pdf"
                    Response.BinaryWrite(ms.ToArray())
                Else
                    ' Fallback when getXmlVal found nothing. Each failure along this chain
                    ' (setXmlVal False, a first cell other than "0", insXmlVal False) writes the
                    ' same "not stored" message.
                    If DataAccess.setXmlVal(id, dt) Then
                        ' Only the exact text "0" in the first cell of setXmlVal's result leads to
                        ' the insert. Any other value counts as failure.
                        If dt.Rows(0)(0).ToString = "0" Then
                            If DataAccess.insXmlVal(dt.Rows(0)("cfdid").ToString, dt.Rows(0)("xmlValidacion").ToString) Then
                                ' Second lookup after the insert. If it returns False or still no
                                ' row, neither a PDF nor a message is written.
                                If DataAccess.getXmlVal(id, dt) Then
                                    If dt.Rows.Count > 0 Then

                                        If (dt.Rows(0)("fileLogotipo") Is DBNull.Value) Then
                                        Else
                                            bfLogo = dt.Rows(0)("fileLogotipo")
                                        End If


                                        Dim xmlRead As XmlReader = XmlReader.Create(New StringReader(dt.Rows(0)(0).ToString))
                                        reportDocument.Load(System.Configuration.ConfigurationManager.AppSettings("RptMail"))
                                        ds.ReadXml(xmlRead)

                                        Dim columns As DataColumnCollection = dt.Columns
                                        Dim cadenaColumn As New DataColumn
                                        Dim dr As DataRow = dt.NewRow()
                                        With cadenaColumn
                                            .DataType = System.Type.GetType("System.Byte[]")
                                            .ColumnName = "logotipo"
                                        End With
                                        columns.Add(cadenaColumn)
                                        dr("logotipo") = bfLogo
                                        dt.Rows.Add(dr)
                                        dt.TableName = "Logo"

                                        ds.Tables.Add(dt)
                                        ds.Tables("Logo").Rows(0).Item("logotipo") = bfLogo


                                        reportDocument.SetDataSource(ds)
                                        ms = CType(reportDocument.ExportToStream(ExportFormatType.PortableDocFormat), System.IO.MemoryStream)
                                        reportDocument.Close()
                                        reportDocument.Dispose()
                                        ds.Dispose()

                                        Response.ContentType = "application/pdf"
                                        Response.BinaryWrite(ms.ToArray())
                                    End If
                                End If
                            Else
                                Response.ClearContent()
                                Response.ClearHeaders()
                                Response.ContentType = "text/plain"
                                Response.Write("El Archivo PDF de la Validacion no se Almaceno en la Aplicacion")
                                Response.Flush()
                                Response.Close()
                            End If
                        Else
                            Response.ClearContent()
                            Response.ClearHeaders()
                            Response.ContentType = "text/plain"
                            Response.Write("El Archivo PDF de la Validacion no se Almaceno en la Aplicacion")
                            Response.Flush()
                            Response.Close()
                        End If
                    Else
                        Response.ClearContent()
                        Response.ClearHeaders()
                        Response.ContentType = "text/plain"
                        Response.Write("El Archivo PDF de la Validacion no se Almaceno en la Aplicacion")
                        Response.Flush()
                        Response.Close()
                    End If
                End If
            End If
        Catch ex As Exception
            Response.ClearContent()
            Response.ClearHeaders()
            Response.ContentType = "text/plain"
            Response.Write(ex.Message.Replace("'", ""))
            Response.Flush()
            Response.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Returns a document's raw XML as text/xml. A missing row gives a text/html not-found message.
    ''' A data access failure gives the _daError text. Nothing here catches exceptions.
    ''' </summary>
    Sub loadXml(ByVal id As String)
        Dim exists As Boolean = False
        Dim xmlDoc As String = String.Empty
        Dim dt As New DataTable
        If DataAccess.getXml(id, dt) Then
            If dt.Rows.Count > 0 Then
                exists = True
                xmlDoc = dt.Rows(0)("xmlDoc").ToString.Trim
                ' An attribute named xmlns:schemaLocation would be read as a namespace declaration
                ' for a prefix "schemaLocation". Renaming it to xsi:schemaLocation restores the
                ' usual schema-location attribute.
                xmlDoc = xmlDoc.Replace("xmlns:schemaLocation=", "xsi:schemaLocation=")
            Else
                xmlDoc = "No se encontro el documento"
            End If
        Else
            xmlDoc = DataAccess._daError.Replace("'", "")
        End If

        Response.ClearContent()
        Response.ClearHeaders()
        If exists Then
            Response.ContentType = "text/xml"
        Else
            Response.ContentType = "text/html"
        End If
        Response.Write(xmlDoc)
        ' Response.End ends the request at this point in every case, so no page markup is appended
        ' to the XML.
        Response.End()
    End Sub

    ''' <summary>
    ''' Batch PDF download. items is a list of ids separated by "&amp;". For each id it writes the
    ''' stored PDF, plus an optional extra PDF, into the user's folder, or renders one through
    ''' Crystal Reports when the stored value is the one-byte marker. It then zips every produced
    ''' file into Pdf.zip, deletes the loose files and streams the zip.
    ''' </summary>
    Sub downloadPdf(ByVal items As String)
        Dim pdfExtra1() As Byte = Nothing
        Dim start As New Start
        Dim DescargaPDF As String = String.Empty
        Dim folderPdf As String = String.Empty
        Dim pdf As String = String.Empty
        Dim Pdf_extra1 As String = String.Empty
        Dim Pdf_extra2 As String = String.Empty
        Dim blob As Boolean = False


        Dim btTemp() As Byte


        Dim xmlDoc As String = String.Empty
        Dim cadena As String = String.Empty
        Dim selloSat As String = String.Empty
        Dim rfc As String = String.Empty


        Dim serie As String = String.Empty
        Dim folio As String = String.Empty
        Dim version As String = String.Empty
        Dim UUID As String = String.Empty

        Dim dt2 As New DataTable

        DescargaPDF = System.Configuration.ConfigurationManager.AppSettings("Descarga") + Session("usuario") + "\Pdf.zip"
        folderPdf = System.Configuration.ConfigurationManager.AppSettings("Descarga") + Session("usuario") + "\"

        Try

            ' Recomputes both paths from start.Session("usuario"), replacing the values built from
            ' the page session just above.
            DescargaPDF = System.Configuration.ConfigurationManager.AppSettings("Descarga") + start.Session("usuario") + "\Pdf.zip"
            folderPdf = System.Configuration.ConfigurationManager.AppSettings("Descarga") + start.Session("usuario") + "\"

            ' Upper bounds (n-1, n+1) give n rows by n+2 columns, but only columns 0 to 2 are
            ' read. Column 0 is the main PDF, column 1 the first extra PDF and column 2 the
            ' second. For one id the array is 1 by 3, exactly those slots.
            Dim pdfs(items.Split("&").Length - 1, items.Split("&").Length + 1) As String
            For i As Integer = 0 To items.Split("&").Length - 1
                ' Per-id reset, so an extra PDF or marker from the previous id is never carried
                ' into the next.
                blob = False
                pdfExtra1 = Nothing
                Pdf_extra1 = String.Empty
                If DataAccess.getPdfFile(items.Split("&")(i), dt2) Then
                    If dt2.Rows.Count > 0 Then
                        btTemp = dt2.Rows(0)(0)
                        ' Column 1 is an optional extra PDF. DBNull.ToString gives "", so a null
                        ' value is skipped. A non-empty value is cast to a byte array.
                        If Not String.IsNullOrEmpty(dt2.Rows(0)(1).ToString) Then
                            pdfExtra1 = dt2.Rows(0)(1)
                        End If
                        ' Same one-byte "not stored" marker as loadPdf. A marked or missing row
                        ' goes to the rendering block below.
                        If btTemp.Length = 1 Then
                            blob = True
                        End If

                        If Not blob Then
                            rfc = dt2.Rows(0)("cfdEmisorRfc").ToString().Trim()
                            serie = dt2.Rows(0)("cfdSerie").ToString().Trim()
                            folio = dt2.Rows(0)("cfdFolio").ToString().Trim()
                            version = dt2.Rows(0)("cfdVersion").ToString().Trim()
                            UUID = dt2.Rows(0)("cfdUUID").ToString().Trim()

                            If Not IO.Directory.Exists(folderPdf) Then
                                IO.Directory.CreateDirectory(folderPdf)
                            End If

                            ' File name is the first eight UUID characters, then "_", the folio
                            ' and ".pdf". For example, UUID "1A2B3C4D-..." with folio "77" gives
                            ' "1A2B3C4D_77.pdf". Two documents sharing that prefix and folio get
                            ' the same path, and the later write replaces the earlier file.
                            pdf = folderPdf + Mid(UUID, 1, 8) + "_" + folio + ".pdf"
                            File.WriteAllBytes(pdf, btTemp)
                            If Not pdfExtra1 Is Nothing Then
                                Pdf_extra1 = folderPdf + Mid(UUID, 1, 8) + "_" + folio + "_pdfExtra1.pdf"
                                File.WriteAllBytes(Pdf_extra1, pdfExtra1)
                            End If

                            pdfs(i, 0) = pdf
                            If Not String.IsNullOrEmpty(Pdf_extra1) Then
                                pdfs(i, 1) = Pdf_extra1
                            End If
                            If Not String.IsNullOrEmpty(Pdf_extra2) Then
                                pdfs(i, 2) = Pdf_extra2
                            End If

                        End If
                    Else
                        blob = True
                    End If
                Else
                    ' A False result from getPdfFile for any id stops the whole batch. The client
                    ' gets the _daError text instead of a zip.
                    Response.ClearContent()
                    Response.ClearHeaders()
                    Response.ContentType = "text/html"
                    Response.Write(DataAccess._daError.Replace("'", ""))
                    Response.Flush()
                    Response.Close()
                    Exit Sub
                End If

                If blob Then
                    ' Rendering fallback, with the same attribute injection as loadPdf. Here the
                    ' version is not comma-normalised and cadena is cleaned with
                    ' Funciones.limpiarAtributo. If getPdf fails or finds no row, slot (i, 0)
                    ' stays Nothing and that id is simply left out of the zip.
                    If DataAccess.getPdf(items.Split("&")(i), dt2) Then
                        If dt2.Rows.Count > 0 Then
                            rfc = dt2.Rows(0)("cfdEmisorRfc").ToString().Trim()
                            serie = dt2.Rows(0)("cfdSerie").ToString().Trim()
                            folio = dt2.Rows(0)("cfdFolio").ToString().Trim()
                            xmlDoc = dt2.Rows(0)("xmlDoc").ToString().Trim()
                            cadena = Funciones.limpiarAtributo(dt2.Rows(0)("coDetalle").ToString().Trim())
                            version = dt2.Rows(0)("cfdVersion").ToString().Trim()
                            UUID = dt2.Rows(0)("cfdUUID").ToString().Trim()

                            ' selloSat is read for 3.0, 3.2 and 3.3, but only the 3.0 branch below
                            ' inserts it.
                            If version.Equals("3.0") Or version.Equals("3.2") Or version.Equals("3.3") Then
                                selloSat = dt2.Rows(0)("sesatDetalle").ToString().Trim()
                            End If

                            xmlDoc = xmlDoc.Replace(vbTab, "")
                            xmlDoc = xmlDoc.Replace(vbLf, "")
                            xmlDoc = xmlDoc.Replace(vbCr, "")
                            xmlDoc = Funciones.removeAddenda(xmlDoc)
                            xmlDoc = Funciones.removeComplementoConcepto(xmlDoc)
                            ' Same case rule as loadPdf: "Sello" for 3.3 and 4.0, "sello"
                            ' otherwise. A missing match makes Insert throw, which the outer Catch
                            ' reports for the whole batch.
                            If version.Equals("3.3") Or version.Equals("4.0") Then
                                xmlDoc = xmlDoc.Insert(xmlDoc.IndexOf("Sello") - 1, " cadena=""" + cadena.Replace("""", "&quot;") + """")
                            Else
                                xmlDoc = xmlDoc.Insert(xmlDoc.IndexOf("sello") - 1, " cadena=""" + cadena.Replace("""", "&quot;") + """")
                                If version.Equals("3.0") Then
                                    xmlDoc = xmlDoc.Insert(xmlDoc.IndexOf("sello") - 1, " selloSat=""" + selloSat + """")
                                End If
                            End If

                            If Not System.IO.Directory.Exists(folderPdf) Then
                                System.IO.Directory.CreateDirectory(folderPdf)
                            End If
                            pdf = folderPdf + Mid(UUID, 1, 8) + "_" + folio + ".pdf"
                            Dim ds As New DataSet
                            Dim reportDocument As New ReportDocument

                            Try
                                Dim xmlRead As XmlReader = XmlReader.Create(New StringReader(xmlDoc))
                                ' Same template choice as loadPdf: RptCfdi for 3.0, 3.2 and 3.3,
                                ' RptCfd for everything else.
                                If version.Equals("3.0") Or version.Equals("3.2") Or version.Equals("3.3") Then
                                    reportDocument.Load(System.Configuration.ConfigurationManager.AppSettings("RptCfdi"))
                                Else
                                    reportDocument.Load(System.Configuration.ConfigurationManager.AppSettings("RptCfd"))
                                End If
                                ds.ReadXml(xmlRead)
                                Dim dtLogo As New DataTable("Logo")
                                dtLogo.Columns.Add("logotipo", GetType(Byte()))
                                dtLogo.Columns.Add("comprobante_id", GetType(String))
                                ' One Logo row. A DBNull logo becomes an empty byte array, and
                                ' comprobante_id is "0".
                                dtLogo.Rows.Add(If(IsDBNull(dt2.Rows(0)("fileLogotipo")), New Byte() {}, dt2.Rows(0)("fileLogotipo")), "0")
                                ds.Tables.Add(dtLogo)

                                reportDocument.SetDataSource(ds)
                                ' Exports directly to the target path. The Finally closes and
                                ' disposes the report even when export throws, and the exception
                                ' then reaches the outer Catch.
                                reportDocument.ExportToDisk(ExportFormatType.PortableDocFormat, pdf)
                                pdfs(i, 0) = pdf

                            Finally
                                reportDocument.Close()
                                reportDocument.Dispose()
                            End Try
                        End If
                    End If
                End If
            Next

            ' Removes the previous Pdf.zip for this user before a new archive is built at the same
            ' path.
            If System.IO.File.Exists(DescargaPDF) Then
                System.IO.File.Delete(DescargaPDF)
            End If

            Using zip As Ionic.Zip.ZipFile = New Ionic.Zip.ZipFile(DescargaPDF)
                For i As Integer = 0 To items.Split("&").Length - 1
                    ' In VB, comparing a String with Nothing using = is True for both Nothing and
                    ' "". Empty slots, including column 2 which nothing here fills, are therefore
                    ' skipped.
                    If Not pdfs(i, 0) = Nothing Then
                        zip.AddFile(pdfs(i, 0), "")
                    End If
                    If Not pdfs(i, 1) = Nothing Then
                        zip.AddFile(pdfs(i, 1), "")
                    End If
                    If Not pdfs(i, 2) = Nothing Then
                        zip.AddFile(pdfs(i, 2), "")
                    End If
                Next
                ' Add the file to the Zip archive's root folder.

                zip.Save()
            End Using

            ' The loose PDFs are deleted only after zip.Save has read them. Pdf.zip itself stays
            ' on disk until the next download replaces it.
            For i As Integer = 0 To items.Split("&").Length - 1
                If Not pdfs(i, 0) = Nothing Then
                    If System.IO.File.Exists(pdfs(i, 0)) Then
                        System.IO.File.Delete(pdfs(i, 0))
                    End If
                End If
                If Not pdfs(i, 1) = Nothing Then
                    If System.IO.File.Exists(pdfs(i, 1)) Then
                        System.IO.File.Delete(pdfs(i, 1))
                    End If
                End If
                If Not pdfs(i, 2) = Nothing Then
                    If System.IO.File.Exists(pdfs(i, 2)) Then
                        System.IO.File.Delete(pdfs(i, 2))
                    End If
                End If
            Next

            Response.ClearContent()
            Response.ClearHeaders()
            Response.ContentType = "application/zip"
            Response.AddHeader("Content-disposition", "attachment; filename=PDF.zip")
            ' TransmitFile sends the zip from disk without loading it into memory. CompleteRequest
            ' then skips the remaining pipeline events.
            Response.TransmitFile(DescargaPDF)
            Response.Flush()
            Context.ApplicationInstance.CompleteRequest()
        Catch ex As Exception
            ' The Catch does not clear earlier output. It sets text/html and writes the message
            ' without apostrophes.
            Response.ContentType = "text/html"
            Response.Write(ex.Message.Replace("'", ""))
            Response.End()
        End Try
    End Sub

    ''' <summary>
    ''' Batch XML download. Each "&amp;"-separated id is looked up with getXml, written as a UTF-8
    ''' file named after the issuer RFC and the id, collected into Xml.zip, and the loose files are
    ''' then deleted.
    ''' </summary>
    Sub downloadXml(ByVal items As String)
        Dim start As New Start
        Dim DescargaXML As String = String.Empty
        Dim folderXML As String = String.Empty
        Dim xml As String = String.Empty

        DescargaXML = System.Configuration.ConfigurationManager.AppSettings("Descarga") + Session("usuario") + "\Xml.zip"
        folderXML = System.Configuration.ConfigurationManager.AppSettings("Descarga") + Session("usuario") + "\"


        Try
            Dim Rfc As String = String.Empty
            Dim Serie As String = String.Empty
            Dim Folio As String = String.Empty
            Dim xmlDoc As String = String.Empty
            Dim dt As New DataTable
            ' One slot per id. Ids whose lookup fails or returns no row leave their slot Nothing
            ' and are skipped when zipping. Unlike downloadPdf, a failure does not stop the batch.
            Dim archivos(items.Split("&").Length - 1) As String
            For i As Integer = 0 To items.Split("&").Length - 1

                If DataAccess.getXml(items.Split("&")(i), dt) Then
                    If dt.Rows.Count > 0 Then
                        Rfc = dt.Rows(0)("cfdEmisorRfc").ToString().Trim()
                        Serie = dt.Rows(0)("cfdSerie").ToString().Trim()
                        Folio = dt.Rows(0)("cfdFolio").ToString().Trim()
                        xmlDoc = dt.Rows(0)("xmlDoc").ToString().Trim()

                        If Not System.IO.Directory.Exists(folderXML) Then
                            System.IO.Directory.CreateDirectory(folderXML)
                        End If

                        ' Both the RFC and the id are trimmed. For example, RFC "ABC123" and id "
                        ' 42" give "ABC123_42.xml" in the user's folder.
                        xml = folderXML + Rfc + "_" + items.Split("&")(i).ToString.Trim + ".xml"

                        ' StreamWriter with Encoding.UTF8 writes a byte-order mark before the XML
                        ' text. False means an existing file of the same name is overwritten.
                        Dim sw As New StreamWriter(xml, False, System.Text.Encoding.UTF8)
                        sw.Write(xmlDoc)
                        sw.Flush()
                        sw.Close()

                        archivos(i) = xml
                    End If
                End If
            Next

            If System.IO.File.Exists(DescargaXML) Then
                System.IO.File.Delete(DescargaXML)
            End If

            Using zip As Ionic.Zip.ZipFile = New Ionic.Zip.ZipFile(DescargaXML)
                For i As Integer = 0 To archivos.Length - 1
                    ' Same String = Nothing rule as downloadPdf: Nothing and "" slots are both
                    ' skipped.
                    If Not archivos(i) = Nothing Then
                        zip.AddFile(archivos(i), "")
                    End If
                Next
                zip.Save()
            End Using

            ' Loose XML files are removed once the archive is saved. Xml.zip stays until the next
            ' request replaces it.
            For i As Integer = 0 To archivos.Length - 1
                If Not archivos(i) = Nothing Then
                    If System.IO.File.Exists(archivos(i)) Then
                        System.IO.File.Delete(archivos(i))
                    End If
                End If
            Next

            Response.ClearContent()
            Response.ClearHeaders()
            Response.ContentType = "application/zip"
            Response.AddHeader("Content-disposition", "attachment; filename=XML.zip")
            Response.TransmitFile(DescargaXML)
            Response.Flush()
            Context.ApplicationInstance.CompleteRequest()

        Catch ex As Exception
            Response.ContentType = "text/html"
            Response.Write(ex.Message.Replace("'", ""))
            Response.End()
        End Try
    End Sub

    ''' <summary>
    ''' Invoice list as an .xls file. getFacturas results are cleaned, placed on a copy of the
    ''' "Format Sheet" from the reporteComprobantes.xls template through AddReportWorksheet, and
    ''' streamed as an attachment.
    ''' </summary>
    Sub generarXLS(ByVal items As String)

        Dim comprobante As String = String.Empty
        Dim xmlDoc As String = String.Empty
        Dim usuHolding As String = String.Empty
        Dim Descarga As String = String.Empty
        Dim folderPdf As String = String.Empty
        Dim start As New Start

        Descarga = System.Configuration.ConfigurationManager.AppSettings("Descarga") + Session("usuario") + "\XLS.zip"
        folderPdf = System.Configuration.ConfigurationManager.AppSettings("Descarga") + Session("usuario") + "\"
        Try

            Dim dt As New DataTable
            ' items is comma-separated with at least ten fields. In order: start day, start month,
            ' fecInicial, fecFinal, status, filter, search text, search type, tipo and row. Fewer
            ' fields throw IndexOutOfRange into the Catch. A comma inside the search text shifts
            ' every later field.
            Dim fecInicial As String = items.Split(",")(2)
            Dim fecFinal As String = items.Split(",")(3)
            Dim estatusReport As String = items.Split(",")(4)
            Dim filtroReport As String = items.Split(",")(5)
            ' Slashes are removed because these two values form the worksheet and file names, and
            ' Excel rejects '/' in sheet names. For example, "01/02" becomes "0102".
            Dim diaInicial As String = items.Split(",")(0).ToString().Trim().Replace("/", "")
            Dim mesInicial As String = items.Split(",")(1).ToString().Trim().Replace("/", "")
            Dim buscar As String = items.Split(",")(6)
            Dim tipoBuscar As String = items.Split(",")(7)
            ' Sorting is fixed to SERIE ascending, whatever the caller sends.
            Dim columnas As String = "SERIE"
            Dim orden As String = "ASC"
            Dim tipo As String = items.Split(",")(8)
            Dim row As String = items.Split(",")(9)
            ' The session values usrRfc, usrRfc2, usrAdmin, usuario and usrAceptar are passed with
            ' the filters and set the scope of the invoices returned.
            If DataAccess.getFacturas(fecInicial, fecFinal, estatusReport, filtroReport, diaInicial, mesInicial, columnas, orden, buscar, tipoBuscar, Session("usrRfc"), Session("usrRfc2"), Session("usrAdmin"), Session("usuario"), Session("usrAceptar"), row, dt) Then


                If dt.Rows.Count > 0 Then
                    For i As Integer = 0 To dt.Rows.Count - 1 Step 1
                        ' Each "<br>" in ADVERTENCIA becomes a space so spreadsheet cells show
                        ' plain text. The result must contain an ADVERTENCIA column.
                        dt.Rows(i)("ADVERTENCIA") = dt.Rows(i)("ADVERTENCIA").ToString().Replace("<br>", " ")
                    Next

                End If
                ' Columns.Remove throws ArgumentException when ESTATUSID is missing, so the query
                ' must return that column. AcceptChanges then clears the modified state left by
                ' the loop above.
                dt.Columns.Remove("ESTATUSID")
                dt.AcceptChanges()
                ' Template and report workbook are opened in one workbook set, so the template
                ' sheet can be copied into the report.
                Dim workbookSet As SpreadsheetGear.IWorkbookSet = SpreadsheetGear.Factory.GetWorkbookSet()

                Dim tmpltPath As String = Server.MapPath("../rpt/reporteComprobantes.xls")

                Dim templateWorkbook As SpreadsheetGear.IWorkbook = workbookSet.Workbooks.Open(tmpltPath)

                Dim templateWorkHoja As SpreadsheetGear.IWorksheet = templateWorkbook.Worksheets("Format Sheet")
                ' The table name becomes the sheet name. For example, "0102" and "0302" give sheet
                ' "0102_0302", which the formatting lines below look up again.
                dt.TableName = diaInicial & "_" & mesInicial

                ' Workbooks.Add creates a workbook with a default "Sheet1". It is deleted only
                ' after the report sheet exists, because a workbook must always keep at least one
                ' sheet.
                Dim reportWorkbook As SpreadsheetGear.IWorkbook = workbookSet.Workbooks.Add()
                AddReportWorksheet(reportWorkbook, templateWorkHoja, dt)
                ' The "##########" format shows column C as whole digits, without decimals or
                ' scientific notation. AutoFit then widens the column to fit.
                reportWorkbook.Worksheets(diaInicial + "_" + mesInicial).Cells("C:C").EntireColumn.NumberFormat = "##########"
                reportWorkbook.Worksheets(diaInicial + "_" + mesInicial).Cells("C:C").EntireColumn.AutoFit()

                reportWorkbook.Worksheets("Sheet1").Delete()

                Response.Clear()
                Response.ContentType = "application/vnd.ms-excel"
                Response.AddHeader("Content-Disposition", "attachment; filename=ReporteComprobantes_" + diaInicial + "_" + mesInicial + ".xls")
                ' Excel8 is the binary 97-2003 format, matching the .xls extension in the header.
                ' The workbook is saved straight into the response stream.
                reportWorkbook.SaveToStream(Response.OutputStream, SpreadsheetGear.FileFormat.Excel8)
                Response.Flush()
                Context.ApplicationInstance.CompleteRequest()
            Else
                Response.ClearContent()
                Response.ClearHeaders()
                Response.ContentType = "text/html"
                Response.Write("No se encontro Informacion en el Periodo Indicado.Favor de Verificar")
                Response.Flush()
                Context.ApplicationInstance.CompleteRequest()
            End If
        Catch ex As Exception
            Response.ContentType = "text/html"
            ' Here the whole exception, including its stack trace, is written rather than only the
            ' message.
            Response.Write(ex.ToString().Replace("'", ""))
            Response.End()
        End Try
    End Sub

    Private Sub AddReportWorksheet(ByRef reportWorkbook As SpreadsheetGear.IWorkbook, ByVal templateWorksheet As SpreadsheetGear.IWorksheet, ByVal dataTable As DataTable)
        ' Copy the template worksheet and add it to the report workbook.

        Dim thirdSheet As SpreadsheetGear.IWorksheet = reportWorkbook.Worksheets(reportWorkbook.Worksheets.Count - 1) 'The last worksheet
        ' Copies the template sheet after whatever sheet is currently last, so formatting comes
        ' from the template and each new report sheet follows the existing ones.
        Dim reportWorksheet As SpreadsheetGear.IWorksheet = templateWorksheet.CopyAfter(thirdSheet)
        ' The DataTable's name becomes the sheet name. That is why generarXLS sets TableName
        ' before calling this.
        reportWorksheet.Name = dataTable.TableName

        ' Populate the report worksheet with data.
        Dim reportRange As SpreadsheetGear.IRange = reportWorksheet.Cells(0, 0, 2, 0)
        ' Data is written from A1, the top of the range A1:A3 given as zero-based rows 0 to 2 in
        ' column 0. The InsertCells flag inserts cells to make room for the data instead of
        ' overwriting the template below it.
        reportRange.CopyFromDataTable(dataTable, SpreadsheetGear.Data.SetDataFlags.InsertCells)
        reportWorksheet.UsedRange.Columns.AutoFit()
    End Sub

    ''' <summary>
    ''' Sends one of three layout files from ../images as an attachment. Id "1" gives Layout.xml,
    ''' "2" gives Layout.txt and "3" gives Layout.xlsx.
    ''' </summary>
    Sub downloadDocs(ByVal id As String)
        Dim filename As String = String.Empty
        Dim Extension As String = String.Empty
        Dim archivo As String = String.Empty
        Dim contentType As String = String.Empty

        Select Case id
            Case "1"
                Extension = ".xml"
                archivo = Server.MapPath("../images/Layout" & Extension)

            Case "2"
                Extension = ".txt"
                archivo = Server.MapPath("../images/Layout" & Extension)
            Case "3"
                Extension = ".xlsx"
                archivo = Server.MapPath("../images/Layout" & Extension)

        End Select
        ' The content type is "application/" plus the extension without its dot. For example,
        ' ".xlsx" gives "application/xlsx". Any other id leaves archivo empty, so the type is
        ' "application/" and WriteFile receives an empty path, with no Try around it.
        contentType = String.Format("application/{0}", System.IO.Path.GetExtension(archivo).Replace(".", ""))

        Response.ClearContent()
        Response.ClearHeaders()
        Response.ContentType = contentType

        Response.SuppressContent = False
        Response.AddHeader("Content-disposition", "attachment; filename=Layout" + Extension)
        Response.WriteFile(archivo)
        Response.End()
    End Sub

    ''' <summary>
    ''' Tax report. Rows from getFacturasImpuestos are appended under the existing content of the
    ''' "EPO VF" sheet in ~/Plantillas/LAYOUT COMPLEMENTO EPO VF.xlsx using EPPlus. The result is
    ''' sent as an .xlsx attachment.
    ''' </summary>
    Sub generarXlsImpuestos(ByVal items As String)
        Dim comprobante As String = String.Empty
        Dim xmlDoc As String = String.Empty
        Dim usuHolding As String = String.Empty
        Dim Descarga As String = String.Empty
        Dim folderPdf As String = String.Empty
        Dim start As New Start

        Descarga = System.Configuration.ConfigurationManager.AppSettings("Descarga") + start.Session("usuario") + "\XLS.zip"
        folderPdf = System.Configuration.ConfigurationManager.AppSettings("Descarga") + start.Session("usuario") + "\"
        Try
            Dim dt As New DataTable
            ' Same ten-field comma layout as generarXLS. The sort column here is cfdSerie.
            Dim fecInicial As String = items.Split(",")(2)
            Dim fecFinal As String = items.Split(",")(3)
            Dim estatusReport As String = items.Split(",")(4)
            Dim filtroReport As String = items.Split(",")(5)
            Dim diaInicial As String = items.Split(",")(0).ToString().Trim().Replace("/", "")
            Dim mesInicial As String = items.Split(",")(1).ToString().Trim().Replace("/", "")
            Dim buscar As String = items.Split(",")(6)
            Dim tipoBuscar As String = items.Split(",")(7)
            Dim columnas As String = "cfdSerie"
            Dim orden As String = "ASC"
            Dim tipo As String = items.Split(",")(8)
            Dim row As String = items.Split(",")(9)
            Dim id As Integer = 0

            ' AndAlso checks the row count only after a successful call. An empty result therefore
            ' gets the not-found message, and the inner test on the next line is always True.
            If DataAccess.getFacturasImpuestos(fecInicial, fecFinal, estatusReport, filtroReport, diaInicial, mesInicial, columnas, orden, buscar, tipoBuscar, Session("usrRfc"), Session("usrRfc2"), Session("usrAdmin"), Session("usuario"), Session("usrAceptar"), row, dt) AndAlso dt.Rows.Count > 0 Then
                If dt.Rows.Count > 0 Then
                    Dim Archivo As String
                    Dim Miarchivo As System.IO.FileInfo
                    Archivo = System.Web.HttpContext.Current.Server.MapPath("~/Plantillas/LAYOUT COMPLEMENTO EPO VF.xlsx")
                    Miarchivo = New System.IO.FileInfo(Archivo)
                    ' Opens the template file from disk. The filled workbook is taken as a byte
                    ' array, not saved back, so the template keeps its original content.
                    Using libro As ExcelPackage = New ExcelPackage(Miarchivo)
                        Dim ws As ExcelWorksheet = libro.Workbook.Worksheets.Item("EPO VF")
                        ' Dimension.End.Row is the last used row of the template, so data starts
                        ' on the row after it. For example, a four-row header means data begins at
                        ' row 5. On a completely empty sheet, Dimension is Nothing and this line
                        ' throws.
                        Dim rowIndex As Int32 = (ws.Dimension.End.Row) + 1
                        Dim colIndex As Int32 = 1
                        For i = 0 To dt.Rows.Count - 1
                            For ii = 0 To dt.Columns.Count - 1
                                ' EPPlus cells are 1-based. DataTable column ii goes to sheet
                                ' column ii + 1, and row i goes to rowIndex + i, so the query's
                                ' column order must match the template layout.
                                ws.Cells(rowIndex + i, colIndex + ii).Value = dt.Rows(i).Item(ii)
                            Next
                        Next
                        Dim bin As Byte() = libro.GetAsByteArray()
                        With System.Web.HttpContext.Current.Response
                            Response.Clear()
                            Response.ClearContent()
                            Response.ClearHeaders()
                            Response.ContentType = "application/vnd.ms-excel"
                            ' The file name carries today's date as an eight-digit year, month and
                            ' day stamp from Now.
                            Response.AddHeader("Content-Disposition", "attachment; filename=Reporte_impuestos_" & Now.ToString("yyyyMMdd") & ".xlsx")
                            Response.BinaryWrite(bin)
                            Response.Flush()
                            Context.ApplicationInstance.CompleteRequest()
                        End With
                    End Using
                End If
            Else
                Response.ClearContent()
                Response.ClearHeaders()
                Response.ContentType = "text/html"
                Response.Write("No se encontro Informacion en el Periodo Indicado.Favor de Verificar")
                Response.Flush()
                Context.ApplicationInstance.CompleteRequest()
            End If
        Catch ex As Exception
            Response.ContentType = "text/html"
            Response.Write(ex.ToString().Replace("'", ""))
            Response.End()

        End Try
    End Sub

    ''' <summary>
    ''' Sends a stored logo for the given rfc as a download. Column 0 holds the bytes and column 1
    ''' the file name. The same one-byte value used elsewhere means "not found". If getlogo returns
    ''' False, nothing is written here.
    ''' </summary>
    Sub loadLogo(ByVal rfc As String)
        Dim exists As Boolean = False
        Dim bfLogo() As Byte
        Dim ms As New MemoryStream
        Dim name As String = String.Empty
        Dim dt As New DataTable
        Try


            If DataAccess.getlogo(rfc, dt) Then
                If dt.Rows.Count > 0 Then
                    bfLogo = dt.Rows(0)(0)
                    ' A DBNull name fails this String assignment and goes to the Catch.
                    name = dt.Rows(0)(1)
                    ' A one-byte logo is treated as missing and answered with the not-found text
                    ' instead of a file.
                    If bfLogo.Length = 1 Then
                        Response.Write("No se encontro el documento")
                        Response.Flush()
                        Response.Close()
                    Else
                        ms.Write(bfLogo, 0, bfLogo.Length)
                        Response.ContentType = "application/unknown"
                        Response.AddHeader("Content-Disposition", "attachment; filename=" + name + "")
                        Response.BinaryWrite(bfLogo)
                        Response.Flush()
                        Response.Close()
                    End If
                Else
                    Response.Write("No se encontro el documento")
                    Response.Flush()
                    Response.Close()
                End If
            End If
        Catch ex As Exception
            Response.ClearContent()
            Response.ClearHeaders()
            Response.ContentType = "text/html"
            Response.Write(ex.Message.Replace("'", ""))
            Response.Flush()
            Response.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Exports getNCPagos results to a new EPPlus workbook with one sheet, "Facturas
    ''' Seleccionadas". Column names form the header row. The file is built in memory and streamed
    ''' with an exact Content-Length.
    ''' </summary>
    Sub generarXlsEP(ByVal items As String)
        Dim comprobante As String = String.Empty
        Dim xmlDoc As String = String.Empty
        Dim usuHolding As String = String.Empty
        Dim Descarga As String = String.Empty
        Dim folderPdf As String = String.Empty
        Dim start As New Start

        Descarga = System.Configuration.ConfigurationManager.AppSettings("Descarga") + start.Session("usuario") + "\XLS.zip"
        folderPdf = System.Configuration.ConfigurationManager.AppSettings("Descarga") + start.Session("usuario") + "\"
        Try
            Dim dt As New DataTable
            ' Uses nine comma-separated fields. Index 8 is the perf value passed to getNCPagos.
            ' Sorting is fixed to SERIE ascending.
            Dim fecInicial As String = items.Split(",")(2)
            Dim fecFinal As String = items.Split(",")(3)
            Dim estatusReport As String = items.Split(",")(4)
            Dim filtroReport As String = items.Split(",")(5)
            Dim diaInicial As String = items.Split(",")(0).ToString().Trim().Replace("/", "")
            Dim mesInicial As String = items.Split(",")(1).ToString().Trim().Replace("/", "")
            Dim buscar As String = items.Split(",")(6)
            Dim tipoBuscar As String = items.Split(",")(7)
            Dim columnas As String = "SERIE"
            Dim orden As String = "ASC"
            Dim perf As String = items.Split(",")(8)
            Dim paginacion As Integer = 0

            If DataAccess.getNCPagos(fecInicial, fecFinal, estatusReport, filtroReport, diaInicial, mesInicial, columnas, orden, buscar, tipoBuscar, perf, dt) Then

                Dim workbook As New MemoryStream()
                ' This ExcelPackage writes the package into the workbook stream when Save is
                ' called, so workbook holds the full .xlsx file once the Using block ends.
                Using package As New ExcelPackage(workbook)
                    Dim workSheetName = "Facturas Seleccionadas"
                    Dim ws = package.Workbook.Worksheets.Add(workSheetName)
                    ' The True argument writes column names in row 1, with data from row 2. An
                    ' empty result still gives a header-only sheet.
                    ws.Cells("A1").LoadFromDataTable(dt, True)
                    ws.Cells.AutoFitColumns()
                    package.Save()
                    package.Dispose()
                End Using

                Response.ClearContent()
                Response.ClearHeaders()
                Response.ContentType = "application/vnd.ms-excel"
                ' The "s" format is yyyy-MM-ddTHH:mm:ss. Colons are removed because Windows file
                ' names cannot contain them, which gives names such as
                ' Facturas_yyyy-MM-ddTHHmmss.xlsx.
                Response.AddHeader("Content-Disposition", "attachment; filename=Facturas_" + Date.Now.ToString("s").Replace(":", "") + ".xlsx")
                ' The length of the whole stream matches what WriteTo sends, since WriteTo copies
                ' the full buffer no matter where the stream position is.
                Response.AddHeader("Content-Length", workbook.Length.ToString)
                workbook.WriteTo(Response.OutputStream)
                workbook.Close()
                workbook.Dispose()
                Response.Flush()
                Context.ApplicationInstance.CompleteRequest()
            Else
                Response.ClearContent()
                Response.ClearHeaders()
                Response.ContentType = "text/html"
                ' The message uses HTML entities for the accented letters because it is sent as
                ' text/html.
                Response.Write("No se encontr&oacute; informaci&oacute;n en el periodo indicado.Favor de verificar")
                Response.Flush()
                Context.ApplicationInstance.CompleteRequest()
            End If
        Catch ex As Exception
            Response.ContentType = "text/html"
            Response.Write(ex.ToString().Replace("'", ""))
            Response.End()

        End Try
    End Sub


    ''' <summary>
    ''' Fills the same "EPO VF" tax template as generarXlsImpuestos, but with getNCPagosImpuestos
    ''' data and a different input layout. Rows are appended after the template's last used row and
    ''' sent as .xlsx.
    ''' </summary>
    Sub generarXlsImpuestosCRP(ByVal items As String)
        Dim comprobante As String = String.Empty
        Dim xmlDoc As String = String.Empty
        Dim usuHolding As String = String.Empty
        Dim Descarga As String = String.Empty
        Dim folderPdf As String = String.Empty
        Dim start As New Start

        Descarga = System.Configuration.ConfigurationManager.AppSettings("Descarga") + start.Session("usuario") + "\XLS.zip"
        folderPdf = System.Configuration.ConfigurationManager.AppSettings("Descarga") + start.Session("usuario") + "\"
        Try
            Dim dt As New DataTable
            ' Nine comma-separated fields. In order: cfdFecha and fechaPago (both with slashes
            ' removed), cfdSerie, cfdFolio, status, filter, day search, month search and invoice
            ' number. Fewer than nine throw into the Catch.
            Dim cfdSerie As String = items.Split(",")(2)
            Dim cfdFolio As String = items.Split(",")(3)
            Dim estatusReport As String = items.Split(",")(4)
            Dim filtroReport As String = items.Split(",")(5)
            Dim cfdFecha As String = items.Split(",")(0).ToString().Trim().Replace("/", "")
            Dim fechaPago As String = items.Split(",")(1).ToString().Trim().Replace("/", "")
            Dim busquedaPordia As String = items.Split(",")(6)
            Dim busquedaPormes As String = items.Split(",")(7)
            Dim numFactura As String = items.Split(",")(8)
            Dim columnas As String = "cfdSerie"
            Dim orden As String = "ASC"
            Dim paginacion As Integer = 0


            ' Unlike generarXlsImpuestos, a successful call with zero rows fails the inner test
            ' and no Else covers it. The request then ends without a file or a message from this
            ' method.
            If DataAccess.getNCPagosImpuestos(cfdSerie, cfdFolio, estatusReport, filtroReport, cfdFecha, fechaPago, columnas, orden, busquedaPordia, busquedaPormes, numFactura, dt) Then
                If dt.Rows.Count > 0 Then
                    Dim Archivo As String
                    Dim Miarchivo As System.IO.FileInfo
                    Archivo = System.Web.HttpContext.Current.Server.MapPath("~/Plantillas/LAYOUT COMPLEMENTO EPO VF.xlsx")
                    Miarchivo = New System.IO.FileInfo(Archivo)
                    Using libro As ExcelPackage = New ExcelPackage(Miarchivo)
                        Dim ws As ExcelWorksheet = libro.Workbook.Worksheets.Item("EPO VF")
                        ' Same append point as the other tax report: the first empty row below the
                        ' template's used range, with 1-based EPPlus indexing.
                        Dim rowIndex As Int32 = (ws.Dimension.End.Row) + 1
                        Dim colIndex As Int32 = 1
                        For i = 0 To dt.Rows.Count - 1
                            For ii = 0 To dt.Columns.Count - 1
                                ws.Cells(rowIndex + i, colIndex + ii).Value = dt.Rows(i).Item(ii)
                            Next
                        Next
                        Dim bin As Byte() = libro.GetAsByteArray()
                        With System.Web.HttpContext.Current.Response
                            Response.Clear()
                            Response.ClearContent()
                            Response.ClearHeaders()
                            Response.ContentType = "application/vnd.ms-excel"
                            Response.AddHeader("Content-Disposition", "attachment; filename=Reporte_impuestos_" & Now.ToString("yyyyMMdd") & ".xlsx")
                            Response.BinaryWrite(bin)
                            Response.Flush()
                            Context.ApplicationInstance.CompleteRequest()
                        End With
                    End Using
                End If
            Else
                Response.ClearContent()
                Response.ClearHeaders()
                Response.ContentType = "text/html"
                Response.Write("No se encontro Informacion en el Periodo Indicado.Favor de Verificar")
                Response.Flush()
                Context.ApplicationInstance.CompleteRequest()
            End If
        Catch ex As Exception
            Response.ContentType = "text/html"
            Response.Write(ex.ToString().Replace("'", ""))
            Response.End()

        End Try
    End Sub

End Class
