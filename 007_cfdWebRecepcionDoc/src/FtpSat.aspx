<%@ Page AutoEventWireup="false" Inherits="cfdWebRecepcionDoc.FtpSat" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>CFD Manager Recepcion - FtpSat</title></head>
<body>
<form id="form1" runat="server"></form>
<h1>FtpSat</h1>
<p>Usuario <%: usuario %> (<%: nombre %>), Version <%: Version %></p>
<p><a href="MainPage.aspx">MainPage</a></p>
<form method="post" action="remote.aspx?opcion=uploadFtpF">
  file <input name="file" /> <button>uploadFtpF</button> <button formaction="remote.aspx?opcion=uploadFtpC">uploadFtpC</button>
</form>
</body>
</html>
