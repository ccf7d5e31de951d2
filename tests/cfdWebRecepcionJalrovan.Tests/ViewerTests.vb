Imports System.IO
Imports System.IO.Compression
Imports System.Net.Http
Imports System.Text
Imports NPOI.HSSF.UserModel
Imports OfficeOpenXml

''' <summary>
''' Viewer.aspx: los documentos de una factura, los zip, los reportes de Excel y los layouts de pago.
''' </summary>
Public Class ViewerTests

    ''' <summary>
    ''' Every download in this class goes through this helper. It first asserts that the reply
    ''' succeeded. It then asserts that MediaType equals the expected type; MediaType holds only the
    ''' type and subtype, so a charset parameter does not break the match. Finally it blocks on
    ''' .Result and returns the whole body.
    ''' </summary>
    Private Shared Function Bytes(ByVal r As HttpResponseMessage, ByVal tipo As String) As Byte()
        Assert.True(r.IsSuccessStatusCode)
        Assert.Equal(tipo, r.Content.Headers.ContentType.MediaType)
        Return r.Content.ReadAsByteArrayAsync().Result
    End Function

    ' Un dia al azar, para que los reportes por fecha vean solo las facturas de la prueba
    Private Shared Function Dia() As Date
        ' Random.Next(18000) returns an offset from 0 to 17999 days, so the date falls between 1
        ' Jan 1950 and about mid-1999. For example, an offset of 365 gives 1 Jan 1951.
        Return New Date(1950, 1, 1).AddDays(New Random().Next(18000))
    End Function

    <Fact>
    Public Sub Pdf_Xml_Oc_Val_Y_Logo_DeUnaFactura()
        Dim n = Navegador.Entrar()
        Dim uuid = Guid.NewGuid().ToString().ToUpper()
        ' Rewrites the end of the namespace and the Version attribute so the 3.3 sample becomes a
        ' 4.0 document. The xml download is later compared with this exact string.
        Dim xml40 = Encoding.UTF8.GetString(FacturasTests.Cfdi33("I", uuid)).Replace("cfd/3""", "cfd/4""").Replace("Version=""3.3""", "Version=""4.0""")
        Dim f = Navegador.Factura("V", "10", "20240105", 116D, xml:=xml40, version:="4.0")
        ' No PDF is stored yet, so the viewer builds one. The checks look for the text form "(...)
        ' Tj" in what TextoPdf returns.
        Dim texto = Navegador.TextoPdf(Bytes(n.Viewer("pdf", f(0)), "application/pdf"))
        Assert.Contains("(Total: 116.00) Tj", texto)
        Assert.Contains("(UUID: " & uuid & ") Tj", texto)
        Assert.Equal(xml40, Encoding.UTF8.GetString(Bytes(n.Viewer("xml", f(0)), "text/xml")))

        ' El PDF y el anexo guardados se entregan tal cual.
        Dim pdf = Encoding.ASCII.GetBytes("%PDF-1.4 factura " & uuid), oc = Encoding.ASCII.GetBytes("%PDF-1.4 anexo " & uuid)
        ' This insert changes what "pdf" returns for this cfdId, from the built document to the
        ' stored bytes. The built-PDF checks above therefore have to run before it.
        Navegador.Sql("CfdRecepcion", "EXEC sp_othCfd @opcion = 'insPdfOc', @cfdId = @p0, @pdf = @p1, @pdfOc = @p2", f(0), pdf, oc)
        Assert.Equal(pdf, Bytes(n.Viewer("pdf", f(0)), "application/pdf"))
        Assert.Equal(oc, Bytes(n.Viewer("oc", f(0)), "application/pdf"))

        ' Sin xml de validacion guardado se arma del comprobante; un id que no existe no tiene.
        texto = Navegador.TextoPdf(Bytes(n.Viewer("val", f(0)), "application/pdf"))
        Assert.Contains("(resultado: Comprobante Valido) Tj", texto)
        Assert.Contains("(nombre: EMISOR) Tj", texto)
        ' Id "0" has no invoice, so the reply is read as text instead of going through Bytes and
        ' its PDF type check.
        Assert.Contains("no se Almaceno", Navegador.Texto(n.Viewer("val", "0")))

        ' Once a validation xml is stored, the "val" PDF shows the Archivo and Comprobante
        ' attributes of that xml, as the resultado and uuid lines below confirm.
        Navegador.Sql("CfdRecepcion", "EXEC sp_othCfd @opcion = 'insXmlVal', @cfdId = @p0, @xmlVal = @p1", f(0),
                      "<Correo><Archivo nombre=""f.xml"" resultado=""Sin licencia valida""/><Comprobante uuid=""" & uuid & """/></Correo>")
        texto = Navegador.TextoPdf(Bytes(n.Viewer("val", f(0)), "application/pdf"))
        Assert.Contains("(resultado: Sin licencia valida) Tj", texto)
        Assert.Contains("(uuid: " & uuid & ") Tj", texto)

        Dim rfc = "L" & Navegador.Unico()
        ' The PDF bytes serve as logo content here, since the viewer returns the stored bytes
        ' unchanged. The "L" prefix plus Unico gives each run its own RFC.
        Navegador.Sql("CfdRecepcion", "EXEC sp_othCfd @opcion = 'insLogo', @rfc = @p0, @nombre = 'logo.png', @logo = @p1", rfc, pdf)
        Dim r = n.Viewer("logo", rfc)
        Assert.Equal(pdf, Bytes(r, "application/unknown"))
        ' The stored name comes back as the attachment file name, and the media type is
        ' application/unknown.
        Assert.Equal("logo.png", r.Content.Headers.ContentDisposition.FileName)
    End Sub

    <Fact>
    Public Sub DownloadPdf_Y_DownloadXml_UnArchivoPorFactura()
        Dim n = Navegador.Entrar()
        ' Invoice a has an xml but no stored PDF, while b gets a stored PDF below. Both ids are
        ' joined with "&" into a single viewer parameter.
        Dim a = Navegador.Factura("Z", "1", "20240105", 116D, xml:=Encoding.UTF8.GetString(FacturasTests.Cfdi33("I", Guid.NewGuid().ToString())))
        Dim b = Navegador.Factura("Z", "2", "20240105", 116D)
        Navegador.Sql("CfdRecepcion", "EXEC sp_othCfd @opcion = 'insPdfOc', @cfdId = @p0, @pdf = @p1", b(0), Encoding.ASCII.GetBytes("%PDF-1.4"))
        ' Gives a a known original chain, so the check below can find it in the PDF that is built
        ' for a.
        Navegador.Sql("CfdRecepcion", "UPDATE recepcion_xml SET coDetalle = '||3.3|A|10||' WHERE xmlCfdId = @p0", a(0))
        For Each tipo In {"Pdf", "Xml"}
            Using zip As New ZipArchive(New MemoryStream(Bytes(n.Viewer("download" & tipo, a(0) & "&" & b(0)), "application/zip")))
                ' PDF entries are named from the first 8 characters of the UUID (item 1 returned
                ' by Factura), an underscore and the folio. Xml entries use the issuer RFC, an
                ' underscore and the cfdId.
                Dim nombres = If(tipo = "Pdf", {Left(a(1), 8) & "_1.pdf", Left(b(1), 8) & "_2.pdf"}, {"AAA010101AAA_" & a(0) & ".xml", "AAA010101AAA_" & b(0) & ".xml"})
                ' Both lists are sorted first, so the order of entries inside the zip is not
                ' checked.
                Assert.Equal(nombres.OrderBy(Function(e) e), zip.Entries.Select(Function(e) e.FullName).OrderBy(Function(e) e))
                ' El PDF armado del comprobante lleva la cadena original, como el de la vista.
                If tipo = "Pdf" Then
                    ' The entry stream is copied into memory because TextoPdf takes a byte array.
                    Using s = zip.GetEntry(nombres(0)).Open(), m As New MemoryStream()
                        s.CopyTo(m)
                        Assert.Contains("(cadena: ||3.3|A|10||) Tj", Navegador.TextoPdf(m.ToArray()))
                    End Using
                End If
            End Using
        Next
    End Sub

    <Fact>
    Public Sub Reportes_DeExcel_ConLasFacturasDelPeriodo()
        Dim n = Navegador.Entrar()
        Dim fecha = Dia(), serie = Navegador.Unico()
        ' All three invoices share a unique serie and the random date, so only they fall in the
        ' period. i is the 116 invoice, and e and e2 are type "E" invoices, with e at estatus 2.
        Dim i = Navegador.Factura(serie, "1", fecha.ToString("yyyyMMdd"), 116D)
        Dim e = Navegador.Factura(serie, "2", fecha.ToString("yyyyMMdd"), 16D, "E", estatus:="2")
        Dim e2 = Navegador.Factura(serie, "3", fecha.ToString("yyyyMMdd"), 10D, "E")

        ' SpreadsheetGear: la hoja "Format Sheet" de la plantilla, con el nombre de las fechas; la lista es
        ' fecha1,fecha2,serie,folio,rfcE,rfcR,oc,estatus,tipo,estatusPago
        Dim xls = New HSSFWorkbook(New MemoryStream(Bytes(n.Viewer("generarXLS", fecha.ToString("yyyyMMdd,yyyyMMdd,") & serie & ",2,,,,,,"), "application/vnd.ms-excel")))
        ' The sheet name is the two dates joined by an underscore. Only one sheet remains, so the
        ' template sheet is the one that was renamed.
        Dim hoja = xls.GetSheet(fecha.ToString("yyyyMMdd_yyyyMMdd"))
        Assert.Equal(1, xls.NumberOfSheets)
        ' The filter sets folio 2, so only e matches. Column 17 shows its estatus text, and
        ' LastRowNum 1 means a header plus a single data row.
        Assert.Equal({"SERIE", serie, "Comprobante no valido fiscalmente"}, {hoja.GetRow(0).GetCell(1).StringCellValue, hoja.GetRow(1).GetCell(1).StringCellValue, hoja.GetRow(1).GetCell(17).StringCellValue})
        Assert.Equal(1, hoja.LastRowNum)

        ' EPPlus: las notas de credito y pagos en una hoja nueva; los dos reportes de la plantilla EPO VF. El de
        ' CRP toma como segunda fecha la de pago.
        Dim pago = fecha.AddDays(3)
        ' e is paid on the period's end date and e2 one day later. The CRP report uses the payment
        ' date as its second date, so it sees e but not e2.
        Navegador.Sql("CfdRecepcion", "EXEC sp_othCfd @opcion = 'pagoVoucherCfd', @cfdId = @p0, @fecha = @p1", e(0), pago.ToString("yyyyMMdd"))
        Navegador.Sql("CfdRecepcion", "EXEC sp_othCfd @opcion = 'pagoVoucherCfd', @cfdId = @p0, @fecha = @p1", e2(0), pago.AddDays(1).ToString("yyyyMMdd"))
        ' These reports take yyyy/MM/dd dates. Each report name adds the rest of its own filter
        ' list after the serie.
        Dim periodo = fecha.ToString("yyyy/MM/dd,") & pago.ToString("yyyy/MM/dd,") & serie
        ' Each entry holds the report name, the rest of the filters and the expected ids,
        ' separated by "|". For example, generarXlsEP with estatus 2 should list only e(0).
        For Each reporte In {"generarXlsEP|,2,,,,,|" & e(0), "generarXLSImpuestos|,1,,,,,,|" & i(0), "generarXLSImpuestosCRP|,,,,,,|" & e(0)}
            Dim p = reporte.Split("|"c)
            Using libro As New ExcelPackage(New MemoryStream(Bytes(n.Viewer(p(0), periodo & p(1)), "application/vnd.ms-excel")))
                Dim ws = libro.Workbook.Worksheets(1)
                Assert.Equal(If(p(0) = "generarXlsEP", "Facturas Seleccionadas", "EPO VF"), ws.Name)
                Assert.Equal({"ID", "SERIE"}, {ws.Cells(1, 1).Text, ws.Cells(1, 2).Text})
                ' Joins column A from row 2 to the last used row. With one data row, Range(2, 1)
                ' yields just that id, and any extra row would lengthen the string.
                Assert.Equal(p(2), String.Concat(Enumerable.Range(2, ws.Dimension.End.Row - 1).Select(Function(r) ws.Cells(r, 1).Text)))
            End Using
        Next
        ' Serie "X" matches no invoice, so the reply is a message rather than a workbook.
        Assert.Contains("No se encontro Informacion", Navegador.Texto(n.Viewer("generarXLSImpuestos", periodo & "X,1,,,,,,")))
    End Sub

    <Fact>
    Public Sub DownloadDocs_LosLayoutsDePagoSeLeenEnCargarPago()
        Dim n = Navegador.Entrar()
        ' Each entry holds the document number, the extension (also the subtype expected from the
        ' viewer) and the content type used to upload it again.
        For Each doc In {"1|xml|text/xml", "2|txt|text/plain", "3|xlsx|application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"}
            Dim d = doc.Split("|"c)
            Dim layout = Bytes(n.Viewer("downloadDocs", d(0)), "application/" & d(1))
            Dim r = Navegador.Json(n.Subir("cargarPago", "Layout." & d(1), layout, d(2)))
            ' The UUID in the downloaded layout has no invoice. Seeing it reported in detalle
            ' shows that cargarPago parsed the file.
            Assert.Contains("UUID: 00000000-0000-0000-0000-000000000000 - No existe la factura", r("detalle").ToString())
        Next
    End Sub

    <Fact>
    Public Sub UnaLigaQueNoSeDescifra_SeRechaza()
        Dim n = Navegador.Entrar()
        ' encriptarParams returns the encoded link in msg.
        Dim liga = Navegador.Json(n.Remote("encriptarParams", "param1", "xml", "param2", "1"))("msg").ToString()
        ' A Navegador made without Entrar has no session, so the same link gets "Sesion expirada".
        Assert.Equal("Sesion expirada", New Navegador().Viewer(liga).Content.ReadAsStringAsync().Result)
        ' Dropping the first character leaves a link that cannot be decoded, and the viewer
        ' answers with its generic error text.
        Assert.Contains("Ocurrio un error en la aplicacion", Navegador.Texto(n.Viewer(liga.Substring(1))))
    End Sub

End Class
