<%@ Page AutoEventWireup="false" CodeBehind="Start.aspx.vb" Inherits="cfdWebRecepcion_Jalrovan.Start" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>CFD WebRecepcion Servicio Jalrovan</title>
    <link id="Link1" runat="server" />
    <link id="Link2" runat="server" />
</head>
<body>
    <form id="form1" runat="server">
        <h1>CFD WebRecepcion Servicio Jalrovan</h1>
        <p>Version <%: Version %> - <%: copyright %></p>
    </form>

    <h2>Iniciar sesion</h2>
    <form method="post" action="remote.aspx?opcion=login">
        Usuario <input type="text" name="user" /> Password <input type="password" name="pass" />
        <input type="submit" value="Entrar" />
    </form>
    <p><a href="MainPage.aspx">Ir a la pagina principal</a></p>

    <h2>Verificar captcha</h2>
    <form method="post" action="remote.aspx?opcion=checkCaptcha">
        <div class="g-recaptcha" data-sitekey="<%: sitekey %>"></div>
        Respuesta <input type="text" name="response" />
        <input type="submit" value="Verificar" />
    </form>

    <h2>Recuperar password</h2>
    <form method="post" action="remote.aspx?opcion=recuperacionPass">
        Usuario <input type="text" name="valorUser" /> Correo <input type="text" name="valorCorreo" />
        Captcha <input type="text" name="valorCaptcha" />
        <input type="submit" value="Enviar password generico" />
    </form>

    <h2>Cerrar la sesion abierta de un usuario</h2>
    <form method="post" action="remote.aspx?opcion=logoutUser">
        Usuario <input type="text" name="user" /> Password <input type="password" name="pass" />
        Confirmar password <input type="password" name="pass2" /> Captcha <input type="text" name="captcha" />
        <input type="submit" value="Cerrar sesion" />
    </form>
</body>
</html>
