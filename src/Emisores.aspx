<%@ Page Language="C#" AutoEventWireup="false" Inherits="cfdiWebFenbevia.Emisores" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
<meta charset="utf-8" />
<title>Emisores</title>
<link id="Link1" runat="server" rel="stylesheet" href="" />
<link id="Link2" runat="server" rel="stylesheet" href="" />
<script src="app.js"></script>
</head>
<body>
<form id="form1" runat="server"></form>
<p>Versión <span id="version"><%= version %></span> · <span id="usuario"><%= HttpUtility.HtmlEncode(usuario) %></span> <%= HttpUtility.HtmlEncode(nombre) %> · <a href="MainPage.aspx">Menú</a></p>
<form data-op="loadEmisores"></form>
<form data-op="insEmisor" data-fields="rfc razonS licencia smtpD smtpP mail mailP mailA mailUser mailPass mailDominio serie lugarExp regimenF formatoPdf"></form>
<form data-op="updEmisor" data-fields="rfc razonS licencia smtpD smtpP mail mailP mailA mailUser serie lugarExp regimenF formatoPdf"></form>
<form data-op="delEmisor" data-fields="rfc"></form>
<form data-op="loadRFCEmisor_Banco"></form>
</body>
</html>
