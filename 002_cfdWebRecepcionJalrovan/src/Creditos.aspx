<%@ Page AutoEventWireup="false" CodeBehind="Creditos.aspx.vb" Inherits="cfdWebRecepcion_Jalrovan.Creditos" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>CFD WebRecepcion - Creditos</title>
    <link id="Link1" runat="server" />
    <link id="Link2" runat="server" />
</head>
<body>
    <form id="form1" runat="server">
        <h1>Creditos</h1>
        <p>Version <%: version %> | Usuario <%: usuario %> (<%: nombre %>) | RFC <%: usrRfc %></p>
        <p><a href="MainPage.aspx">Pagina principal</a></p>
    </form>

    <form method="post" action="remote.aspx?opcion=loadCreditos">
        <input type="submit" value="Consultar creditos" />
    </form>
</body>
</html>
