<%@ Page AutoEventWireup="false" Inherits="cfdWebRecepcionDoc.remote" %>
<form id="form1" runat="server"></form>