<%@ Page Language="C#" AutoEventWireup="false" Inherits="cfdiWebFenbevia.Clientes" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
<meta charset="utf-8" />
<title>Clientes</title>
<link id="Link1" runat="server" rel="stylesheet" href="" />
<link id="Link2" runat="server" rel="stylesheet" href="" />
<script src="app.js"></script>
</head>
<body>
<form id="form1" runat="server"></form>
<p>Versión <span id="version"><%= version %></span> · <span id="usuario"><%= HttpUtility.HtmlEncode(usuario) %></span> <%= HttpUtility.HtmlEncode(nombre) %> · <a href="MainPage.aspx">Menú</a></p>
<form data-op="loadClientes" data-fields="sort=RFC dir=ASC"></form>
<form data-op="getCliente" data-fields="id"></form>
<form data-op="insCliente" data-fields="rfc Nombre Correo Inicio Credito Periodicidad CorreoC Telefono Envio TaxId jsonClienteBancos"></form>
<form data-op="updCliente" data-fields="id rfc nombre correo credito inicio periodicidad envio correoC telefono taxId jsonClienteBancos"></form>
<form data-op="delCliente" data-fields="id"></form>
<form data-op="insClienteExcel" data-fields="archivo:file"></form>
<form data-op="loadBancosEditar" data-fields="clienteId start=0 limit=50"></form>
<form data-op="getBancoCliente"></form>
<form data-op="loadBancoEmisorPago"></form>
</body>
</html>
