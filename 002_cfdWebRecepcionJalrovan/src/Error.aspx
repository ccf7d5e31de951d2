<%@ Page AutoEventWireup="false" CodeBehind="Error.aspx.vb" Inherits="cfdWebRecepcion_Jalrovan._Error" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>CFD WebRecepcion - Error</title>
    <link id="Link1" runat="server" />
    <link id="Link2" runat="server" />
</head>
<body>
    <form id="form1" runat="server">
        <h1>Error</h1>
        <p>Ocurrio un error en la aplicacion. <a href="Start.aspx">Volver al inicio</a></p>
    </form>
</body>
</html>
