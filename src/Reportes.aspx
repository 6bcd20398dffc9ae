<%@ Page Language="C#" AutoEventWireup="false" Inherits="cfdiWebFenbevia.Reportes" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
<meta charset="utf-8" />
<title>Reportes</title>
<link id="Link1" runat="server" rel="stylesheet" href="" />
<link id="Link2" runat="server" rel="stylesheet" href="" />
<script src="app.js"></script>
</head>
<body>
<form id="form1" runat="server"></form>
<p>Versión <span id="version"><%= version %></span> · <span id="usuario"><%= HttpUtility.HtmlEncode(usuario) %></span> <%= HttpUtility.HtmlEncode(nombre) %> · <a href="MainPage.aspx">Menú</a></p>
<form data-op="loadReportes"></form>
<form data-op="loadRechazo" data-fields="start=0 limit=50 sort=ID dir=ASC fecha1 fecha2 rfcE rfcR estatus facturaId"></form>
</body>
</html>
