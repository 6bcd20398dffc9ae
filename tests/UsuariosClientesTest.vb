Imports System.Net.Http
Imports Newtonsoft.Json.Linq
Imports OfficeOpenXml
Imports Xunit

''' <summary>Sign-in, users, customers, issuers and bank accounts, through HTTP as the pages call them.</summary>
Public Class UsuariosClientesTest

    ''' <summary>The value of campoId in the row of a grid answer whose campo is valor.</summary>
    Private Shared Function IdDe(json As String, campo As String, valor As String, Optional campoId As String = "ID") As String
        ' Takes the first row of the data array whose campo text equals valor; if no row matches,
        ' First throws and the calling test fails.
        Return JObject.Parse(json)("data").Children().First(Function(d) d(campo).ToString() = valor)(campoId).ToString()
    End Function

    <Fact>
    Public Sub EntraSaleYCambiaSuContrasena()
        Dim w = Web.Usuario("1")
        Assert.Contains("<span id=""usuario"">" & w.Nombre & "</span>", w.Texto("MainPage.aspx"))
        ' A fresh session with the wrong password is refused before any change is made.
        Assert.Contains("success:false", New Web().Envia("login", "user", w.Nombre, "pass", "otra"))
        Assert.Contains("success:true", w.Envia("updPassMenu", "pass", "nueva"))
        ' The password set through updPassMenu on the signed-in session then works from another
        ' session.
        Assert.Contains("success:true", New Web().Envia("login", "user", w.Nombre, "pass", "nueva"))
        Assert.Contains("success:true", w.Envia("logout"))
        ' After logout the same cookie jar reaches MainPage.aspx with no user.
        Assert.Contains("<span id=""usuario"">Sin Usuario</span>", w.Texto("MainPage.aspx"))
    End Sub

    <Fact>
    Public Sub AdministraUsuarios()
        Dim w = Web.Usuario("1"), otro = Web.Usuario("3")
        ' Password and confirmation differ (a and b), so the insert is refused.
        Assert.Contains("success:false", w.Envia("insUsuario", "usrName", "x" & otro.Nombre, "usrNombre", "X", "usrPass", "a", "usrPassConf", "b",
                                                 "usrCorreo", "x@localhost", "usrFRFC", "", "usrFRFCR", "", "usrPermiso", "1", "usrTaxId", ""))
        Dim id As String = IdDe(w.Envia("loadUsr"), "usrUsuario", otro.Nombre, "usrId")
        Assert.Contains("success:true", w.Envia("updUsuario", "id", id, "usuario", otro.Nombre, "nombre", "Nombre Nuevo", "correo", "n@localhost"))
        Assert.Contains("usrNombre:'Nombre Nuevo', usrCorreo:'n@localhost'", w.Envia("getUsuario", "usuario", otro.Nombre))
        ' Element 9 is the value after passOrig; mala fails the check, then secreta, the password
        ' Web.Usuario gives every new user, passes and otro signs in with otra.
        Dim cambio = {"id", id, "usuario", otro.Nombre, "nombre", "Nombre Nuevo", "correo", "n@localhost", "passOrig", "mala", "pass", "otra"}
        Assert.Contains("no coincide", w.Envia("updPassword", cambio))
        cambio(9) = "secreta"
        Assert.Contains("success:true", w.Envia("updPassword", cambio))
        Assert.Contains("success:true", New Web().Envia("login", "user", otro.Nombre, "pass", "otra"))
        Dim nueva = "p" & Guid.NewGuid().ToString("N"), idPropio As String = IdDe(w.Envia("loadUsr"), "usrUsuario", w.Nombre, "usrId")
        ' The id is w's own but usuario names otro, with otro's current password otra as passOrig;
        ' afterwards w still signs in with secreta and otro with the new password.
        Assert.Contains("success:true", w.Envia("updPassword", "id", idPropio, "usuario", otro.Nombre, "nombre", "N & Hijos", "correo", "n@localhost", "passOrig", "otra", "pass", nueva))
        Assert.Contains("success:true", New Web().Envia("login", "user", w.Nombre, "pass", "secreta"))
        Assert.Contains("success:true", New Web().Envia("login", "user", otro.Nombre, "pass", nueva))
        ' The running application writes outgoing mail to this log; the name containing an
        ' ampersand must appear HTML-escaped and the new password must not appear at all.
        Dim correos = IO.File.ReadAllText("/tmp/cfdiweb/mail.log")
        Assert.Contains("N &amp; Hijos", correos)
        Assert.DoesNotContain(nueva, correos)
        Assert.Contains("success:true", w.Envia("delUsuario", "usrId", id))
        Assert.DoesNotContain(otro.Nombre, w.Envia("loadUsr"))
    End Sub

    <Fact>
    Public Sub PermisosYFiltrosRfc()
        ' Both users are administrators; w changes otro's permissions.
        Dim w = Web.Usuario("1"), otro = Web.Usuario("1")
        Dim id As String = IdDe(w.Envia("loadUsr"), "usrUsuario", otro.Nombre, "usrId")
        ' Permiso 2 with two issuer RFCs in one comma-separated field and one receiver RFC.
        Assert.Contains("success:true", w.Envia("updPermisos", "usrId", id, "usrRfcE", "AAA010101AAA,BBB010101BBB", "usrRfcR", "XEXX010101000", "usrPermiso", "2", "usrTaxId", "T1"))
        ' getPermisos takes the id under the name usuario; permiso 2 reads back as customer only.
        Assert.Contains("usrAdmin:false, usrCuentas:false, usrCliente:true, usrRfcE: 'AAA010101AAA,BBB010101BBB' , usrRfcR: 'XEXX010101000' , usrTaxId: 'T1'", w.Envia("getPermisos", "usuario", id))
        ' The comma-separated list comes back split into one row per RFC.
        Assert.Contains("[{""usrRfc"":""AAA010101AAA""},{""usrRfc"":""BBB010101BBB""}]", w.Envia("loadRfcE2", "id", id))
        Assert.Contains("[{""usrRfc"":""XEXX010101000""}]", w.Envia("loadRfcR2", "id", id))
        ' Without an id both loaders answer an empty grid whose count is the string 0.
        Assert.Equal("{""totalCount"":""0"",""data"":[]}", w.Envia("loadRfcE1"))
        Assert.Equal("{""totalCount"":""0"",""data"":[]}", w.Envia("loadRfcR1"))
    End Sub

    <Fact>
    Public Sub ReglasDeEntrada()
        Dim dos = Web.Usuario("1")
        ' Gives the administrator the accounts-receivable flag straight in the database, then
        ' signs in again before any page is requested.
        Web.Sql("update ""CO401_Usuarios"" set ""401cuentasporcobrar"" = true where ""401usuario"" = '" & dos.Nombre & "'")
        dos.Envia("login", "user", dos.Nombre, "pass", "secreta")
        Assert.Contains("mas de un permiso", dos.Texto("MainPage.aspx"))
        ' The pagina span is the one AccessDenied.aspx fills from its query, here naming
        ' Usuarios.aspx.
        Assert.Contains("<span id=""pagina"">Usuarios.aspx</span>", dos.Texto("Usuarios.aspx"))
        Dim cliente = Web.Usuario("2")
        ' A customer does reach the main page under its own name.
        Assert.Contains("<span id=""usuario"">" & cliente.Nombre & "</span>", cliente.Texto("MainPage.aspx"))
        Assert.Contains("<span id=""pagina"">Usuarios.aspx</span>", cliente.Texto("Usuarios.aspx"))
        Assert.Contains("<span id=""pagina"">Clientes.aspx</span>", cliente.Texto("Clientes.aspx"))
    End Sub

    <Fact>
    Public Sub AdministraClientesYSusCuentas()
        ' Random RFCs keep each run's issuer and customer apart; w is an administrator filtered to
        ' that issuer.
        Dim emisor = Web.Rfc(), receptor = Web.Rfc(), w = Web.Usuario("1", emisor)
        ' The name carries an apostrophe, and the bank list is sent as a JSON array under BANCO.
        Dim alta = {"rfc", receptor, "Nombre", "Cliente O'Uno", "Correo", "c@localhost", "Inicio", "5", "Credito", "30", "Periodicidad", "2", "CorreoC", "cc@localhost",
                    "Telefono", "555", "Envio", "true", "TaxId", "T9", "jsonClienteBancos", "{""BANCO"":[{""BANCO"":""Banco X"",""RFCBANCO"":""BBX010101AB1"",""NOCUENTA"":""1234""}]}"}
        Assert.Contains("success:true", w.Envia("insCliente", alta))
        ' Posting the same fields again is refused as a duplicate client.
        Assert.Contains("Ya existe un cliente", w.Envia("insCliente", alta))
        Dim id As String = IdDe(w.Envia("loadClientes", "sort", "RFC", "dir", "ASC"), "RFC", receptor)
        Assert.Contains("nombre:'Cliente O\u0027Uno',  taxId:'',", w.Envia("getCliente", "id", id))
        Assert.Contains("""BANCO"":""Banco X"",""RFCBANCO"":""BBX010101AB1"",""NOCUENTA"":""1234""", w.Envia("loadBancosEditar", "clienteId", id, "start", "0", "limit", "50"))
        ' A customer user tied to this issuer and receiver sees the client's bank account;
        ' loadBancoEmisorPago joins bank RFC and account with a hyphen.
        Dim cliente = Web.Usuario("2", emisor, receptor)
        Assert.Contains("banco:'Banco X',  rfcBanco:'BBX010101AB1',  noCuenta:'1234'", cliente.Envia("getBancoCliente"))
        Assert.Contains("""DATOS"":""BBX010101AB1-1234""", cliente.Envia("loadBancoEmisorPago"))
        ' This time BANCO holds a single object rather than an array, and it is accepted as well.
        Assert.Contains("success:true", w.Envia("updCliente", "id", id, "rfc", "XEXX010101000", "nombre", "Cliente Ext", "correo", "d@localhost", "credito", "15", "inicio", "",
                                                 "periodicidad", "", "envio", "false", "correoC", "", "telefono", "1", "taxId", "T9",
                                                 "jsonClienteBancos", "{""BANCO"":{""BANCO"":""Banco Z"",""RFCBANCO"":""BBZ010101AB1"",""NOCUENTA"":""77""}}"))
        Assert.Contains("rfc:'XEXX010101000',  nombre:'Cliente Ext',  taxId:'T9'", w.Envia("getCliente", "id", id))
        Assert.Contains("Banco Z", w.Envia("loadBancosEditar", "clienteId", id, "start", "0", "limit", "50"))
        ' An administrator for another random issuer does not see the client, so the list is
        ' filtered by issuer.
        Assert.DoesNotContain("Cliente Ext", Web.Usuario("1", Web.Rfc()).Envia("loadClientes", "sort", "RFC", "dir", "ASC"))
        Assert.Contains("success:true", w.Envia("delCliente", "id", id))
        ' The issuer is new, so after the delete its client list is empty.
        Assert.Contains("""data"":[]", w.Envia("loadClientes", "sort", "RFC", "dir", "ASC"))
    End Sub

    <Fact>
    Public Sub ImportaClientesDeExcel()
        ' Four rows after the header: bueno is valid; malo is no RFC; X + otro + Z has 15
        ' characters against the 13 Web.Rfc makes; the last row has a valid client RFC but its
        ' issuer RFC has Z appended. One is saved and three are reported.
        Dim emisor = Web.Rfc(), bueno = Web.Rfc(), otro = Web.Rfc(), w = Web.Usuario("1", emisor)
        Dim libro As Byte()
        Using p As New ExcelPackage()
            p.Workbook.Worksheets.Add("Clientes").Cells("A1").LoadFromArrays(New Object()() {
                "RFC Nombre Correo Credito Inicio Periodicidad Envio CorreoC Telefono Banco RfcBanco Cuenta Clabe RfcEmisor TaxId".Split(" "c),
                New Object() {bueno, "Cliente Excel", "e@localhost", "30", "5", "2", "1", "ce@localhost", "555", "Banco X", "BBX010101AB1", "1234", "", emisor, ""},
                New Object() {"malo", "Sin RFC", "e@localhost", "30", "5", "2", "1", "", "555", "", "", "", "", emisor, ""},
                New Object() {"X" & otro & "Z", "Con RFC largo", "e@localhost", "30", "5", "2", "1", "", "555", "", "", "", "", emisor, ""},
                New Object() {otro, "Emisor largo", "e@localhost", "30", "5", "2", "1", "", "555", "", "", "", "", emisor & "Z", ""}})
            ' The workbook is kept as bytes so the same content can be posted twice under
            ' different file names.
            libro = p.GetAsByteArray()
        End Using
        Dim respuesta = w.EnviaArchivo("insClienteExcel", "archivo", "clientes.xlsx", libro)
        Assert.Contains("guardados correctamente: 1.", respuesta)
        Assert.Contains("no guardados: 3.", respuesta)
        Assert.Contains("El RFC (malo)", respuesta)
        Assert.Contains("El RFC (X" & otro & "Z)", respuesta)
        Assert.Contains("El RFC Emisor (" & emisor & "Z)", respuesta)
        Dim id As String = IdDe(w.Envia("loadClientes", "sort", "RFC", "dir", "ASC"), "RFC", bueno)
        Assert.Contains("Banco X", w.Envia("loadBancosEditar", "clienteId", id, "start", "0", "limit", "50"))
        ' The same bytes under a .txt name are refused on the extension.
        Assert.Contains("extension valida", w.EnviaArchivo("insClienteExcel", "archivo", "clientes.txt", libro))
    End Sub

    <Fact>
    Public Sub AdministraEmisores()
        Dim emisor = Web.Rfc(), w = Web.Usuario("1")
        Dim datos = {"rfc", emisor, "razonS", "Emisor", "licencia", "LIC1", "smtpD", "127.0.0.1", "smtpP", "2525", "mail", "e@localhost", "mailP", "x", "mailA", "false",
                     "mailUser", "e", "mailPass", "x", "mailDominio", "localhost", "serie", "A", "lugarExp", "01000", "regimenF", "601", "formatoPdf", "1"}
        Assert.Contains("success:true", w.Envia("insEmisor", datos))
        ' Name and value alternate, so index 3 is the razonS value.
        datos(3) = "Emisor Dos"
        ' Take(18) keeps the nine pairs from rfc to mailUser and Skip(22) resumes at serie, so
        ' updEmisor is posted without mailPass and mailDominio.
        Assert.Contains("success:true", w.Envia("updEmisor", datos.Take(18).Concat(datos.Skip(22)).ToArray()))
        ' The listing shows the new name next to the unchanged licence and SMTP address.
        Assert.Contains("""recRfc"":""" & emisor & """,""recNombre"":""Emisor Dos"",""recLicencia"":""LIC1"",""recSmtpDir"":""127.0.0.1""", w.Envia("loadEmisores"))
        Assert.Contains("{""RFCEmisor"":""" & emisor & """}", w.Envia("loadRFCEmisor_Banco"))
        Assert.Contains("success:true", w.Envia("delEmisor", "rfc", emisor))
        Assert.DoesNotContain(emisor, w.Envia("loadEmisores"))
    End Sub

    <Fact>
    Public Sub AdministraBancos()
        Dim emisor = Web.Rfc(), w = Web.Usuario("1", emisor)
        Assert.Contains("success:true", w.Envia("insBanco", "rfc", "BBX010101AB1", "Nombre", "Banco X", "Clabe", "012", "Cuenta", "1234", "SwiftID", "BX", "Moneda", "MXN", "rfcEmisores", emisor))
        ' A second bank belongs to another random issuer, so w must never see it.
        Assert.Contains("success:true", w.Envia("insBanco", "rfc", "BBY010101AB1", "Nombre", "Banco de otro", "Clabe", "", "Cuenta", "9", "SwiftID", "", "Moneda", "USD", "rfcEmisores", Web.Rfc()))
        Dim lista = w.Envia("loadBancos"), id As String = IdDe(lista, "RFCEMISORES", emisor)
        ' Neither the bank list nor the payments list shows the other issuer's bank.
        Assert.DoesNotContain("Banco de otro", lista & w.Envia("loadBancosPagos"))
        ' descripcion joins the bank RFC and name with a hyphen.
        Assert.Contains("{""Id"":""" & id & """,""descripcion"":""BBX010101AB1-Banco X""}", w.Envia("loadBancosPagos"))
        Assert.Contains("success:true", w.Envia("updBanco", "id", id, "rfc", "BBX010101AB1", "nombre", "Banco X", "clabe", "012", "cuenta", "4321", "moneda", "MXN", "swiftId", "BX", "rfcEmisores", emisor))
        Assert.Contains("cuenta:'4321',  moneda:'MXN'", w.Envia("getBanco", "id", id))
        Assert.Contains("cuentaB:'4321'", w.Envia("getCuentaBeneficiario", "idBanco", id))
        Assert.Contains("success:true", w.Envia("delBanco", "id", id))
        ' With its one bank deleted, the issuer's bank list is empty.
        Assert.Contains("""data"":[]", w.Envia("loadBancos"))
    End Sub
End Class
