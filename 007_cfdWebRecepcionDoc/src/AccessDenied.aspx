<%@ Page AutoEventWireup="false" Inherits="cfdWebRecepcionDoc.AccessDenied" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>CFD Manager Recepcion - Acceso denegado</title></head>
<body>
<form id="form1" runat="server"></form>
<h1>Acceso denegado</h1>
<p>Usuario <%: usuario %> no tiene acceso a <%: pagina %>. Version <%: Version %></p>
<p><a href="Start.aspx">Start</a></p>
</body>
</html>
