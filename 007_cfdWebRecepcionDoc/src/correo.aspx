<%@ Page AutoEventWireup="false" Inherits="cfdWebRecepcionDoc.correo" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>CFD Manager Recepcion - correo</title></head>
<body>
<form id="form1" runat="server"></form>
</body>
</html>
