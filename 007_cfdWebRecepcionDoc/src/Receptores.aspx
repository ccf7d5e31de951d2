<%@ Page AutoEventWireup="false" Inherits="cfdWebRecepcionDoc.Receptores" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>CFD Manager Recepcion - Receptores</title></head>
<body>
<form id="form1" runat="server"></form>
<h1>Receptores</h1>
<p>Usuario <%: usuario %> (<%: nombre %>), Version <%: Version %></p>
<p><a href="MainPage.aspx">MainPage</a></p>
<form method="post" action="remote.aspx?opcion=loadReceptores">
  <button>loadReceptores</button>
</form>
<form method="post" action="remote.aspx?opcion=insReceptor">
  rfc <input name="rfc" /> razonS <input name="razonS" /> licencia <input name="licencia" /> smtpD <input name="smtpD" /> smtpP <input name="smtpP" />
  mail <input name="mail" /> mailP <input name="mailP" type="password" /> mailA <select name="mailA"><option>false</option><option>true</option></select>
  mailUser <input name="mailUser" /> mailPass <input name="mailPass" type="password" /> mailDominio <input name="mailDominio" />
  <button>insReceptor</button> <button formaction="remote.aspx?opcion=updReceptor">updReceptor</button>
  <button formaction="remote.aspx?opcion=delReceptor">delReceptor</button>
</form>
</body>
</html>
