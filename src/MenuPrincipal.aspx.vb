' Serves a page that can sign a user in from an encrypted link before applying the same session
' checks as the other pages. Page_Load first looks for an optAuto request value. If one is
' present, it is decrypted and handed to loginAuto, which splits it, checks a date stamp and, when
' da.login finds the user, fills the session keys Page_Load then reads. Any failure in that step
' is swallowed and the ordinary checks follow: Start.aspx without a session user, and
' AccessDenied.aspx for an empty user or a role count other than one.
Imports System.Web.UI
Public Class Pagos1

    Inherits System.Web.UI.Page
    Protected version As String = String.Empty 'start with an empty string
    Protected usuario As String = String.Empty
    Protected nombre As String = String.Empty
    Protected correo As String = String.Empty
    Protected usrRfc As String = String.Empty
    Protected usrRfc2 As String = String.Empty
    Protected usrAdmin As String = String.Empty
    Protected usrCuentas As String = String.Empty
    Protected usrCliente As String = String.Empty
    Protected strCantUsr As String = String.Empty
    Protected strBuscarTodos As String = String.Empty
    Protected stridFactura As String = String.Empty
    Protected mensaje As String = String.Empty
    Protected opcionAuto As String = String.Empty
    Protected strFechaRecepcion As String = String.Empty
    ''' <summary>
    ''' Set by loginAuto to the user name from the link. An AccessDenied URL built later in the same
    ''' request can then name who tried.
    ''' </summary>
    Private strUsuarioLog As String = String.Empty
    Protected usrTaxId As String = String.Empty

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim v As New Version 'gets the current version from Version.vb class
        Try

            ' Request.Params gives Nothing when optAuto is absent, so ToString throws and the
            ' Catch skips the whole auto-login. That is the path an ordinary visit takes.
            opcionAuto = Request.Params("optAuto").ToString.Trim
            If (Not opcionAuto.Equals("")) Then
                ' Turns "-" back into "+", so the encrypted value must have had its "+" characters
                ' written as "-" when the link was built.
                opcionAuto = opcionAuto.Replace("-", "+")
                ' The link only decrypts if it was produced with these same passphrase, salt, hash
                ' name, iteration count, vector and key size.
                opcionAuto = encrypt.encryption.Decrypt(opcionAuto, "PASSPHRASE_PLACEHOLDER", "SALT_PLACEHOLDER", "SHA1", 2, "IV16_PLACEHOLDER", 256)
                ' Runs before the session check below because it writes the keys that check reads.
                loginAuto(opcionAuto)
            End If

        Catch ex As Exception
            'DO NOTHING
        End Try

        version = v.Version()
        Dim direccion As String = String.Empty

        If (Not (Session("usuario")) Is Nothing) Then
            If (Session("usuario").Equals(String.Empty)) Then
                ' mensaje is still empty at this point, and strUsuarioLog is empty unless
                ' loginAuto ran. This refusal names Pagos.aspx as the page.
                direccion = String.Format("AccessDenied.aspx?usuario={0}&pagina=Pagos.aspx&mensaje={1}", strUsuarioLog, mensaje)
                Server.Transfer(direccion, True)
            Else
                usuario = Session.Item("usuario").ToString().Trim()
                nombre = Session.Item("nombre").ToString().Trim()
                correo = Session.Item("correo").ToString().Trim()
                usrRfc = Session.Item("usrRfc").ToString().Trim().ToLower()
                usrRfc2 = Session.Item("usrRfc2").ToString().Trim().ToLower()
                usrAdmin = Session.Item("usrAdmin").ToString().Trim().ToLower()
                usrCuentas = Session.Item("usrCuentas").ToString().Trim().ToLower()
                usrCliente = Session.Item("usrCliente").ToString().Trim().ToLower()
                usrTaxId = Session.Item("usrTaxId").ToString().Trim()

                Dim intPermisos As Integer = 0
                'contar permisos 
                If (CBool(usrAdmin)) Then
                    intPermisos = intPermisos + 1
                End If
                If (CBool(usrCuentas)) Then
                    intPermisos = intPermisos + 1
                End If
                If (CBool(usrCliente)) Then
                    intPermisos = intPermisos + 1
                End If

                If intPermisos > 1 Then 'Si es mayor a 1 mandar al usuario con una alerta
                    mensaje = "El usuario tiene asignado mas de un permiso favor de revisar en la seccion de usuarios"
                    ' The role-count refusals name MainPage.aspx, unlike the empty-user case
                    ' above.
                    Server.Transfer("AccessDenied.aspx?mensaje=" + mensaje + "&usuario=" + usuario + "&pagina=MainPage.aspx", True)
                ElseIf intPermisos <= 0 Then
                    'Si es menor o igual a cero mandar mandar al usuario con una alerta 
                    mensaje = "El usuario no tiene asignado ningun permiso favor de revisar en la seccion de usuarios"
                    Server.Transfer("AccessDenied.aspx?mensaje=" + mensaje + "&usuario=" + usuario + "&pagina=MainPage.aspx", True)
                End If
            End If
        Else
            Response.Redirect("Start.aspx", True)
        End If
    End Sub

    ''' <summary>
    ''' Expects at least three "|"-separated fields: an option type, a user name and a date stamp.
    ''' Extra fields are ignored. Fewer fields make the indexing throw, which the Try in Page_Load
    ''' catches.
    ''' </summary>
    Public Sub loginAuto(ByVal urlValues As String)
        Dim da As New DataAccess
        Dim strTipoOpc As String = String.Empty, strUsuario As String = String.Empty, strFechaHora As String = String.Empty, strIdFactura As String = String.Empty
        Dim permitido As Boolean = False, permitidoFecha As Boolean = False, strEmailUsr As String = String.Empty
        Dim resp As New System.Data.DataTable
        Dim usr As New System.Data.DataTable
        Dim du As New Start
        Dim hora As String = String.Empty, timeHora As Boolean = False, timeFecha As String = String.Empty, stridProceso As String = String.Empty

        Dim strTaxId As String = String.Empty, strEmpresaTaxId As String = String.Empty, strEmpresaNombre As String = String.Empty
        Dim vector As String() = urlValues.Split("|"c)

        strTipoOpc = vector(0).ToString
        strUsuario = vector(1).ToString
        strFechaHora = vector(2).ToString
        strUsuarioLog = strUsuario
        ' The stamp field (inside the encrypted link) is today's MMdd and a flag character, e.g. "12151".
        If (strFechaHora.Length > 4) Then
            ' A stamp of four characters or fewer never enters this block, which leaves timeHora
            ' False and skips the login.
            timeFecha = strFechaHora
            hora = timeFecha.Substring(0, 4)

            ' On 15 December, "12151" matches "1215" and carries flag "1", so timeHora becomes
            ' True. "12150" matches but leaves it False.
            If (hora.Equals(Date.Now.ToString("MMdd"))) Then
                If (timeFecha.Substring(4, 1).Equals("1")) Then
                    timeHora = True
                End If
            Else
                ' A stamp whose first four characters differ from today's MMdd also sets timeHora;
                ' for example, "11301" on 15 December does. Only a same-day stamp whose fifth
                ' character is not "1" stops the login here.
                timeHora = True
            End If
        End If
        ' AndAlso calls da.login only after the stamp passes, and reads usr only after login
        ' returns True. When several rows come back, the first one is used.
        If timeHora AndAlso da.login(strUsuario, usr) AndAlso usr.Rows.Count > 0 Then
            Dim r As System.Data.DataRow = usr.Rows(0)
            ' Writes every key Page_Load reads, plus usrId and version. The role flags are trimmed
            ' and lowercased. The RFC values keep their stored case and are lowercased when
            ' Page_Load reads them.
            Session("usrId") = r("401id").ToString.Trim
            Session("usuario") = r("401usuario").ToString.Trim
            Session("nombre") = r("401nombre").ToString.Trim
            Session("correo") = r("401correo").ToString.Trim
            Session("usrAdmin") = r("401administrador").ToString.Trim.ToLower
            Session("usrCuentas") = r("401cuentasporcobrar").ToString.Trim.ToLower
            Session("usrCliente") = r("401cliente").ToString.Trim.ToLower
            Session("usrRfc") = r("401rfcE").ToString.Trim
            Session("usrRfc2") = r("401rfcR").ToString.Trim
            Session("usrTaxId") = r("401taxId").ToString.Trim
            Session("version") = New Version().Version
        End If
    End Sub

End Class
