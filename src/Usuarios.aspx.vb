' Runs the same session check as Reportes, then admits only users with exactly one role. Users
' whose usrCuentas or usrCliente flag is "1" or "true" are transferred to AccessDenied straight
' away. For everyone else, the admin, accounts and client flags are counted, and a count other
' than one also goes to AccessDenied with a message explaining the problem.
Partial Public Class Usuarios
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
    Protected strBuscarTodos As String = String.Empty
    Protected mensaje As String = String.Empty
    Protected usrTaxId As String = String.Empty

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
		Dim objVersion As New Version
		version = objVersion.Version

		If Not Session("usuario") Is Nothing Then
			If Session("usuario").Equals(String.Empty) Then
				Server.Transfer("AccessDenied.aspx?usuario=" + "Sin Usuario" + "&pagina=" + "MainPage.aspx", True)
			Else
				usuario = Session("usuario").ToString.Trim
				nombre = Session("nombre").ToString.Trim
				correo = Session("correo").ToString.Trim
                usrRfc = Session("usrRfc").ToString.Trim.ToLower
                usrRfc2 = Session("usrRfc2").ToString.Trim.ToLower
                usrAdmin = Session("usrAdmin").ToString.Trim.ToLower
                usrCuentas = Session("usrCuentas").ToString.Trim.ToLower
                usrCliente = Session("usrCliente").ToString.Trim.ToLower
                strBuscarTodos = Session("usrVerTodos").ToString.Trim.ToLower
                usrTaxId = Session("usrTaxId").ToString.Trim

                ' This test uses the lowercased copies, so "True" counts as "true".
                If usrCuentas.Equals("1") Or usrCliente.Equals("1") Or usrCuentas.Equals("true") Or usrCliente.Equals("true") Then
                    ' Server.Transfer ends the current request, so the count below runs only when
                    ' neither the accounts flag nor the client flag is "1" or "true".
                    Server.Transfer("AccessDenied.aspx?mensaje=" + "" + "&usuario=" + usuario + "&pagina=" + "Usuarios.aspx", True)
                End If

                ' CBool accepts "true"/"false" and numeric text, where "0" is False and any other
                ' number is True. An empty or other non-Boolean value throws InvalidCastException,
                ' which nothing here catches. Example: admin "true", cuentas "0", cliente "false"
                ' gives a count of 1, and the page loads.
                Dim cntRolesAsignados As Integer = 0

                If CBool(usrAdmin) Then cntRolesAsignados += 1

                If CBool(usrCuentas) Then cntRolesAsignados += 1

                If CBool(usrCliente) Then cntRolesAsignados += 1

                ' Two or more roles, or none (for example admin "0" with the others "false"), each
                ' transfer with their own Spanish message in the query string.
                If cntRolesAsignados > 1 Then
                    mensaje = "El usuario tiene asignado mas de un permiso favor de revisar en la seccion de usuarios"
                    Server.Transfer("AccessDenied.aspx?mensaje=" + mensaje + "&usuario=" + usuario + "&pagina=" + "Usuarios.aspx", True)
                ElseIf cntRolesAsignados <= 0 Then
                    mensaje = "El usuario no tiene asignado ningun permiso favor de revisar en la seccion de usuarios"
                    Server.Transfer("AccessDenied.aspx?mensaje=" + mensaje + "&usuario=" + usuario + "&pagina=" + "Usuarios.aspx", True)
                End If
            End If
        Else
            Response.Redirect("Start.aspx", True)
        End If

	End Sub

End Class
