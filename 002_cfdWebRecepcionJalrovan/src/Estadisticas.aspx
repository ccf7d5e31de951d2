<%@ Page AutoEventWireup="false" CodeBehind="Estadisticas.aspx.vb" Inherits="cfdWebRecepcion_Jalrovan.Estadisticas" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>CFD WebRecepcion - Estadisticas</title>
    <link id="Link1" runat="server" />
    <link id="Link2" runat="server" />
</head>
<body>
    <form id="form1" runat="server">
        <h1>Estadisticas</h1>
        <p>Version <%: version %> | Usuario <%: usuario %> (<%: nombre %>) | RFC <%: usrRfc %></p>
        <p><a href="MainPage.aspx">Pagina principal</a></p>
    </form>

    <form method="post" action="remote.aspx?opcion=loadCboRFC">
        <input type="submit" value="RFC receptores" />
    </form>
    <form method="post" action="remote.aspx?opcion=loadgraffiscales">
        Fecha inicial <input type="text" name="fechaI" placeholder="yyyy/MM/dd" /> Fecha final <input type="text" name="fechaF" placeholder="yyyy/MM/dd" />
        <input type="submit" value="Comprobantes por estatus fiscal" />
    </form>
    <form method="post" action="remote.aspx?opcion=loadgrafComercial">
        Fecha inicial <input type="text" name="fechaI" placeholder="yyyy/MM/dd" /> Fecha final <input type="text" name="fechaF" placeholder="yyyy/MM/dd" />
        <input type="submit" value="Comprobantes por estatus comercial" />
    </form>
</body>
</html>
