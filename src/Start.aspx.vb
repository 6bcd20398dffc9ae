' Resets the session by storing an empty string under every key that Reportes and Usuarios read,
' and loads the version text. After this, those pages find "usuario" present but empty and
' transfer to AccessDenied instead of redirecting back here.
Partial Public Class Start
	Inherits System.Web.UI.Page

	Protected version As String = String.Empty

	Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

		Dim objVersion As New Version
		version = objVersion.Version

		' Session.Add overwrites an existing key, so every visit here clears earlier sign-in data.
		Session.Add("usrId", String.Empty)
		Session.Add("idLic", String.Empty)
		Session.Add("usuario", String.Empty)
		Session.Add("nombre", String.Empty)
		Session.Add("correo", String.Empty)
		Session.Add("cc", String.Empty)
		Session.Add("cco", String.Empty)
		Session.Add("usrRfc", String.Empty)
        Session.Add("usrRfc2", String.Empty)
        Session.Add("usrAdmin", String.Empty)
        Session.Add("usrCuentas", String.Empty)
        Session.Add("usrCliente", String.Empty)
        Session.Add("strCantUsr", String.Empty)
        Session.Add("usrVerTodos", String.Empty)
        Session.Add("usrTaxId", String.Empty)

    End Sub

End Class
