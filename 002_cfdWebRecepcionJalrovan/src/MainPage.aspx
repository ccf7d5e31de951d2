<%@ Page AutoEventWireup="false" CodeBehind="MainPage.aspx.vb" Inherits="cfdWebRecepcion_Jalrovan.MainPage" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>CFD WebRecepcion Servicio Jalrovan</title>
    <link id="Link1" runat="server" />
    <link id="Link2" runat="server" />
</head>
<body>
    <form id="form1" runat="server">
        <h1>CFD WebRecepcion Servicio Jalrovan</h1>
        <p>Version <%: version %> - <%: copyright %></p>
        <p>Usuario <%: usuario %> (<%: nombre %>) | RFC <%: usrRfc %></p>
        <p>Permisos: buscar <%: usrBuscar %>, ver PDF <%: usrVpdf %>, ver XML <%: usrVxml %>, cargar <%: usrCargar %>,
            descargar PDF <%: usrDpdf %>, descargar XML <%: usrDxml %>, aceptar <%: usrAceptar %>, addenda <%: usrAddenda %>,
            administrador <%: usrAdmin %>, cargar notas de credito <%: usrCargaNC %>, aceptado comercial <%: usrAceptarComercial %>,
            pagar <%: usrPagar %>, cargar pagos <%: usrCargaPago %></p>
        <p><a href="Usuarios.aspx">Usuarios</a> | <a href="Creditos.aspx">Creditos</a> | <a href="Estadisticas.aspx">Estadisticas</a> | <a href="Logotipo.aspx">Logotipos</a></p>
    </form>

    <h2>Sesion</h2>
    <form method="post" action="remote.aspx?opcion=ValidaUsuario"><input type="submit" value="Validar sesion" /></form>
    <form method="post" action="remote.aspx?opcion=loadImgBienvenida"><input type="submit" value="Imagen de bienvenida" /></form>
    <form method="post" action="remote.aspx?opcion=cambioPass">
        Password actual <input type="password" name="passActual" /> Nuevo <input type="password" name="passNuevo1" /> Confirmar <input type="password" name="passNuevo2" />
        <input type="submit" value="Cambiar password" />
    </form>
    <form method="post" action="remote.aspx?opcion=logout"><input type="submit" value="Salir" /></form>

    <h2>Comprobantes</h2>
    <form method="post" action="remote.aspx?opcion=loadFacturas">
        <input type="hidden" name="start" value="0" /> Renglones <input type="text" name="limit" value="50" />
        Orden <input type="text" name="sort" value="ID" /> <input type="text" name="dir" value="DESC" />
        Fecha inicial <input type="text" name="fecha1" placeholder="yyyy/MM/dd" /> Fecha final <input type="text" name="fecha2" placeholder="yyyy/MM/dd" />
        Serie <input type="text" name="serie" /> Folio <input type="text" name="folio" /> RFC emisor <input type="text" name="rfcE" /> RFC receptor <input type="text" name="rfcR" />
        OC <input type="text" name="oc" /> Estatus <input type="text" name="estatus" /> Estatus de pago <input type="text" name="estatusPago" />
        <input type="submit" value="Buscar" />
    </form>
    <form method="post" action="remote.aspx?opcion=loadEstatus"><input type="submit" value="Estatus" /></form>
    <form method="post" action="remote.aspx?opcion=loadEstatusPagoEnc"><input type="submit" value="Estatus de pago" /></form>
    <form method="post" action="remote.aspx?opcion=aceptarDoc">
        Id <input type="text" name="cfdid" /> <input type="submit" value="Aceptar" />
    </form>
    <form method="post" action="remote.aspx?opcion=aceptadoComercial">
        Ids separados por &amp; <input type="text" name="param1" /> <input type="submit" value="Aceptado comercial" />
    </form>
    <form method="post" action="remote.aspx?opcion=pagado">
        Ids separados por &amp; <input type="text" name="param1" /> Fecha de pago <input type="text" name="param2" placeholder="yyyy/MM/dd" />
        <input type="submit" value="Pagado" />
    </form>
    <form method="post" action="remote.aspx?opcion=loadRelacionados">
        Id <input type="text" name="cfdId" /> <input type="submit" value="Pagos relacionados" />
    </form>

    <h2>Documentos</h2>
    <form method="post" action="remote.aspx?opcion=encriptarParams">
        Tipo <select name="param1"><option>pdf</option><option>xml</option><option>oc</option><option>val</option><option>downloadPdf</option><option>downloadXml</option>
            <option>generarXLS</option><option>generarXlsEP</option><option>generarXLSImpuestos</option><option>generarXLSImpuestosCRP</option><option>downloadDocs</option></select>
        Id(s) o parametros <input type="text" name="param2" />
        <input type="submit" value="Liga del documento" />
        <br />Reportes de Excel: fecha1,fecha2,serie,folio,rfcE,rfcR,oc,estatus,tipo,estatusPago (generarXlsEP: fecha1,fecha2,serie,folio,rfcE,rfcR,tipoComprobante,estatus,voucher;
        generarXLSImpuestosCRP: fecha,fechaPago,serie,folio,rfcE,rfcR,tipoComprobante,estatus,voucher), fechas yyyy/MM/dd
    </form>
    <form method="get" action="Viewer.aspx">
        Liga <input type="text" name="params" /> <input type="submit" value="Ver" />
    </form>

    <h2>Carga de comprobantes</h2>
    <form method="post" action="remote.aspx?opcion=uploadFile" enctype="multipart/form-data">
        Tipo <select name="cmp"><option value="I">Ingreso, traslado y nomina</option><option value="E">Nota de credito</option><option value="P">Pago</option></select>
        Voucher <input type="text" name="voucherCFD" /> XML <input type="file" name="archivo" accept=".xml" />
        <input type="submit" value="Validar" />
    </form>
    <form method="post" action="remote.aspx?opcion=uploadFiles" enctype="multipart/form-data" onsubmit="return enviarOctetos(this)">
        Tipo <select name="cmp"><option value="I">Ingreso, traslado y nomina</option><option value="E">Nota de credito</option><option value="P">Pago</option></select>
        XML <input type="file" name="archivo" accept=".xml" />
        <input type="submit" value="Validar (carga multiple)" />
    </form>
    <script>
        // uploadFiles lee el xml de la parte application/octet-stream, como la envia un cargador multiple.
        function enviarOctetos(f) {
            var datos = new FormData(), a = f.archivo.files[0];
            datos.append('cmp', f.cmp.value);
            datos.append('archivo', new Blob([a], { type: 'application/octet-stream' }), a.name);
            fetch(f.action, { method: 'POST', body: datos }).then(function (r) { return r.text(); }).then(function (t) { document.body.textContent = t; });
            return false;
        }
    </script>
    <form method="post" action="remote.aspx?opcion=LoadValidacion"><input type="submit" value="Resultado de la ultima validacion" /></form>
    <form method="post" action="remote.aspx?opcion=insMontosE">
        Id de la nota de credito <input type="text" name="cfdIdE" /> Total <input type="text" name="totalE" />
        Montos <input type="text" name="montosE" placeholder="{uuid:monto,uuid:monto}" />
        <input type="submit" value="Asignar montos" />
    </form>
    <form method="post" action="remote.aspx?opcion=uploadPDF_OC" enctype="multipart/form-data">
        Id <input type="text" name="cfdId" /> PDF del CFDI <input type="file" name="pdf" accept=".pdf" /> Documento complementario <input type="file" name="oc" accept=".pdf" />
        <input type="submit" value="Cargar PDF" />
    </form>

    <h2>Comentarios</h2>
    <form method="post" action="remote.aspx?opcion=insComment">
        Id <input type="text" name="cfdid" /> Comentario <input type="text" name="comment" /> <input type="submit" value="Rechazar con comentario" />
    </form>
    <form method="post" action="remote.aspx?opcion=loadComments">
        Id <input type="text" name="id" /> <input type="submit" value="Ver comentarios" />
    </form>

    <h2>Pagos y notas de credito</h2>
    <form method="post" action="remote.aspx?opcion=cargarPago" enctype="multipart/form-data">
        Layout (xml, txt, xlsx) <input type="file" name="layout" /> <input type="submit" value="Cargar pagos" />
    </form>
    <form method="post" action="remote.aspx?opcion=loadCmpPagoNC">
        <input type="hidden" name="start" value="0" /> Renglones <input type="text" name="limit" value="50" />
        Orden <input type="text" name="sort" value="ID" /> <input type="text" name="dir" value="DESC" />
        Fecha inicial <input type="text" name="fecha1NP" placeholder="yyyy/MM/dd" /> Fecha final <input type="text" name="fecha2NP" placeholder="yyyy/MM/dd" />
        Serie <input type="text" name="serieNP" /> Folio <input type="text" name="folioNP" /> RFC emisor <input type="text" name="rfcENP" /> RFC receptor <input type="text" name="rfcRNP" />
        Tipo <input type="text" name="tipoComprobante" /> Estatus <input type="text" name="estatusNP" /> Voucher <input type="text" name="voucher" />
        <input type="submit" value="Buscar" />
    </form>

    <h2>Vouchers</h2>
    <form method="post" action="remote.aspx?opcion=uploadVoucherFile" enctype="multipart/form-data">
        Tipo <select name="tipo"><option>InformacionVouchers</option><option>EstatusVouchers</option></select>
        Excel <input type="file" name="excel" accept=".xls,.xlsx" /> <input type="submit" value="Procesar archivo" />
    </form>
    <form method="post" action="remote.aspx?opcion=loadInfoVoucher">
        Proceso <select name="proceso"><option>InformacionVouchers</option><option>InformacionVouchersFile</option></select>
        Archivo <input type="text" name="archivo" /> <input type="submit" value="Ver vouchers" />
    </form>
    <form method="post" action="remote.aspx?opcion=loadEstatusVoucher">
        Id de proceso <input type="text" name="idProceso" /> <input type="submit" value="Estatus de vouchers" />
    </form>
    <form method="post" action="remote.aspx?opcion=loadEstatusVoucherFromFile">
        Archivo <input type="text" name="archivo" /> <input type="submit" value="Estatus del archivo" />
    </form>
    <form method="post" action="remote.aspx?opcion=loadFindInfoVoucher"><input type="submit" value="Mis vouchers" /></form>
    <form method="post" action="remote.aspx?opcion=loadFindInfoVoucherNC"><input type="submit" value="Mis vouchers de notas de credito" /></form>
    <form method="post" action="remote.aspx?opcion=updateVoucher">
        Id <input type="text" name="cfdId" /> Voucher anterior <input type="text" name="prevVoucher" /> Voucher <input type="text" name="voucher" />
        <input type="submit" value="Asignar voucher" />
    </form>
    <form method="post" action="remote.aspx?opcion=deleteVoucher">
        Voucher <input type="text" name="voucher" /> <input type="submit" value="Borrar voucher" />
    </form>

    <h2>Soporte</h2>
    <form method="post" action="remote.aspx?opcion=generaTicketZoho">
        Asunto <input type="text" name="txtSubjectZoho" /> Descripcion <input type="text" name="txtDescripciponTicketZoho" />
        Prioridad <select name="cmbPrioridad"><option>Low</option><option>Medium</option><option>High</option></select>
        Correo <input type="text" name="txtCorreoZoho" /> Telefono <input type="text" name="txtTelefonoZoho" />
        <input type="submit" value="Crear ticket" />
    </form>
</body>
</html>
