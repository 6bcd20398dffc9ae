' Page shown when access is refused: on load it copies the usuario, pagina and mensaje request
' values into trimmed protected fields for display.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Public Class AccessDenied
    Inherits System.Web.UI.Page

    Protected WithEvents Head1 As HtmlHead
    Protected WithEvents Link1 As HtmlLink
    Protected WithEvents Link2 As HtmlLink
    Protected WithEvents form1 As HtmlForm

    Protected usuario As String = String.Empty
    Protected pagina As String = String.Empty
    Protected mensaje As String = String.Empty

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Request.Params also searches form and cookie values, and a missing key becomes an empty
        ' string before Trim.
        usuario = If(Request.Params("usuario"), String.Empty).Trim()
        pagina = If(Request.Params("pagina"), String.Empty).Trim()
        mensaje = If(Request.Params("mensaje"), String.Empty).Trim()
    End Sub

End Class
