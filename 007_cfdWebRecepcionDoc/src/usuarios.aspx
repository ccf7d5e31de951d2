<%@ Page AutoEventWireup="false" Inherits="cfdWebRecepcionDoc.Usuarios" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>CFD Manager Recepcion - Usuarios</title></head>
<body>
<form id="form1" runat="server"></form>
<h1>Usuarios</h1>
<p>Usuario <%: usuario %> (<%: nombre %>), Version <%: Version %>, listasNegras <%: listasnegras %></p>
<p><a href="MainPage.aspx">MainPage</a></p>
<form method="post" action="remote.aspx?opcion=loadUsuarios">
  <button>loadUsuarios</button>
</form>
<form method="post" action="remote.aspx?opcion=getUsuario">
  id <input name="id" /> usuario <input name="usuario" /> nombre <input name="nombre" /> pass <input name="pass" type="password" />
  correo <input name="correo" /> cc <input name="cc" /> cco <input name="cco" /> rfcE <input name="rfcE" /> rfcR <input name="rfcR" />
  buscar <select name="buscar"><option>true</option><option>false</option></select>
  cargar <select name="cargar"><option>true</option><option>false</option></select>
  vPdf <select name="vPdf"><option>true</option><option>false</option></select>
  vXml <select name="vXml"><option>true</option><option>false</option></select>
  dPdf <select name="dPdf"><option>true</option><option>false</option></select>
  dXml <select name="dXml"><option>true</option><option>false</option></select>
  admin <select name="admin"><option>false</option><option>true</option></select>
  usrrb <select name="usrrb"><option>false</option><option>true</option></select>
  <button>getUsuario</button> <button formaction="remote.aspx?opcion=insUsuario">insUsuario</button>
  <button formaction="remote.aspx?opcion=updUsuario">updUsuario</button> <button formaction="remote.aspx?opcion=delUsuario">delUsuario</button>
  <button formaction="remote.aspx?opcion=updPassword">updPassword</button> <button formaction="remote.aspx?opcion=getPermisos">getPermisos</button>
  <button formaction="remote.aspx?opcion=updPermisos">updPermisos</button>
</form>
<form method="post" action="remote.aspx?opcion=loadBitacoraLNUsuarios">
  IdUsuario <input name="IdUsuario" /> <button>loadBitacoraLNUsuarios</button>
</form>
<form method="post" action="remote.aspx?opcion=encriptarParams">
  <input type="hidden" name="param1" value="generarXLSUsuarios" />
  param2 <textarea name="param2">{"listUsuarios":[]}</textarea> <button>encriptarParams</button>
</form>
<form method="get" action="Viewer.aspx">
  params <input name="params" /> <button>Viewer</button>
</form>
</body>
</html>
