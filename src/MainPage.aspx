<%@ Page Language="C#" AutoEventWireup="false" Inherits="cfdiWebFenbevia.Main" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
<meta charset="utf-8" />
<title>Menú</title>
<link id="Link1" runat="server" rel="stylesheet" href="" />
<link id="Link2" runat="server" rel="stylesheet" href="" />
<script src="app.js"></script>
</head>
<body>
<form id="form1" runat="server"></form>
<p>Versión <span id="version"><%= version %></span> · <span id="usuario"><%= HttpUtility.HtmlEncode(usuario) %></span> <%= HttpUtility.HtmlEncode(nombre) %> · <a href="MainPage.aspx">Menú</a></p>
<ul>
<li><a href="MenuPrincipal.aspx">Facturas y pagos</a></li>
<li><a href="Reportes.aspx">Reportes</a></li>
<li><a href="Usuarios.aspx">Usuarios</a></li>
<li><a href="Clientes.aspx">Clientes</a></li>
<li><a href="Emisores.aspx">Emisores</a></li>
<li><a href="Bancos.aspx">Bancos</a></li>
</ul>
<form data-op="logout" title="Cerrar sesión" data-next="Start.aspx"></form>
<form data-op="updPassMenu" title="Cambiar mi contraseña" data-fields="pass:password"></form>
<form data-op="loadImgBienvenida" title="Imagen de bienvenida" data-show="imgBienvenida"></form>
<img id="imgBienvenida" alt="" />
<form data-op="uploadImgBienvenida" title="Subir imagen de bienvenida" data-fields="imagen:file"></form>
</body>
</html>
