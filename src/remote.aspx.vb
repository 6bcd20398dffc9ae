Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports dataBase
Imports encrypt
Imports encrypt.LogError
Imports System.Web
Imports System.Net.Mail
Imports System.Text
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml.Serialization
Imports SerializacionCfdi33.Comprobante33
Imports Jayrock.Json
Imports Jayrock.Json.Conversion
Imports System.Web.HttpServerUtility
Imports System.Web.HttpContext
Imports System.Web.HttpClientCertificate


Partial Public Class remote
    Inherits System.Web.UI.Page

    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    ''' <summary>
    ''' These helpers are created again with each page instance, so the connection string that login
    ''' assigns to DataAccess and the error text left in _daError or _mailError last only for the
    ''' current request.
    ''' </summary>
    Dim ValidarCFD As New ValidarCFD
    Dim DataAccess As New DataAccess
    Dim Mail As New Mail
    Dim log As New LogError

    Private Sub Page_Error(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Error

    End Sub

    ''' <summary>
    ''' Each request is routed by its opcion parameter to one handler, and that handler writes and
    ''' ends its own response. An opcion with no matching case writes nothing. A request with no
    ''' opcion fails at Trim because Params returns Nothing.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim opcion As String = Request.Params("opcion").Trim
        Select Case opcion
            Case "login"
                login()
            Case "logout"
                logout()
            Case "loadUsr"
                loadUsuarios()
            Case "updUsuario"
                updUsuario()
            Case "insUsuario"
                insUsuario()
            Case "delUsuario"
                delUsuario()
            Case "getUsuario"
                getUsuario()
            Case "loadClientes"
                loadClientes()
            Case "insCliente"
                insCliente()
            Case "delCliente"
                delCliente()
            Case "updCliente"
                updCliente()
            Case "getCliente"
                getCliente()
            Case "insClienteExcel"
                insClienteExcel()
            Case "updPassword"
                updPassword()
            Case "getPermisos"
                getPermisos()
            Case "updPermisos"
                updPermisos()
            Case "loadRfcE1"
                loadRfcE1()
            Case "loadRfcE2"
                loadRfcE2()
            Case "loadRfcR1"
                loadRfcR1()
            Case "loadRfcR2"
                loadRfcR2()
            Case "loadEmisores"
                loadEmisores()
            Case "insEmisor"
                insEmisor()
            Case "updEmisor"
                updEmisor()
            Case "delEmisor"
                delEmisor()
            Case "updPassMenu"
                updPassMenu()
            Case "insBanco"
                insBanco()
            Case "loadBancos"
                loadBancos()
            Case "delBanco"
                delBanco()
            Case "getBanco"
                getBanco()
            Case "updBanco"
                updBanco()
            Case "getBancoCliente"
                getBancoCliente()
            Case "getCuentaBeneficiario"
                getCuentaBeneficiario()
            Case "loadEstatus"
                loadEstatus()
            Case "loadFacturas"
                loadFacturas()
            Case "loadPagos"
                loadPagos()
            Case "updEstatusPago"
                updEstatusPago()
            Case "validaWsSat"
                validaWsSat()
            Case "loadValidacionWsSat"
                loadValidacionWsSat()
            Case "loadReportes"
                loadReportes()
            Case "loadRechazo"
                loadRechazo()
            ' Here the request name and the handler name differ, as they also do for loadVNotas,
            ' so callers must send cargaMasiva to reach uploadMultipleFiles.
            Case "cargaMasiva"
                uploadMultipleFiles()
            Case "encriptarParams"
                encriptarParams()
            Case "loadBancosPagos"
                loadBancosPagos()
            Case "loadFilePagos"
                loadFilePagos()
            Case "limpiarDiccionarioPDF"
                limpiarDiccionarioPDF()
            Case "EliminaDetPagoPDF"
                EliminaDetPagoPDF()
            Case "aplicarFacturasAPago"
                aplicarFacturasAPago()
            Case "ConfirmaAplicarFacturasAPago"
                ConfirmaAplicarFacturasAPago()
            Case "aplicarPagosAFactura"
                aplicarPagosAFactura()
            Case "ConfirmaAplicarPagosAFactura"
                ConfirmaAplicarPagosAFactura()
            Case "loadMoneda"
                loadMoneda()
            Case "loadFormaPago"
                loadFormaPago()
            Case "getPago"
                getPago()
            Case "updRechazoPago"
                updRechazoPago()
            Case "loadNotas"
                loadNotas()
            Case "aplicarNotasFactura"
                aplicarNotasFactura()
            Case "aplicarFacturasNota"
                aplicarFacturasNota()
            Case "loadVNotas"
                loadNotasAplicadas()
            Case "loadImgBienvenida"
                loadImgBienvenida()
            Case "uploadImgBienvenida"
                uploadImgBienvenida()
            Case "loadFSaldada"
                loadFSaldada()
            Case "insSaldarSinComplemento"
                insSaldarSinComplemento()
            Case "loadRFCEmisor_Banco"
                loadRFCEmisor_Banco()
            Case "loadBancoEmisorPago"
                loadBancoEmisorPago()
            Case "loadBancosEditar"
                loadBancosEditar()
            Case "LoadAsignarParcialidad"
                LoadAsignarParcialidad()
            Case "getPagoEdit"
                getPagoEdit()
            Case "loadInfoPago"
                loadInfoPago()
            Case "loadInfoDR"
                loadInfoDR()
            Case "updEditPago"
                updEditPago()
        End Select
    End Sub

    ''' <summary>
    ''' Looks the user up by name and compares the typed password with the stored one after
    ''' decrypting it. On a match it copies the user row into Session, where later handlers read it;
    ''' updPassMenu, for example, reads usrId, usuario, nombre, correo and usrRfc2.
    ''' </summary>
    Sub login()
        Dim success As String = String.Empty
        Dim error_msg As String = String.Empty
        ' When this check fails, no query runs. The detail from strResultado goes only to the text
        ' log, and the client gets a generic message with msg1 set to 1.
        If EncriptacionAES.ValidaCadenaBD() Then
            DataAccess._sqlConexion = EncriptacionAES.sqlConexion
            Dim user As String = Request.Params("user").Trim
            Dim pass As String = Request.Params("pass").Trim
            Dim dt As New DataTable
            Dim v As New Version
            ' A False result means the lookup itself failed and _daError holds the reason. True
            ' with zero rows means there is no such user, and the client gets the same reply as
            ' for a wrong password.
            If DataAccess.login(user, dt) Then
                If dt.Rows.Count > 0 Then
                    ' String.Compare here is case-sensitive, and only the typed side has been
                    ' trimmed. The decryption parameters must match the ones updPassMenu passes to
                    ' Encrypt, or no stored password written there will ever match.
                    If String.Compare(pass, encrypt.encryption.Decrypt(CStr(dt.Rows(0).Item("401password")), "PASSPHRASE_PLACEHOLDER", "SALT_PLACEHOLDER", "SHA1", 2, "IV16_PLACEHOLDER", 256)) = 0 Then
                        Session("usrId") = dt.Rows(0).Item("401id").ToString.Trim
                        Session("usuario") = dt.Rows(0).Item("401usuario").ToString.Trim
                        Session("nombre") = dt.Rows(0).Item("401nombre").ToString.Trim
                        Session("correo") = dt.Rows(0).Item("401correo").ToString.Trim
                        ' The three role flags are lowercased, so values such as True and true end
                        ' up stored in the same form.
                        Session("usrAdmin") = dt.Rows(0).Item("401administrador").ToString.Trim.ToLower
                        Session("usrCuentas") = dt.Rows(0).Item("401cuentasporcobrar").ToString.Trim.ToLower
                        Session("usrCliente") = dt.Rows(0).Item("401cliente").ToString.Trim.ToLower
                        Session("usrRfc") = dt.Rows(0).Item("401rfcE").ToString.Trim
                        Session("usrRfc2") = dt.Rows(0).Item("401rfcR").ToString.Trim
                        Session("usrTaxId") = dt.Rows(0).Item("401taxId").ToString.Trim
                        Session("version") = v.Version
                        ' Replies are object literals with unquoted keys and single-quoted
                        ' strings, not strict JSON, and they are sent as text/html, so the client
                        ' must parse them in a lenient way.
                        success = "{ success:true, msg:'Correcto'}"
                    Else
                        success = "{ success:false, msg:' Usuario y/o contraseña incorrectos'}"
                    End If
                Else
                    success = "{ success:false, msg:' Usuario y/o contraseña incorrectos'}"
                End If
            Else
                ' Single quotes and line breaks are stripped from the database message because it
                ' sits inside a single-quoted string, where a quote would end the literal early. A
                ' CR LF pair is removed by the CR step and the final LF step, since the CrLf step
                ' no longer finds a CR.
                success = "{ success:false, msg:'" + DataAccess._daError.Replace("'", "").Replace(ControlChars.Cr, "").Replace(ControlChars.CrLf, "").Replace(Chr(10), "") + "'}"
            End If
        Else
            error_msg = EncriptacionAES.strResultado
            success = "{ success:false, msg1:'1',msg:'Error Interno de sistema, Favor de intentar mas tarde y/o contacte al equipo de soporte tecnico.'}"

            ' Class, method and error text are set first, because LogTxt writes from these
            ' properties.
            log.Clase = "remote"
            log.MetodoFuncion = "login"
            log.Error = error_msg
            log.LogTxt()
        End If

        Response.ContentType = "text/html"
        Response.Write(success)
        ' Response.End stops page processing after the written text, so no page markup follows the
        ' reply.
        Response.End()
    End Sub
    ''' <summary>
    ''' Changes the signed-in user's own password. The user id comes from Session, as set by login,
    ''' and only the new password is read from the request.
    ''' </summary>
    Sub updPassMenu()
        Dim pass As String = Request.Params("pass").Trim()
        Dim id, usuario, nombre, correo, cc, cco As String
        id = Session("usrId")
        usuario = Session("usuario")
        nombre = Session("nombre")
        correo = Session("correo")
        cc = Session("cc")
        cco = Session("cco")

        Dim msg As New StringBuilder
        msg.Append("<table style='FONT-SIZE: 8pt; WIDTH: 850px; FONT-FAMILY: Tahoma' cellpadding='1' cellspacing='1' border='0'>")
        ' Session values are HTML-encoded before they go into the notification body. The date is
        ' the server's local time.
        msg.Append("<tr><td><b>El password del usuario " + HttpUtility.HtmlEncode(nombre) + " a sido cambiado</b></td></tr>")
        msg.Append("</table>")
        msg.Append("<br />")
        msg.Append("<table style='FONT-SIZE: 8pt; WIDTH: 850px; FONT-FAMILY: Tahoma' cellpadding='1' cellspacing='1' border='0'>")
        msg.Append("<tr><td width='150'><b>Fecha</b></td><td>" + DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss") + "</td></tr>")
        msg.Append("<tr><td width='150'><b>Nombre</b></td><td>" + HttpUtility.HtmlEncode(nombre) + "</td></tr>")
        msg.Append("<tr><td width='150'><b>Usuario</b></td><td>" + HttpUtility.HtmlEncode(usuario) + "</td></tr>")
        msg.Append("</table>")

        Dim success As String = String.Empty
        ' The new password is stored in the same encrypted form that login decrypts, so changing
        ' any of these parameters breaks logins unless login changes with it.
        pass = encrypt.encryption.Encrypt(pass, "PASSPHRASE_PLACEHOLDER", "SALT_PLACEHOLDER", "SHA1", 2, "IV16_PLACEHOLDER", 256)
        If DataAccess.updPassword(id, pass) Then
            success = "{ success:true, msg:'Usuario actualizado correctamente'}"

            ' A failed mail still leaves success true, because the password is already saved. The
            ' mail error is only appended to the message, cleaned the same way as database errors.
            ' The cc and cco values come from Session keys that login does not set, so they hold
            ' whatever another handler stored there, or Nothing.
            If Not Mail.sendMail(CStr(Session("usrRfc2")), msg.ToString, "CFD Manager Recepcion Cambio Password", correo, cc, cco, False) Then
                success = "{ success:true, msg:'Usuario actualizado correctamente<br>No se pudo entregar el correo<br>" + Mail._mailError.Replace("'", "").Replace(ControlChars.Cr, "").Replace(ControlChars.CrLf, "").Replace(Chr(10), "") + "'}"
            End If
        Else
            success = "{ success:false, msg:'" + DataAccess._daError.Replace("'", "").Replace(ControlChars.Cr, "").Replace(ControlChars.CrLf, "").Replace(Chr(10), "") + "'}"
        End If

        Response.ContentType = "text/html"
        Response.Write(success)
        Response.End()
    End Sub
    ''' <summary>
    ''' Only the usuario key is blanked. The other Session keys set by login, such as usrId and the
    ''' role flags, keep their values.
    ''' </summary>
    Sub logout()
        Dim success As String = String.Empty
        Session("usuario") = String.Empty
        success = "{ success:true, msg:'Correcto'}"
        Response.ContentType = "text/html"
        Response.Write(success)
        Response.End()
    End Sub
End Class
