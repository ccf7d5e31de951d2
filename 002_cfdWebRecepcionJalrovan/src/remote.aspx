<%@ Page AutoEventWireup="false" CodeBehind="remote.aspx.vb" Inherits="cfdWebRecepcion_Jalrovan.remote" %>
<!DOCTYPE html>
<html>
<head><title>remote</title></head>
<body>
    <form id="form1" runat="server"></form>
</body>
</html>
