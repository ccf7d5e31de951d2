<%@ Page AutoEventWireup="false" CodeBehind="Viewer.aspx.vb" Inherits="cfdWebRecepcion_Jalrovan.Viewer" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>CFD WebRecepcion - Documentos</title>
    <link id="Link1" runat="server" />
    <link id="Link2" runat="server" />
</head>
<body>
    <form id="form1" runat="server"></form>
</body>
</html>
