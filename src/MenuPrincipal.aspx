<%@ Page Language="C#" AutoEventWireup="false" Inherits="cfdiWebFenbevia.Pagos1" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
<meta charset="utf-8" />
<title>Facturas y pagos</title>
<link id="Link1" runat="server" rel="stylesheet" href="" />
<link id="Link2" runat="server" rel="stylesheet" href="" />
<script src="app.js"></script>
</head>
<body>
<form id="form1" runat="server"></form>
<p>Versión <span id="version"><%= version %></span> · <span id="usuario"><%= HttpUtility.HtmlEncode(usuario) %></span> <%= HttpUtility.HtmlEncode(nombre) %> · <a href="MainPage.aspx">Menú</a></p>
<h2>Facturas</h2>
<form data-op="loadEstatus"></form>
<form data-op="loadFacturas" data-fields="start=0 limit=50 sort=ID dir=ASC fecha1 fecha2 serie folio rfcE rfcR estatus facturaId"></form>
<form data-op="cargaMasiva" title="Cargar XML" data-fields="archivo:file"></form>
<form data-op="validaWsSat" title="Validar ante el SAT (ids separados por &amp;)" data-fields="param2"></form>
<form data-op="loadValidacionWsSat"></form>
<h2>Pagos</h2>
<form data-op="loadMoneda"></form>
<form data-op="loadFormaPago"></form>
<form data-op="loadFilePagos" data-fields="boolPagoCargaPDF=true LlavePago archivo:file"></form>
<form data-op="EliminaDetPagoPDF" data-fields="LlavePago"></form>
<form data-op="limpiarDiccionarioPDF"></form>
<form data-op="aplicarFacturasAPago" data-fields="facturaId json LlavePago boolPagoCargaPDF=true archivo:file"></form>
<form data-op="aplicarPagosAFactura" data-fields="facturaId json"></form>
<form data-op="LoadAsignarParcialidad"></form>
<form data-op="ConfirmaAplicarFacturasAPago" data-fields="json"></form>
<form data-op="ConfirmaAplicarPagosAFactura" data-fields="json"></form>
<form data-op="loadPagos" data-fields="start=0 limit=50 sort=PAGOID dir=ASC facId"></form>
<form data-op="getPago" data-fields="facturaId pagoId"></form>
<form data-op="updEstatusPago" title="Aprobar pago" data-fields="facturaId pagoId motivo folio nombreEmisor nombreReceptor rfcReceptor UUIDRel"></form>
<form data-op="updRechazoPago" data-fields="pagoId motivo"></form>
<form data-op="getPagoEdit" data-fields="pagoId"></form>
<form data-op="loadInfoPago" data-fields="pagoId"></form>
<form data-op="loadInfoDR" data-fields="pagoId"></form>
<form data-op="updEditPago" data-fields="jsonPagos"></form>
<h2>Notas de crédito</h2>
<form data-op="loadNotas"></form>
<form data-op="aplicarNotasFactura" data-fields="notaCredito factura"></form>
<form data-op="aplicarFacturasNota" data-fields="nota factura"></form>
<form data-op="loadVNotas" data-fields="start=0 limit=50 sort=NOTAID dir=ASC facId"></form>
<h2>Facturas saldadas sin complemento</h2>
<form data-op="insSaldarSinComplemento" data-fields="facturaid motivoId fecSaldada fecAplicada Comentario Monto Usuario"></form>
<form data-op="loadFSaldada" data-fields="start=0 limit=50 sort=ID dir=ASC facId"></form>
<form data-op="encriptarParams" title="Liga cifrada" data-fields="param1 param2"></form>
</body>
</html>
