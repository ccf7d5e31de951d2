<%@ Page AutoEventWireup="false" Inherits="cfdWebRecepcionDoc.MainPage" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>CFD Manager Recepcion</title></head>
<body>
<form id="form1" runat="server"></form>
<h1>CFD Manager Recepcion</h1>
<p>Usuario <%: usuario %> (<%: nombre %>), Version <%: Version %></p>
<p>usrBuscar <%: usrBuscar %>, usrBuscarT <%: usrBuscarT %>, usrCargar <%: usrCargar %>, usrVpdf <%: usrVpdf %>, usrVxml <%: usrVxml %>,
  usrDpdf <%: usrDpdf %>, usrDxml <%: usrDxml %>, usrAdmin <%: usrAdmin %>, listasNegras <%: listasnegras %></p>
<p><a href="usuarios.aspx">Usuarios</a> <a href="Receptores.aspx">Receptores</a> <a href="FtpSat.aspx">FtpSat</a> <a href="Estadisticas.aspx">Estadisticas</a></p>
<form method="post" action="remote.aspx?opcion=loadFacturas">
  start <input name="start" value="0" /> limit <input name="limit" value="25" /> sort <input name="sort" value="ID" /> dir <input name="dir" value="DESC" />
  fecha1 <input name="fecha1" placeholder="yyyy/MM/dd" /> fecha2 <input name="fecha2" placeholder="yyyy/MM/dd" /> serie <input name="serie" />
  folio <input name="folio" /> rfcE <input name="rfcE" /> rfcR <input name="rfcR" /> estatusLN <input name="estatusLN" />
  <button>loadFacturas</button>
</form>
<form method="post" action="remote.aspx?opcion=loadRfcE1">
  <button>loadRfcE1</button> <button formaction="remote.aspx?opcion=loadRfcR1">loadRfcR1</button>
  <button formaction="remote.aspx?opcion=loadEstatusLN">loadEstatusLN</button> <button formaction="remote.aspx?opcion=loadValidacion">loadValidacion</button>
  <button formaction="remote.aspx?opcion=btnSoporte">btnSoporte</button> <button formaction="remote.aspx?opcion=logout">logout</button>
</form>
<form method="post" action="remote.aspx?opcion=loadRfcE2">
  id <input name="id" /> <button>loadRfcE2</button> <button formaction="remote.aspx?opcion=loadRfcR2">loadRfcR2</button>
</form>
<form method="post" action="remote.aspx?opcion=uploadFile" enctype="multipart/form-data">
  XML <input type="file" name="file" accept=".xml,text/xml" /> <button>uploadFile</button>
</form>
<form method="post" action="remote.aspx?opcion=uploadPdfExtra" enctype="multipart/form-data">
  cfdId <input name="cfdId" /> PDF <input type="file" name="pdfCfd" accept=".pdf" /> PDF extra <input type="file" name="pdfExtra" accept=".pdf" />
  <button>uploadPdfExtra</button>
</form>
<form method="post" action="remote.aspx?opcion=encriptarParams">
  param1 <select name="param1"><option>pdf</option><option>xml</option><option>oc</option><option>downloadPdf</option><option>downloadXml</option><option>generarXLS</option><option>pdfValidacion</option></select>
  param2 <input name="param2" /> <button>encriptarParams</button>
</form>
<form method="get" action="Viewer.aspx">
  params <input name="params" /> <button>Viewer</button>
</form>
<form method="post" action="remote.aspx?opcion=updPassMenu">
  pass <input name="pass" type="password" /> <button>updPassMenu</button>
</form>
<form method="post" action="remote.aspx?opcion=generaTicketZoho">
  txtSubjectZoho <input name="txtSubjectZoho" /> txtDescripciponTicketZoho <input name="txtDescripciponTicketZoho" />
  cmbPrioridad <select name="cmbPrioridad"><option>High</option><option>Medium</option><option>Low</option></select>
  txtCorreoZoho <input name="txtCorreoZoho" /> txtTelefonoZoho <input name="txtTelefonoZoho" /> <button>generaTicketZoho</button>
</form>
<form method="post" action="remote.aspx?opcion=loadBitacoraLN">
  rfcEmisor <input name="rfcEmisor" /> <button>loadBitacoraLN</button>
</form>
</body>
</html>
