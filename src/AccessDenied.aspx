<%@ Page Language="C#" AutoEventWireup="false" Inherits="cfdiWebFenbevia.AccessDenied" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
<meta charset="utf-8" />
<title>Acceso denegado</title>
<link id="Link1" runat="server" rel="stylesheet" href="" />
<link id="Link2" runat="server" rel="stylesheet" href="" />
<script src="app.js"></script>
</head>
<body>
<form id="form1" runat="server"></form>
<h1>Acceso denegado</h1>
<p>Usuario: <span id="usuario"><%= HttpUtility.HtmlEncode(usuario) %></span></p>
<p>Página: <span id="pagina"><%= HttpUtility.HtmlEncode(pagina) %></span></p>
<p>Mensaje: <span id="mensaje"><%= HttpUtility.HtmlEncode(mensaje) %></span></p>
<p><a href="Start.aspx">Iniciar sesión</a></p>
</body>
</html>
