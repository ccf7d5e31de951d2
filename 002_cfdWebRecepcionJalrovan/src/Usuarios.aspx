<%@ Page AutoEventWireup="false" CodeBehind="Usuarios.aspx.vb" Inherits="cfdWebRecepcion_Jalrovan.Usuarios" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>CFD WebRecepcion - Usuarios</title>
    <link id="Link1" runat="server" />
    <link id="Link2" runat="server" />
</head>
<body>
    <form id="form1" runat="server">
        <h1>Usuarios</h1>
        <p>Version <%: version %> | Usuario <%: usuario %> (<%: nombre %>) | RFC <%: usrRfc %> | Administrador <%: usrAdmin %> | Usuarios permitidos <%: cantUsr %></p>
        <p><a href="MainPage.aspx">Pagina principal</a></p>
    </form>

    <form method="post" action="remote.aspx?opcion=loadUsr"><input type="submit" value="Lista de usuarios" /></form>
    <form method="post" action="remote.aspx?opcion=getUsr"><input type="submit" value="Mis datos" /></form>

    <h2>Alta de usuario</h2>
    <form method="post" action="remote.aspx?opcion=insUsuario">
        Usuario <input type="text" name="usrName" /> Nombre <input type="text" name="usrNombre" />
        Apellido paterno <input type="text" name="usrApP" /> Apellido materno <input type="text" name="usrApM" />
        Correo <input type="text" name="usrCorreo" /> CC <input type="text" name="usrCC" /> CCO <input type="text" name="usrCCO" />
        RFC emisor <input type="text" name="usrFRFC" /> RFC receptor <input type="text" name="usrFRFCR" />
        Carga <input type="text" name="usrPCarga" value="false" /> Descarga <input type="text" name="usrPDescarga" value="false" />
        Ver <input type="text" name="usrPVer" value="false" /> Aceptar <input type="text" name="usrPAceptar" value="false" />
        Carga de pagos <input type="text" name="usrCargaPago" value="false" /> Bloqueado <input type="text" name="usrBloqueado" value="false" />
        Regla comercial <input type="text" name="usrAplicarReglaC" value="false" />
        <input type="submit" value="Crear usuario" />
    </form>

    <h2>Datos de usuario</h2>
    <form method="post" action="remote.aspx?opcion=updUsuario">
        Id <input type="text" name="id" /> Nombre <input type="text" name="nombre" />
        Apellido paterno <input type="text" name="app" /> Apellido materno <input type="text" name="apm" />
        Correo <input type="text" name="correo" /> CC <input type="text" name="cc" /> CCO <input type="text" name="cco" />
        <input type="submit" value="Actualizar" />
    </form>
    <form method="post" action="remote.aspx?opcion=delUsuario">
        Id <input type="text" name="usrId" /> <input type="submit" value="Borrar usuario" />
    </form>
    <form method="post" action="remote.aspx?opcion=sendUsuario">
        Usuario <input type="text" name="usrName" /> Password <input type="text" name="usrPass" /> Correo <input type="text" name="usrCorreo" />
        <input type="submit" value="Enviar datos por correo" />
    </form>

    <h2>Permisos</h2>
    <form method="post" action="remote.aspx?opcion=permisosUsr">
        Id <input type="text" name="usrId" /> <input type="submit" value="Ver permisos" />
    </form>
    <form method="post" action="remote.aspx?opcion=updPermisosUsr">
        Id <input type="text" name="usrId" /> RFC emisor <input type="text" name="usrFRFC" />
        Carga <input type="text" name="usrPCarga" value="false" /> Descarga <input type="text" name="usrPDescarga" value="false" />
        Ver <input type="text" name="usrPVer" value="false" /> Aceptar <input type="text" name="usrPAceptar" value="false" />
        Carga de pagos <input type="text" name="usrCargaPago" value="false" /> Bloqueado <input type="text" name="usrBloqueado" value="false" />
        Regla comercial <input type="text" name="usrAplicarReglaC" value="false" />
        <input type="submit" value="Guardar permisos" />
    </form>
    <form method="post" action="remote.aspx?opcion=loadPermisosUsrRecepcionServicioPersonalizadas">
        Id (vacio para un usuario nuevo) <input type="text" name="usrId" /> <input type="submit" value="Permisos personalizados" />
    </form>
    <form method="post" action="remote.aspx?opcion=insUpdUsuarioPermisosExtraRecepcionServicioPersonalizada">
        Valores separados por | (1 alta o 2 cambio|usuario|nombre|apellido paterno|apellido materno|correo|cc|cco|rfc|administrador|aceptado comercial|pagar|carga de notas de credito, true o false|id al cambiar) <input type="text" name="valoresPermisosUsuarioRecepcionServicionPersonalizada" size="60" />
        Carga de pagos <input type="text" name="usrCargaPago" value="false" /> Bloqueado <input type="text" name="usrBloqueado" value="false" />
        Regla comercial <input type="text" name="usrAplicarReglaC" value="false" />
        <input type="submit" value="Guardar usuario personalizado" />
    </form>
</body>
</html>
