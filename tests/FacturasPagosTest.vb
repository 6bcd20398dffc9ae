Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports SerializacionCfdi33.Comprobante33.Catalogos.FormaPago
Imports Xunit

''' <summary>Invoices and payments, and the rules on their paths.</summary>
Public Class FacturasPagosTest
    ''' <summary>
    ''' Spool is the folder the approved payment files are read back from and is also written into
    ''' the pathSpoolPagos setting for the Mapeo tests. MailLog is read after a bulk upload to find
    ''' the name of the mailed PDF.
    ''' </summary>
    Private Const Spool As String = "/tmp/cfdiweb/spool/", MailLog As String = "/tmp/cfdiweb/mail.log"
    ''' <summary>
    ''' These bytes are the file uploaded with every payment. UnPagoSobreDosFacturas reads the
    ''' stored file back from CO002_Pagos and compares it with this exact text.
    ''' </summary>
    Private Shared ReadOnly Pdf As Byte() = Text.Encoding.ASCII.GetBytes("%PDF-1.4 pago")

    ''' <summary>
    ''' Turns each apostrophe into a double quote, so JSON can be written inline without doubled
    ''' quotes. Any real apostrophe inside a payload would also be changed, so payload text must not
    ''' contain one.
    ''' </summary>
    Private Shared Function J(texto As String) As String
        Return texto.Replace("'", """")
    End Function

    ''' <summary>A CFDI 3.3 invoice as the issuer sends it.</summary>
    Private Shared Function Xml(rfcE As String, rfcR As String, total As Decimal, moneda As String, uuid As String) As String
        ' The embedded expressions become attribute values; a Decimal total of 200 is written as
        ' "200". DisableFormatting keeps the XML on one line with no indentation, which is what
        ' gets stored.
        Return (<cfdi:Comprobante xmlns:cfdi="http://www.sat.gob.mx/cfd/3" xmlns:tfd="http://www.sat.gob.mx/TimbreFiscalDigital" Version="3.3" Serie="A"
                    Folio="1" Fecha="2024-01-10T10:00:00" Total=<%= total %> Moneda=<%= moneda %> MetodoPago="PPD" TipoDeComprobante="I">
                    <cfdi:Emisor Rfc=<%= rfcE %> Nombre="Emisor"/><cfdi:Receptor Rfc=<%= rfcR %> Nombre="Receptor"/>
                    <cfdi:Complemento><tfd:TimbreFiscalDigital UUID=<%= uuid %>/></cfdi:Complemento>
                </cfdi:Comprobante>).ToString(SaveOptions.DisableFormatting)
    End Function

    ''' <summary>Stores an invoice through sp_Facturas insCfd (no job stores one: the validation stand-in refuses every upload).</summary>
    Private Shared Function Factura(rfcE As String, rfcR As String, total As Decimal, Optional moneda As String = "MXN", Optional uuid As String = "",
                                    Optional estatus As String = "1") As String
        ' Runs a psql script. The XML sits between $x$ markers, so its double quotes need no
        ' escaping. \gset saves the cursor name the procedure returns in variable c, and the
        ' cursor is fetched before commit, because it only lives inside the transaction. The
        ' fetched text is the new invoice id, which callers put straight into SQL and requests.
        ' estatus is pasted in unescaped.
        Return Web.Sql("begin; select ""sp_Facturas""(opcion => 'insCfd', xml => $x$" & Xml(rfcE, rfcR, total, moneda, uuid) & "$x$, estatus => '" & estatus &
                   "', version => '3.3') c \gset" & vbLf & "fetch all from :""c""; commit;")
    End Function

    ''' <summary>A user of issuer rfcE with the issuer and its customer rfcR registered through their jobs.</summary>
    Private Shared Function Alta(ByRef rfcE As String, ByRef rfcR As String) As Web
        ' Both RFCs are new on every call, so the lists a test filters by issuer only hold that
        ' test's own rows.
        rfcE = Web.Rfc() : rfcR = Web.Rfc()
        Dim sesion = Web.Usuario("1", rfcE)
        ' The licence is built as "LIC-" plus the issuer RFC, and
        ' CargaMasivaLlegaALaLicenciaOSeRechazaPorCliente expects that exact text in its licence
        ' error. All mail and SMTP settings are left empty.
        sesion.Envia("insEmisor", "rfc", rfcE, "razonS", "Emisor", "licencia", "LIC-" & rfcE, "smtpD", "", "smtpP", "", "mail", "", "mailP", "", "mailA", "",
                     "mailUser", "", "mailPass", "", "mailDominio", "", "serie", "P", "lugarExp", "64000", "regimenF", "601", "formatoPdf", "1")
        ' The customer must exist for bulk upload to accept an invoice addressed to rfcR; an
        ' unregistered receiver is refused with its RFC in the message.
        sesion.Envia("insCliente", "rfc", rfcR, "Nombre", "Receptor", "Correo", "r@localhost", "Inicio", "1", "Credito", "30", "Periodicidad", "1",
                     "CorreoC", "", "Telefono", "", "jsonClienteBancos", "{}", "Envio", "false", "TaxId", "")
        Return sesion
    End Function

    ''' <summary>Confirms the rows LoadAsignarParcialidad shows, as the page sends them back.</summary>
    Private Shared Function Confirma(sesion As Web, op As String) As String
        ' Returns the rows held by the preceding aplicar call, which have not been stored yet.
        Dim filas = sesion.Envia("LoadAsignarParcialidad")
        ' Takes the text between the first "[" and the last "]" and wraps it as {"detalles":…}.
        ' For example, a response of {"rows":[{a},{b}]} becomes {"detalles":{a},{b}}, the same
        ' shape the J payloads use. The response must contain a bracketed array.
        Return sesion.Envia(op, "json", "{""detalles"":" & filas.Substring(filas.IndexOf("[") + 1, filas.LastIndexOf("]") - filas.IndexOf("[") - 1) & "}")
    End Function

    Private Shared Function Pagos(sesion As Web, facturaId As String) As String
        ' Returns up to 50 payments of one invoice, ordered by PAGOID ascending, so the first
        ' PAGOID match is the oldest payment.
        Return sesion.Envia("loadPagos", "start", "0", "limit", "50", "sort", "PAGOID", "dir", "ASC", "facId", facturaId)
    End Function

    ''' <summary>One payment of 350 MXN over f1 (200 MXN, 150 applied) and f2 (30 USD, 10 applied at 0.05 USD per MXN); returns its id.</summary>
    Private Shared Function PagoSobreDosFacturas(sesion As Web, rfcE As String, rfcR As String, ByRef f1 As String, ByRef f2 As String) As String
        ' Gives f1 200 MXN and f2 30 USD, both addressed to the registered customer.
        f1 = Factura(rfcE, rfcR, 200) : f2 = Factura(rfcE, rfcR, 30, "USD")
        ' The detail amounts add up to the payment: 150 MXN, plus 10 USD ÷ 0.05 = 200 MXN, gives
        ' 350 MXN. The PDF is held under key k1 until the confirmation step.
        Assert.Contains("Pago Cargado Correctamente", sesion.EnviaArchivo("aplicarFacturasAPago", "archivo", "archivo.xml", Pdf, "LlavePago", "k1", "boolPagoCargaPDF", "true",
            "facturaId", J("{'detalles':{'ID':'" & f1 & "','SALDO':'200.00','APLICAMONTO':'150','MONEDADR':'MXN','TIPOCAMBIODR':''},{'ID':'" & f2 &
                           "','SALDO':'30.00','APLICAMONTO':'10','MONEDADR':'USD','TIPOCAMBIODR':'0.05'}}"),
            "json", J("{'noOperacion':'77','fecha':'2024/01/15','moneda':'MXN','tipoCambio':'','monto':'350','formaPago':'03','cuentaBeneficiario':'0123'}")))
        ' The aplicar call only stages the payment; confirming with the rows it staged is what
        ' makes the payment appear in loadPagos.
        Assert.Contains("Pago Cargado Correctamente", Confirma(sesion, "ConfirmaAplicarFacturasAPago"))
        ' Takes the payment id from f1's list; f1 has no other payments at this point.
        Return Regex.Match(Pagos(sesion, f1), """PAGOID"":(\d+)").Groups(1).Value
    End Function

    ''' <summary>Two payments over f (200 MXN): 50 MXN and 5 USD at 17, with their PDFs held first; returns the first one's id.</summary>
    Private Shared Function DosPagosSobreFactura(sesion As Web, rfcE As String, rfcR As String, ByRef f As String) As String
        f = Factura(rfcE, rfcR, 200)
        ' One PDF is held per key before applying. Each key must match a detail's LlavePago.
        For Each llave In {"k1", "k2"}
            Assert.Contains("Registro Cargado", sesion.EnviaArchivo("loadFilePagos", "archivo", "archivo.xml", Pdf, "boolPagoCargaPDF", "true", "LlavePago", llave))
        Next
        ' facturaId is pipe-separated: id, balance, currency, series, folio, date and UUID, ending
        ' in "&". The USD payment converts at 17, so 5 USD × 17 = 85 MXN, which leaves 200 − 50 −
        ' 85 = 65.
        Assert.Contains("correcto", sesion.Envia("aplicarPagosAFactura", "facturaId", f & "|200.00|MXN|A|1|2024/01/10|uuid&", "json",
            J("{'detalles':{'LlavePago':'k1','noOperacion':'1','fecha':'2024/02/01','moneda':'MXN','tipoCambio':'','monto':'50','formaPago':'03'}," &
              "{'LlavePago':'k2','noOperacion':'2','fecha':'2024/02/02','moneda':'USD','tipoCambio':'17','monto':'5','formaPago':'03'}}")))
        Assert.Contains("Pago Cargado Correctamente", Confirma(sesion, "ConfirmaAplicarPagosAFactura"))
        ' With ascending PAGOID, the first match is the 50 MXN payment.
        Return Regex.Match(Pagos(sesion, f), """PAGOID"":(\d+)").Groups(1).Value
    End Function

    ''' <summary>Sets (or removes, with Nothing) a setting of this process in the configuration Mono's ConfigurationManager reads.</summary>
    Private Shared Sub Ajuste(clave As String, valor As String)
        ' Loads ConfigurationManager by its assembly-qualified name so its private members can be
        ' reached through reflection.
        Dim manejador = Type.GetType("System.Configuration.ConfigurationManager, System.Configuration, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")
        ' Reading AppSettings makes the configuration load, so configSystem is populated before
        ' the next line reads it.
        manejador.GetProperty("AppSettings").GetValue(Nothing)
        Dim sistema = manejador.GetField("configSystem", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing)
        ' The private cfg field holds the loaded configuration. AppSettings.Settings is reached by
        ' late binding on the Object that GetValue returns. Changes here stay in memory for the
        ' rest of the process.
        Dim ajustes = sistema.GetType().GetField("cfg", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(sistema).AppSettings.Settings
        ' Removing first makes the call replace any existing value, and lets Nothing delete the
        ' key outright.
        ajustes.Remove(clave)
        If valor IsNot Nothing Then ajustes.Add(clave, valor)
    End Sub

    Private Shared Function Atributos(nodo As XElement, ParamArray nombres As String()) As String
        ' A missing attribute yields Nothing, which String.Join writes as empty text, leaving two
        ' spaces in a row. That is why expectations such as "MXN  200.00" have a double space
        ' where tipoCambioDR is absent.
        Return String.Join(" ", nombres.Select(Function(n) nodo.Attribute(n)?.Value))
    End Function

    <Fact>
    Public Sub ListaFacturasConFiltroYPagina()
        Dim rfcE = Web.Rfc(), sesion = Web.Usuario("1", rfcE)
        ' The receiver RFC is never registered here; a stored invoice only needs one in its XML.
        For Each total In {100D, 200D, 300D}
            Factura(rfcE, "REC010101AAA", total)
        Next
        ' Sorting TOTAL descending gives 300, 200, 100. start=1 with limit=1 skips the first row,
        ' so the page holds the 200 invoice.
        Dim lista = sesion.Envia("loadFacturas", "start", "1", "limit", "1", "sort", "TOTAL", "dir", "DESC", "fecha1", "2024/01/01", "fecha2", "", "serie", "A",
                                 "folio", "", "rfcE", rfcE, "rfcR", "", "estatus", "1", "facturaId", "")
        ' totalCount counts every matching invoice, not just the rows on the page.
        Assert.Contains("""totalCount"":""3""", lista)
        Assert.Equal(1, Regex.Matches(lista, """ID"":").Count)
        Assert.Contains("""TOTAL"":200", lista)
    End Sub

    <Fact>
    Public Sub CatalogosDeEstatusYReportes()
        Dim sesion = Web.Usuario("1")
        Dim estatus = sesion.Envia("loadEstatus")
        Assert.Contains("""descripcion"":""Pagada""", estatus)
        ' Status 7 is left out of this catalog. It is the same code FacturasRechazadas stores for
        ' an invoice that loadRechazo later lists.
        Assert.DoesNotContain("""estatusId"":""7""", estatus)
        Assert.Contains("""descripcion"":""Facturas rechazadas""", sesion.Envia("loadReportes"))
    End Sub

    <Fact>
    Public Sub FacturasRechazadas()
        Dim rfcE = Web.Rfc(), sesion = Web.Usuario("1", rfcE)
        ' Factura does not set a rejection reason or file name, so both are written directly into
        ' the row whose id Factura returned.
        Web.Sql("update dbo.""CO001_Principal"" set ""001motivoRechazo"" = 'Sello no valido', ""001archivo"" = 'f.xml' where ""001facturaId"" = " &
            Factura(rfcE, "REC010101AAA", 100, estatus:="7"))
        Dim lista = sesion.Envia("loadRechazo", "start", "0", "limit", "50", "sort", "ID", "dir", "ASC", "fecha1", "", "fecha2", "", "rfcE", rfcE, "rfcR", "",
                                 "estatus", "", "facturaId", "")
        ' Only this test's issuer is in the filter, so exactly one rejected row matches.
        Assert.Contains("""totalCount"":""1""", lista)
        Assert.Contains("""ARCHIVO"":""f.xml"",""MOTIVORECHAZO"":""Sello no valido""", lista)
    End Sub

    <Fact>
    Public Sub CargaMasivaLlegaALaLicenciaOSeRechazaPorCliente()
        Dim rfcE As String = Nothing, rfcR As String = Nothing, sesion = Alta(rfcE, rfcR), uuid = Guid.NewGuid().ToString()
        ' A valid invoice for the registered customer goes as far as the licence check and fails
        ' there, naming the licence that Alta registered.
        Assert.Contains("No se pudo verificar la licencia LIC-" & rfcE, sesion.EnviaArchivo("cargaMasiva", "archivo", "archivo.xml", Text.Encoding.UTF8.GetBytes(Xml(rfcE, rfcR, 116, "MXN", uuid))))
        ' The mail log holds the name of a PDF built from the issuer RFC and the UUID.
        Assert.Contains(rfcE & "_" & uuid & "_correo.pdf", IO.File.ReadAllText(MailLog))
        Dim otro = Web.Rfc()
        ' The same UUID with an unregistered receiver is refused because of the customer, and the
        ' message names that RFC.
        Assert.Contains("No se tiene registrado el Cliente con el RFC: " & otro, sesion.EnviaArchivo("cargaMasiva", "archivo", "archivo.xml", Text.Encoding.UTF8.GetBytes(Xml(rfcE, otro, 1, "MXN", uuid))))
    End Sub

    <Fact>
    Public Sub ValidaWsSatGuardaElEstado()
        Dim rfcE = Web.Rfc(), sesion = Web.Usuario("1", rfcE), ids As New List(Of String)
        For Each estado In {"Vigente", "Cancelado"}
            Dim uuid = Guid.NewGuid().ToString()
            ' Registers, with the local HTTP service on port 8091, the state to report for this
            ' UUID. The states come back in ESTATUSSAT in the order registered.
            sesion.Client.GetStringAsync("http://127.0.0.1:8091/registro?uuid=" & uuid & "&estado=" & estado).Wait()
            ids.Add(Factura(rfcE, "REC010101AAA", 100, uuid:=uuid))
        Next
        ' The invoice ids are sent as one "&"-joined string.
        Dim respuesta = sesion.Envia("validaWsSat", "param2", String.Join("&", ids))
        Assert.Contains("""id"":" & ids(0) & ",""uuid"":""", respuesta)
        ' loadValidacionWsSat returns exactly the text the validation call produced, so that
        ' result is kept.
        Assert.Equal(respuesta, sesion.Envia("loadValidacionWsSat"))
        Dim lista = sesion.Envia("loadFacturas", "start", "0", "limit", "50", "sort", "ID", "dir", "ASC", "fecha1", "", "fecha2", "", "serie", "", "folio", "",
                                 "rfcE", rfcE, "rfcR", "", "estatus", "", "facturaId", "")
        ' Sorting by ID ascending gives insertion order, so Vigente comes before Cancelado.
        Assert.Equal({"Vigente", "Cancelado"}, Regex.Matches(lista, """ESTATUSSAT"":""(\w+)""").Cast(Of Match).Select(Function(m) m.Groups(1).Value))
    End Sub

    <Theory>
    <InlineData("P", "tipo Pago")>
    <InlineData("N", "tipo Nómina")>
    <InlineData("T", "tipo Traslado")>
    Public Sub ValidacionComercialRechazaTipos(tipo As String, motivo As String)
        ' Each of these comprobante types fails validation when there is no complement, and the
        ' reason names the type.
        Dim regla As New ValidacionComercial With {.TipoComprobante = tipo, .Complemento = ""}
        Assert.False(regla.Validar())
        Assert.Contains(motivo, regla.Resultado)
    End Sub

    <Fact>
    Public Sub LeeYLimpiaUnaFactura()
        ' Version 3.2 uses lowercase attribute names. The sample also has a comment, an Ñ, an
        ' escaped ampersand and a tfd namespace declared on the timbre element itself.
        Dim texto = "<?xml version=""1.0""?><cfdi:Comprobante xmlns:cfdi=""http://www.sat.gob.mx/cfd/3"" version=""3.2"" total=""116.00""><!-- nota -->" &
                  "<cfdi:Emisor rfc=""EMI"" nombre=""Ñ &amp; C""/><cfdi:Receptor rfc=""REC""/><cfdi:Complemento>" &
                  "<tfd:TimbreFiscalDigital xmlns:tfd=""http://www.sat.gob.mx/TimbreFiscalDigital"" UUID=""U-1""/></cfdi:Complemento></cfdi:Comprobante>"
        Dim version = "", rfcE = "", rfcR = "", total = "", uuid = ""
        Funciones.getValuesXML(texto, version, rfcE, rfcR, total, uuid)
        Assert.Equal({"3.2", "EMI", "REC", "116.00", "U-1"}, {version, rfcE, rfcR, total, uuid})
        ' Substring(21) drops the 21-character declaration <?xml version="1.0"?>. The expected
        ' cleaned text also has no comment, and the Ñ becomes the character reference &#209;.
        Assert.Equal(texto.Substring(21).Replace("<!-- nota -->", "").Replace("Ñ", "&#209;"), Funciones.limpiarXml(texto))
        ' A leading line feed before the declaration still parses, and the UUID is read again.
        Funciones.getValuesXML(vbLf & texto.Replace("U-1", "U-2"), version, rfcE, rfcR, total, uuid)
        Assert.Equal("U-2", uuid)
        ' XML that is already clean comes back unchanged, and its &amp; is not escaped a second
        ' time.
        Assert.Equal("<a>x &amp; y</a>", Funciones.limpiarXml("<a>x &amp; y</a>"))
    End Sub

    <Fact>
    Public Sub QuitaAddendaYComplementoYDesglosaImpuestos()
        Dim comprobante = "<cfdi:Comprobante xmlns:cfdi=""http://www.sat.gob.mx/cfd/3"" Version=""3.3""><cfdi:Impuestos/><cfdi:Complemento/></cfdi:Comprobante>"
        Dim sinAddenda As String = Nothing
        ' With no Addenda present, the call returns True and gives the text back unchanged.
        Assert.True(Funciones.removeAddendaString(comprobante, sinAddenda))
        Assert.Equal(comprobante, sinAddenda)
        ' The result is written out again, so the empty Impuestos element comes back as
        ' "<cfdi:Impuestos />".
        Assert.Contains("<cfdi:Impuestos />", Funciones.removeComplemento(comprobante))
        ' The extracted complement gets a declaration for its prefix that the input lacked,
        ' including the space before ">".
        Assert.Equal("<detallista:detallista xmlns:detallista=""http://www.sat.gob.mx/detallista"" >d</detallista:detallista>",
                     Funciones.getComplemento("<a><detallista:detallista>d</detallista:detallista></a>", "detallista"))
        ' The result is an XmlDocument. The test only fixes the attribute counts of its first two
        ' children.
        Dim impuestos = New Funciones().DesgloceImpuestos(comprobante).DocumentElement.ChildNodes
        Assert.Equal(9, impuestos(0).Attributes.Count)
        Assert.Equal(11, impuestos(1).Attributes.Count)
    End Sub

    <Fact>
    Public Sub CatalogosDePago()
        Dim sesion = Web.Usuario("1")
        Dim monedas = sesion.Envia("loadMoneda"), formas = sesion.Envia("loadFormaPago")
        Assert.Contains("""descripcion"":""MXN"",""decimales"":""2""", monedas)
        ' The catalogs leave out XXX and 99, the same codes MapeoRechaza uses to force its CRP201
        ' and CRP202 rejections.
        Assert.DoesNotContain("XXX", monedas)
        Assert.Contains("""descripcion"":""03-Transferencia electrónica de fondos""", formas)
        Assert.DoesNotContain("99-", formas)
    End Sub

    <Fact>
    Public Sub PdfsRetenidosSeQuitan()
        Dim sesion = Web.Usuario("1"), json = J("{'detalles':{'LlavePago':'k1','monto':'1','moneda':'MXN','fecha':'20240101','facturaId':'1','APLICAMONTO':'1'}}")
        For Each quita In {"EliminaDetPagoPDF", "limpiarDiccionarioPDF"}
            ' Each pass holds a new PDF under k1, then drops it with one of the two calls.
            Assert.Contains("Registro Cargado", sesion.EnviaArchivo("loadFilePagos", "archivo", "archivo.xml", Pdf, "boolPagoCargaPDF", "true", "LlavePago", "k1"))
            Assert.Contains("success:true", sesion.Envia(quita, "LlavePago", "k1"))
            ' Once the PDF is gone, confirming a payment under k1 fails with an internal error.
            Assert.Contains("Error Interno", sesion.Envia("ConfirmaAplicarFacturasAPago", "json", json))
        Next
    End Sub

    <Fact>
    Public Sub UnPagoSobreDosFacturas()
        Dim rfcE As String = Nothing, rfcR As String = Nothing, sesion = Alta(rfcE, rfcR), f1 As String = Nothing, f2 As String = Nothing
        Dim pago = PagoSobreDosFacturas(sesion, rfcE, rfcR, f1, f2)
        ' f2's amount is shown in the invoice's own currency: 10.00 USD, still pending.
        Assert.Contains("""IMPORTE"":""10.00"",""ESTATUSPAGO"":""Pendiente""", Pagos(sesion, f2))
        Assert.Equal("%PDF-1.4 pago", Web.Sql("select convert_from(""002archivo"", 'UTF8') from dbo.""CO002_Pagos"" where ""002pagoId"" = " & pago))
        ' getPago lists every invoice the payment covers, comma-separated in the order applied.
        Assert.Contains("facturas: '" & f1 & "," & f2 & "'", sesion.Envia("getPago", "facturaId", f1, "pagoId", pago))
        ' After the first payment, f1's balance is 200 − 150 = 50. The second detail uses id 0,
        ' which matches no stored invoice.
        Assert.Contains("Pago Cargado Correctamente", sesion.EnviaArchivo("aplicarFacturasAPago", "archivo", "archivo.xml", Pdf, "LlavePago", "k1", "boolPagoCargaPDF", "true",
            "facturaId", J("{'detalles':{'ID':'" & f1 & "','SALDO':'50.00','APLICAMONTO':'10','MONEDADR':'MXN','TIPOCAMBIODR':''},{'ID':'0','SALDO':'10.00','APLICAMONTO':'10','MONEDADR':'MXN','TIPOCAMBIODR':''}}"),
            "json", J("{'noOperacion':'78','fecha':'2024/01/16','moneda':'MXN','tipoCambio':'','monto':'20','formaPago':'03','cuentaBeneficiario':'0123'}")))
        ' The stage call accepts the request, but confirming it fails because of that detail.
        Assert.Contains("No se pudo aplicar el pago", Confirma(sesion, "ConfirmaAplicarFacturasAPago"))
    End Sub

    <Fact>
    Public Sub DosPagosSobreUnaFactura()
        Dim rfcE As String = Nothing, rfcR As String = Nothing, sesion = Alta(rfcE, rfcR), f As String = Nothing
        Dim pago = DosPagosSobreFactura(sesion, rfcE, rfcR, f)
        ' The USD payment is recorded in the invoice currency: 5 × 17 = 85.00.
        Assert.Equal({"50.00", "85.00"}, Regex.Matches(Pagos(sesion, f), """IMPORTE"":""([\d.]+)""").Cast(Of Match).Select(Function(m) m.Groups(1).Value))
        Assert.Contains("msg:'Correcto',  pagoRfcEmisor:'" & rfcE, sesion.Envia("getPago", "facturaId", f, "pagoId", pago))
    End Sub

    <Fact>
    Public Sub AprobarEscribeElComprobanteYLosSaldos()
        Dim rfcE As String = Nothing, rfcR As String = Nothing, sesion = Alta(rfcE, rfcR), f1 As String = Nothing, f2 As String = Nothing, f3 As String = Nothing
        ' ids(0) is the payment over f1 and f2; ids(1) is the first payment on f3.
        Dim ids = {PagoSobreDosFacturas(sesion, rfcE, rfcR, f1, f2), DosPagosSobreFactura(sesion, rfcE, rfcR, f3)}
        Dim comprobantes As New List(Of XElement)
        For i = 0 To 1
            ' Approving writes a file to the spool. The folio "F/" & i shows up in the file name
            ' as "F_" & i.
            Assert.Contains("Pago Actualizado Correctamente", sesion.Envia("updEstatusPago", "facturaId", If(i = 0, f1, f3), "pagoId", ids(i), "motivo", "ok",
                "folio", "F/" & i, "nombreEmisor", "Emisor", "nombreReceptor", "Receptor", "rfcReceptor", rfcR, "UUIDRel", ""))
            ' Single() requires exactly one matching file. The new RFCs keep files from other
            ' tests out of the pattern.
            comprobantes.Add(XElement.Load(IO.Directory.GetFiles(Spool, "*_" & rfcE & "_" & rfcR & "_F_" & i & ".xml").Single()))
        Next
        Dim uno = comprobantes(0).<Complementos>.<Pagos>.<Pago>.Single()
        Assert.Equal("350 MXN", Atributos(uno, "monto", "monedaP"))
        ' The remaining balance is the previous balance minus the amount paid: 200.00 − 150 =
        ' 50.00, and 30.00 − 10 = 20.00. The MXN row has no tipoCambioDR, hence the double space.
        Assert.Equal({"MXN  200.00 150 50.00", "USD 0.05 30.00 10 20.00"}, uno.<DoctoRelacionado>.Select(
            Function(d) Atributos(d, "monedaDR", "tipoCambioDR", "impSaldoAnt", "impPagado", "impSaldoInsoluto")))
        ' The second file holds both payments on f3. For the USD one, the MXN document shows
        ' tipoCambioDR 1 and an amount paid of 85 (5 × 17), which leaves 150.00 − 85 = 65.00.
        Assert.Equal({"50 MXN  MXN  200.00 50 150.00", "5 USD 17 MXN 1 150.00 85 65.00"}, comprobantes(1).<Complementos>.<Pagos>.<Pago>.Select(
            Function(p) Atributos(p, "monto", "monedaP", "tipoCambioP") & " " & Atributos(p.<DoctoRelacionado>.Single(), "monedaDR", "tipoCambioDR", "impSaldoAnt", "impPagado", "impSaldoInsoluto")))
        Dim lista = sesion.Envia("loadFacturas", "start", "0", "limit", "50", "sort", "ID", "dir", "ASC", "fecha1", "", "fecha2", "", "serie", "", "folio", "",
                                 "rfcE", rfcE, "rfcR", "", "estatus", "", "facturaId", "")
        ' Balances in id order: f1 200 − 150 = 50, f2 30 − 10 = 20, f3 200 − 50 − 85 = 65.
        Assert.Equal({"50.00", "20.00", "65.00"}, Regex.Matches(lista, """SALDO"":""([\d.]+)""").Cast(Of Match).Select(Function(m) m.Groups(1).Value))
    End Sub

    <Fact>
    Public Sub RechazarUnPago()
        Dim rfcE As String = Nothing, rfcR As String = Nothing, sesion = Alta(rfcE, rfcR), f1 As String = Nothing, f2 As String = Nothing
        Dim pago = PagoSobreDosFacturas(sesion, rfcE, rfcR, f1, f2)
        Assert.Contains("Pago Rechazado Correctamente", sesion.Envia("updRechazoPago", "pagoId", pago, "motivo", "Sin fondos"))
        ' A rejected payment gets status id 3, and the reason comes back as COMENTARIO.
        Assert.Contains("""ESTATUSPAGO"":""Rechazado"",""ESTATUSPAGOID"":""3""", Pagos(sesion, f1))
        Assert.Contains("""COMENTARIO"":""Sin fondos""", Pagos(sesion, f1))
    End Sub

    <Fact>
    Public Sub EditarUnPago()
        Dim rfcE As String = Nothing, rfcR As String = Nothing, sesion = Alta(rfcE, rfcR), f1 As String = Nothing, f2 As String = Nothing
        Dim pago = PagoSobreDosFacturas(sesion, rfcE, rfcR, f1, f2)
        Assert.Contains("facturas: '" & f1 & "," & f2 & "'", sesion.Envia("getPagoEdit", "pagoId", pago))
        Assert.Contains("""Monto"":""350.00""", sesion.Envia("loadInfoPago", "pagoId", pago))
        ' The relation ids are taken in the order loadInfoDR lists them. The edit below assumes
        ' the first one is f1's MXN document.
        Dim relaciones = Regex.Matches(sesion.Envia("loadInfoDR", "pagoId", pago), """relacionId"":""(\d+)""").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray()
        ' The new amounts still fit the 350 payment: 180 MXN, plus 8 USD ÷ 0.05 = 160 MXN, gives
        ' 340.
        Assert.Contains("Pago Modificado Correctamente", sesion.Envia("updEditPago", "jsonPagos", J("{'Pago':[{'pagoId':'" & pago & "','FechaPago':'2024/03/01'," &
            "'FormaDePagoP':'02','MonedaP':'MXN','Monto':'350','TipoCambioP':''}],'DoctoRelacionado':[{'relacionId':'" & relaciones(0) & "','ImpPagado':'180'," &
            "'ImpSaldoAnt':'200','MonedaDR':'MXN','TipoCambioDR':''},{'relacionId':'" & relaciones(1) & "','ImpPagado':'8','ImpSaldoAnt':'30','MonedaDR':'USD','TipoCambioDR':'0.05'}]}")))
        Assert.Contains("""FechaPago"":""2024/03/01"",""FormaDePagoP"":""02""", sesion.Envia("loadInfoPago", "pagoId", pago))
        Assert.Equal({"180.00", "8.00"}, Regex.Matches(sesion.Envia("loadInfoDR", "pagoId", pago), """ImpPagado"":""([\d.]+)""").Cast(Of Match).Select(Function(m) m.Groups(1).Value))
    End Sub

    <Fact>
    Public Sub MontosMayoresAlSaldoOAlPagoSeRechazan()
        ' No invoice or payment is created first, so each message is brought about by the amounts
        ' sent.
        Dim sesion = Web.Usuario("1"), pago = J("{'moneda':'MXN','tipoCambio':'','monto':'300'}")
        Dim factura = Function(aplica As String) J("{'ID':'1','SALDO':'200','APLICAMONTO':'" & aplica & "','MONEDADR':'MXN','TIPOCAMBIODR':''}")
        ' 250 is more than the 200 balance.
        Assert.Contains("no debe ser mayor al saldo", sesion.EnviaArchivo("aplicarFacturasAPago", "archivo", "archivo.xml", Pdf, "LlavePago", "k", "boolPagoCargaPDF", "true",
            "facturaId", "{""detalles"":" & factura("250") & "}", "json", pago))
        ' Each amount fits the 200 balance, but 200 + 150 = 350 is more than the 300 payment.
        Assert.Contains("no debe ser mayor al monto del pago", sesion.EnviaArchivo("aplicarFacturasAPago", "archivo", "archivo.xml", Pdf, "LlavePago", "k", "boolPagoCargaPDF", "true",
            "facturaId", "{""detalles"":" & factura("200") & "," & factura("150") & "}", "json", pago))
        ' Two payments of 150 + 60 = 210 are more than the invoice balance of 200.
        Assert.Contains("no debe ser mayor al saldo de la factura", sesion.Envia("aplicarPagosAFactura", "facturaId", "1|200|MXN|A|1|2024/01/10|u&", "json",
            J("{'detalles':{'moneda':'MXN','monto':'150'},{'moneda':'MXN','monto':'60'}}")))
        Dim edicion = Function(pagado As String, saldo As String) J("{'Pago':[{'pagoId':'1','MonedaP':'MXN','Monto':'100','TipoCambioP':''}]," &
            "'DoctoRelacionado':[{'relacionId':'1','ImpPagado':'" & pagado & "','ImpSaldoAnt':'" & saldo & "','MonedaDR':'MXN','TipoCambioDR':''}]}")
        ' 150 is more than the previous balance of 120.
        Assert.Contains("El ImpPagado no debe ser mayor al ImpSaldoAnt", sesion.Envia("updEditPago", "jsonPagos", edicion("150", "120")))
        ' 150 fits the previous balance of 200 but is more than the payment amount of 100.
        Assert.Contains("no debe ser mayor al Monto del Pago", sesion.Envia("updEditPago", "jsonPagos", edicion("150", "200")))
    End Sub

    <Theory>
    <InlineData("METODODEPAGO", "99", "CRP201")>
    <InlineData("MONEDA", "XXX", "CRP202")>
    <InlineData("TIPODECAMBIO", "17", "CRP204")>
    <InlineData("MONEDADR", "USD", "TipoCambioDR se encuentra vacio")>
    <InlineData("IMPSALDOANT", "0", "CRP221")>
    Public Sub MapeoRechaza(columna As String, valor As String, motivo As String)
        ' A single row of valid defaults, with one column overwritten. Mapeo is given no
        ' comprobante.
        Dim generador As New GeneraCFDI With {.Pagos = TablaDePagos("FACTURASaPAGO", {columna, valor})}
        Assert.False(generador.Mapeo(Nothing, "1"))
        Assert.Contains(motivo, generador._strError)
    End Sub

    ''' <summary>A table of payment rows as getPago gives them to Mapeo, one row per list of changes (column, value, column, value ...).</summary>
    Private Shared Function TablaDePagos(nombre As String, ParamArray cambios As String()()) As DataTable
        ' Resetting these process-wide settings here keeps Mapeo independent of
        ' ValidainfoDatosExtraRechaza, which changes the same keys.
        Ajuste("pathSpoolPagos", Spool) : Ajuste("ExtraEstatusPago", "extra1") : Ajuste("ExtraIdPago", "extra2") : Ajuste("ambientePruebas", "false")
        Dim tabla As New DataTable(nombre)
        For Each cambio In cambios
            ' These defaults form one valid row. Keys and Values of a Dictionary enumerate in
            ' matching order, which keeps each value under its own column.
            Dim fila As New Dictionary(Of String, String) From {{"SERIE", "P"}, {"LUGAREXP", "64000"}, {"RFCEMISOR", "EMI"}, {"REGIMENF", "601"}, {"FORMATOPDF", "1"},
                {"CORREO", ""}, {"METODODEPAGO", "03"}, {"MONEDA", "MXN"}, {"TIPODECAMBIO", ""}, {"IMPORTEPAGO", "100"}, {"NOOPERACION", "1"}, {"RFCBANCOE", ""},
                {"BANCOEMISOR", ""}, {"CUENTAORDENANTE", ""}, {"RFCBEN", ""}, {"CUENTABEN", ""}, {"SERIEDR", "A"}, {"FOLIODR", "1"}, {"UUIDDR", "U"},
                {"MONEDADR", "MXN"}, {"TIPOCAMBIODR", ""}, {"METODOPAGODR", "PPD"}, {"MONTOAPAGAR", "100"}, {"PARCIALIDAD", "1"}, {"IMPSALDOANT", "200"}}
            ' Entries come in column/value pairs. An odd-length list fails when it reaches
            ' cambio(i + 1).
            For i = 0 To cambio.Length - 1 Step 2
                fila(cambio(i)) = cambio(i + 1)
            Next
            ' Columns are built from the first row only, so later rows may only change keys that
            ' already exist.
            If tabla.Columns.Count = 0 Then
                For Each columna In fila.Keys
                    tabla.Columns.Add(columna)
                Next
            End If
            tabla.Rows.Add(fila.Values.ToArray())
        Next
        Return tabla
    End Function

    <Fact>
    Public Sub MapeoDaElSaldoDeCadaPago()
        ' The first row uses the defaults (payment 100 on a balance of 200). The second pays 50 on
        ' a balance of 100 and has its own UUID.
        Dim generador As New GeneraCFDI With {.Pagos = TablaDePagos("PAGOSaFACTURA", {"UUIDDR", "U1"}, {"IMPORTEPAGO", "50", "MONTOAPAGAR", "50", "IMPSALDOANT", "100"})}
        Assert.True(generador.Mapeo(New SerializacionCfdi33.Comprobante33.Comprobante, "1"), generador._strError)
        ' Each balance is the previous balance minus the amount applied: 200 − 100 = 100, then 100
        ' − 50 = 50.
        Assert.Equal({"100", "50"}, CType(generador.ArrSaldos, String()))
    End Sub

    <Fact>
    Public Sub EstatusSatQueNoSeGuardaSeReporta()
        Dim datos As New DataAccess With {._sqlConexion = "Data Source=127.0.0.1,14330;User ID=sa;Password=x"}
        ' A failed update returns False instead of throwing, and puts the error text in _daError.
        Assert.False(datos.updateEstatusSAT("x", "Vigente"))
        Assert.NotEmpty(datos._daError)
    End Sub

    ''' <summary>Payments (id, currency, rate, amount) and their related documents (payment id, paid amount), as validacionCRP reads them.</summary>
    Private Shared Function Validar(pagos As String()(), documentos As String()(), ByRef mensaje As String) As Boolean
        Dim dsPago As New DataSet, dsDoc As New DataSet
        Dim tPagos = dsPago.Tables.Add("Pagos"), tDocs = dsDoc.Tables.Add("DocRelacionado")
        ' Only the column names matter to the validation. Every field not passed in gets a fixed
        ' value.
        For Each columna In "id FechaPago FormaPago Moneda TipoCambio Monto rfcOperador CtaBeneficiario TipoCadPago CerPago CadPago SelloPago".Split(" "c)
            tPagos.Columns.Add(columna)
        Next
        For Each columna In "idPago idDoc impPagado metodoPagoDr numParcial impSaldoAnt monedaDr tipoCambioDr".Split(" "c)
            tDocs.Columns.Add(columna)
        Next
        For Each p In pagos
            tPagos.Rows.Add(p(0), "2024-01-10", "03", p(1), p(2), p(3), "BBX010101AB1", "0123", "", "", "", "")
        Next
        For Each documento In documentos
            ' Each document is linked to the payment whose id is its first element, and is given
            ' id "D" plus that number.
            tDocs.Rows.Add(documento(0), "D" & documento(0), documento(1), "PUE", "", "", "MXN", "")
        Next
        Return Validaciones.validacionCRP(dsPago, dsDoc, mensaje)
    End Function

    <Fact>
    Public Sub ValidacionesDePago()
        Dim mensaje As String = Nothing
        ' Each payment is fully covered by its own document, 100 and 50.
        Assert.True(Validar({({"1", "MXN", "", "100"}), ({"2", "MXN", "", "50"})}, {({"1", "100"}), ({"2", "50"})}, mensaje), mensaje)
        ' Two documents on the same payment add up to 60 + 50 = 110, which is more than the 100
        ' paid.
        Assert.False(Validar({({"1", "MXN", "", "100"})}, {({"1", "60"}), ({"1", "50"})}, mensaje))
        Assert.Contains("acumulado del importe pagado", mensaje)
        Dim valido As New Validaciones With {.MonedaP = "MXN", .MonedaDR = "MXN", .ImpPagado = 100, .ImpSaldoAnt = 200, .MetodoPago = "PUE", .Monto = "100", .countDR = 1}
        Assert.True(valido.validacionesRP())
        Dim sinTipoDeCambio As New Validaciones With {.MonedaP = "USD", .MonedaDR = "USD", .ImpPagado = 100, .Monto = "100"}
        ' A USD payment with no TipoCambioP fails validation.
        Assert.False(sinTipoDeCambio.validacionesRP())
        Assert.Contains("TipoCambioP debe de exisitir", sinTipoDeCambio.msg_Error)
    End Sub

    <Fact>
    Public Sub ConversionesDeMonedas()
        ' "Pagos" multiplies by the rate (10 × 17 = 170); "Facturas" divides by it (170 ÷ 17 =
        ' 10).
        Assert.Equal(170.0, Monedas.convertirMontoFinal("Pagos", 10, 17))
        Assert.Equal(10.0, Monedas.convertirMontoFinal("Facturas", 170, 17))
        ' MXN to USD divides by the rate; USD to MXN multiplies by it.
        Assert.Equal(10.0, Monedas.convertirMonto("MXN", "USD", 170, 17))
        Assert.Equal(170.0, Monedas.convertirMonto("USD", "MXN", 10, 17))
    End Sub

    <Fact>
    Public Sub GetEnumPorCodigo()
        Dim forma As c_FormaPago
        ' The enum member is found by its catalog code, not by its name. A code with no member
        ' returns False.
        Assert.True(New Enumeraciones().GetEnum("03", forma))
        Assert.Equal(c_FormaPago.TransferenciaElectrónicaDeFondos, forma)
        Assert.False(New Enumeraciones().GetEnum("98", forma))
    End Sub

    <Fact>
    Public Sub ValidainfoDatosExtraRechaza()
        ' The page object is created without running its constructor, so only the configuration
        ' check is exercised.
        Dim pagina As remote = Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(remote)), respuesta As String = Nothing
        ' The four cases are: the key removed, an out-of-range value for each setting, and two
        ' values that differ only in case. The last case is still rejected as equal.
        For Each caso In {(CStr(Nothing), "extra2", "(ExtraEstatusPago) no se encunetra"), ("extra51", "extra2", "ExtraEstatusPago en el Archivo de Configuracion No es Valido"),
                          ("extra1", "extra0", "ExtraIdPago en el Archivo de Configuracion No es Valido"), ("Extra3", "extra3", "no puede ser igual a ExtraIdPago")}
            Ajuste("ExtraEstatusPago", caso.Item1) : Ajuste("ExtraIdPago", caso.Item2)
            Assert.False(pagina.ValidainfoDatosExtra(respuesta))
            Assert.Contains(caso.Item3, respuesta)
        Next
        ' After the failing cases, a valid pair is restored and the check passes.
        Ajuste("ExtraEstatusPago", "extra1") : Ajuste("ExtraIdPago", "extra2")
        Assert.True(pagina.ValidainfoDatosExtra(respuesta))
    End Sub
End Class
