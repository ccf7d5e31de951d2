Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports Xunit

' Facturas: carga y validacion, consultas, estadisticas, listas negras y lo que entrega Viewer.aspx.
<Collection("Sitio007")>
Public Class FacturasTests

    ' Un usuario administrador con sesion iniciada
    Private Shared Function Sesion(ByVal u As String, Optional ByVal rfcR As String = "") As Sitio
        ' Registers the user with the fixed issuer RFC and the optional receiver RFC, then logs
        ' in. The exact success literal is asserted, so a refused login fails the test here and
        ' not in a later, less clear step.
        Dim s As New Sitio
        s.Alta(u, "EPR010203AB4", rfcR)
        Assert.Equal("{ success:true, msg:'Correcto'}", s.Entrar(u))
        Return s
    End Function

    <Fact>
    Public Sub Carga_de_un_CFDI_33_termina_en_la_licencia_y_envia_el_resultado()
        ' The name, receiver RFC and UUID are built from the unique text, so with n = 3F9A0C the
        ' user is u3F9A0C and the receiver is CPR3F9A0CA1. A new UUID keeps the mail subject
        ' checked below distinct on every run.
        Dim n = Sitio.Unico(), rfcR = "CPR" & n & "A1", uuid = Guid.NewGuid().ToString().ToUpper()
        Dim s = Sesion("u" & n, rfcR)
        s.Receptor(rfcR)
        ' Builds the multipart body by hand with boundary b, so the XML goes as the only part,
        ' named file, with filename cfdi.xml. The boundary in the Content-Type header has to match
        ' the --b delimiters, or the site receives no file.
        Dim cargar = Function(xml As String)
                        Dim contenido As New StringContent("--b" & vbCrLf & "Content-Disposition: form-data; name=""file""; filename=""cfdi.xml""" & vbCrLf &
                                                           "Content-Type: text/xml" & vbCrLf & vbCrLf & xml & vbCrLf & "--b--" & vbCrLf)
                        contenido.Headers.ContentType = MediaTypeHeaderValue.Parse("multipart/form-data; boundary=b")
                        Return s.Enviar("uploadFile", contenido)
                    End Function

        Dim r = cargar(Sitio.Cfdi("A", "1", "2019-05-10T10:00:00", "EPR010203AB4", rfcR, uuid))
        ' The upload is rejected at the licence check. Only the start (receiver RFC and
        ' application 1) and the end (step validaLicencia with its code) are pinned, and the text
        ' between them is left unchecked.
        Assert.StartsWith($"{{ success:false, msg:'Comprobante Invalido <br><br>Sin licencia valida para el RFC {rfcR} en la aplicacion 1<br><br>", r)
        Assert.EndsWith("<br>401<br>validaLicencia<br>401-2'}", r)
        ' loadValidacion reports 14 checks after the upload. Only the first two rows are asserted:
        ' the licence row with result 0 and the XML row with -1.
        Assert.StartsWith("{""totalCount"":""14"",""data"":[{""id"":1,""validacion"":""Valida Licencia"",""resultado"":""0""},{""id"":2,""validacion"":""XML Valido"",""resultado"":""-1""},",
                          s.Remote("loadValidacion"))
        ' A mail still goes to u{n}@localhost after the rejected upload. Its subject and PDF
        ' attachment name both carry the issuer RFC and this run's UUID, so a mail from another
        ' run cannot match.
        Dim correo = Sitio.Correo($"u{n}@localhost")
        Assert.Contains($"Subject: CFD Manager Recepcion EPR010203AB4 {uuid}", correo)
        Assert.Contains($"filename=EPR010203AB4_{uuid}_correo.pdf", correo)

        ' Un CFD 2.2 (espacio cfd/2) llega tambien a la licencia; un archivo vacio no se valida
        Assert.StartsWith($"{{ success:false, msg:'Comprobante Invalido <br><br>Sin licencia valida para el RFC {rfcR} en la aplicacion 1<br><br>",
                          cargar($"<?xml version=""1.0"" encoding=""UTF-8""?><Comprobante xmlns=""http://www.sat.gob.mx/cfd/2"" version=""2.2"" serie=""A"" folio=""2"" " &
                                $"fecha=""2011-05-10T10:00:00"" subTotal=""100.00"" total=""116.00""><Emisor rfc=""EPR010203AB4""/><Receptor rfc=""{rfcR}""/>" &
                                "<Conceptos><Concepto cantidad=""1"" descripcion=""Servicio"" valorUnitario=""100.00"" importe=""100.00""/></Conceptos><Impuestos/></Comprobante>"))
        ' An empty body gets its own message and never reaches the licence step that the two
        ' documents above hit.
        Assert.Equal("{ success:false, msg:'Documento vacio'}", cargar(""))
    End Sub

    <Fact>
    Public Sub Consulta_de_facturas_con_filtros_y_paginas()
        ' The issuer RFC is new on each run, so the three invoices are the only rows the rfcE
        ' filter below can return.
        Dim s As New Sitio, rfcE = "FAC" & Sitio.Unico() & "A1"
        Dim id1 = Sitio.Factura("F", "1", "2019-03-05T10:00:00", rfcE, "XAXX010101000")
        ' The extra argument 3 is what later shows up as ESTATUSIDLN 3 in the data, and it is the
        ' value the estatusLN filter selects.
        Dim id2 = Sitio.Factura("F", "2", "2019-03-20T10:00:00", rfcE, "XAXX010101000", "3")
        Dim id3 = Sitio.Factura("F", "3", "2019-04-02T10:00:00", rfcE, "XAXX010101000")
        ' Every query sorts by FOLIO, asks for serie f and sends the issuer RFC in lower case. The
        ' expected rows therefore show the site matching both without regard to case. Only paging,
        ' direction, date range and status change between calls.
        Dim Facturas = Function(start As String, limit As String, dir As String, fecha1 As String, fecha2 As String, estatus As String) s.Remote("loadFacturas",
            "start", start, "limit", limit, "sort", "FOLIO", "dir", dir, "fecha1", fecha1, "fecha2", fecha2, "serie", "f", "folio", "", "rfcE", rfcE.ToLower, "rfcR", "", "estatusLN", estatus)

        ' With start 1 and limit 1 in ascending folio order, folio 1 is skipped and only folio 2
        ' comes back, while totalCount still counts all three.
        Dim r = Facturas("1", "1", "ASC", "", "", "")
        ' The row is compared only up to the UUID field, whose value differs per run. FECHA2 is
        ' expected to be today's date in yyyy/MM/dd.
        Assert.Equal($"{{""totalCount"":""3"",""data"":[{{""ID"":""{id2}"",""SERIE"":""F"",""FOLIO"":""2"",""VERSION"":""3.3"",""NOMBRE"":""EMISOR {rfcE}"",""RFC"":""{rfcE}"",""NOMBRE2"":""RECEPTOR XAXX010101000"",""RFC2"":""XAXX010101000"",""FECHA"":""2019/03/20"",""FECHA2"":""{Date.Now:yyyy/MM/dd}"",""TOTAL"":""116.00"",""METODOPAGO"":""PUE"",",
                        r.Substring(0, r.IndexOf("""UUID""")))
        Assert.Contains(",""USUARIO"":""pruebas"",""ESTATUSIDLN"":""3"",", r)
        ' Splitting on "ID" with its quotes gives one piece more than there are matches, so 2
        ' means the page held exactly one row. ESTATUSIDLN does not split, because no quote comes
        ' before its ID.
        Assert.Equal(2, r.Split({"""ID"""}, StringSplitOptions.None).Length)
        ' [^\]] keeps both matches inside the one data array, and descending order must put folio
        ' 3 before folio 2.
        Assert.Matches($"^[^\]]*""ID"":""{id3}""[^\]]*""ID"":""{id2}""[^\]]*\]}}$", Facturas("0", "25", "DESC", "", "", ""))
        ' The March range drops folio 3, dated April 2, and leaves folios 1 and 2 in ascending
        ' order.
        Assert.Matches($"^{{""totalCount"":""2"",""data"":\[{{""ID"":""{id1}"".*""ID"":""{id2}""", Facturas("0", "25", "ASC", "2019/03/01", "2019/03/31", ""))
        Assert.StartsWith($"{{""totalCount"":""1"",""data"":[{{""ID"":""{id2}""", Facturas("0", "25", "ASC", "", "", "3"))
    End Sub

    <Fact>
    Public Sub Estadisticas_y_catalogo_de_estatus()
        Dim s As New Sitio, rfcE = "EST" & Sitio.Unico() & "A1"
        ' Two invoices fall in February 2013 and one in July 2014. So the issuer total is 3, and
        ' the 2013 monthly query returns only Febrero, with 2.
        Sitio.Factura("E", "1", "2013-02-10T10:00:00", rfcE, "XAXX010101000")
        Sitio.Factura("E", "2", "2013-02-20T10:00:00", rfcE, "XAXX010101000")
        Sitio.Factura("E", "3", "2014-07-01T10:00:00", rfcE, "XAXX010101000")

        Assert.Equal($"{{""totalCount"":""1"",""data"":[{{""RFCEMISOR"":""{rfcE}"",""CANTIDAD_COMPROBANTES"":3}}]}}", s.Remote("loadgraffiscales", "rfc", rfcE))
        Assert.Equal("{""totalCount"":""1"",""data"":[{""MES"":""Febrero"",""CANTIDAD_COMPROBANTES"":2}]}", s.Remote("loadgraffiscalesMes", "year", "2013", "rfc", rfcE))
        ' These two calls span all issuers, so only containment is asserted; their counts depend
        ' on other data in the database.
        Assert.Contains("{""YEAR"":""2014"",""CANTIDAD_COMPROBANTES"":", s.Remote("loadgraffiscalesYear"))
        Assert.Contains($"{{""cfdEmisorRfc"":""{rfcE}""}}", s.Remote("loadRfcEmisor"))
        Assert.Contains("{""year"":""2013""},{""year"":""2014""}", s.Remote("loadYears"))
        ' The status catalogue is compared whole, order included.
        Assert.Equal("{""totalCount"":""6"",""data"":[{""estatusId"":""1"",""descripcion"":""Confiable""},{""estatusId"":""2"",""descripcion"":""No localizado""}," &
                     "{""estatusId"":""3"",""descripcion"":""Presunto""},{""estatusId"":""4"",""descripcion"":""Definitivo""},{""estatusId"":""5"",""descripcion"":""Desvirtuado""}," &
                     "{""estatusId"":""6"",""descripcion"":""No consultado""}]}", s.Remote("loadEstatusLN"))
    End Sub

    <Fact>
    Public Sub Bitacora_de_listas_negras_del_emisor_y_del_usuario()
        Dim s As New Sitio, n = Sitio.Unico(), rfc = "PRE" & n & "A1", rfcN = "NLO" & n & "A1"
        Sitio.ListaNegra(rfc, "Presunto")
        Sitio.ListaNegra(rfcN, "no localizado")
        Dim registro = $"{{""bitRfc"":""{rfc}"",""bitFechaPublicacionDOF"":""2019/01/15"",""bitFechaPublicacionSAT"":""2019/01/10"",""bitEstatusListasNegras"":"
        ' Queried by issuer, the status comes back as its id, 3.
        Assert.Equal($"{{""totalCount"":""1"",""data"":[{registro}""3""}}]}}", s.Remote("loadBitacoraLN", "rfcEmisor", rfc))
        ' An RFC with no blacklist entry gives an empty data array with totalCount 0, not an
        ' error.
        Assert.Equal("{""totalCount"":""0"",""data"":[]}", s.Remote("loadBitacoraLN", "rfcEmisor", "NUE" & n & "A1"))

        ' The user is linked to both blacklisted RFCs through one comma-joined value, so the
        ' per-user log below has two rows.
        s.Alta("u" & n, rfc & "," & rfcN, "")
        ' Per user, the status comes back as text (Presunto). The no localizado entry has an empty
        ' status and an empty DOF date, but still shows its SAT date.
        Assert.Equal($"{{""totalCount"":""2"",""data"":[{registro}""Presunto""}},{{""bitRfc"":""{rfcN}"",""bitFechaPublicacionDOF"":"""",""bitFechaPublicacionSAT"":""2019/01/10"",""bitEstatusListasNegras"":""""}}]}}",
                     s.Remote("loadBitacoraLNUsuarios", "IdUsuario", s.IdUsuario("u" & n)))
    End Sub

    ' uploadPdfExtra guarda el PDF y el PDF extra de una factura
    Private Shared Function PdfExtra(ByVal s As Sitio, ByVal id As String, ByVal pdf As String, ByVal extra As String, Optional ByVal nombre As String = "extra.pdf") As String
        ' The invoice id goes as field cfdId. The PDF and the extra file go as ASCII bytes under
        ' pdfCfd and pdfExtra, and the name parameter lets a test send an extra that is not a
        ' .pdf.
        Dim m As New MultipartFormDataContent From {{New StringContent(id), "cfdId"}}
        m.Add(New ByteArrayContent(Encoding.ASCII.GetBytes(pdf)), "pdfCfd", "factura.pdf")
        m.Add(New ByteArrayContent(Encoding.ASCII.GetBytes(extra)), "pdfExtra", nombre)
        Return s.Enviar("uploadPdfExtra", m)
    End Function

    <Fact>
    Public Sub Viewer_pdf_guardado_y_generado_pdf_extra_y_xml()
        Dim n = Sitio.Unico(), s = Sesion("u" & n), rfcE = "VIE" & n & "A1"
        Dim id1 = Sitio.Factura("V", "1", "2019-06-01T10:00:00", rfcE, "XAXX010101000")
        Dim id2 = Sitio.Factura("V", "2", "2019-06-02T10:00:00", rfcE, "XAXX010101000")
        Assert.Equal("{ success:true, msg:'Archivos almacenados correctamente'}", PdfExtra(s, id1, "%PDF-1.4 factura " & n, "%PDF-1.4 extra " & n))
        ' The .txt extra is refused, and the tests below show that nothing is stored for id2,
        ' which the later checks on id2 rely on.
        Assert.StartsWith("{ success:false", PdfExtra(s, id2, "%PDF-1.4", "texto", "nota.txt"))

        ' The stored PDF comes back byte for byte under type pdf, and the extra comes back under
        ' type oc.
        Dim r = s.Viewer("pdf", id1)
        Assert.Equal("application/pdf", r.Content.Headers.ContentType.MediaType)
        Assert.Equal("%PDF-1.4 factura " & n, Sitio.Bytes(r))
        Assert.Equal("%PDF-1.4 extra " & n, Sitio.Bytes(s.Viewer("oc", id1)))

        r = s.Viewer("pdf", id2)
        Assert.Equal("application/pdf", r.Content.Headers.ContentType.MediaType)
        ' With no stored PDF, one is generated; it is recognised by the title in its text.
        Assert.Contains("/Title(Comprobante Fiscal Digital por Internet)", Sitio.Bytes(r))
        Assert.Equal("El Archivo PDF Extra no ha sido Almacenado en la Aplicacion", Sitio.Texto(s.Viewer("oc", id2)))

        r = s.Viewer("xml", id2)
        Assert.Equal("text/xml", r.Content.Headers.ContentType.MediaType)
        ' The XML carries the issuer RFC in cfdi:Emisor and ends with CRLF after the closing
        ' element.
        Assert.Matches($"^<\?xml .*<cfdi:Emisor Rfc=""{rfcE}"" .*</cfdi:Comprobante>\r\n$", Sitio.Texto(r))
    End Sub

    <Fact>
    Public Sub Viewer_zip_de_pdf_y_de_xml_de_dos_facturas()
        Dim n = Sitio.Unico(), s = Sesion("u" & n), rfcE = "ZIP" & n & "A1"
        Dim id1 = Sitio.Factura("Z", "1", "2019-06-01T10:00:00", rfcE, "XAXX010101000")
        Dim id2 = Sitio.Factura("Z", "2", "2019-06-02T10:00:00", rfcE, "XAXX010101000")
        ' Only id1 gets a stored PDF, with an empty extra, so the PDF zip mixes one stored file
        ' and one generated file.
        PdfExtra(s, id1, "%PDF-1.4 factura " & n, "")

        For Each tipo In {"Pdf", "Xml"}
            ' The two ids go joined by & as a single item. Each zip entry is named RFC_id with the
            ' lower-cased type as its extension.
            Dim r = s.Viewer("download" & tipo, id1 & "&" & id2)
            Assert.Equal("application/zip", r.Content.Headers.ContentType.MediaType)
            Dim zip = Sitio.Bytes(r)
            ' The signature and the entry names are searched for in the raw zip bytes read as
            ' text.
            Assert.StartsWith("PK", zip)
            Assert.Contains($"{rfcE}_{id1}.{tipo.ToLower}", zip)
            Assert.Contains($"{rfcE}_{id2}.{tipo.ToLower}", zip)
        Next
        ' Una factura que ya no esta no repite en el zip el PDF de la anterior.
        Dim r2 = s.Viewer("downloadPdf", id1 & "&0")
        Assert.Equal("application/zip", r2.Content.Headers.ContentType.MediaType)
        Assert.Contains($"{rfcE}_{id1}.pdf", Sitio.Bytes(r2))
    End Sub

    <Fact>
    Public Sub Viewer_reporte_de_excel_con_la_plantilla()
        Dim n = Sitio.Unico(), s = Sesion("u" & n), rfcR = "XLS" & n & "A1"
        Sitio.Factura("X", "71", "2016-08-03T10:00:00", "EPR010203AB4", rfcR)
        Sitio.Factura("X", "72", "2016-08-30T10:00:00", "EPR010203AB4", rfcR)

        ' The item is comma-separated: year, month, four empty fields and the receiver RFC. The
        ' file name is built as 2016_08 from the year and month.
        Dim r = s.Viewer("generarXLS", $"2016,08,,,,{rfcR}")
        Assert.Equal("application/vnd.ms-excel", r.Content.Headers.ContentType.MediaType)
        Assert.Equal("attachment; filename=ReporteComprobantes_2016_08.xls", r.Content.Headers.ContentDisposition.ToString)
        Dim xls = Sitio.Bytes(r)
        ' The first four characters are compared with a fixed signature, and the period and
        ' receiver name are then found in the file's text.
        Assert.StartsWith(ChrW(&HD0) & ChrW(&HCF) & ChrW(&H11) & ChrW(&HE0), xls)
        Assert.Contains("2016_08", xls)
        Assert.Contains("RECEPTOR " & rfcR, xls)
        ' September 2016 has no invoice for this receiver, so Viewer answers with a plain message
        ' instead of a file.
        Assert.Equal("No se encontro Informacion en el Periodo Indicado.Favor de Verificar", Sitio.Texto(s.Viewer("generarXLS", $"2016,09,,,,{rfcR}")))
    End Sub

    <Fact>
    Public Sub Viewer_pdf_de_la_validacion()
        Dim n = Sitio.Unico(), s = Sesion("u" & n)
        ' The id returned by Factura is passed straight through as the item.
        Dim r = s.Viewer("pdfValidacion", Sitio.Factura("P", "1", "2019-06-01T10:00:00", "EPR010203AB4", "XAXX010101000"))
        Assert.Equal("application/pdf", r.Content.Headers.ContentType.MediaType)
        Assert.Contains("/Title(Resultado de la Validacion del Comprobante)", Sitio.Bytes(r))
    End Sub

    <Fact>
    Public Sub Viewer_excel_de_usuarios()
        Dim n = Sitio.Unico(), s = Sesion("u" & n)
        ' The whole user list the report is built from travels as JSON inside param2.
        Dim lista = $"{{""listUsuarios"":[{{""usrId"":""1"",""usrUsuario"":""u{n}"",""usrNombre"":""N"",""usrCorreo"":""c@localhost"",""usrCc"":"""",""usrCco"":"""",""EstatusLN"":""Confiable""}}]}}"
        ' The link is taken as the text between the first pair of single quotes in the raw
        ' response, without Json, and is then requested through Pagina directly.
        Dim liga = s.Remote("encriptarParams", "param1", "generarXLSUsuarios", "param2", lista).Split("'"c)(1)

        Dim r = s.Pagina("Viewer.aspx?params=" & Uri.EscapeDataString(liga))
        ' The xlsx arrives labelled text/plain. Only the file name pattern with its timestamp is
        ' pinned.
        Assert.Equal("text/plain", r.Content.Headers.ContentType.MediaType)
        Assert.Matches("^attachment; filename=Reporte_Usuarios_[0-9T-]+\.xlsx$", r.Content.Headers.ContentDisposition.ToString)
        Dim xlsx = Sitio.Bytes(r)
        Assert.StartsWith("PK", xlsx)
        Assert.Contains("xl/worksheets/sheet1.xml", xlsx)
        ' Asking for the same link a second time returns the no-users message instead of a file.
        Assert.Equal("No existen Ususarios con ese Estatus", Sitio.Texto(s.Pagina("Viewer.aspx?params=" & Uri.EscapeDataString(liga))))
    End Sub
End Class
