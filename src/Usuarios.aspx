<%@ Page Language="C#" AutoEventWireup="false" Inherits="cfdiWebFenbevia.Usuarios" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
<meta charset="utf-8" />
<title>Usuarios</title>
<link id="Link1" runat="server" rel="stylesheet" href="" />
<link id="Link2" runat="server" rel="stylesheet" href="" />
<script src="app.js"></script>
</head>
<body>
<form id="form1" runat="server"></form>
<p>Versión <span id="version"><%= version %></span> · <span id="usuario"><%= HttpUtility.HtmlEncode(usuario) %></span> <%= HttpUtility.HtmlEncode(nombre) %> · <a href="MainPage.aspx">Menú</a></p>
<form data-op="loadUsr" title="Usuarios"></form>
<form data-op="getUsuario" data-fields="usuario"></form>
<form data-op="insUsuario" data-fields="usrName usrNombre usrPass:password usrPassConf:password usrCorreo usrFRFC usrFRFCR usrPermiso usrTaxId"></form>
<form data-op="updUsuario" data-fields="id usuario nombre correo"></form>
<form data-op="delUsuario" data-fields="usrId"></form>
<form data-op="updPassword" data-fields="id usuario nombre correo passOrig:password pass:password"></form>
<form data-op="getPermisos" data-fields="usuario"></form>
<form data-op="updPermisos" data-fields="usrId usrRfcE usrRfcR usrPermiso usrTaxId"></form>
<form data-op="loadRfcE1"></form>
<form data-op="loadRfcE2" data-fields="id"></form>
<form data-op="loadRfcR1"></form>
<form data-op="loadRfcR2" data-fields="id"></form>
</body>
</html>
