' Checks for a signed-in session user before the reports page is served, then copies that user's
' profile and flag values from session state into protected page fields. If the session has no
' "usuario" key at all, the browser goes to Start.aspx, which seeds the keys. If the key holds an
' empty user name, the request is transferred to AccessDenied.aspx.
Partial Public Class Reportes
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
    Protected usrTaxId As String = String.Empty

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim objVersion As New Version
        version = objVersion.Version

        ' Nothing means Start.aspx never seeded this session. An empty string means the keys were
        ' seeded but nobody has signed in.
        If Not Session("usuario") Is Nothing Then
            If Session("usuario").Equals(String.Empty) Then
                Server.Transfer("AccessDenied.aspx?usuario=" + "Sin Usuario" + "&pagina=" + "MainPage.aspx", True)
            Else

                ' Each key read below must exist, because calling ToString on a missing key
                ' throws; Start.aspx adds all of them.
                usuario = Session("usuario").ToString.Trim
                nombre = Session("nombre").ToString.Trim
                correo = Session("correo").ToString.Trim
                ' Flag and identifier values are lowercased, so later tests can compare against
                ' "true" whatever case was stored. usuario, nombre, correo and usrTaxId keep their
                ' case.
                usrRfc = Session("usrRfc").ToString.Trim.ToLower
                usrRfc2 = Session("usrRfc2").ToString.Trim.ToLower
                usrAdmin = Session("usrAdmin").ToString.Trim.ToLower
                usrCuentas = Session("usrCuentas").ToString.Trim.ToLower
                usrCliente = Session("usrCliente").ToString.Trim.ToLower
                strCantUsr = Session("strCantUsr").ToString.Trim.ToLower
                ' This field's session key is usrVerTodos, the name Start.aspx seeds, not
                ' strBuscarTodos.
                strBuscarTodos = Session("usrVerTodos").ToString.Trim.ToLower
                usrTaxId = Session("usrTaxId").ToString.Trim

            End If
        Else
            Response.Redirect("Start.aspx", True)
        End If

    End Sub

End Class
