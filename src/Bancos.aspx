<%@ Page Language="C#" AutoEventWireup="false" Inherits="cfdiWebFenbevia.Bancos" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
<meta charset="utf-8" />
<title>Bancos</title>
<link id="Link1" runat="server" rel="stylesheet" href="" />
<link id="Link2" runat="server" rel="stylesheet" href="" />
<script src="app.js"></script>
</head>
<body>
<form id="form1" runat="server"></form>
<p>Versión <span id="version"><%= version %></span> · <span id="usuario"><%= HttpUtility.HtmlEncode(usuario) %></span> <%= HttpUtility.HtmlEncode(nombre) %> · <a href="MainPage.aspx">Menú</a></p>
<form data-op="loadBancos"></form>
<form data-op="loadBancosPagos"></form>
<form data-op="getBanco" data-fields="id"></form>
<form data-op="insBanco" data-fields="rfc Nombre Clabe Cuenta SwiftID Moneda rfcEmisores"></form>
<form data-op="updBanco" data-fields="id rfc nombre clabe cuenta moneda swiftId rfcEmisores"></form>
<form data-op="delBanco" data-fields="id"></form>
<form data-op="getCuentaBeneficiario" data-fields="idBanco"></form>
</body>
</html>
