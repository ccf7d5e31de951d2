Imports System.Text

''' <summary>
''' Carga y validacion de comprobantes, su consulta y lo que se hace con cada uno (CfdRecepcion).
''' </summary>
Public Class FacturasTests

    ''' <summary>
    ''' Only TipoDeComprobante and the UUID vary. The receptor RFC equals Navegador.Rfc2, the RFC of
    ''' the test license.
    ''' </summary>
    Friend Shared Function Cfdi33(ByVal tipo As String, ByVal uuid As String) As Byte()
        Return Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""UTF-8""?><cfdi:Comprobante xmlns:cfdi=""http://www.sat.gob.mx/cfd/3"" Version=""3.3"" Serie=""A"" Folio=""10"" " &
            "Fecha=""2024-01-05T10:00:00"" Sello=""c2VsbG8="" NoCertificado=""30001000000400000001"" SubTotal=""100.00"" Moneda=""MXN"" Total=""116.00"" TipoDeComprobante=""" & tipo & """ " &
            "MetodoPago=""PUE"" LugarExpedicion=""06600""><cfdi:Emisor Rfc=""AAA010101AAA"" Nombre=""EMISOR"" RegimenFiscal=""601""/><cfdi:Receptor Rfc=""JAL010101AB1"" Nombre=""RECEPTOR"" UsoCFDI=""G03""/>" &
            "<cfdi:Conceptos><cfdi:Concepto ClaveProdServ=""84111506"" Cantidad=""1"" ClaveUnidad=""E48"" Descripcion=""Servicio"" ValorUnitario=""100.00"" Importe=""100.00""/></cfdi:Conceptos>" &
            "<cfdi:Complemento><tfd:TimbreFiscalDigital xmlns:tfd=""http://www.sat.gob.mx/TimbreFiscalDigital"" Version=""1.1"" UUID=""" & uuid & """ FechaTimbrado=""2024-01-05T10:00:00"" " &
            "RfcProvCertif=""PPR020304EF5"" SelloCFD=""c2VsbG8="" NoCertificadoSAT=""30001000000400000002"" SelloSAT=""c2Vsbw==""/></cfdi:Complemento></cfdi:Comprobante>")
    End Function

    ' Estatus y XML de validacion guardados del comprobante con ese UUID
    Private Shared Function Guardado(ByVal uuid As String) As String
        ' The stored voucher is joined to its XML row through xmlCfdId. Rows(0) throws if no
        ' voucher has that UUID.
        Dim r = Navegador.Sql("CfdRecepcion", "SELECT c.cfdEstatusId, c.cfdUsuario, x.xmlValidacion FROM recepcion_cfd c INNER JOIN recepcion_xml x ON x.xmlCfdId = c.cfdId WHERE c.cfdUUID = @p0", uuid).Rows(0)
        ' Yields, for example, "2|u123|True": the status, the user, and whether the validation XML
        ' mentions 401-2.
        Return r(0).ToString() & "|" & r(1).ToString() & "|" & r(2).ToString().Contains("401-2").ToString()
    End Function

    <Fact>
    Public Sub UploadFile_Y_UploadFiles_TerminanEnElRechazoDeLicencia()
        Dim n = Navegador.Entrar()
        Dim uuid = Guid.NewGuid().ToString().ToUpper()
        ' With cmp=E only credit notes are allowed, so an income voucher "I" is refused before any
        ' validation is stored.
        Assert.Contains("sólo es posible validar notas de crédito", n.Subir("uploadFile", "f.xml", Cfdi33("I", uuid), "text/xml", "cmp", "E", "voucherCFD", ""))

        Dim r = Navegador.Json(n.Subir("uploadFile", "factura.xml", Cfdi33("I", uuid), "text/xml", "cmp", "I", "voucherCFD", ""))
        Assert.False(CBool(r("success")))
        Assert.Contains("Sin licencia valida", r("msg").ToString())
        Assert.EndsWith("401-2", r("msg").ToString())
        Dim validacion = Navegador.Datos(n.Remote("LoadValidacion"))
        ' LoadValidacion lists the steps of the last validation. The license step is reported with
        ' 0 and the next one with -1.
        Assert.Equal({"Valida Licencia", "0"}, {validacion(0)("validacion"), validacion(0)("resultado")})
        Assert.Equal("-1", validacion(1)("resultado"))
        ' Se guarda como no valido, con su resultado de validacion.
        Assert.Equal("2|" & n.Usuario & "|True", Guardado(uuid))

        Dim uuid2 = Guid.NewGuid().ToString().ToUpper()
        ' The batch action reports failure under "error" rather than "msg", but it still stores
        ' the voucher as not valid.
        r = Navegador.Json(n.Subir("uploadFiles", "lote.xml", Cfdi33("E", uuid2), "application/octet-stream", "cmp", "E"))
        Assert.False(CBool(r("success")))
        Assert.EndsWith("401-2", r("error").ToString())
        Assert.Equal("2|" & n.Usuario & "|True", Guardado(uuid2))
    End Sub

    <Fact>
    Public Sub LoadFacturas_FiltraOrdenaYPagina()
        Dim n = Navegador.Entrar()
        Dim serie = Navegador.Unico()
        Navegador.Factura(serie, "1", "20240105", 116D)
        Navegador.Factura(serie, "2", "20240210", 300D)
        ' The third invoice is stored with status 2, which the list shows as "No Valido Fiscal".
        Dim invalida = Navegador.Factura(serie, "3", "20240315", 50D, estatus:="2")
        ' A flat name/value array: even indexes hold names and odd indexes hold values. Index 1 is
        ' start, 3 limit, 9 fecha1, 11 fecha2, 15 folio and 25 estatus, as changed below.
        Dim pares = {"start", "0", "limit", "2", "sort", "TOTAL", "dir", "DESC", "fecha1", "", "fecha2", "", "serie", serie, "folio", "", "rfcE", "", "rfcR", "", "oc", "", "estatusPago", "", "estatus", ""}

        Dim r = Navegador.Json(n.Remote("loadFacturas", pares))
        ' totalCount counts all three matches even though limit is 2.
        Assert.Equal("3", r("totalCount"))
        Dim filas = Navegador.Datos(n.Remote("loadFacturas", pares))
        ' Sorted by TOTAL descending, 300 (folio 2) comes before 116 (folio 1). Folio 3, with 50,
        ' would be third and is left out by limit 2.
        Assert.Equal({"2", "1"}, filas.Select(Function(f) f("FOLIO")))
        ' FECHA is shown with slashes, and ADVERTENCIA carries "11" for a status-1 row.
        Assert.Equal({"2024/02/10", "Pendiente de Pago", "11", "Pendiente de pago", "AAA010101AAA"}, {filas(0)("FECHA"), filas(0)("ESTATUS"), filas(0)("ADVERTENCIA"), filas(0)("estatusPagoEncDesc"), filas(0)("RFC")})
        pares(1) = "2"
        filas = Navegador.Datos(n.Remote("loadFacturas", pares))
        ' Start 2 with limit 2 leaves only the third row, the invalid one.
        Assert.Equal(invalida(0), filas.Single()("ID").ToString())
        Assert.Equal({"No Valido Fiscal", "2"}, {filas(0)("ESTATUS"), filas(0)("ADVERTENCIA")})

        ' Filtros: fechas (con "/"), folio y estatus
        pares(1) = "0" : pares(3) = "10" : pares(9) = "2024/02/01" : pares(11) = "2024/03/31"
        ' Result order is not asserted, so the folios are sorted before comparing.
        Assert.Equal({"2", "3"}, Navegador.Datos(n.Remote("loadFacturas", pares)).Select(Function(f) f("FOLIO")).OrderBy(Function(f) f))
        pares(25) = "2"
        Assert.Equal("3", Navegador.Datos(n.Remote("loadFacturas", pares)).Single()("FOLIO"))
        ' Clearing estatus and fecha1 while setting folio 1 leaves folio 1 alone, because fecha2
        ' still bounds the range.
        pares(25) = "" : pares(15) = "1" : pares(9) = ""
        Assert.Equal("1", Navegador.Datos(n.Remote("loadFacturas", pares)).Single()("FOLIO"))

        ' A new Navegador has no session, so the list answers with a count of "-1".
        Assert.Contains("""totalCount"":""-1""", New Navegador().Remote("loadFacturas", pares))
    End Sub

    <Fact>
    Public Sub UploadPDF_OC_GuardaLosDosPdf()
        Dim n = Navegador.Entrar()
        ' Factura returns the id and the UUID, and (0) is the id.
        Dim id = Navegador.Factura("P", "1", "20240105", 116D)(0)
        Dim pdf = Encoding.ASCII.GetBytes("%PDF-1.4 factura")
        Dim oc = Encoding.ASCII.GetBytes("%PDF-1.4 orden de compra")
        ' When neither part is a PDF, the upload is refused with this message.
        Assert.Contains("no es un archivo PDF", n.Subir("uploadPDF_OC", {Tuple.Create("f.txt", pdf, "text/plain"), Tuple.Create("oc.txt", oc, "text/plain")}, "cfdId", id))
        ' Un campo de archivo vacio no guarda nada: el anexo no esta, y luego queda el guardado antes.
        Dim vacio = Tuple.Create("", New Byte() {}, "application/octet-stream")
        n.Subir("uploadPDF_OC", {Tuple.Create("f.pdf", pdf, "application/pdf"), vacio}, "cfdId", id)
        ' The empty second part stored no attachment, so the viewer reports it as missing.
        Assert.Contains("Anexo no ha sido Almacenado", Navegador.Texto(n.Viewer("oc", id)))
        ' Un archivo que no es PDF junto a uno bueno no se guarda ni se da por almacenado.
        Dim texto = Encoding.ASCII.GetBytes("no soy pdf")
        Dim resp = n.Subir("uploadPDF_OC", {Tuple.Create("f.txt", texto, "text/plain"), Tuple.Create("oc.pdf", oc, "application/pdf")}, "cfdId", id)
        Assert.DoesNotContain("CFD - CFDi Almacenado Correctamente", resp)
        resp = n.Subir("uploadPDF_OC", {Tuple.Create("f.pdf", pdf, "application/pdf"), Tuple.Create("oc.txt", texto, "text/plain")}, "cfdId", id)
        ' Each half is checked on its own: a non-PDF in either position keeps that part's success
        ' text out of the response.
        Assert.DoesNotContain("Complementario Almacenado Correctamente", resp)
        Dim g = Navegador.Sql("CfdRecepcion", "SELECT cfdPdf, cfdPdfExtra FROM recepcion_cfd WHERE cfdId = @p0", id).Rows(0)
        Assert.NotEqual(texto, CType(g(0), Byte()))
        ' Neither column may hold the text bytes after the two mixed uploads.
        Assert.NotEqual(texto, CType(g(1), Byte()))
        Assert.Contains("Archivo Almacenado Correctamente", n.Subir("uploadPDF_OC", {Tuple.Create("f.pdf", pdf, "application/pdf"), Tuple.Create("oc.pdf", oc, "application/pdf")}, "cfdId", id))
        ' This upload repeats the earlier empty second part after both PDFs were stored.
        n.Subir("uploadPDF_OC", {Tuple.Create("f.pdf", pdf, "application/pdf"), vacio}, "cfdId", id)
        Dim r = Navegador.Sql("CfdRecepcion", "SELECT cfdPdf, cfdPdfExtra FROM recepcion_cfd WHERE cfdId = @p0", id).Rows(0)
        Assert.Equal(pdf, CType(r(0), Byte()))
        ' PdfExtra still holds the order PDF, so an empty part leaves the attachment already
        ' stored untouched.
        Assert.Equal(oc, CType(r(1), Byte()))
    End Sub

    <Fact>
    Public Sub InsComment_RechazaYLoadComments_LoMuestra()
        Dim n = Navegador.Entrar()
        Dim id = Navegador.Factura("C", "1", "20240105", 116D)(0)
        ' Rejecting through a comment moves the voucher to status 5, "Rechazado" in loadEstatus.
        Assert.Contains("Documento Rechazado Correctamente", n.Remote("insComment", "cfdid", id, "comment", "Precio incorrecto"))
        Dim c = Navegador.Datos(n.Remote("loadComments", "id", id)).Single()
        ' cmtUser joins the license RFC and the user with a backslash.
        Assert.Equal({"Precio incorrecto", id, Navegador.RfcLicencia() & "\" & n.Usuario}, {c("cmtComentario"), c("cmtCfdId"), c("cmtUser")})
        Assert.Matches("^\d{4}/\d{2}/\d{2} \d{2}:\d{2}:\d{2}$", c("cmtFecha").ToString())
        Assert.Equal("5", Navegador.Sql("CfdRecepcion", "SELECT cfdEstatusId FROM recepcion_cfd WHERE cfdId = @p0", id).Rows(0)(0).ToString())
    End Sub

    <Fact>
    Public Sub AceptarDoc_AceptaUnaVez()
        Dim n = Navegador.Entrar()
        Dim id = Navegador.Factura("D", "1", "20240105", 116D)(0)
        Assert.Contains("Documento Aceptado Correctamente", n.Remote("aceptarDoc", "cfdid", id))
        ' A second acceptance of the same voucher answers "Previamente" instead of accepting
        ' again.
        Assert.Contains("Documento Aceptado Previamente", n.Remote("aceptarDoc", "cfdid", id))
        Assert.Equal(Navegador.RfcLicencia() & "\" & n.Usuario, Navegador.Sql("CfdRecepcion", "SELECT cfdUsuarioAcepta FROM recepcion_cfd WHERE cfdId = @p0", id).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub LoadEstatus_AceptadoComercial_Y_Pagado_CambianElEstatus()
        Dim n = Navegador.Entrar()
        Dim estatus = Navegador.Datos(n.Remote("loadEstatus")).ToDictionary(Function(e) e("estatusId").ToString(), Function(e) e("descripcion"))
        Assert.Equal({"Pendiente de Pago", "No Valido Fiscal", "Pagado", "Aceptado Comercial", "Rechazado"}, {estatus("1"), estatus("2"), estatus("3"), estatus("4"), estatus("5")})
        Dim a = Navegador.Factura("E", "1", "20240105", 116D)(0)
        Dim b = Navegador.Factura("E", "2", "20240105", 116D)(0)
        ' Both ids travel in the single param1 value, joined by "&".
        Assert.Contains("success:true", n.Remote("aceptadoComercial", "param1", a & "&" & b))
        Assert.Contains("success:true", n.Remote("pagado", "param1", b, "param2", "2024-03-15"))
        Dim r = Navegador.Sql("CfdRecepcion", "SELECT cfdEstatusId, cfdFechaPago FROM recepcion_cfd WHERE cfdId IN (@p0, @p1) ORDER BY cfdId", a, b)
        ' The first voucher gets status 4 with an empty payment date, not NULL. The second gets
        ' status 3, and its dash-separated date is stored as digits only.
        Assert.Equal({"4", "", "3", "20240315"}, {r.Rows(0)(0).ToString(), r.Rows(0)(1), r.Rows(1)(0).ToString(), r.Rows(1)(1)})
    End Sub

End Class
