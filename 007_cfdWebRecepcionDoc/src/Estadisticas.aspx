<%@ Page AutoEventWireup="false" Inherits="cfdWebRecepcionDoc.Estadisticas" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>CFD Manager Recepcion - Estadisticas</title></head>
<body>
<form id="form1" runat="server"></form>
<h1>Estadisticas</h1>
<p>Usuario <%: usuario %> (<%: nombre %>), Version <%: Version %></p>
<p><a href="MainPage.aspx">MainPage</a></p>
<form method="post" action="remote.aspx?opcion=loadgraffiscales">
  rfc <input name="rfc" /> year <input name="year" /> <button>loadgraffiscales</button>
  <button formaction="remote.aspx?opcion=loadgraffiscalesMes">loadgraffiscalesMes</button>
  <button formaction="remote.aspx?opcion=loadgraffiscalesYear">loadgraffiscalesYear</button>
  <button formaction="remote.aspx?opcion=loadRfcEmisor">loadRfcEmisor</button> <button formaction="remote.aspx?opcion=loadYears">loadYears</button>
</form>
</body>
</html>
