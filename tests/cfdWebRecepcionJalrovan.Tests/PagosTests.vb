Imports System.Text

''' <summary>
''' Pagos publicados por layout (cargarPago, por 001), montos de notas de credito (insMontosE) y sus consultas.
''' </summary>
Public Class PagosTests

    <Fact>
    Public Sub CargarPago_PublicaLosPagosDeLosTresLayouts_Y_LoadRelacionadosLosMuestra()
        Dim n = Navegador.Entrar()
        ' f(0) is the invoice's cfdId and f(1) its UUID. All three layouts find the invoice by
        ' that UUID.
        Dim f = Navegador.Factura("PG", "1", "20240105", 116D)
        ' Layout dates are day/month/year, and loadRelacionados returns them as yyyy/MM/dd
        ' (15/03/2024 becomes 2024/03/15).
        Dim xml = "<?xml version=""1.0"" encoding=""UTF-8""?><Pagos><Pago FechaPago=""15/03/2024"" MontoPagado=""40.00"" Parcialidad=""1"" UUIDPrincipal=""" & f(1) & """ Mensaje="""" Factoraje=""""/></Pagos>"
        Assert.Contains("Pagos cargados correctamente", n.Subir("cargarPago", "pagos.xml", Encoding.UTF8.GetBytes(xml), "text/xml"))
        ' Pipe-delimited layout: a header row, then one row per payment with empty trailing
        ' fields. Rows end in CRLF or LF.
        Dim txt = "FECHA DE PAGO|MONTO PAGADO|PARCIALIDAD|UUID PRINCIPAL|MENSAJE|FACTORAJE|" & vbCrLf & "16/03/2024|30.50|2|" & f(1) & "|||" & vbLf
        Assert.Contains("Pagos cargados correctamente", n.Subir("cargarPago", "pagos.txt", Encoding.UTF8.GetBytes(txt), "text/plain"))
        ' The same six columns as a spreadsheet. The amount "20" comes back formatted as "20.00".
        Dim libro = Navegador.Libro({"FECHA DE PAGO", "MONTO PAGADO", "PARCIALIDAD", "UUID PRINCIPAL", "MENSAJE", "FACTORAJE"}, {"17/03/2024", "20", "3", f(1), "", ""})
        Assert.Contains("Pagos cargados correctamente", n.Subir("cargarPago", "pagos.xlsx", libro, "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"))

        Dim r = Navegador.Datos(n.Remote("loadRelacionados", "cfdId", f(0)))
        ' Rows come back in upload order, one per layout: 40.00, 30.50, then 20.00.
        Assert.Equal({"40.00", "30.50", "20.00"}, r.Select(Function(p) p("MontoPP")))
        ' Spot checks across rows: the first row's date, the second's installment, the third's
        ' uploading user, and the invoice's payment status and UUID.
        Assert.Equal({"2024/03/15", "2", n.Usuario, "Pendiente de pago", f(1)}, {r(0)("FechaPP"), r(1)("ParcialidadPP"), r(2)("UsrPP"), r(0)("EstatusPP"), r(0)("UUID")})
        ' The newest upload-log entry for this user is the last file sent, the spreadsheet.
        Assert.Equal("pagos.xlsx", Navegador.Sql("CfdRecepcion", "SELECT TOP 1 bitNombreArchivo FROM recepcion_bitacoraPago WHERE bitUsuario = @p0 ORDER BY bitId DESC", n.Usuario).Rows(0)(0))

        ' Un UUID sin factura no se publica; el layout con otra estructura no se lee.
        Dim otro = Guid.NewGuid().ToString().ToUpper()
        ' Reuses the valid text layout with a random UUID that matches no invoice.
        Dim e = Navegador.Json(n.Subir("cargarPago", "malo.txt", Encoding.UTF8.GetBytes(txt.Replace(f(1), otro)), "text/plain"))
        Assert.False(CBool(e("success")))
        ' The reply is JSON with success false and a detail line per UUID.
        Assert.Contains("UUID: " & otro & " - No existe la factura", e("detalle").ToString())
        Assert.Contains("no tiene la estructura correcta", n.Subir("cargarPago", "malo.xml", Encoding.UTF8.GetBytes("<Otros/>"), "text/xml"))
        ' Neither failed upload added a payment, so the count stays at the three above.
        Assert.Equal(3, Navegador.Datos(n.Remote("loadRelacionados", "cfdId", f(0))).Count)
    End Sub

    <Fact>
    Public Sub InsMontosE_CompensaLasFacturasRelacionadas()
        Dim n = Navegador.Entrar()
        Dim a = Navegador.Factura("ME", "1", "20240105", 116D)
        Dim b = Navegador.Factura("ME", "2", "20240105", 50D)
        ' A credit note (type E) for 100, created with estatus 2, to be spread over invoices of
        ' 116 and 50.
        Dim nc = Navegador.Factura("ME", "3", "20240110", 100D, "E", estatus:="2")
        ' 60 + 30 = 90 does not equal the note's total of 100, so nothing is applied.
        Assert.Contains("no es igual a los montos", n.Remote("insMontosE", "cfdIdE", nc(0), "totalE", "100", "montosE", "{" & a(1) & ":60," & b(1) & ":30}"))
        ' The sum is 100, but 60 is more than the 50 owed on the second invoice.
        Dim r = Navegador.Json(n.Remote("insMontosE", "cfdIdE", nc(0), "totalE", "100", "montosE", "{" & a(1) & ":40," & b(1) & ":60}"))
        Assert.False(CBool(r("success")))
        Assert.Contains("excede el saldo insoluto", r("msg").ToString())

        ' 60 + 40 = 100, and each amount fits within its invoice's balance.
        Assert.Equal("Montos cargados correctamente", Navegador.Json(n.Remote("insMontosE", "cfdIdE", nc(0), "totalE", "100", "montosE", "{" & a(1) & ":60," & b(1) & ":40}"))("msg"))
        Dim s = Navegador.Sql("CfdRecepcion", "SELECT peTotalCompensado, peTotalInsoluto, estatusPagoEncId FROM recepcion_cfd WHERE cfdId IN (@p0, @p1) ORDER BY cfdId", a(0), b(0))
        ' First invoice: 60 compensated and 116 - 60 = 56 outstanding. Second: 40 and 50 - 40 =
        ' 10. Both end in payment status 2, which loadEstatusPagoEnc lists as "Pago parcial".
        Assert.Equal({60D, 56D, 2, 40D, 10D, 2}, {s.Rows(0)(0), s.Rows(0)(1), s.Rows(0)(2), s.Rows(1)(0), s.Rows(1)(1), s.Rows(1)(2)})
        ' Once the note is applied, its status moves from 2 to 1.
        Assert.Equal(1, Navegador.Sql("CfdRecepcion", "SELECT cfdEstatusId FROM recepcion_cfd WHERE cfdId = @p0", nc(0)).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub LoadCmpPagoNC_Y_LoadEstatusPagoEnc()
        Dim n = Navegador.Entrar()
        ' A unique series isolates this test's vouchers through the serieNP filter.
        Dim serie = Navegador.Unico()
        Navegador.Factura(serie, "1", "20240105", 116D)
        Dim nc = Navegador.Factura(serie, "2", "20240106", 16D, "E")
        Dim pago = Navegador.Factura(serie, "3", "20240107", 0D, "P")
        ' Values sit at odd indexes: 3 is the limit, 7 the sort direction and 21 tipoComprobante,
        ' which the steps below overwrite.
        Dim pares = {"start", "0", "limit", "10", "sort", "FOLIO", "dir", "ASC", "fecha1NP", "", "fecha2NP", "", "serieNP", serie, "folioNP", "", "rfcENP", "",
                     "rfcRNP", "", "tipoComprobante", "", "estatusNP", "", "voucher", ""}
        Dim filas = Navegador.Datos(n.Remote("loadCmpPagoNC", pares))
        Assert.Equal({nc(0), pago(0)}, filas.Select(Function(f) f("ID").ToString()))
        Assert.Equal({"E", "2024/01/06", "MXN", nc(1)}, {filas(0)("TIPOCOMPROBANTE"), filas(0)("FECHA"), filas(0)("MONEDA"), filas(0)("UUID")})
        ' A lowercase "p" type filter still selects only the payment voucher.
        pares(21) = "p"
        Assert.Equal(pago(0), Navegador.Datos(n.Remote("loadCmpPagoNC", pares)).Single()("ID").ToString())
        ' With limit 1, no type filter and descending folio, the one row returned is the payment,
        ' folio 3.
        pares(3) = "1" : pares(21) = "" : pares(7) = "DESC"
        Assert.Equal(pago(0), Navegador.Datos(n.Remote("loadCmpPagoNC", pares)).Single()("ID").ToString())
        ' Without a session the query answers with totalCount -1.
        Assert.Contains("""totalCount"":""-1""", New Navegador().Remote("loadCmpPagoNC", pares))

        Assert.Equal({"1|Pendiente de pago", "2|Pago parcial", "3|Pagado"}, Navegador.Datos(n.Remote("loadEstatusPagoEnc")).Select(Function(e) e("estatusPagoEncId").ToString() & "|" & e("estatusPagoEncDesc").ToString()))
    End Sub

End Class
