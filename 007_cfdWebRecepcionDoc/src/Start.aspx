<%@ Page AutoEventWireup="false" Inherits="cfdWebRecepcionDoc.Start" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>CFD Manager Recepcion</title></head>
<body>
<form id="form1" runat="server"></form>
<h1>CFD Manager Recepcion</h1>
<p>Version <%: Version %></p>
<form method="post" action="remote.aspx?opcion=login">
  Usuario <input name="user" /> Contrase&ntilde;a <input name="pass" type="password" />
  <button>login</button>
</form>
<p><a href="MainPage.aspx">MainPage</a></p>
</body>
</html>
