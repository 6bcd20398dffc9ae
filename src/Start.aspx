<%@ Page Language="C#" AutoEventWireup="false" Inherits="cfdiWebFenbevia.Start" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
<meta charset="utf-8" />
<title>CFDI Web Fenbevia</title>
<link id="Link1" runat="server" rel="stylesheet" href="" />
<link id="Link2" runat="server" rel="stylesheet" href="" />
<script src="app.js"></script>
</head>
<body>
<form id="form1" runat="server"></form>
<h1>CFDI Web Fenbevia</h1>
<p>Versión <span id="version"><%= version %></span></p>
<form data-op="login" title="Iniciar sesión" data-fields="user pass:password" data-next="MainPage.aspx"></form>
</body>
</html>
