<%@ Page AutoEventWireup="false" CodeBehind="Logotipo.aspx.vb" Inherits="cfdWebRecepcion_Jalrovan.Logotipo" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>CFD WebRecepcion - Logotipos</title>
    <link id="Link1" runat="server" />
    <link id="Link2" runat="server" />
</head>
<body>
    <form id="form1" runat="server">
        <h1>Logotipos</h1>
        <p>Version <%: version %> | Usuario <%: usuario %> (<%: nombre %>) | RFC <%: usrRfc %></p>
        <p><a href="MainPage.aspx">Pagina principal</a></p>
    </form>

    <form method="post" action="remote.aspx?opcion=loadLogotipos">
        <input type="submit" value="Logotipos cargados" />
    </form>
    <form method="post" action="remote.aspx?opcion=uploadLogo" enctype="multipart/form-data">
        RFC receptor <input type="text" name="rfc" /> Logotipo (jpg, png, tif) <input type="file" name="logo" />
        <input type="submit" value="Cargar logotipo" />
    </form>
    <form method="post" action="remote.aspx?opcion=encriptarParams">
        <input type="hidden" name="param1" value="logo" /> RFC receptor <input type="text" name="param2" />
        <input type="submit" value="Liga para ver el logotipo" />
    </form>
    <form method="get" action="Viewer.aspx">
        Liga <input type="text" name="params" /> <input type="submit" value="Ver" />
    </form>

    <h2>Imagen de bienvenida</h2>
    <form method="post" action="remote.aspx?opcion=loadImgBienvenida">
        <input type="submit" value="Ver imagen actual" />
    </form>
    <form method="post" action="remote.aspx?opcion=uploadImgBienvenida" enctype="multipart/form-data">
        Imagen (png, jpg, gif) <input type="file" name="imagen" />
        <input type="submit" value="Cargar imagen" />
    </form>
</body>
</html>
