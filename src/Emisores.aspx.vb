' Guards a page by refusing users whose cuentas or cliente flag reads "1" or "true", then
' requiring exactly one role among administrator, cuentas and cliente. Page_Load copies the
' session profile into page fields before either check. There is a redirect to Start.aspx when no
' session user exists. Every refusal goes through Server.Transfer to AccessDenied.aspx with
' Emisores.aspx named as the page.
Imports System.Web.UI

Public Class Emisores
    Inherits System.Web.UI.Page
    Protected version As String = String.Empty
    Protected usuario As String = String.Empty
    Protected nombre As String = String.Empty
    Protected correo As String = String.Empty
    Protected usrRfc As String = String.Empty
    Protected usrRfc2 As String = String.Empty
    Protected usrAdmin As String = String.Empty
    Protected usrCuentas As String = String.Empty
    Protected usrCliente As String = String.Empty
    Protected strCantUsr As String = String.Empty
    ''' <summary>
    ''' Filled from the session key usrVerTodos, not from a key of its own name.
    ''' </summary>
    Protected strBuscarTodos As String = String.Empty
    Protected mensaje As String = String.Empty
    Protected usrTaxId As String = String.Empty
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        'Put user code to initialize the page here
        Dim v As New Version 'gets the current version from Version.vb class
        version = v.Version 'displays the number

        ' Nothing means no login and falls to the redirect at the end. An empty string means a
        ' session without a user.
        If (Not (Session("usuario")) Is Nothing) Then
            If (Session("usuario").Equals(String.Empty)) Then
                Server.Transfer("AccessDenied.aspx?usuario=Sin Usuario&pagina=MainPage.aspx", True)
            Else
                usuario = Session.Item("usuario").ToString().Trim()
                nombre = Session.Item("nombre").ToString().Trim()
                correo = Session.Item("correo").ToString().Trim()
                usrRfc = Session.Item("usrRfc").ToString().Trim().ToLower()
                usrRfc2 = Session.Item("usrRfc2").ToString().Trim().ToLower()
                usrAdmin = Session.Item("usrAdmin").ToString().Trim().ToLower()
                usrCuentas = Session.Item("usrCuentas").ToString().Trim().ToLower()
                usrCliente = Session.Item("usrCliente").ToString().Trim().ToLower()
                ' strCantUsr and usrVerTodos must also be in the session here, because ToString on
                ' a missing entry fails. Clientes and MainPage do not read these two keys.
                strCantUsr = Session.Item("strCantUsr").ToString().Trim().ToLower()
                strBuscarTodos = Session.Item("usrVerTodos").ToString().Trim().ToLower()
                usrTaxId = Session.Item("usrTaxId").ToString().Trim()
                ' Compares the lowercased copies, so "1" or "true" in any case deny here.
                ' Server.Transfer ends the request before the count runs.
                If (usrCuentas.Equals("1") Or usrCliente.Equals("1") Or usrCuentas.Equals("true") Or usrCliente.Equals("true")) Then
                    Server.Transfer("AccessDenied.aspx?mensaje=&usuario=" + usuario + "&pagina=Emisores.aspx", True)
                End If

                ' A cuentas or cliente value that CBool counts without being "1" or "true", such
                ' as "2", passes the check above and can still be the single role. Example: admin
                ' "true" with both others "0" counts 1 and renders; all three "false" counts 0 and
                ' is refused.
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

                ' Both branches refuse, so only a count of exactly one lets Page_Load finish and
                ' the page render.
                If intPermisos > 1 Then 'Si es mayor a 1 mandar al usuario con una alerta
                    mensaje = "El usuario tiene asignado mas de un permiso favor de revisar en la seccion de usuarios"
                    Server.Transfer("AccessDenied.aspx?mensaje=" + mensaje + "&usuario=" + usuario + "&pagina=Emisores.aspx", True)
                ElseIf intPermisos <= 0 Then
                    'Si es menor o igual a cero mandar mandar al usuario con una alerta 
                    mensaje = "El usuario no tiene asignado ningun permiso favor de revisar en la seccion de usuarios"
                    Server.Transfer("AccessDenied.aspx?mensaje=" + mensaje + "&usuario=" + usuario + "&pagina=Emisores.aspx", True)
                End If

            End If
        Else
            ' True ends the response, so no field is filled for a visitor without a session user.
            Response.Redirect("Start.aspx", True)
        End If
    End Sub

End Class
