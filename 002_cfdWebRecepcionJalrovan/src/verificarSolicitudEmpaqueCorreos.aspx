<%@ Page AutoEventWireup="false" CodeBehind="verificarSolicitudEmpaqueCorreos.aspx.vb" Inherits="cfdWebRecepcion_Jalrovan.correo" %>
<!DOCTYPE html>
<html>
<head><title>CFD WebRecepcion - Correo</title></head>
<body>
    <form id="form1" runat="server"></form>
</body>
</html>
