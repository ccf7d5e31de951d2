<%@ Page AutoEventWireup="false" CodeBehind="AccessDenied.aspx.vb" Inherits="cfdWebRecepcion_Jalrovan.AccessDenied" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>CFD WebRecepcion - Acceso denegado</title>
    <link id="Link1" runat="server" />
    <link id="Link2" runat="server" />
</head>
<body>
    <form id="form1" runat="server">
        <h1>Acceso denegado</h1>
        <p>El usuario <b><%: usuario %></b> no tiene acceso a la pagina <b><%: pagina %></b>.</p>
        <p><a href="Start.aspx">Iniciar sesion</a></p>
    </form>
</body>
</html>
