Imports System.Net
Imports Xunit

Public Class PaginasTest
    <Fact>
    Public Sub StartMuestraLaVersion()
        ' Start.aspx must show the same version string the Version class reports.
        Assert.Contains("<span id=""version"">" & New Version().Version & "</span>", New Web().Texto("Start.aspx"))
    End Sub

    <Fact>
    Public Sub MainPageSinSesionVaAStart()
        ' A bare client with redirects off, and so with no session cookie, sees the 302 itself
        ' instead of following it to Start.aspx.
        Dim respuesta = New Net.Http.HttpClient(New Net.Http.HttpClientHandler With {.AllowAutoRedirect = False}).GetAsync(Web.Base & "MainPage.aspx").Result
        Assert.Equal(HttpStatusCode.Found, respuesta.StatusCode)
        Assert.EndsWith("/Start.aspx", respuesta.Headers.Location.ToString())
    End Sub

    <Fact>
    Public Sub AccessDeniedMuestraLoQueRecibe()
        ' Query values are echoed into the page, with %20 decoded to a space.
        Dim texto As String = New Web().Texto("AccessDenied.aspx?usuario=ana&pagina=Bancos.aspx&mensaje=sin%20permiso")
        Assert.Contains("<span id=""usuario"">ana</span>", texto)
        Assert.Contains("<span id=""pagina"">Bancos.aspx</span>", texto)
        Assert.Contains("<span id=""mensaje"">sin permiso</span>", texto)
    End Sub
End Class
