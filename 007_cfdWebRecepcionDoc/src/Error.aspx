<%@ Page AutoEventWireup="false" Inherits="cfdWebRecepcionDoc._Error" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>CFD Manager Recepcion - Error</title></head>
<body>
<form id="form1" runat="server"></form>
<h1>Error</h1>
<p>Version <%: Version %></p>
<p><a href="Start.aspx">Start</a></p>
</body>
</html>
