''' <summary>
''' Vouchers del cliente: archivo de informacion y de estatus (ExcelProcessor), consultas, asignacion a
''' una factura y baja.
''' </summary>
Public Class VouchersTests

    ''' <summary>
    ''' Returns one row in the order of encabezado. The invoice date is given as MM/dd/yyyy and the
    ''' due date as 03/01/2024.
    ''' </summary>
    Private Shared Function Voucher(ByVal id As String, ByVal factura As String, ByVal monto As String, ByVal tipo As String) As String()
        Return {id, factura, "01/31/2024", "SUP1", "AAA010101AAA", monto, "MXN", "30 DIAS", "03/01/2024", tipo}
    End Function

    Private Shared Function Vouchers(ByVal texto As String, ByVal ParamArray ids() As String) As List(Of Dictionary(Of String, Object))
        ' Keeps only rows whose VOUCHER is among ids and sorts them by voucher. This way, rows
        ' left on the shared data by other runs do not affect the checks.
        Return Navegador.Datos(texto).Where(Function(v) ids.Contains(v("VOUCHER").ToString())).OrderBy(Function(v) v("VOUCHER").ToString()).ToList()
    End Function

    <Fact>
    Public Sub ArchivosDeInformacionYEstatus_ConsultasAsignacionYBaja()
        Dim n = Navegador.Entrar()
        Dim u = Navegador.Unico()
        ' u makes every id unique per run. v1 through v3 also sort in that order, which the
        ' expected arrays rely on.
        Dim v1 = "V1" & u, v2 = "V2" & u, v3 = "V3" & u
        Dim f = Navegador.Factura("VO", "1", "20240131", 116D)
        Dim xlsx = "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"
        Dim encabezado = {"VOUCHER", "FACTURA", "FECHA_FACTURA", "IHSUPNO", "RFC", "MONTO_TOTAL", "MONEDA", "TERMINOS_PAGO", "FECHA_VENCIMIENTO", "IHTYPE"}

        ' A file that is not xlsx is refused on its extension.
        Assert.Contains("Extensión de archivo inválida", n.Subir("uploadVoucherFile", "v.csv", {1, 2}, "text/csv", "tipo", "InformacionVouchers"))
        ' v1's invoice number is the last 7 characters of f's 36-character UUID, taken from index
        ' 29, so v1 can be assigned to f later. v2 has no matching invoice, and v3 has type NC.
        Dim r = Navegador.Json(n.Subir("uploadVoucherFile", "info.xlsx", Navegador.Libro(encabezado, Voucher(v1, f(1).Substring(29), "116.00", "IN"), Voucher(v2, "ABCDEFG", "200.00", "IN"),
                                                                                Voucher(v3, "HIJKLMN", "16.00", "NC")), xlsx, "tipo", "InformacionVouchers"))
        Assert.True(CBool(r("success")), r("msg").ToString())
        Assert.Matches("^\d{14}$", r("vouIDProceso").ToString())
        Dim archivo = Navegador.Datos(n.Remote("loadInfoVoucher", "proceso", "InformacionVouchersFile", "archivo", r("archivo").ToString()))
        ' Dates are stored as yyyyMMdd, so 01/31/2024 becomes 20240131.
        Assert.Equal({v1, f(1).Substring(29), "20240131", "20240301", "IN"}, {archivo(0)("VOUCHER"), archivo(0)("FACTURA"), archivo(0)("FECHA_FACTURA"), archivo(0)("FECHA_VENCIMIENTO"), archivo(0)("IHTYPE")})
        Assert.Equal(3, archivo.Count)
        ' v2 is already stored, so uploading it again is refused.
        Assert.Contains("Voucher duplicado", n.Subir("uploadVoucherFile", "info.xlsx", Navegador.Libro(encabezado, Voucher(v2, "X", "1", "IN")), xlsx, "tipo", "InformacionVouchers"))
        ' Una celda vacia deja su columna vacia: las siguientes no se recorren.
        Dim v4 = "V4" & u, sinTerminos = Voucher(v4, "OPQRSTU", "50.00", "IN")
        ' Index 7 is TERMINOS_PAGO. The check below shows that the later columns, due date and
        ' type, are still read.
        sinTerminos(7) = ""
        Dim r4 = Navegador.Json(n.Subir("uploadVoucherFile", "info.xlsx", Navegador.Libro(encabezado, sinTerminos), xlsx, "tipo", "InformacionVouchers"))
        Assert.True(CBool(r4("success")), r4("msg").ToString())
        archivo = Navegador.Datos(n.Remote("loadInfoVoucher", "proceso", "InformacionVouchersFile", "archivo", r4("archivo").ToString()))
        Assert.Equal({v4, "", "20240301", "IN"}, {archivo(0)("VOUCHER"), archivo(0)("TERMINOS_PAGO"), archivo(0)("FECHA_VENCIMIENTO"), archivo(0)("IHTYPE")})

        ' With proceso InformacionVouchers and an empty archivo, the stored vouchers are listed,
        ' so all three appear.
        Assert.Equal({v1, v2, v3}, Vouchers(n.Remote("loadInfoVoucher", "proceso", "InformacionVouchers", "archivo", ""), v1, v2, v3).Select(Function(v) v("VOUCHER")))
        ' The NC voucher v3 is left out here and appears only in loadFindInfoVoucherNC below.
        Assert.Equal({v1, v2}, Vouchers(n.Remote("loadFindInfoVoucher"), v1, v2, v3).Select(Function(v) v("VOUCHER")))
        Dim uno = Vouchers(n.Remote("loadFindInfoVoucher"), v1).Single()
        Assert.Equal({"116.00", "SUP1", "AAA010101AAA"}, {uno("MONTO_TOTAL"), uno("IHSUPNO"), uno("RFC")})
        Assert.Equal({v3}, Vouchers(n.Remote("loadFindInfoVoucherNC"), v1, v2, v3).Select(Function(v) v("VOUCHER")))
        Dim proceso = Vouchers(n.Remote("loadEstatusVoucher", "idProceso", r("vouIDProceso").ToString()), v1, v2, v3)
        ' Each voucher from the first upload sits at estatus 1 under its process id.
        Assert.Equal({"1", "1", "1"}, proceso.Select(Function(v) v("ESTATUS")))

        ' La factura toma el voucher cuyo numero de factura son los ultimos 7 caracteres de su UUID, por el mismo monto.
        Assert.Contains("no coincide con la del voucher", n.Remote("updateVoucher", "prevVoucher", "", "voucher", v2, "cfdId", f(0)))
        Assert.Contains("Voucher actualizado correctamente", n.Remote("updateVoucher", "prevVoucher", "", "voucher", v1, "cfdId", f(0)))
        ' Once v1 is assigned to f, it is no longer listed.
        Assert.Equal({v2}, Vouchers(n.Remote("loadFindInfoVoucher"), v1, v2).Select(Function(v) v("VOUCHER")))

        ' Estatus: v1, asignado, queda pagado (3); v2 sin factura (1); uno que no existe (5).
        Threading.Thread.Sleep(1000)
        ' The status file has only VOUCHER and FECHAPAGO. Its three rows cover an assigned
        ' voucher, an unassigned one and an unknown one.
        r = Navegador.Json(n.Subir("uploadVoucherFile", "estatus.xlsx", Navegador.Libro({"VOUCHER", "FECHAPAGO"}, {v1, "03/15/2024"}, {v2, "03/16/2024"}, {"X" & u, "03/17/2024"}), xlsx, "tipo", "EstatusVouchers"))
        Assert.True(CBool(r("success")), r("msg").ToString())
        Dim estatus = Navegador.Datos(n.Remote("loadEstatusVoucherFromFile", "archivo", r("archivo").ToString()))
        ' Rows come back in file order, with FECHAPAGO turned from MM/dd/yyyy into yyyyMMdd.
        Assert.Equal({v1 & "|20240315|3", v2 & "|20240316|1", "X" & u & "|20240317|5"}, estatus.Select(Function(v) v("VOUCHER").ToString() & "|" & v("FECHAPAGO").ToString() & "|" & v("ESTATUS").ToString()))
        ' Paying v1 also updates the assigned invoice's row with the voucher, estatus 3 and the
        ' payment date.
        Dim pagada = Navegador.Sql("CfdRecepcion", "SELECT cfdVoucher, cfdEstatusId, cfdFechaPago FROM recepcion_cfd WHERE cfdId = @p0", f(0)).Rows(0)
        Assert.Equal({v1, "3", "20240315"}, {pagada(0).ToString(), pagada(1).ToString(), pagada(2).ToString()})

        Assert.Contains("Voucher Eliminado correctamente", n.Remote("deleteVoucher", "voucher", v2))
        ' The second delete finds nothing and answers in object-literal text.
        Assert.Contains("success:false, msg:'No existe el voucher " & v2, n.Remote("deleteVoucher", "voucher", v2))

        ' Un archivo de informacion y uno de estatus subidos a la vez desde dos sesiones no se mezclan.
        Dim otra = Navegador.Entrar(), hoja As New List(Of Object()) From {encabezado}
        ' Forty ids, V10 through V49 each followed by u, give the information upload more rows.
        ' The status upload starts 500 ms later from the other session.
        Dim ids = Enumerable.Range(10, 40).Select(Function(i) "V" & i & u).ToArray()
        hoja.AddRange(ids.Select(Function(id) CType(Voucher(id, "F" & id, "1.00", "IN"), Object())))
        Dim libroInfo = Navegador.Libro(hoja.ToArray()), libroPagos = Navegador.Libro({"VOUCHER", "FECHAPAGO"}, {"Y" & u, "03/17/2024"})
        Dim info = Task.Run(Function() n.Subir("uploadVoucherFile", "info.xlsx", libroInfo, xlsx, "tipo", "InformacionVouchers"))
        Threading.Thread.Sleep(500)
        Dim pagos = Task.Run(Function() otra.Subir("uploadVoucherFile", "estatus.xlsx", libroPagos, xlsx, "tipo", "EstatusVouchers"))
        r = Navegador.Json(info.Result)
        Assert.True(CBool(r("success")), r("msg").ToString())
        ' All 40 ids appear under the information upload's process id.
        Assert.Equal(ids.Length, Vouchers(n.Remote("loadEstatusVoucher", "idProceso", r("vouIDProceso").ToString()), ids).Count)
        r = Navegador.Json(pagos.Result)
        Assert.True(CBool(r("success")), r("msg").ToString())
        ' The other session's result holds only its own voucher, with estatus 5.
        Assert.Equal({"Y" & u & "|5"}, Navegador.Datos(otra.Remote("loadEstatusVoucherFromFile", "archivo", r("archivo").ToString())).Select(Function(v) v("VOUCHER").ToString() & "|" & v("ESTATUS").ToString()))
    End Sub

End Class
