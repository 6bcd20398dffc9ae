' Lets the signed-in user through to the page only when the user is not a client and has exactly
' one role. Page_Load copies the session profile into page fields. It then sends the request
' elsewhere: to Start.aspx when there is no session user, and to AccessDenied.aspx for an empty
' user name, the client flag, or a role count other than one. The session must already hold every
' key read here.
Imports System.Web.UI
Public Class Clientes
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' These fields are Protected, so the .aspx page that inherits this class can use them. The
    ''' user fields stay empty unless the session holds a non-empty user name.
    ''' </summary>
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
    Protected mensaje As String = String.Empty
    Protected usrTaxId As String = String.Empty
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        'Put user code to initialize the page here
        Dim v As New Version 'gets the current version from Version.vb class
        version = v.Version 'displays the number

        ' Nothing means no session login at all, which the redirect at the end handles. An empty
        ' string means the session exists but holds no user.
        If (Not (Session("usuario")) Is Nothing) Then
            If (Session("usuario").Equals(String.Empty)) Then
                Server.Transfer("AccessDenied.aspx?usuario=Sin Usuario&pagina=MainPage.aspx", True)
            Else
                ' Every key read here must be present, because ToString on a missing entry fails.
                ' The flags are lowercased so that the "true" comparisons below match any case.
                usuario = Session.Item("usuario").ToString().Trim()
                nombre = Session.Item("nombre").ToString().Trim()
                correo = Session.Item("correo").ToString().Trim()
                usrRfc = Session.Item("usrRfc").ToString().Trim().ToLower()
                usrRfc2 = Session.Item("usrRfc2").ToString().Trim().ToLower()
                usrAdmin = Session.Item("usrAdmin").ToString().Trim().ToLower()
                usrCuentas = Session.Item("usrCuentas").ToString().Trim().ToLower()
                usrCliente = Session.Item("usrCliente").ToString().Trim().ToLower()
                usrTaxId = Session.Item("usrTaxId").ToString().Trim()
                'Validar si es cliente
                If (usrCliente.Equals("1") Or usrCliente.Equals("true")) Then
                    ' Server.Transfer ends the current request, so a client never reaches the
                    ' count. True keeps the original form and query string.
                    Server.Transfer("AccessDenied.aspx?mensaje=&usuario=" + usuario + "&pagina=Clientes.aspx", True)
                End If

                ' CBool counts "true" in any case or a nonzero number, and does not count "false"
                ' or "0". Any other text, including an empty string, makes CBool throw. Example:
                ' admin "true", cuentas "0", cliente "0" gives 1 and the page renders; admin "1"
                ' with cuentas "1" gives 2 and is refused.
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
                    Server.Transfer("AccessDenied.aspx?mensaje=" + mensaje + "&usuario=" + usuario + "&pagina=Clientes.aspx", True)
                ElseIf intPermisos <= 0 Then
                    'Si es menor o igual a cero mandar mandar al usuario con una alerta 
                    mensaje = "El usuario no tiene asignado ningun permiso favor de revisar en la seccion de usuarios"
                    Server.Transfer("AccessDenied.aspx?mensaje=" + mensaje + "&usuario=" + usuario + "&pagina=Clientes.aspx", True)
                End If
            End If
        Else
            ' True ends the response here, so nothing after this runs for a request without a
            ' session user.
            Response.Redirect("Start.aspx", True)
        End If
    End Sub

End Class
