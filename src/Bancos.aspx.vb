' Guards the Bancos page on load by reading the session user and role flags into protected fields.
' The page renders only when exactly one of the admin, account and client flags is true and
' neither account nor client is "1" or "true". A missing session user goes to Start.aspx, and
' every other refusal transfers to AccessDenied.aspx with the user and page in the query string.
Partial Public Class Bancos
    Inherits System.Web.UI.Page

#Region "variables"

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

#End Region
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim numeroVersion As New Version
        version = numeroVersion.Version
        Dim countPermisos As Integer

        ' Redirect with True ends the response, so none of the checks below run without a session
        ' user.
        If Session("usuario") Is Nothing Then
            Response.Redirect("Start.aspx", True)
        ElseIf Session("usuario").Equals(String.Empty) Then
            Server.Transfer("AccessDenied.aspx?usuario=Sin Usuario&pagina=MainPage.aspx", True)
        Else
            ' Every session key read here must exist, since a missing one makes ToString throw
            ' NullReferenceException.
            usuario = Session("usuario").ToString().Trim()
            nombre = Session("nombre").ToString().Trim()
            correo = Session("correo").ToString().Trim()
            usrRfc = Session("usrRfc").ToString().Trim().ToLower()
            usrRfc2 = Session("usrRfc2").ToString().Trim().ToLower()
            usrAdmin = Session("usrAdmin").ToString().Trim().ToLower()
            usrCuentas = Session("usrCuentas").ToString().Trim().ToLower()
            usrCliente = Session("usrCliente").ToString().Trim().ToLower()
            strBuscarTodos = Session("usrVerTodos").ToString().Trim().ToLower
            usrTaxId = Session("usrTaxId").ToString().Trim()

            ' This compares the lowercased copies, so "1" or "true" in any case send account and
            ' client users away.
            If usrCuentas.Equals("1") Or usrCliente.Equals("1") Or _
            usrCuentas.Equals("true") Or usrCliente.Equals("true") Then
                ' Transfer ends execution here, so the count below runs only for users not sent
                ' away above.
                Server.Transfer("AccessDenied.aspx?mensaje=&usuario=" + usuario + "&pagina=Bancos.aspx", True)
            End If

            countPermisos = 0
            ' CBool parses these lowercased strings: "true", "false" and numbers work, so "1"
            ' counts and "0" does not, while any other text throws InvalidCastException.
            If CBool(usrAdmin) Then countPermisos = countPermisos + 1
            If CBool(usrCuentas) Then countPermisos = countPermisos + 1
            If CBool(usrCliente) Then countPermisos = countPermisos + 1

            ' With admin "true", cuentas "false" and cliente "0", the count is 1, so both branches
            ' are skipped and the page renders.
            If countPermisos > 1 Then
                mensaje = "El usuario tiene asignado mas de un permiso favor de revisar en la seccion de usuarios"
                Server.Transfer("AccessDenied.aspx?mensaje=" + mensaje + "&usuario=" + usuario + "&pagina=Bancos.aspx", True)
            ElseIf countPermisos <= 0 Then
                mensaje = "El usuario no tiene asignado ningun permiso favor de revisar en la seccion de usuarios"
                Server.Transfer("AccessDenied.aspx?mensaje=" + mensaje + "&usuario=" + usuario + "&pagina=Bancos.aspx", True)
            End If

        End If
    End Sub

End Class
